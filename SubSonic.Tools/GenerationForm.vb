''' <summary>
''' What the user chose to generate for one provider.
''' </summary>
Public Class ProviderData
    ''' <summary>
    ''' Set from the provider's Generate check box, which the form also ticks as soon as any of the
    ''' provider's three selection boxes raises Activated.
    ''' </summary>
    Public Property MustGenerate As Boolean
    Public Property SelectedTables As String()
    Public Property SelectedViews As String()
    Public Property SelectedSPs As String()
    Public Property AddDependencies As Boolean
End Class


''' <summary>
''' Shows, for each provider of a host, its tables, views and stored procedures to choose from. A
''' provider is marked for generation when its choice changes.
''' </summary>
Public Class GenerationForm
    Inherits Form

    ''' <summary>
    ''' Keyed by provider name. Each value is the same object that the provider's reader closure
    ''' fills. Until Generate is clicked, every entry keeps its defaults: False and Nothing arrays.
    ''' </summary>
    Private ReadOnly _providerData As New Dictionary(Of String, ProviderData)()
    ''' <summary>
    ''' One closure per provider, each capturing that provider's controls and ProviderData. Only
    ''' GenerateButton_Click runs them, so the selections are read once, at the moment the user
    ''' confirms.
    ''' </summary>
    Private ReadOnly _readSelections As New List(Of Action)()
    Private _mustGenerate As Boolean

    Public Sub New(ByVal host As SubSonicHost)
        Text = "SubSonic - Generate from selection"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ' The groups stack downwards, 8 pixels apart. right tracks the widest group's right edge
        ' and starts at 180 so the two buttons still fit. For example, a group ending at 500 puts
        ' Generate at 334, Cancel at 425, and makes the client area 508 wide.
        Dim groupTop As Integer = 8
        Dim right As Integer = 180

        For Each providerName As String In host.SubSonic.ProviderNames
            Dim generate As New CheckBox() With {.Text = "Generate", .Location = New Point(10, 20), .AutoSize = True}
            Dim tables As SelectBox = NewSelectBox("Tables", host.SubSonic.GetTables(providerName), generate, 10)
            Dim views As SelectBox = NewSelectBox("Views", host.SubSonic.GetViews(providerName), generate, tables.Right + 6)
            Dim sps As SelectBox = NewSelectBox("Stored Procedures", host.SubSonic.GetStoredProcedures(providerName), generate, views.Right + 6)
            Dim addDependencies As New CheckBox() With {.Text = "Add dependencies", .Location = New Point(10, tables.Bottom + 6), .AutoSize = True}
            ' The group is sized to enclose the last selection box plus 10 pixels on the right and
            ' the dependencies box plus 10 below. The next group then starts 8 pixels under it.
            Dim group As New GroupBox() With {.Name = providerName, .Text = providerName, .Location = New Point(8, groupTop), .Size = New Size(sps.Right + 10, addDependencies.Bottom + 10)}
            group.Controls.AddRange(New Control() {generate, tables, views, sps, addDependencies})
            Controls.Add(group)
            groupTop = group.Bottom + 8
            right = Math.Max(right, group.Right)

            Dim data As New ProviderData()
            _providerData.Add(providerName, data)
            ' data and the controls are declared inside the loop, so every iteration's lambda
            ' captures its own provider's instances rather than the last ones.
            _readSelections.Add(Sub()
                                    data.MustGenerate = generate.Checked
                                    data.SelectedTables = tables.GetSelection()
                                    data.SelectedViews = views.GetSelection()
                                    data.SelectedSPs = sps.GetSelection()
                                    data.AddDependencies = addDependencies.Checked
                                End Sub)
        Next

        Dim generateButton As New Button() With {.Text = "Generate", .Location = New Point(right - 166, groupTop)}
        Dim cancelButton As New Button() With {.Text = "Cancel", .Location = New Point(right - 75, groupTop)}
        AddHandler generateButton.Click, AddressOf GenerateButton_Click
        ' Closing this way, or with Escape or the window's close box, never sets _mustGenerate, so
        ' MustGenerate stays False and ProviderData keeps its defaults.
        AddHandler cancelButton.Click, Sub() Close()
        Controls.AddRange(New Control() {generateButton, cancelButton})
        AcceptButton = generateButton
        ' Me is needed because the local cancelButton hides the form's CancelButton property.
        Me.CancelButton = cancelButton
        ClientSize = New Size(right + 8, cancelButton.Bottom + 8)
    End Sub

    ''' <summary>
    ''' True once the user chose Generate; False when the form was closed otherwise.
    ''' </summary>
    Public ReadOnly Property MustGenerate() As Boolean
        Get
            Return _mustGenerate
        End Get
    End Property

    ''' <summary>
    ''' The choices by provider name, read when the user chose Generate.
    ''' </summary>
    Public ReadOnly Property ProviderData() As Dictionary(Of String, ProviderData)
        Get
            Return _providerData
        End Get
    End Property

    Private Shared Function NewSelectBox(ByVal title As String, ByVal items As String(), ByVal generate As CheckBox, ByVal left As Integer) As SelectBox
        Dim box As New SelectBox() With {.Name = title, .Title = title, .AutoSize = False, .Location = New Point(left, 45)}
        box.InitCheckListBox(items, Nothing)
        ' This only ever ticks Generate. Clearing a selection does not untick it.
        AddHandler box.Activated, Sub() generate.Checked = True
        Return box
    End Function

    Private Sub GenerateButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Every provider is read, chosen or not. The caller tells them apart by each
        ' ProviderData.MustGenerate.
        For Each readSelection As Action In _readSelections
            readSelection()
        Next
        ' Set before Close so that a caller reading MustGenerate after the dialog returns sees
        ' True.
        _mustGenerate = True
        Close()
    End Sub
End Class

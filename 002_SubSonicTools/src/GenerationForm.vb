''' <summary>
''' What the user chose to generate for one provider.
''' </summary>
Public Class ProviderData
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

    Private ReadOnly _providerData As New Dictionary(Of String, ProviderData)()
    Private ReadOnly _readSelections As New List(Of Action)()
    Private _mustGenerate As Boolean

    Public Sub New(ByVal host As SubSonicHost)
        Text = "SubSonic - Generate from selection"
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        Dim layout As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True}

        For Each providerName As String In host.SubSonic.ProviderNames
            Dim generate As New CheckBox() With {.Text = "Generate", .AutoSize = True}
            Dim tables As SelectBox = NewSelectBox("Tables", host.SubSonic.GetTables(providerName), generate)
            Dim views As SelectBox = NewSelectBox("Views", host.SubSonic.GetViews(providerName), generate)
            Dim sps As SelectBox = NewSelectBox("Stored Procedures", host.SubSonic.GetStoredProcedures(providerName), generate)
            Dim addDependencies As New CheckBox() With {.Text = "Add dependencies", .AutoSize = True}
            Dim panel As New FlowLayoutPanel() With {.AutoSize = True, .Dock = DockStyle.Fill}
            panel.Controls.AddRange(New Control() {generate, tables, views, sps, addDependencies})
            panel.SetFlowBreak(generate, True)
            panel.SetFlowBreak(sps, True)
            Dim group As New GroupBox() With {.Name = providerName, .Text = providerName, .AutoSize = True}
            group.Controls.Add(panel)
            layout.Controls.Add(group)

            Dim data As New ProviderData()
            _providerData.Add(providerName, data)
            _readSelections.Add(Sub()
                                    data.MustGenerate = generate.Checked
                                    data.SelectedTables = tables.GetSelection()
                                    data.SelectedViews = views.GetSelection()
                                    data.SelectedSPs = sps.GetSelection()
                                    data.AddDependencies = addDependencies.Checked
                                End Sub)
        Next

        Dim generateButton As New Button() With {.Text = "Generate"}
        Dim cancelButton As New Button() With {.Text = "Cancel"}
        AddHandler generateButton.Click, AddressOf GenerateButton_Click
        AddHandler cancelButton.Click, Sub() Close()
        Dim buttons As New FlowLayoutPanel() With {.AutoSize = True}
        buttons.Controls.AddRange(New Control() {generateButton, cancelButton})
        layout.Controls.Add(buttons)
        Controls.Add(layout)
        AcceptButton = generateButton
        Me.CancelButton = cancelButton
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

    Private Shared Function NewSelectBox(ByVal title As String, ByVal items As String(), ByVal generate As CheckBox) As SelectBox
        Dim box As New SelectBox() With {.Name = title, .Title = title}
        box.InitCheckListBox(items, Nothing)
        AddHandler box.Activated, Sub() generate.Checked = True
        Return box
    End Function

    Private Sub GenerateButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        For Each readSelection As Action In _readSelections
            readSelection()
        Next
        _mustGenerate = True
        Close()
    End Sub
End Class

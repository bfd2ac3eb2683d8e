' Stand-in for Visual Studio, which is not on these machines: a console program that plays the IDE's
' part and nothing more. It opens a .csproj or .vbproj from disk as a project, loads each add-in
' registered beside it (*.AddIn) through IDTExtensibility2, hosts the macro project through _Startup
' with an IVsaSite, and reads typed commands from standard input:
'   list                            the project's items, the context menus and the event handlers
'   select <item> ...               selects items by their path in the project's folder, the
'                                   project itself by its file name; any other name selects a
'                                   node that is neither, as the solution's is
'   click <menu>/<popup>/<command>  clicks a context-menu command
'   macro <name>                    runs a macro of the macro project
'   rename <item> <new name>        renames an item
'   save <item>                     saves the item's document
'   quit                            disconnects the add-ins and shuts the macros down, as the end
'                                   of the input does
' A dialog is printed when it opens, and while it is open each line acts on it: "click <path>"
' clicks a button, check box or list item by its path as printed, "show" prints it again and
' "close" closes it.
Public Module Program
    Public Ide As Dte
    Private ReadOnly _addIns As New List(Of IDTExtensibility2)()
    Private ReadOnly _shownDialogs As New HashSet(Of Form)()
    Private ReadOnly _input As New Concurrent.BlockingCollection(Of String)()

    <STAThread()>
    Public Sub Main(ByVal args As String())
        Ide = New Dte(New Project(Path.GetFullPath(args(0))))
        Dim custom As Array = New Object() {}
        For Each registration As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.AddIn")
            Dim addIn As XElement = XDocument.Load(registration).Root.Elements().First(Function(e) e.Name.LocalName = "Addin")
            Dim value As Func(Of String, String) = Function(name) addIn.Elements().First(Function(e) e.Name.LocalName = name).Value
            Dim assemblyFile As String = Path.Combine(Path.GetDirectoryName(registration), value("Assembly"))
            Dim instance As IDTExtensibility2 = CType(Assembly.LoadFrom(assemblyFile).CreateInstance(value("FullClassName")), IDTExtensibility2)
            instance.OnConnection(Ide.Proxy, ext_ConnectMode.ext_cm_Startup, New AddIn().Proxy, custom)
            _addIns.Add(instance)
        Next

        Dim macros As New SubSonic._Startup()
        macros.SetSite(New Site())
        macros.SetTitle("Macros")
        macros.PushVBHostIntoLibrary()
        macros.Startup()
        Ide.Events.DTEEvents.FireStartupComplete()
        For Each addIn As IDTExtensibility2 In _addIns
            addIn.OnStartupComplete(custom)
        Next

        Dim dialogs As New Windows.Forms.Timer() With {.Interval = 50}
        AddHandler dialogs.Tick, AddressOf DriveDialog
        dialogs.Start()
        Dim reader As New Thread(Sub()
                                     Dim read As String = Console.ReadLine()
                                     While read IsNot Nothing
                                         _input.Add(read)
                                         read = Console.ReadLine()
                                     End While
                                     _input.CompleteAdding()
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        Dim line As String = Nothing
        While _input.TryTake(line, Timeout.Infinite) AndAlso line.Trim() <> "quit"
            Try
                Run(line.Trim())
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        End While

        For Each addIn As IDTExtensibility2 In _addIns
            addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Next
        macros.Shutdown()
        List()
    End Sub

    Private Sub Run(ByVal line As String)
        Dim words As String() = line.Split(New Char() {" "c}, 2)
        Dim rest As String = If(words.Length > 1, words(1), "")
        Select Case words(0)
            Case ""
            Case "list"
                List()
            Case "select"
                Ide.SelectedItems.List.Clear()
                For Each name As String In rest.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If name = Path.GetFileName(Ide.Project.FullName) Then
                        Ide.SelectedItems.List.Add(New SelectedItem(Ide.Project, Nothing, Ide.Project.Name))
                    Else
                        Dim item As ProjectItem = FindItem(name)
                        Ide.SelectedItems.List.Add(New SelectedItem(Nothing, item, If(item Is Nothing, name, item.Name)))
                    End If
                Next
                Ide.Events.SelectionEvents.FireChange()
            Case "click"
                Dim captions As String() = rest.Split("/"c)
                Dim controls As CommandBarControls = Ide.CommandBars.Item(captions(0)).Controls
                Dim control As CommandBarControl = Nothing
                For Each caption As String In captions.Skip(1)
                    control = controls.Item(caption)
                    controls = control.Controls
                Next
                Ide.Events.CommandBarEvents(control).FireClick(control)
            Case "macro"
                Dim macro As MethodInfo = GetType(SubSonic._Startup).Assembly.GetTypes().Select(Function(t) t.GetMethod(rest, BindingFlags.Public Or BindingFlags.Static, Nothing, Type.EmptyTypes, Nothing)).First(Function(m) m IsNot Nothing)
                Try
                    CType([Delegate].CreateDelegate(GetType(Action), macro), Action)()
                Catch ex As ThreadAbortException
                    Thread.ResetAbort()
                    Console.WriteLine("macro " & rest & " ended")
                End Try
            Case "rename"
                Dim names As String() = rest.Split(New Char() {" "c}, 2)
                FindItem(names(0)).Name = names(1)
            Case "save"
                Ide.Events.AllDocumentEvents.FireDocumentSaved(New Document(FindItem(rest)))
            Case Else
                Console.WriteLine("unknown command: " & line)
        End Select
    End Sub

    Private Function AllItems(ByVal items As ProjectItems) As IEnumerable(Of ProjectItem)
        Return items.List.SelectMany(Function(i) New ProjectItem() {i}.Concat(AllItems(i.ProjectItems)))
    End Function

    Private Function FindItem(ByVal name As String) As ProjectItem
        Dim fullPath As String = Path.Combine(Path.GetDirectoryName(Ide.Project.FullName), name.TrimEnd("/"c))
        Return AllItems(Ide.Project.ProjectItems).FirstOrDefault(Function(i) i.FullPath = fullPath)
    End Function

    Private Sub List()
        Console.WriteLine(Path.GetFileName(Ide.Project.FullName))
        ListItems(Ide.Project.ProjectItems, "  ")
        For Each bar As CommandBar In Ide.CommandBars.Bars
            Console.WriteLine("menu " & bar.Name)
            ListControls(bar.Controls, "  ")
        Next
        Console.WriteLine("event handlers: DTEEvents {0}, SelectionEvents {1}, DocumentEvents {2}, ProjectItemsEvents {3}", Ide.Events.DTEEvents.HandlerCount(), Ide.Events.SelectionEvents.HandlerCount(), Ide.Events.AllDocumentEvents.HandlerCount(), Ide.Events.ProjectItemsEvents.HandlerCount())
        Console.WriteLine("macros: DTE " & If(SubSonic._ApplicationObjects.DTE Is Nothing, "released", "held"))
    End Sub

    Private Sub ListItems(ByVal items As ProjectItems, ByVal indent As String)
        For Each item As ProjectItem In items.List
            Console.WriteLine(indent & item.Name & If(item.IsFolder, "/", ""))
            ListItems(item.ProjectItems, indent & "  ")
        Next
    End Sub

    Private Sub ListControls(ByVal controls As CommandBarControls, ByVal indent As String)
        For Each control As CommandBarControl In controls.List
            Dim handlers As Integer = Ide.Events.CommandBarEvents(control).HandlerCount()
            Console.WriteLine(indent & control.Caption & If(handlers > 0, " (click handlers: " & handlers & ")", ""))
            ListControls(control.Controls, indent & "  ")
        Next
    End Sub

    ''' <summary>
    ''' Runs in the modal loop of an open dialog: prints it when it opens, then acts on the next
    ''' line of the input, if one came; at the end of the input the dialog is closed.
    ''' </summary>
    Private Sub DriveDialog(ByVal sender As Object, ByVal e As EventArgs)
        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
        If dialog Is Nothing Then
            Return
        End If
        If _shownDialogs.Add(dialog) Then
            Describe(dialog)
        End If
        Dim line As String = Nothing
        If Not _input.TryTake(line) Then
            If Not _input.IsCompleted Then
                Return
            End If
            line = "close"
        End If
        Dim words As String() = line.Trim().Split(New Char() {" "c}, 2)
        Select Case words(0)
            Case "show"
                Describe(dialog)
            Case "close"
                dialog.Close()
            Case "click"
                Dim target As Tuple(Of String, String, Action) = Targets(dialog, "").FirstOrDefault(Function(t) t.Item1 = words(1))
                If target Is Nothing Then
                    Console.WriteLine("no " & words(1))
                Else
                    target.Item3.Invoke()
                End If
            Case Else
                Console.WriteLine("a dialog is open: " & line)
        End Select
    End Sub

    ''' <summary>
    ''' A message box's caption and text (Mono keeps the text in a field), or a form's title, then
    ''' what can be clicked on it.
    ''' </summary>
    Private Sub Describe(ByVal dialog As Form)
        Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Console.WriteLine("dialog " & dialog.Text & If(text Is Nothing, "", ": " & CStr(text.GetValue(dialog))))
        For Each target As Tuple(Of String, String, Action) In Targets(dialog, "")
            Console.WriteLine("  " & target.Item1 & target.Item2)
        Next
    End Sub

    ''' <summary>
    ''' The path, state and click of each button, check box and list item that a person can see in
    ''' parent; a path runs through the names of the controls that hold it.
    ''' </summary>
    Private Iterator Function Targets(ByVal parent As Control, ByVal prefix As String) As IEnumerable(Of Tuple(Of String, String, Action))
        For Each control As Control In parent.Controls
            If Not parent.ClientRectangle.IntersectsWith(control.Bounds) Then
                Continue For
            End If
            Dim state As String = If(control.Enabled, "", " (disabled)")
            If TypeOf control Is CheckedListBox Then
                Dim list As CheckedListBox = CType(control, CheckedListBox)
                For i As Integer = 0 To list.Items.Count - 1
                    Dim index As Integer = i
                    Yield Tuple.Create(prefix & list.Items(i).ToString(), If(list.GetItemChecked(i), " [x]", " [ ]") & state, CType(Sub() ClickItem(list, index), Action))
                Next
            ElseIf TypeOf control Is CheckBox Then
                Dim box As CheckBox = CType(control, CheckBox)
                Yield Tuple.Create(prefix & box.Text, If(box.Checked, " [x]", " [ ]") & state, CType(Sub() If box.Enabled Then box.Checked = Not box.Checked, Action))
            ElseIf TypeOf control Is Button Then
                Yield Tuple.Create(prefix & control.Text, state, CType(Sub() CType(control, Button).PerformClick(), Action))
            Else
                For Each target As Tuple(Of String, String, Action) In Targets(control, If(control.Name = "", prefix, prefix & control.Name & "/"))
                    Yield target
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' As a click on a list item: it is selected and its check turns over.
    ''' </summary>
    Private Sub ClickItem(ByVal list As CheckedListBox, ByVal index As Integer)
        If list.Enabled Then
            list.SelectedIndex = index
            list.SetItemChecked(index, Not list.GetItemChecked(index))
        End If
    End Sub
End Module


''' <summary>
''' What the macro host hands the macro project: the event sources it has, by name, and the DTE.
''' </summary>
Public Class Site
    Implements Microsoft.Vsa.IVsaSite

    Public Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements Microsoft.Vsa.IVsaSite.GetEventSourceInstance
        Select Case eventSourceName
            Case "DTEEvents"
                Return Ide.Events.DTEEvents.Proxy
            Case "SelectionEvents"
                Return Ide.Events.SelectionEvents.Proxy
            Case "DocumentEvents"
                Return Ide.Events.AllDocumentEvents.Proxy
        End Select
        Return Nothing
    End Function

    Public Function GetGlobalInstance(ByVal name As String) As Object Implements Microsoft.Vsa.IVsaSite.GetGlobalInstance
        Return If(name = "DTE", Ide.Proxy, Nothing)
    End Function
End Class

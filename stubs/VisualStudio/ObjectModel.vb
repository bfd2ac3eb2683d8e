' Part of the Visual Studio stand-in (see Program.vb): the IDE's objects, each with just the members
' that the add-in and the macros call. A project is read from disk: its files and folders are its
' items, and files named "<stem>.*" beside a "<stem>.abp" are nested under it.
Public Class Dte
    Inherits Standing

    Public Sub New(ByVal project As Project)
        MyBase.New(GetType(EnvDTE80.DTE2))
        Me.Project = project
    End Sub

    Public ReadOnly Property Project() As Project
    Public ReadOnly Property Events() As New Events()
    Public ReadOnly Property CommandBars() As New CommandBars()
    Public ReadOnly Property SelectedItems() As New SelectedItems()
End Class


Public Class Events
    Inherits Standing

    Private ReadOnly _commandBarEvents As New Dictionary(Of Object, EventSource)()

    Public Sub New()
        MyBase.New(GetType(EnvDTE80.Events2), GetType(EnvDTE.Events))
    End Sub

    Public ReadOnly Property DTEEvents() As New EventSource(GetType(EnvDTE.DTEEvents))
    Public ReadOnly Property SelectionEvents() As New EventSource(GetType(EnvDTE.SelectionEvents))
    Public ReadOnly Property ProjectItemsEvents() As New EventSource(GetType(EnvDTE.ProjectItemsEvents))
    Public ReadOnly Property AllDocumentEvents() As New EventSource(GetType(EnvDTE.DocumentEvents))

    ''' <summary>
    ''' windowFilter is ignored and every call returns the one all-documents source. In the IDE,
    ''' passing a window limits the events to that window's document.
    ''' </summary>
    Public ReadOnly Property DocumentEvents(ByVal windowFilter As Object) As EventSource
        Get
            Return AllDocumentEvents
        End Get
    End Property

    ''' <summary>
    ''' The same events object for the same control.
    ''' </summary>
    Public ReadOnly Property CommandBarEvents(ByVal control As Object) As EventSource
        Get
            If Not _commandBarEvents.ContainsKey(control) Then
                _commandBarEvents.Add(control, New EventSource(GetType(EnvDTE.CommandBarEvents)))
            End If
            Return _commandBarEvents(control)
        End Get
    End Property
End Class


Public Class EventSource
    Inherits Standing

    Public Sub New(ByVal type As Type)
        MyBase.New(type)
    End Sub

    Public Event OnStartupComplete As EnvDTE._dispDTEEvents_OnStartupCompleteEventHandler
    Public Event OnChange As EnvDTE._dispSelectionEvents_OnChangeEventHandler
    Public Event DocumentSaved As EnvDTE._dispDocumentEvents_DocumentSavedEventHandler
    Public Event ItemRenamed As EnvDTE._dispProjectItemsEvents_ItemRenamedEventHandler
    Public Event Click As EnvDTE._dispCommandBarControlEvents_ClickEventHandler

    Public Sub FireStartupComplete()
        RaiseEvent OnStartupComplete()
    End Sub

    Public Sub FireChange()
        RaiseEvent OnChange()
    End Sub

    Public Sub FireDocumentSaved(ByVal document As Document)
        RaiseEvent DocumentSaved(CType(document.Proxy, EnvDTE.Document))
    End Sub

    Public Sub FireItemRenamed(ByVal item As ProjectItem, ByVal oldName As String)
        RaiseEvent ItemRenamed(CType(item.Proxy, EnvDTE.ProjectItem), oldName)
    End Sub

    Public Sub FireClick(ByVal control As CommandBarControl)
        RaiseEvent Click(control.Proxy, False, False)
    End Sub

    ''' <summary>
    ''' How many handlers are attached to this source's events.
    ''' </summary>
    Public Function HandlerCount() As Integer
        Return New [Delegate]() {OnStartupCompleteEvent, OnChangeEvent, DocumentSavedEvent, ItemRenamedEvent, ClickEvent}.Sum(Function(d) If(d Is Nothing, 0, d.GetInvocationList().Length))
    End Function
End Class


Public Class CommandBars
    Inherits Standing

    Public ReadOnly Bars As New List(Of CommandBar)()

    Public Sub New()
        MyBase.New(GetType(Microsoft.VisualStudio.CommandBars.CommandBars))
        For Each name As String In New String() {"Project", "Folder", "Item", "Web Project Folder", "Web Folder", "Web Item"}
            Bars.Add(New CommandBar(name))
        Next
    End Sub

    Public ReadOnly Property Item(ByVal index As Object) As CommandBar
        Get
            ' Looks a bar up only by name. The IDE's CommandBars also accepts a numeric index.
            Return Bars.First(Function(b) b.Name = CStr(index))
        End Get
    End Property
End Class


Public Class CommandBar
    Inherits Standing

    Public Sub New(ByVal name As String)
        MyBase.New(GetType(Microsoft.VisualStudio.CommandBars.CommandBar))
        Me.Name = name
    End Sub

    Public ReadOnly Property Name() As String
    Public ReadOnly Property Controls() As New CommandBarControls()
End Class


Public Class CommandBarControls
    Inherits Standing

    Public ReadOnly List As New List(Of CommandBarControl)()

    Public Sub New()
        MyBase.New(GetType(Microsoft.VisualStudio.CommandBars.CommandBarControls))
    End Sub

    ''' <summary>
    ''' Only the popup type is told apart, and everything else becomes a button. id, parameter,
    ''' before and temporary are ignored, so the control is always appended at the end and never
    ''' placed before another as before asks in Office.
    ''' </summary>
    Public Function Add(ByVal type As Object, ByVal id As Object, ByVal parameter As Object, ByVal before As Object, ByVal temporary As Object) As CommandBarControl
        Dim control As New CommandBarControl(Me, Equals(type, MsoControlType.msoControlPopup))
        List.Add(control)
        Return control
    End Function

    ''' <summary>
    ''' By caption, the only way the add-in asks.
    ''' </summary>
    Public ReadOnly Property Item(ByVal index As Object) As CommandBarControl
        Get
            ' Looks a control up only by caption. Office's Item also takes a numeric index.
            Return List.First(Function(c) c.Caption = CStr(index))
        End Get
    End Property
End Class


Public Class CommandBarControl
    Inherits Standing

    Private ReadOnly _parent As CommandBarControls

    Public Sub New(ByVal parent As CommandBarControls, ByVal popup As Boolean)
        MyBase.New(If(popup, GetType(CommandBarPopup), GetType(CommandBarButton)))
        _parent = parent
    End Sub

    Public Property Caption() As String
    Public ReadOnly Property Controls() As New CommandBarControls()

    ''' <summary>
    ''' temporary is ignored. The control is always removed from its parent's list.
    ''' </summary>
    Public Sub Delete(ByVal temporary As Object)
        _parent.List.Remove(Me)
    End Sub
End Class


Public Class Project
    Inherits Standing

    Public Sub New(ByVal fullName As String)
        MyBase.New(GetType(EnvDTE.Project))
        Me.FullName = fullName
        ProjectItems = New ProjectItems(Me, Function() Path.GetDirectoryName(fullName))
        ProjectItems.Load()
    End Sub

    Public ReadOnly Property FullName() As String
    Public ReadOnly Property ProjectItems() As ProjectItems

    Public ReadOnly Property Name() As String
        Get
            Return Path.GetFileNameWithoutExtension(FullName)
        End Get
    End Property

    ''' <summary>
    ''' C# and VB projects by their extension; any other extension is another language.
    ''' </summary>
    Public ReadOnly Property CodeModel() As CodeModel
        Get
            Select Case Path.GetExtension(FullName)
                Case ".csproj"
                    Return New CodeModel(EnvDTE.CodeModelLanguageConstants.vsCMLanguageCSharp)
                Case ".vbproj"
                    Return New CodeModel(EnvDTE.CodeModelLanguageConstants.vsCMLanguageVB)
            End Select
            ' For any other extension the language is the extension itself. The IDE gives a GUID
            ' string for every language.
            Return New CodeModel(Path.GetExtension(FullName))
        End Get
    End Property

    ''' <summary>
    ''' The project file's extension stands for the project's kind.
    ''' </summary>
    Public ReadOnly Property Kind() As String
        Get
            ' The IDE's Project.Kind is a GUID string, not a file extension.
            Return Path.GetExtension(FullName)
        End Get
    End Property
End Class


Public Class CodeModel
    Inherits Standing

    Public Sub New(ByVal language As String)
        MyBase.New(GetType(EnvDTE.CodeModel))
        Me.Language = language
    End Sub

    Public ReadOnly Property Language() As String
End Class


Public Class ProjectItems
    Inherits Standing

    Public ReadOnly List As New List(Of ProjectItem)()
    Public ReadOnly Project As Project
    ''' <summary>
    ''' The folder on disk that these items lie in.
    ''' </summary>
    Public ReadOnly Folder As Func(Of String)

    Public Sub New(ByVal project As Project, ByVal folder As Func(Of String))
        MyBase.New(GetType(EnvDTE.ProjectItems))
        Me.Project = project
        Me.Folder = folder
    End Sub

    ''' <summary>
    ''' The files and folders of Folder, less bin, obj and the project file.
    ''' </summary>
    Public Sub Load()
        For Each entry As String In Directory.GetFileSystemEntries(Folder()).OrderBy(Function(e) e, StringComparer.Ordinal)
            Dim name As String = Path.GetFileName(entry)
            If Directory.Exists(entry) AndAlso name <> "bin" AndAlso name <> "obj" Then
                Dim folder As New ProjectItem(Me, name, True)
                List.Add(folder)
                folder.ProjectItems.Load()
            ElseIf File.Exists(entry) AndAlso entry <> Project.FullName Then
                List.Add(New ProjectItem(Me, name, False))
            End If
        Next
        For Each abp As ProjectItem In List.Where(Function(i) Path.GetExtension(i.Name) = ".abp").ToList()
            Dim stem As String = Path.GetFileNameWithoutExtension(abp.Name) & "."
            For Each nested As ProjectItem In List.Where(Function(i) i IsNot abp AndAlso Not i.IsFolder AndAlso i.Name.StartsWith(stem)).ToList()
                List.Remove(nested)
                abp.ProjectItems.List.Add(nested.MoveTo(abp.ProjectItems))
            Next
        Next
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator
        Return List.Select(Function(i) i.Proxy).GetEnumerator()
    End Function

    ''' <summary>
    ''' Only the file name is kept and nothing is copied. The new item's path is therefore built
    ''' from this collection's folder, whatever folder fileName lies in, unlike the IDE, which adds
    ''' the file given.
    ''' </summary>
    Public Function AddFromFile(ByVal fileName As String) As ProjectItem
        Dim item As New ProjectItem(Me, Path.GetFileName(fileName), False)
        List.Add(item)
        Return item
    End Function
End Class


Public Class ProjectItem
    Inherits Standing

    Private _name As String

    Public Sub New(ByVal collection As ProjectItems, ByVal name As String, ByVal isFolder As Boolean)
        MyBase.New(GetType(EnvDTE.ProjectItem))
        Me.Collection = collection
        _name = name
        Me.IsFolder = isFolder
        ProjectItems = New ProjectItems(collection.Project, Function() If(Me.IsFolder, FullPath, Me.Collection.Folder()))
    End Sub

    Public ReadOnly Property Collection() As ProjectItems
    Public ReadOnly Property ProjectItems() As ProjectItems
    Public ReadOnly Property IsFolder() As Boolean

    Public Function MoveTo(ByVal collection As ProjectItems) As ProjectItem
        _Collection = collection
        Return Me
    End Function

    Public ReadOnly Property FullPath() As String
        Get
            Return Path.Combine(Collection.Folder(), _name)
        End Get
    End Property

    Public ReadOnly Property ContainingProject() As Project
        Get
            Return Collection.Project
        End Get
    End Property

    Public ReadOnly Property Kind() As String
        Get
            Return If(IsFolder, EnvDTE.Constants.vsProjectItemKindPhysicalFolder, EnvDTE.Constants.vsProjectItemKindPhysicalFile)
        End Get
    End Property

    ''' <summary>
    ''' The path on disk, a folder's with a trailing separator.
    ''' </summary>
    Public ReadOnly Property FileNames(ByVal index As Short) As String
        Get
            ' index is ignored, so every index gives the same path. The IDE indexes an item's file
            ' names from 1.
            Return FullPath & If(IsFolder, Path.DirectorySeparatorChar, "")
        End Get
    End Property

    ''' <summary>
    ''' Renaming moves the file or folder on disk, then fires ItemRenamed.
    ''' </summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            Dim oldName As String = _name
            Dim oldPath As String = FullPath
            _name = value
            If IsFolder Then
                Directory.Move(oldPath, FullPath)
            Else
                File.Move(oldPath, FullPath)
            End If
            Program.Ide.Events.ProjectItemsEvents.FireItemRenamed(Me, oldName)
        End Set
    End Property

    Public Sub Delete()
        Collection.List.Remove(Me)
        If IsFolder Then
            Directory.Delete(FullPath, True)
        Else
            File.Delete(FullPath)
        End If
    End Sub
End Class


Public Class SelectedItems
    Inherits Standing

    Public ReadOnly List As New List(Of SelectedItem)()

    Public Sub New()
        MyBase.New(GetType(EnvDTE.SelectedItems))
    End Sub

    Public Function GetEnumerator() As IEnumerator
        Return List.Select(Function(i) i.Proxy).GetEnumerator()
    End Function
End Class


Public Class SelectedItem
    Inherits Standing

    Public Sub New(ByVal project As Project, ByVal projectItem As ProjectItem, ByVal name As String)
        MyBase.New(GetType(EnvDTE.SelectedItem))
        Me.Project = project
        Me.ProjectItem = projectItem
        Me.Name = name
    End Sub

    Public ReadOnly Property Project() As Project
    Public ReadOnly Property ProjectItem() As ProjectItem
    Public ReadOnly Property Name() As String
End Class


Public Class Document
    Inherits Standing

    Public Sub New(ByVal projectItem As ProjectItem)
        MyBase.New(GetType(EnvDTE.Document))
        Me.ProjectItem = projectItem
    End Sub

    Public ReadOnly Property ProjectItem() As ProjectItem

    Public ReadOnly Property Name() As String
        Get
            Return ProjectItem.Name
        End Get
    End Property
End Class


Public Class AddIn
    Inherits Standing

    Public Sub New()
        MyBase.New(GetType(EnvDTE.AddIn))
    End Sub
End Class

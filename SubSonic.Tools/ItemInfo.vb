''' <summary>
''' What DAL generation reads of its target, whether a project or a project item.
''' </summary>
Public MustInherit Class ItemInfo
    Public MustOverride ReadOnly Property Name() As String

    ''' <summary>
    ''' The full path of the target on disk.
    ''' </summary>
    Public MustOverride ReadOnly Property FileName() As String

    ''' <summary>
    ''' The IDE's kind string for the target, which tells a project, folder or file apart.
    ''' </summary>
    Public MustOverride ReadOnly Property Kind() As String

    Public MustOverride ReadOnly Property Project() As Project

    ''' <summary>
    ''' The items of the target itself, under which generated files are added.
    ''' </summary>
    Public MustOverride ReadOnly Property RelatedProjectItems() As ProjectItems
End Class


''' <summary>
''' Wraps a whole project. FileName is the project file's path, and generated files are added among
''' the project's top-level items.
''' </summary>
Public Class ProjectInfo
    Inherits ItemInfo

    Private ReadOnly _project As Project

    Public Sub New(ByVal project As Project)
        _project = project
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return _project.Name
        End Get
    End Property

    Public Overrides ReadOnly Property FileName() As String
        Get
            Return _project.FullName
        End Get
    End Property

    Public Overrides ReadOnly Property Kind() As String
        Get
            Return _project.Kind
        End Get
    End Property

    Public Overrides ReadOnly Property Project() As Project
        Get
            Return _project
        End Get
    End Property

    Public Overrides ReadOnly Property RelatedProjectItems() As ProjectItems
        Get
            Return _project.ProjectItems
        End Get
    End Property
End Class


''' <summary>
''' Wraps one project item, such as a file or folder. Generated files are added as children nested
''' under that item.
''' </summary>
Public Class ProjectItemInfo
    Inherits ItemInfo

    Private ReadOnly _projectItem As ProjectItem

    Public Sub New(ByVal projectItem As ProjectItem)
        _projectItem = projectItem
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return _projectItem.Name
        End Get
    End Property

    Public Overrides ReadOnly Property FileName() As String
        Get
            ' The IDE's FileNames is indexed from 1, so this is the item's first file.
            Return _projectItem.FileNames(1)
        End Get
    End Property

    Public Overrides ReadOnly Property Kind() As String
        Get
            Return _projectItem.Kind
        End Get
    End Property

    Public Overrides ReadOnly Property Project() As Project
        Get
            ' The project that owns the item, however deeply it is nested.
            Return _projectItem.ContainingProject
        End Get
    End Property

    Public Overrides ReadOnly Property RelatedProjectItems() As ProjectItems
        Get
            Return _projectItem.ProjectItems
        End Get
    End Property
End Class

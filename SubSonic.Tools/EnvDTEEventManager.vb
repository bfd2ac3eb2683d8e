''' <summary>
''' Keeps generated files in step with their targets: renaming an .abp file or a folder offers to
''' rename its generated files, and saving an .abp document regenerates them. It holds the IDE's
''' event objects for as long as it lives, so that their events keep firing.
''' </summary>
Public Class EnvDTEEventManager
    Private WithEvents _projectItemsEvents As ProjectItemsEvents
    Private WithEvents _documentEvents As DocumentEvents

    Public Sub New(ByVal dte As DTE2)
        _projectItemsEvents = CType(dte.Events, Events2).ProjectItemsEvents
        _documentEvents = dte.Events.DocumentEvents(Nothing)
    End Sub

    Private Sub ProjectItemsEvents_ItemRenamed(ByVal projectItem As ProjectItem, ByVal oldName As String) Handles _projectItemsEvents.ItemRenamed
        If (SubSonicEnvDTE.GetDALFileRelativeCount(projectItem, oldName) > 0) Then
            SubSonicEnvDTE.Rename(projectItem, oldName)
        End If
    End Sub

    ''' <summary>
    ''' One generated file is regenerated as a single file; more, as multiple files.
    ''' </summary>
    Private Sub DocumentEvents_DocumentSaved(ByVal document As Document) Handles _documentEvents.DocumentSaved
        Select Case (SubSonicEnvDTE.GetDALFileRelativeCount(document))
            Case 0
            Case 1
                SubSonicEnvDTE.Create(document, GenerationKinds.SingleFile)
            Case Else
                SubSonicEnvDTE.Create(document, GenerationKinds.MultipleFiles)
        End Select
    End Sub
End Class

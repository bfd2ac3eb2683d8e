' Declares WithEvents fields for the EnvDTE and EnvDTE80 event sources and handles two of them.
' OnStartupComplete and selection OnChange both call Initialize with _ApplicationObjects.DTE.
' Initialize creates a single EnvDTEEventManager, which the private eventManager field holds, and
' then detaches the selection handler.
Imports EnvDTE
Imports EnvDTE80
Imports SubSonic.Tools

Public Module EnvironmentEvents

#Region "EnvDTE.DTEEvents"
    ''' <summary>
    ''' Each field below carries ContextStatic, so it holds a separate value per context rather than
    ''' one shared value.
    ''' </summary>
    <ContextStatic()> Public WithEvents DTEEvents As EnvDTE.DTEEvents
#End Region

#Region "EnvDTE.DocumentEvents"
    <ContextStatic()> Public WithEvents DocumentEvents As EnvDTE.DocumentEvents
#End Region

#Region "WindowEvents"
    <ContextStatic()> Public WithEvents WindowEvents As EnvDTE.WindowEvents
#End Region

#Region "TaskListEvents"
    <ContextStatic()> Public WithEvents TaskListEvents As EnvDTE.TaskListEvents
#End Region

#Region "FindEvents"
    <ContextStatic()> Public WithEvents FindEvents As EnvDTE.FindEvents
#End Region

#Region "OutputWindowEvents"
    <ContextStatic()> Public WithEvents OutputWindowEvents As EnvDTE.OutputWindowEvents
#End Region

#Region "SelectionEvents"
    <ContextStatic()> Public WithEvents SelectionEvents As EnvDTE.SelectionEvents
#End Region

#Region "BuildEvents"
    <ContextStatic()> Public WithEvents BuildEvents As EnvDTE.BuildEvents
#End Region

#Region "SolutionEvents"
    <ContextStatic()> Public WithEvents SolutionEvents As EnvDTE.SolutionEvents
#End Region

#Region "SolutionItemsEvents"
    <ContextStatic()> Public WithEvents SolutionItemsEvents As EnvDTE.ProjectItemsEvents
#End Region

#Region "MiscFilesEvents"
    <ContextStatic()> Public WithEvents MiscFilesEvents As EnvDTE.ProjectItemsEvents
#End Region

#Region "DebuggerEvents"
    <ContextStatic()> Public WithEvents DebuggerEvents As EnvDTE.DebuggerEvents
#End Region

#Region "ProjectsEvents"
    <ContextStatic()> Public WithEvents ProjectsEvents As EnvDTE.ProjectsEvents
#End Region

#Region "TextDocumentKeyPressEvents"
    <ContextStatic()> Public WithEvents TextDocumentKeyPressEvents As EnvDTE80.TextDocumentKeyPressEvents
#End Region

#Region "CodeModelEvents"
    <ContextStatic()> Public WithEvents CodeModelEvents As EnvDTE80.CodeModelEvents
#End Region

#Region "DebuggerProcessEvents"
    <ContextStatic()> Public WithEvents DebuggerProcessEvents As EnvDTE80.DebuggerProcessEvents
#End Region

#Region "DebuggerExpressionEvaluationEvents"
    <ContextStatic()> Public WithEvents DebuggerExpressionEvaluationEvents As EnvDTE80.DebuggerExpressionEvaluationEvents
#End Region

    ''' <summary>
    ''' Stays Nothing until the first Initialize call, and so records whether the manager already
    ''' exists.
    ''' </summary>
    Private eventManager As EnvDTEEventManager = Nothing

    Private Sub Initialize(ByVal DTE As EnvDTE80.DTE2)
        ' Both handlers can call Initialize, but only the first call gets past this check and
        ' creates the manager.
        If eventManager Is Nothing Then
            eventManager = New EnvDTEEventManager(DTE)
            ' Setting a WithEvents field to Nothing unhooks its Handles-clause handlers, so later
            ' selection changes stop reaching SelectionEvents_OnChange.
            SelectionEvents = Nothing
        End If
    End Sub

    Private Sub DTEEvents_OnStartupComplete() Handles DTEEvents.OnStartupComplete
        Initialize(_ApplicationObjects.DTE)
    End Sub

    ''' <summary>
    ''' Whichever of the two events fires first creates the manager, and the other then finds
    ''' eventManager set and does nothing.
    ''' </summary>
    Private Sub SelectionEvents_OnChange() Handles SelectionEvents.OnChange
        Initialize(_ApplicationObjects.DTE)
    End Sub

End Module

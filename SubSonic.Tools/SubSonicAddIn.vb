' Hooks generation commands into the IDE for as long as the add-in is connected. OnConnection
' keeps the DTE2 and AddIn objects, and LoadSubSonic adds a popup for each _popups entry;
' OnDisconnection removes them. Each click handler passes the IDE's current selection and one
' generation kind to SubSonicEnvDTE.Create. RegisterEvent and UnregisterEvent add or remove a
' control's CommandBarEvents listener in a shared list.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

Imports System
Imports System.Runtime.InteropServices
Imports Extensibility
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.CommandBars
Imports System.Collections.Generic

Partial Public Class SubSonicAddIn
    Implements Extensibility.IDTExtensibility2

#Region " IDTExtensibility2 Members "

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        ' Both fields must be set before LoadSubSonic, because RegisterEvent reads the IDE's
        ' Events through _applicationObject; CType throws if the host passes objects of other
        ' types.
        _applicationObject = CType(application, DTE2)
        _addInInstance = CType(addInInst, AddIn)
        LoadSubSonic()
    End Sub

    Public Sub OnDisconnection(ByVal disconnectMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        ' Teardown walks the same _popups table as loading, so each popup added at connection is
        ' removed.
        UnloadSubSonic()
    End Sub

    ''' <summary>
    ''' The other lifecycle callbacks need no work, since setup and teardown live in OnConnection
    ''' and OnDisconnection.
    ''' </summary>
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' SelectedItems is read at click time, so generation acts on whatever is selected then;
    ''' Handled and CancelDefault are left unchanged.
    ''' </summary>
    Private Sub OnGenerateFromSelection(ByVal CommandBarControl As Object, ByRef Handled As Boolean, ByRef CancelDefault As Boolean)
        SubSonicEnvDTE.Create(_applicationObject.SelectedItems, GenerationKinds.FromSelection)
    End Sub

    Private Sub OnGenerateMultipleFiles(ByVal CommandBarControl As Object, ByRef Handled As Boolean, ByRef CancelDefault As Boolean)
        SubSonicEnvDTE.Create(_applicationObject.SelectedItems, GenerationKinds.MultipleFiles)
    End Sub

    Private Sub OnGenerateSingleFile(ByVal CommandBarControl As Object, ByRef Handled As Boolean, ByRef CancelDefault As Boolean)
        SubSonicEnvDTE.Create(_applicationObject.SelectedItems, GenerationKinds.SingleFile)
    End Sub

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Private Members "

    Private _applicationObject As DTE2
    Private _addInInstance As AddIn
    ''' <summary>
    ''' Popup names with the generation kinds each offers as combined flags; for example Project and
    ''' Web Project Folder get FromSelection Or MultipleFiles, leaving out SingleFile.
    ''' </summary>
    Private _popups As PopupInfo() = {New PopupInfo("Project", GenerationKinds.FromSelection Or GenerationKinds.MultipleFiles), _
                                      New PopupInfo("Folder", GenerationKinds.FromSelection Or GenerationKinds.MultipleFiles Or GenerationKinds.SingleFile), _
                                      New PopupInfo("Item", GenerationKinds.FromSelection Or GenerationKinds.MultipleFiles Or GenerationKinds.SingleFile), _
                                      New PopupInfo("Web Project Folder", GenerationKinds.FromSelection Or GenerationKinds.MultipleFiles), _
                                      New PopupInfo("Web Folder", GenerationKinds.FromSelection Or GenerationKinds.MultipleFiles Or GenerationKinds.SingleFile), _
                                      New PopupInfo("Web Item", GenerationKinds.FromSelection Or GenerationKinds.MultipleFiles Or GenerationKinds.SingleFile)}
    ''' <summary>
    ''' Holds a reference to every listener registered while connected; it is Nothing before
    ''' LoadSubSonic and after UnloadSubSonic, so RegisterEvent throws a NullReferenceException
    ''' then.
    ''' </summary>
    Private WithEvents _subsonicEventHandlers As List(Of CommandBarEvents)

    Private Sub LoadSubSonic()
        _subsonicEventHandlers = New List(Of CommandBarEvents)
        For Each popup As PopupInfo In _popups
            AddSubSonicPopup(popup.Name, popup.Options)
        Next
    End Sub

    Private Sub UnloadSubSonic()
        For Each popup As PopupInfo In _popups
            RemoveSubSonicPopup(popup.Name, popup.Options)
        Next
        ' Cleared only after the removal loop, since UnregisterEvent still removes entries from
        ' this list.
        _subsonicEventHandlers = Nothing
    End Sub

    Private Sub RegisterEvent(ByVal control As CommandBarControl, ByVal eventHandler As _dispCommandBarControlEvents_ClickEventHandler)
        Dim eventListener As CommandBarEvents = CType(_applicationObject.Events.CommandBarEvents(control), CommandBarEvents)
        _subsonicEventHandlers.Add(eventListener)
        AddHandler eventListener.Click, eventHandler
    End Sub

    Private Sub UnregisterEvent(ByVal control As CommandBarControl, ByVal eventHandler As _dispCommandBarControlEvents_ClickEventHandler)
        Dim eventListener As CommandBarEvents = CType(_applicationObject.Events.CommandBarEvents(control), CommandBarEvents)
        ' List.Remove returns False without throwing when the listener isn't in the list, so a
        ' second unregister does not fail here.
        _subsonicEventHandlers.Remove(eventListener)
        RemoveHandler eventListener.Click, eventHandler
    End Sub

#End Region

End Class

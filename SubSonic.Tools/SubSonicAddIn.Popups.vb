#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

Partial Public Class SubSonicAddIn

#Region " Popups "

    ''' <summary>
    ''' Also the key RemoveSubSonicPopup uses to find the popup again, so the popup must keep this
    ''' caption for removal to work.
    ''' </summary>
    Private Const PopupCaption As String = "SubSonic"

    ''' <summary>
    ''' Adds to the named context menu a SubSonic popup holding the commands that options name.
    ''' </summary>
    Private Sub AddSubSonicPopup(ByVal name As String, ByVal options As GenerationKinds)
        Dim menu As CommandBar = CType(_applicationObject.CommandBars, CommandBars).Item(name)
        ' Temporary controls are not saved with the IDE's command bars, so the popup has to be
        ' added again each session.
        Dim popup As CommandBarPopup = CType(menu.Controls.Add(MsoControlType.msoControlPopup, Temporary:=True), CommandBarPopup)
        popup.Caption = PopupCaption
        ' Buttons appear in the order GetCommands inserted them: single file, multiple files, from
        ' selection.
        For Each command As KeyValuePair(Of String, _dispCommandBarControlEvents_ClickEventHandler) In GetCommands(options)
            Dim button As CommandBarControl = popup.Controls.Add(MsoControlType.msoControlButton, Temporary:=True)
            button.Caption = command.Key
            ' The handler registered here is rebuilt by GetCommands from the same options when the
            ' popup is removed, so Add and Remove must be given equal options.
            RegisterEvent(button, command.Value)
        Next
    End Sub

    ''' <summary>
    ''' Removes what AddSubSonicPopup added to the named context menu for the same options.
    ''' </summary>
    Private Sub RemoveSubSonicPopup(ByVal name As String, ByVal options As GenerationKinds)
        Dim menu As CommandBar = CType(_applicationObject.CommandBars, CommandBars).Item(name)
        ' Found by caption, so a menu holding this popup more than once yields only the first.
        Dim popup As CommandBarPopup = CType(menu.Controls.Item(PopupCaption), CommandBarPopup)
        For Each command As KeyValuePair(Of String, _dispCommandBarControlEvents_ClickEventHandler) In GetCommands(options)
            UnregisterEvent(popup.Controls.Item(command.Key), command.Value)
        Next
        ' Deleted only after every button's handler is unregistered.
        popup.Delete()
    End Sub

    ''' <summary>
    ''' The caption and click handler of each command that options name.
    ''' </summary>
    Private Function GetCommands(ByVal options As GenerationKinds) As Dictionary(Of String, _dispCommandBarControlEvents_ClickEventHandler)
        Dim commands As New Dictionary(Of String, _dispCommandBarControlEvents_ClickEventHandler)()
        ' Each flag is tested on its own. For example, SingleFile Or FromSelection yields
        ' "Generate Single File" and "Generate From Selection". Options with none of the three
        ' flags give no commands and an empty popup.
        If ((options And GenerationKinds.SingleFile) = GenerationKinds.SingleFile) Then
            commands.Add("Generate Single File", AddressOf OnGenerateSingleFile)
        End If
        If ((options And GenerationKinds.MultipleFiles) = GenerationKinds.MultipleFiles) Then
            commands.Add("Generate Multiple Files", AddressOf OnGenerateMultipleFiles)
        End If
        If ((options And GenerationKinds.FromSelection) = GenerationKinds.FromSelection) Then
            commands.Add("Generate From Selection", AddressOf OnGenerateFromSelection)
        End If
        Return commands
    End Function

#End Region

End Class

''' <summary>
''' The add-in's context-menu commands come with OnConnection and go with OnDisconnection.
''' </summary>
Public Class AddInTests
    <Fact>
    Public Sub ConnectionAddsEachMenusCommandsAndDisconnectionRemovesThem()
        Dim output As String = New Session().Run("list")
        Dim connected As String = output.Substring(0, output.LastIndexOf("Example.csproj"))
        Dim disconnected As String = output.Substring(connected.Length)

        ' Project and Web Project Folder carry only the two multi-object commands, each with one
        ' click handler; the next menu header marks where the SubSonic popup ends.
        Assert.Contains("menu Project" & vbLf & "  SubSonic" & vbLf & "    Generate Multiple Files (click handlers: 1)" & vbLf & "    Generate From Selection (click handlers: 1)" & vbLf & "menu Folder" & vbLf, connected)
        Assert.Contains("menu Web Project Folder" & vbLf & "  SubSonic" & vbLf & "    Generate Multiple Files (click handlers: 1)" & vbLf & "    Generate From Selection (click handlers: 1)" & vbLf & "menu Web Folder" & vbLf, connected)
        For Each menu As String In {"Folder", "Item", "Web Folder", "Web Item"}
            Assert.Contains("menu " & menu & vbLf & "  SubSonic" & vbLf & "    Generate Single File (click handlers: 1)" & vbLf & "    Generate Multiple Files (click handlers: 1)" & vbLf & "    Generate From Selection (click handlers: 1)" & vbLf, connected)
        Next
        ' Once the add-in has disconnected, each menu header is followed directly by the next, so
        ' no popup is left on any of the six menus.
        Assert.Contains("menu Project" & vbLf & "menu Folder" & vbLf & "menu Item" & vbLf & "menu Web Project Folder" & vbLf & "menu Web Folder" & vbLf & "menu Web Item" & vbLf, disconnected)
    End Sub
End Class

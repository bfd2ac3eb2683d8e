''' <summary>
''' The macro host, and the events that rename and regenerate.
''' </summary>
Public Class MacroTests
    ''' <summary>
    ''' Startup and shutdown happen within one Run, so a single output shows both states of the
    ''' host's event handlers.
    ''' </summary>
    <Fact>
    Public Sub TheHostStartsTheMacrosAndShutdownReleasesThem()
        Dim output As String = New Session().Run("list")
        ' The text before the last "Example.csproj" is what was printed before the list output,
        ' where the startup state must appear.
        Dim started As String = output.Substring(0, output.LastIndexOf("Example.csproj"))

        Assert.Contains("event handlers: DTEEvents 1, SelectionEvents 0, DocumentEvents 1, ProjectItemsEvents 1" & vbLf & "macros: DTE held", started)
        ' At shutdown only DTEEvents drops to 0, and the output ends with the DTE being released.
        Assert.EndsWith("event handlers: DTEEvents 0, SelectionEvents 0, DocumentEvents 1, ProjectItemsEvents 1" & vbLf & "macros: DTE released" & vbLf, output)
    End Sub

    <Fact>
    Public Sub EachMacroGeneratesAsItsCommand()
        Dim session As New Session()
        ' Each "click" answers the prompt the preceding macro raised; the selection dialog is
        ' cancelled once and then accepted.
        Dim output As String = session.Run("select Northwind.abp", "macro GenerateSingleFile", "macro GenerateMultipleFiles", "click No", "macro GenerateFromSelection", "click Cancel", "click OK")

        Assert.True(File.Exists(session.File("Northwind.cs")))
        ' AbpFiles counts the Northwind.Northwind.* files in the project folder.
        Assert.Equal(5, session.AbpFiles().Length)
        Assert.Contains("dialog SubSonic - Generate from selection", output)
    End Sub

    <Fact>
    Public Sub StopDebuggingEndsTheRunningMacroOnly()
        Dim session As New Session()
        ' GenerateSingleFile runs after StopDebugging in the same session and still writes its
        ' file.
        Dim output As String = session.Run("macro StopDebugging", "select Northwind.abp", "macro GenerateSingleFile")

        Assert.Contains("macro StopDebugging ended", output)
        Assert.True(File.Exists(session.File("Northwind.cs")))
    End Sub

    <Fact>
    Public Sub RenamingAnAbpOrAFolderRenamesItsFiles()
        Dim session As New Session()
        ' Both renames are confirmed with Yes, so the .abp and the folder carry their generated
        ' files along.
        Dim output As String = session.Run("select Northwind.abp Data", "macro GenerateMultipleFiles", "rename Northwind.abp Shop.abp", "click Yes", "rename Data Store", "click Yes")

        Assert.Contains("renamed from 'Northwind...' to 'Shop...':" & vbLf & vbLf & "Northwind.Northwind.customers.cs, Northwind.Northwind.orders.cs, ", output)
        Assert.Empty(session.AbpFiles())
        Assert.True(File.Exists(session.File("Shop.Northwind.orders.cs")))
        ' Files inside the renamed folder take the folder's new name as their prefix.
        Assert.True(File.Exists(session.File("Store/Store.Northwind.orders.cs")))
    End Sub

    <Fact>
    Public Sub TheRenamePromptListsAtMost19Names()
        Dim session As New Session()
        For i As Integer = 1 To 20
            File.WriteAllText(session.File(String.Format("Northwind.Extra{0:00}.cs", i)), "")
        Next
        Dim output As String = session.Run("rename Northwind.abp Shop.abp", "click No")

        ' Twenty extra files exceed the limit, so the list stops after Extra19 and adds a marker.
        Assert.Contains("Northwind.Extra18.cs, Northwind.Extra19.cs... (more files)" & vbLf, output)
        ' Extra20 is not in the listed names and still exists under its old name after No.
        Assert.True(File.Exists(session.File("Northwind.Extra20.cs")))
    End Sub

    <Fact>
    Public Sub SavingAnAbpRegeneratesItsFilesAsTheyWere()
        Dim session As New Session()
        Dim output As String = session.Run("save Northwind.abp", "list", "select Northwind.abp", "macro GenerateSingleFile")
        ' Saving before any generation adds no Northwind.cs to the listing printed before "menu
        ' Project".
        Assert.DoesNotContain("    Northwind.cs", output.Substring(0, output.IndexOf("menu Project")))

        File.WriteAllText(session.File("Northwind.cs"), "stale")
        session.Run("save Northwind.abp")
        Assert.Contains("public partial class orders {", File.ReadAllText(session.File("Northwind.cs")))

        output = session.Run("select Northwind.abp", "macro GenerateMultipleFiles", "click No", "save Northwind.abp", "click Yes")
        ' Splitting on the phrase gives one more piece than it has occurrences: one prompt from
        ' the macro and one from the save.
        Assert.Equal(2, output.Split({"should probably be deleted:"}, StringSplitOptions.None).Length - 1)
        Assert.False(File.Exists(session.File("Northwind.cs")))
    End Sub
End Class

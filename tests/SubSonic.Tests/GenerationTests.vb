''' <summary>
''' Single and multiple files, and the error paths of generation.
''' </summary>
Public Class GenerationTests
    <Fact>
    Public Sub SingleFileHoldsEveryObjectUnderTheAbpAndAnotherRunOverwritesIt()
        Dim session As New Session()
        ' The first run creates Northwind.cs, and the stale text then shows whether the second run
        ' rewrites the file.
        session.Run("select Northwind.abp", "click Item/SubSonic/Generate Single File")
        File.WriteAllText(session.File("Northwind.cs"), "stale")
        Dim output As String = session.Run("select Northwind.abp", "click Item/SubSonic/Generate Single File")

        Dim code As String = File.ReadAllText(session.File("Northwind.cs"))
        For Each name As String In {"customers", "orders", "products", "customer_orders", "add_customer"}
            Assert.Contains("public partial class " & name & " {", code)
        Next
        ' The generated file is listed as a child of the .abp item, and no dialog appears, so
        ' overwriting the file asks nothing.
        Assert.Contains("  Northwind.abp" & vbLf & "    Northwind.cs" & vbLf & "menu Project", output)
        Assert.DoesNotContain("dialog", output)
    End Sub

    <Fact>
    Public Sub SingleFileOfAFolderOrAProjectLandsInsideIt()
        Dim session As New Session()
        Dim output As String = session.Run("select Data Example.csproj", "click Folder/SubSonic/Generate Single File")

        Assert.Contains("  Data/" & vbLf & "    README.txt" & vbLf & "    Data.cs" & vbLf, output)
        Assert.Contains("  Northwind.abp" & vbLf & "  Example.cs" & vbLf, output)
        Assert.Contains("public partial class orders {", File.ReadAllText(session.File("Data/Data.cs")))
    End Sub

    <Fact>
    Public Sub MultipleFilesWriteOneFileAnObjectAndOfferTheOthersForDeletion()
        Dim session As New Session()
        ' The single file is made first so that Multiple Files finds it left over; answering No
        ' keeps it, and the five per-object files are still written.
        Dim kept As String = session.Run("select Northwind.abp", "click Item/SubSonic/Generate Single File", "click Item/SubSonic/Generate Multiple Files", "click No")
        Assert.Contains("should probably be deleted:" & vbLf & vbLf & "Northwind.cs" & vbLf, kept)
        Assert.True(File.Exists(session.File("Northwind.cs")))
        Assert.Equal({"Northwind.Northwind.add_customer.cs", "Northwind.Northwind.customer_orders.cs", "Northwind.Northwind.customers.cs", "Northwind.Northwind.orders.cs", "Northwind.Northwind.products.cs"}, session.AbpFiles())
        Assert.Contains("public partial class customer_orders {", File.ReadAllText(session.File("Northwind.Northwind.customer_orders.cs")))

        ' Yes removes the file from disk and from the project; the check looks only at the last
        ' listing, which is printed after disconnection.
        Dim deleted As String = session.Run("select Northwind.abp", "click Item/SubSonic/Generate Multiple Files", "click Yes")
        Assert.False(File.Exists(session.File("Northwind.cs")))
        Assert.DoesNotContain("    Northwind.cs" & vbLf, deleted.Substring(deleted.LastIndexOf("Example.csproj")))
    End Sub

    <Fact>
    Public Sub AWrongTargetIsRefusedByEachCommand()
        ' README.txt is neither a folder, a project nor an .abp file, so each command refuses it
        ' in a message box, and the OK after each command closes that box before the next command
        ' runs.
        Dim output As String = New Session().Run("select Data/README.txt", "click Item/SubSonic/Generate Single File", "click OK", "click Item/SubSonic/Generate Multiple Files", "click OK", "click Item/SubSonic/Generate From Selection", "click OK")

        Assert.Contains("dialog SubSonic: Can't generate single file from README.txt; the target must be a folder, a project or an .abp file.", output)
        Assert.Contains("dialog SubSonic: Can't generate multiple files from README.txt; the target must be a folder, a project or an .abp file.", output)
        Assert.Contains("dialog SubSonic: Can't generate from selection from README.txt; the target must be a folder, a project or an .abp file.", output)
    End Sub

    <Fact>
    Public Sub TheProjectsLanguageDecidesTheCode()
        ' A .vbproj project gets Visual Basic code in Northwind.vb, while an .fsproj project gets
        ' an error box and no code.
        Dim vb As New Session(".vbproj")
        vb.Run("select Northwind.abp", "click Item/SubSonic/Generate Single File")
        Assert.Contains("Partial Public Class customers", File.ReadAllText(vb.File("Northwind.vb")))

        Dim output As String = New Session(".fsproj").Run("select Northwind.abp", "click Item/SubSonic/Generate Single File", "click OK")
        Assert.Contains("dialog SubSonic: Unsupported programming language.", output)
    End Sub

    <Fact>
    Public Sub AReadOnlyFileAsksToAbortRetryOrIgnore()
        Dim session As New Session()
        File.WriteAllText(session.File("Northwind.cs"), "read-only")
        File.SetAttributes(session.File("Northwind.cs"), FileAttributes.ReadOnly)
        ' Retry asks again and Ignore skips the file; the second command's Abort stops generation,
        ' and OK dismisses the message that follows, so the question appears three times in all.
        Dim output As String = session.Run("select Northwind.abp", "click Item/SubSonic/Generate Single File", "click Retry", "click Ignore", "click Item/SubSonic/Generate Single File", "click Abort", "click OK")

        Dim question As String = "dialog SubSonic: The file '" & session.File("Northwind.cs") & "' is read-only and cannot be modified." & vbLf & "  Abort" & vbLf & "  Retry" & vbLf & "  Ignore" & vbLf
        ' Splitting on the whole question text counts how often it occurs: three occurrences leave
        ' four pieces.
        Assert.Equal(3, output.Split({question}, StringSplitOptions.None).Length - 1)
        Assert.Contains("dialog SubSonic: Code generation aborted by user.", output)
        ' None of the answers wrote to the file.
        Assert.Equal("read-only", File.ReadAllText(session.File("Northwind.cs")))
    End Sub

    <Fact>
    Public Sub FailuresOfSeveralSelectedItemsAreListedInOneMessage()
        ' Solution and Misc match no item, so each selects a node that is neither the project nor
        ' a project item, while Northwind.abp succeeds; the two failures are gathered into one
        ' message, each with its position in the selection, 0 and 2.
        Dim output As String = New Session().Run("select Solution Northwind.abp Misc", "click Item/SubSonic/Generate Single File", "click OK")

        Assert.Contains("dialog SubSonic: Can't generate DAL for some files. (Solution:0[Can't generate DAL files from Solution], Misc:2[Can't generate DAL files from Misc])", output)
    End Sub
End Class

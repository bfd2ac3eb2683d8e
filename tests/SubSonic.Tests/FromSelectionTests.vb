''' <summary>
''' GenerationForm and its SelectBoxes.
''' </summary>
Public Class FromSelectionTests
    <Fact>
    Public Sub TheDialogListsEveryObjectAndWritesOnlyTheCheckedOnes()
        Dim session As New Session()
        ' The command opens a modal dialog, and each later line then acts on that dialog; a path
        ' runs through the names of the controls that hold it, down to the list item.
        Dim output As String = session.Run("select Northwind.abp", "click Project/SubSonic/Generate From Selection", "click Northwind/Tables/orders", "click Northwind/Tables/products", "click Generate")

        For Each name As String In {"Tables/customers", "Tables/orders", "Tables/products", "Views/customer_orders", "Stored Procedures/add_customer"}
            ' The dialog is printed once when it opens, and every object shows unchecked there, so
            ' nothing is preselected.
            Assert.Contains("  Northwind/" & name & " [ ]" & vbLf, output)
        Next
        ' Only the two checked tables produce files, one file for each object.
        Assert.Equal({"Northwind.Northwind.orders.cs", "Northwind.Northwind.products.cs"}, session.AbpFiles())
    End Sub

    <Fact>
    Public Sub AddDependenciesAddsTheReferencedTables()
        Dim session As New Session()
        ' Add dependencies also checks customers, the table that orders refers to, although only
        ' orders was clicked.
        session.Run("select Northwind.abp", "click Project/SubSonic/Generate From Selection", "click Northwind/Tables/orders", "click Northwind/Add dependencies", "click Generate")

        Assert.Equal({"Northwind.Northwind.customers.cs", "Northwind.Northwind.orders.cs"}, session.AbpFiles())
    End Sub

    <Fact>
    Public Sub SelectAllAndClearAllChooseForTheirList()
        Dim session As New Session()
        ' Each Select All and Clear All acts only on its own list: the Stored Procedures list ends
        ' up empty, and the view is the only object left checked.
        session.Run("select Northwind.abp", "click Project/SubSonic/Generate From Selection", "click Northwind/Views/Select All", "click Northwind/Stored Procedures/Select All", "click Northwind/Stored Procedures/Clear All", "click Generate")

        Assert.Equal({"Northwind.Northwind.customer_orders.cs"}, session.AbpFiles())
    End Sub

    <Fact>
    Public Sub ClosingWithoutGeneratingCancels()
        Dim session As New Session()
        ' Cancel closes the selection dialog without generating, and the OK dismisses the message
        ' box that follows.
        Dim output As String = session.Run("select Northwind.abp", "click Project/SubSonic/Generate From Selection", "click Northwind/Tables/orders", "click Cancel", "click OK")

        Assert.Contains("dialog SubSonic: Code generation cancelled.", output)
        Assert.Empty(session.AbpFiles())
    End Sub

    <Fact>
    Public Sub SelectBoxPreselectsAndReportsItsSelection()
        Dim box As New SelectBox()
        ' The asterisk stands for every item and comes back unchanged.
        box.InitCheckListBox({"c", "a", "b"}, {"*"})
        Assert.Equal({"*"}, box.GetSelection())

        ' Names that are not in the list are dropped, and the rest come back as a, c rather than
        ' in the order they were given.
        box.InitCheckListBox({"c", "a", "b"}, {"c", "missing", "a"})
        Assert.Equal({"a", "c"}, box.GetSelection())

        ' With no preselection, GetSelection returns Nothing rather than an empty array, and a box
        ' that has items stays enabled.
        box.InitCheckListBox({"c", "a", "b"}, Nothing)
        Assert.Null(box.GetSelection())
        Assert.True(box.Enabled)

        ' An empty list disables the box.
        box.InitCheckListBox({}, Nothing)
        Assert.False(box.Enabled)
    End Sub

    <Fact>
    Public Sub SelectBoxButtonsCheckAllOrNoneAndFireActivatedOnce()
        Dim box As New SelectBox()
        box.InitCheckListBox({"a", "b"}, Nothing)
        Dim activated As Integer = 0
        AddHandler box.Activated, Sub() activated += 1

        ' Select All reports the asterisk and Clear All reports Nothing; each click raises
        ' Activated once, so two clicks give a count of 2.
        CType(box.Controls("_selectAll"), Button).PerformClick()
        Assert.Equal({"*"}, box.GetSelection())
        CType(box.Controls("_clearAll"), Button).PerformClick()
        Assert.Null(box.GetSelection())
        Assert.Equal(2, activated)
    End Sub
End Class

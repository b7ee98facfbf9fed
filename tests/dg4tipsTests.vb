<Collection("site")>
Public Class dg4tipsTests
    Inherits GridTests

    Public Sub New(site As SiteFixture)
        MyBase.New(site)
        Browser.Open("dg4tips.aspx")
    End Sub

    <Fact>
    Public Sub ListsTheCustomersWithTheirVersions()
        AssertListsCustomers()
        Assert.Equal(Sql("SELECT ConcurrencyID FROM Customers WHERE CustomerID > 45 ORDER BY CustomerID"),
                     String.Join(vbLf, Browser.Rows().Select(Function(r) r(4))))
    End Sub

    <Fact>
    Public Sub AddThenUpdateInsertsTheCustomer()
        AssertAddInserts()
    End Sub

    <Fact>
    Public Sub UpdateSavesAndShowsTheNextVersion()
        AssertUpdateSaves()
        Assert.Equal("3", Browser.Rows().Single(Function(r) r(0) = "47")(4))
    End Sub

    <Fact>
    Public Sub StaleUpdateOrDeleteChangesNothing()
        Dim saveElsewhere As String = "UPDATE Customers SET CompanyName = 'Elsewhere', ConcurrencyID = ConcurrencyID + 1 WHERE CustomerID = "
        Sql(saveElsewhere & "49")
        Browser.Click("49", "Delete")
        Assert.Equal("Elsewhere", Sql("SELECT CompanyName FROM Customers WHERE CustomerID = 49"))
        Browser.Click("47", "Edit")
        Sql(saveElsewhere & "47")
        Dim before As String = Sql("SELECT * FROM Customers")
        Browser.Type(0, "Mine")
        Browser.Click("47", "Update")
        Assert.Equal(before, Sql("SELECT * FROM Customers"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRow()
        AssertDeleteRemoves()
    End Sub

    <Fact>
    Public Sub EditWhileEditingIsRefused()
        AssertRefusedWhileEditing(Sub() Browser.Click("49", "Edit"))
    End Sub
End Class

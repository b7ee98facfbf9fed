<Collection("site")>
Public Class dg3tipsTests
    Inherits GridTests

    Public Sub New(site As SiteFixture)
        MyBase.New(site)
        Browser.Open("dg3tips.aspx")
    End Sub

    <Fact>
    Public Sub ListsTheCustomersAbove45()
        AssertListsCustomers()
    End Sub

    <Fact>
    Public Sub AddThenUpdateInsertsTheCustomer()
        AssertAddInserts()
    End Sub

    <Fact>
    Public Sub UpdateSavesAndMovesTheVersionOn()
        AssertUpdateSaves()
        Assert.Equal("3", Sql("SELECT ConcurrencyID FROM Customers WHERE CustomerID = 47"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRow()
        AssertDeleteRemoves()
    End Sub

    <Fact>
    Public Sub AddWhileEditingIsRefused()
        AssertRefusedWhileEditing(Sub() Browser.Press("Add Row"))
    End Sub
End Class

<Collection("site")>
Public Class CustomerGridPage2Tests
    Inherits GridTests

    Public Sub New(site As SiteFixture)
        MyBase.New(site)
        Browser.Open("CustomerGridPage2.aspx")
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
    Public Sub CancelOfAnAddInsertsNothing()
        AssertCancelOfAddInsertsNothing()
    End Sub

    <Fact>
    Public Sub UpdateSavesTheEditedRow()
        AssertUpdateSaves()
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRow()
        AssertDeleteRemoves()
    End Sub

    <Fact>
    Public Sub DeleteWhileEditingIsRefused()
        AssertRefusedWhileEditing(Sub() Browser.Click("49", "Delete"))
    End Sub
End Class

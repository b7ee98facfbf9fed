<Collection("site")>
Public Class DeletableGridPageTests
    Inherits GridTests

    Public Sub New(site As SiteFixture)
        MyBase.New(site)
        Browser.Open("DeletableGridPage.aspx")
    End Sub

    <Fact>
    Public Sub ListsTheCustomersAbove45()
        AssertListsCustomers()
    End Sub

    <Fact>
    Public Sub UpdateSavesTheEditedRow()
        AssertUpdateSaves()
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRowAfterAConfirm()
        Assert.Contains("onclick=""return confirm('削除してよろしいですか？')", WebUtility.HtmlDecode(Browser.Row("49")))
        AssertDeleteRemoves()
    End Sub

    <Fact>
    Public Sub DeleteWhileEditingIsRefused()
        AssertRefusedWhileEditing(Sub() Browser.Click("49", "Delete"))
    End Sub

    <Fact>
    Public Sub RetryAfterAConflictSaves()
        AssertConflictRefused()
        EditAndUpdate("47", "Retried", "Thomas Hardy", "(171) 555-7788")
        Assert.Equal("Retried|Thomas Hardy|(171) 555-7788", Customer("47"))
    End Sub
End Class

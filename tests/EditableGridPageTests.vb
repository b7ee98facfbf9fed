<Collection("site")>
Public Class EditableGridPageTests
    Inherits GridTests

    Public Sub New(site As SiteFixture)
        MyBase.New(site)
        Browser.Open("EditableGridPage.aspx")
    End Sub

    <Fact>
    Public Sub ListsTheCustomersAbove45()
        AssertListsCustomers()
        Assert.Equal({"46", "47", "48", "49", "50"}, Browser.Rows().Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub UpdateSavesTheEditedRow()
        EditAndUpdate("47", "日本商事", "山田 太郎", "03-1234-5678")
        Assert.Equal("日本商事|山田 太郎|03-1234-5678", Customer("47"))
        AssertNotEditing()
        AssertListsCustomers()
    End Sub

    <Fact>
    Public Sub CancelSavesNothing()
        Dim before As String = Customer("47")
        Browser.Click("47", "Edit")
        Browser.Type(0, "Changed")
        Browser.Click("47", "Cancel")
        Assert.Equal(before, Customer("47"))
        AssertNotEditing()
    End Sub

    <Fact>
    Public Sub EditOfAnotherRowWhileEditingIsRefused()
        Browser.Click("47", "Edit")
        Browser.Click("49", "Edit")
        Assert.Equal(Unsaved, Browser.Message())
        Assert.Contains("type=""text""", Browser.Row("47"))
        Assert.DoesNotContain("type=""text""", Browser.Row("49"))
    End Sub

    <Fact>
    Public Sub ConflictingUpdateSavesNothingAndReloads()
        Browser.Click("47", "Edit")
        Sql("UPDATE Customers SET CompanyName = 'Elsewhere' WHERE CustomerID = 47")
        Browser.Type(0, "Mine")
        Browser.Click("47", "Update")
        Assert.Equal(Conflict, Browser.Message())
        Assert.Equal("Elsewhere", Sql("SELECT CompanyName FROM Customers WHERE CustomerID = 47"))
        AssertListsCustomers()
        Browser.Click("47", "Edit")
        Assert.Contains("value=""Elsewhere""", Browser.Row("47"))
    End Sub
End Class

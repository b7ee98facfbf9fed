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
        AssertUpdateSaves()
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
        AssertRefusedWhileEditing(Sub() Browser.Click("49", "Edit"))
        Assert.DoesNotContain("type=""text""", Browser.Row("49"))
    End Sub

    <Fact>
    Public Sub ConflictingUpdateSavesNothingAndReloads()
        AssertConflictRefused()
        AssertListsCustomers()
        Browser.Click("47", "Edit")
        Assert.Contains("value=""Elsewhere""", Browser.Row("47"))
    End Sub
End Class

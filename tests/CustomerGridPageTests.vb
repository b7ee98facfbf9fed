<Collection("site")>
Public Class CustomerGridPageTests
    Inherits GridTests

    Public Sub New(site As SiteFixture)
        MyBase.New(site)
        Browser.Open("CustomerGridPage.aspx")
    End Sub

    <Fact>
    Public Sub ListsTheCustomersAboveAFooterRow()
        AssertListsCustomers()
        Assert.Matches("<tr>\s*<td colspan=""6"">&nbsp;</td>\s*</tr>\s*</table>", Browser.Html)
    End Sub

    <Fact>
    Public Sub AddOpensAnEmptyRowInEditAtTheEndAndHidesTheFooter()
        Browser.Press("Add Row")
        Dim added As String = Browser.Row(Nothing)
        Assert.Equal(added, Browser.Row(Browser.Rows().Last()(0)))
        Dim boxes As MatchCollection = Regex.Matches(added, "<input[^>]*type=""text""[^>]*>")
        Assert.Equal(3, boxes.Count)
        Assert.All(boxes, Sub(box) Assert.DoesNotMatch("value=""[^""]", box.Value))
        Assert.DoesNotContain("colspan", Browser.Html)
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
    Public Sub EditDeleteOrAddWhileEditingIsRefused()
        AssertRefusedWhileEditing(Sub() Browser.Click("49", "Edit"))
        AssertRefusedWhileEditing(Sub() Browser.Click("49", "Delete"))
        AssertRefusedWhileEditing(Sub() Browser.Press("Add Row"))
    End Sub

    <Fact>
    Public Sub ConflictingUpdateIsRefused()
        AssertConflictRefused()
    End Sub
End Class

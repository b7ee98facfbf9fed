''' <summary>
''' Tests the product grid's listing, editing of name, price and category, cancel, delete, and the
''' refusal of other commands while a row is in edit. The constructor opens ProductGridPage.aspx
''' after the base reloads the seed data, so each test starts on a fresh page. Row 122 is edited;
''' rows 123 and 124 take delete and the refused commands.
''' </summary>
<Collection("site")>
Public Class ProductGridPageTests
    Inherits GridTests

    Public Sub New(site As SiteFixture)
        MyBase.New(site)
        Browser.Open("ProductGridPage.aspx")
    End Sub

    Private Function AllProducts() As String
        Return Sql("SELECT * FROM Products")
    End Function

    <Fact>
    Public Sub ListsTheProductsAbove120()
        ' The first four cells must match the stored products above 120 in key order.
        Assert.Equal(Sql("SELECT ProductID, ProductName, UnitPrice, CategoryID FROM Products WHERE ProductID > 120 ORDER BY ProductID"), Shown())
    End Sub

    <Fact>
    Public Sub EditShowsNamePriceAndEveryCategory()
        Browser.Click("122", "Edit")
        Dim row As String = Browser.Row(Nothing)
        Assert.Contains("value=""Ikura""", row)
        Assert.Contains("value=""31""", row)
        ' The edit row's list must offer every category in ID order, with the row's own category 4
        ' selected.
        Assert.Equal(Sql("SELECT CategoryID, CategoryName FROM Categories ORDER BY CategoryID"),
                     String.Join(vbLf, Regex.Matches(row, "<option[^>]*value=""(\d+)"">([^<]*)<").Select(Function(m) m.Groups(1).Value & "|" & m.Groups(2).Value)))
        Assert.Contains("<option selected=""selected"" value=""4"">", row)
    End Sub

    <Fact>
    Public Sub UpdateSavesNamePriceAndCategory()
        Browser.Click("122", "Edit")
        Browser.Type(0, "いくら")
        Browser.Type(1, "12.5")
        ' Choose marks option 2 in the browser's copy; Post sends each list's selected option.
        Browser.Choose("2")
        Browser.Click("122", "Update")
        Assert.Equal("いくら|12.5|2", Sql("SELECT ProductName, UnitPrice, CategoryID FROM Products WHERE ProductID = 122"))
        ' The second data row, product 122, must show the saved values.
        Assert.Equal({"122", "いくら", "12.5", "2"}, Browser.Rows()(1).Take(4))
        AssertNotEditing()
    End Sub

    <Fact>
    Public Sub CancelSavesNothing()
        Dim before As String = AllProducts()
        Browser.Click("122", "Edit")
        Browser.Type(0, "Changed")
        Browser.Click("122", "Cancel")
        Assert.Equal(before, AllProducts())
        AssertNotEditing()
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheProduct()
        Browser.Click("123", "Delete")
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM Products WHERE ProductID = 123"))
        Assert.Equal({"121", "122", "124"}, Browser.Rows().Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub EditOrDeleteWhileEditingIsRefused()
        Dim before As String = AllProducts()
        Browser.Click("122", "Edit")
        For Each action As String In {"Edit", "Delete"}
            Browser.Click("124", action)
            Assert.Equal(Unsaved, Browser.Message())
            Assert.Equal(before, AllProducts())
            ' After each refused click row 122 must still be in edit.
            Assert.Contains("type=""text""", Browser.Row("122"))
        Next
    End Sub
End Class

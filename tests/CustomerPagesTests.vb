''' <summary>
''' The six customer pages: the jobs they share as theories over the pages that have them, then
''' each page's own.
''' </summary>
<Collection("site")>
Public Class CustomerPagesTests
    Inherits GridTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the base constructor reloads the seed data and
    ''' gives every test a browser with empty cookies.
    ''' </summary>
    Public Sub New(site As SiteFixture)
        MyBase.New(site)
    End Sub

    ''' <summary>
    ''' Returns company, contact and phone joined by |, as sqlite3 prints them; the id goes into the
    ''' SQL unquoted, so it must be a numeric key such as "47".
    ''' </summary>
    Private Function Customer(id As String) As String
        Return Sql("SELECT CompanyName, ContactName, Phone FROM Customers WHERE CustomerID = " & id)
    End Function

    ''' <summary>
    ''' The whole table as text, taken before and after a step to prove the step changed no row.
    ''' </summary>
    Private Function AllCustomers() As String
        Return Sql("SELECT * FROM Customers")
    End Function

    ''' <summary>
    ''' The grid's first four cells must equal the stored customers above 45 in key order, so the
    ''' page shows what the database holds and not a stale copy.
    ''' </summary>
    Private Sub AssertListsCustomers()
        Assert.Equal(Sql("SELECT CustomerID, CompanyName, ContactName, Phone FROM Customers WHERE CustomerID > 45 ORDER BY CustomerID"), Shown())
    End Sub

    ''' <summary>
    ''' Values fill the edit row's text boxes from the first, in company, contact, phone order;
    ''' boxes given no value keep what the page rendered, so EditAndUpdate("47", "Mine") changes
    ''' only the company. Type edits only the browser's copy, and nothing reaches the server until
    ''' Update posts it.
    ''' </summary>
    Private Sub EditAndUpdate(id As String, ParamArray values As String())
        Browser.Click(id, "Edit")
        For i As Integer = 0 To values.Length - 1
            Browser.Type(i, values(i))
        Next
        Browser.Click(id, "Update")
    End Sub

    ''' <summary>Row 47 saved elsewhere after the page loaded: Update shows the conflict and saves nothing.</summary>
    Private Sub AssertConflictRefused(page As String)
        ' Edit renders row 47 first, and only then is it saved behind the page's back with a
        ' raised ConcurrencyID, so the values Update posts are stale.
        Browser.Open(page)
        Browser.Click("47", "Edit")
        Sql("UPDATE Customers SET CompanyName = 'Elsewhere', ConcurrencyID = ConcurrencyID + 1 WHERE CustomerID = 47")
        Browser.Type(0, "Mine")
        Browser.Click("47", "Update")
        Assert.Equal(Conflict, Browser.Message())
        Assert.Equal("Elsewhere", Sql("SELECT CompanyName FROM Customers WHERE CustomerID = 47"))
    End Sub

    <Theory>
    <InlineData("EditableGridPage.aspx")>
    <InlineData("DeletableGridPage.aspx")>
    <InlineData("CustomerGridPage.aspx")>
    <InlineData("CustomerGridPage2.aspx")>
    <InlineData("dg3tips.aspx")>
    <InlineData("dg4tips.aspx")>
    Public Sub ListsTheCustomersAbove45(page As String)
        ' Customers 46 to 50 are the seed rows above the cut-off.
        Browser.Open(page)
        AssertListsCustomers()
        Assert.Equal({"46", "47", "48", "49", "50"}, Browser.Rows().Select(Function(r) r(0)))
    End Sub

    ''' <summary>Update saves the typed values; dg3tips and dg4tips also move the row's version on.</summary>
    <Theory>
    <InlineData("EditableGridPage.aspx", "2")>
    <InlineData("DeletableGridPage.aspx", "2")>
    <InlineData("CustomerGridPage.aspx", "2")>
    <InlineData("CustomerGridPage2.aspx", "2")>
    <InlineData("dg3tips.aspx", "3")>
    <InlineData("dg4tips.aspx", "3")>
    Public Sub UpdateSavesTheEditedRow(page As String, version As String)
        Browser.Open(page)
        EditAndUpdate("47", "日本商事", "山田 太郎", "03-1234-5678")
        ' Row 47's seed ConcurrencyID is 2: dg3tips and dg4tips must write 3, the other pages must
        ' leave it at 2.
        Assert.Equal("日本商事|山田 太郎|03-1234-5678|" & version, Sql("SELECT CompanyName, ContactName, Phone, ConcurrencyID FROM Customers WHERE CustomerID = 47"))
        AssertNotEditing()
        AssertListsCustomers()
    End Sub

    <Theory>
    <InlineData("CustomerGridPage.aspx")>
    <InlineData("CustomerGridPage2.aspx")>
    <InlineData("dg3tips.aspx")>
    <InlineData("dg4tips.aspx")>
    Public Sub AddThenUpdateInsertsTheCustomer(page As String)
        Browser.Open(page)
        ' Add Row is found by its button value, and the new row is the only one with text boxes,
        ' so Update is clicked with no key.
        Browser.Press("Add Row")
        Browser.Type(0, "新規商事")
        Browser.Type(1, "Ann Newman")
        Browser.Type(2, "555-0100")
        Browser.Click(Nothing, "Update")
        ' Seed keys stop at 50, so the only row above 50 is the one numbered by this insert.
        Dim id As String = Sql("SELECT CustomerID FROM Customers WHERE CustomerID > 50")
        Assert.Equal("新規商事|Ann Newman|555-0100", Customer(id))
        Assert.Equal(id, Browser.Rows().Last()(0))
        AssertNotEditing()
    End Sub

    <Theory>
    <InlineData("CustomerGridPage.aspx")>
    <InlineData("CustomerGridPage2.aspx")>
    Public Sub CancelOfAnAddInsertsNothing(page As String)
        ' Taken before the page opens, so a row written while the page loads would also show as a
        ' difference.
        Dim before As String = AllCustomers()
        Browser.Open(page)
        Browser.Press("Add Row")
        Browser.Type(0, "Never saved")
        Browser.Click(Nothing, "Cancel")
        Assert.Equal(before, AllCustomers())
        AssertNotEditing()
        AssertListsCustomers()
    End Sub

    <Theory>
    <InlineData("DeletableGridPage.aspx")>
    <InlineData("CustomerGridPage.aspx")>
    <InlineData("CustomerGridPage2.aspx")>
    <InlineData("dg3tips.aspx")>
    <InlineData("dg4tips.aspx")>
    Public Sub DeleteRemovesTheRowAfterAConfirm(page As String)
        Browser.Open(page)
        ' The row is decoded first so the confirm question compares as plain text.
        Assert.Contains("onclick=""return confirm('削除してよろしいですか？')", WebUtility.HtmlDecode(Browser.Row("49")))
        ' Browser runs no script, so this posts as if the confirm were accepted.
        Browser.Click("49", "Delete")
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM Customers WHERE CustomerID = 49"))
        AssertListsCustomers()
    End Sub

    ''' <summary>While row 47 is in edit, Edit or Delete on row 49, or Add Row, shows the warning, changes nothing and leaves 47 alone in edit.</summary>
    <Theory>
    <InlineData("EditableGridPage.aspx", "Edit")>
    <InlineData("DeletableGridPage.aspx", "Delete")>
    <InlineData("CustomerGridPage.aspx", "Edit")>
    <InlineData("CustomerGridPage.aspx", "Delete")>
    <InlineData("CustomerGridPage.aspx", "Add Row")>
    <InlineData("CustomerGridPage2.aspx", "Delete")>
    <InlineData("dg3tips.aspx", "Add Row")>
    <InlineData("dg4tips.aspx", "Edit")>
    Public Sub CommandWhileEditingIsRefused(page As String, command As String)
        Dim before As String = AllCustomers()
        Browser.Open(page)
        Browser.Click("47", "Edit")
        If command = "Add Row" Then Browser.Press(command) Else Browser.Click("49", command)
        Assert.Equal(Unsaved, Browser.Message())
        Assert.Equal(before, AllCustomers())
        ' The first row with text boxes must still be 47, and five data rows must remain.
        Assert.Equal(Browser.Row("47"), Browser.Row(Nothing))
        Assert.Equal(5, Browser.Rows().Count)
    End Sub

    <Fact>
    Public Sub EditableGridPageCancelSavesNothing()
        Dim before As String = AllCustomers()
        Browser.Open("EditableGridPage.aspx")
        Browser.Click("47", "Edit")
        Browser.Type(0, "Changed")
        Browser.Click("47", "Cancel")
        Assert.Equal(before, AllCustomers())
        AssertNotEditing()
    End Sub

    <Fact>
    Public Sub EditableGridPageReloadsAfterAConflict()
        ' After the refusal the grid must hold the stored rows, and a new Edit must load the
        ' outside save's company into the box.
        AssertConflictRefused("EditableGridPage.aspx")
        AssertListsCustomers()
        Browser.Click("47", "Edit")
        Assert.Contains("value=""Elsewhere""", Browser.Row("47"))
    End Sub

    <Fact>
    Public Sub DeletableGridPageRetryAfterAConflictSaves()
        ' The retry must succeed, so the page must now hold row 47's current values.
        AssertConflictRefused("DeletableGridPage.aspx")
        EditAndUpdate("47", "Retried", "Thomas Hardy", "(171) 555-7788")
        Assert.Equal("Retried|Thomas Hardy|(171) 555-7788", Customer("47"))
    End Sub

    <Theory>
    <InlineData("CustomerGridPage.aspx")>
    <InlineData("dg3tips.aspx")>
    Public Sub RefusesAConflictingUpdate(page As String)
        AssertConflictRefused(page)
    End Sub

    ''' <summary>The session ends while row 47, or a new row, is in edit: Update saves that row, and only it.</summary>
    <Theory>
    <InlineData("EditableGridPage.aspx", "47")>
    <InlineData("DeletableGridPage.aspx", "47")>
    <InlineData("CustomerGridPage.aspx", "47")>
    <InlineData("CustomerGridPage.aspx", Nothing)>
    <InlineData("dg3tips.aspx", Nothing)>
    Public Sub UpdateAfterTheSessionEndsSavesTheRow(page As String, id As String)
        ' A Nothing id means a new row, expected to be numbered 51, one past the seed's last key;
        ' every other row is kept for the comparison below.
        Dim before As String = Sql("SELECT * FROM Customers WHERE CustomerID <> " & If(id, "51"))
        Browser.Open(page)
        If id Is Nothing Then Browser.Press("Add Row") Else Browser.Click(id, "Edit")
        ' Cookies expire after the edit row is rendered, so Update posts the page's hidden fields
        ' and typed values with no session, and the row must still be saved.
        Browser.LoseSession()
        Browser.Type(0, "Saved late")
        Browser.Click(id, "Update")
        ' Exactly one row holds the text, and its key is 47 or 51; all other rows match the
        ' snapshot.
        Assert.Equal(If(id, "51"), Sql("SELECT CustomerID FROM Customers WHERE CompanyName = 'Saved late'"))
        Assert.Equal(before, Sql("SELECT * FROM Customers WHERE CompanyName <> 'Saved late'"))
    End Sub

    ''' <summary>The database refuses an update or delete: the message shows it, and the grid shows what the database holds.</summary>
    <Theory>
    <InlineData("EditableGridPage.aspx", "UPDATE")>
    <InlineData("DeletableGridPage.aspx", "DELETE")>
    <InlineData("CustomerGridPage.aspx", "UPDATE")>
    <InlineData("CustomerGridPage.aspx", "DELETE")>
    Public Sub ARefusedSaveLeavesTheDatabaseRowsShown(page As String, statement As String)
        Dim before As String = AllCustomers()
        Browser.Open(page)
        ' A SQLite trigger aborts every UPDATE or DELETE on Customers with 'refused'; it is made
        ' after the page loads its rows, so only the save fails.
        Sql($"CREATE TRIGGER refuse BEFORE {statement} ON Customers BEGIN SELECT RAISE(ABORT, 'refused'); END")
        If statement = "UPDATE" Then EditAndUpdate("47", "Mine") Else Browser.Click("49", "Delete")
        Assert.Contains("refused", Browser.Message())
        Assert.Equal(before, AllCustomers())
        AssertListsCustomers()
    End Sub

    <Fact>
    Public Sub dg3tipsKeepsARefusedNewRowInEdit()
        Browser.Open("dg3tips.aspx")
        Browser.Press("Add Row")
        Browser.Type(0, "新規商事")
        ' The trigger comes after the row is typed, so only the insert is refused.
        Sql("CREATE TRIGGER refuse BEFORE INSERT ON Customers BEGIN SELECT RAISE(ABORT, 'refused'); END")
        Browser.Click(Nothing, "Update")
        Assert.Contains("refused", Browser.Message())
        ' The typed company must stay in the open edit row, and with the trigger dropped the same
        ' row is posted again and inserted.
        Assert.Contains("value=""新規商事""", Browser.Row(Nothing))
        Sql("DROP TRIGGER refuse")
        Browser.Click(Nothing, "Update")
        Assert.Equal("新規商事", Sql("SELECT CompanyName FROM Customers WHERE CustomerID > 50"))
        AssertNotEditing()
    End Sub

    <Fact>
    Public Sub CustomerGridPageShowsAFooterThatAddHides()
        Browser.Open("CustomerGridPage.aspx")
        ' Before Add Row the table ends with a footer whose single six-column cell holds only a
        ' space; Rows skips it because it has one cell.
        Assert.Matches("<tr>\s*<td colspan=""6"">&nbsp;</td>\s*</tr>\s*</table>", Browser.Html)
        Browser.Press("Add Row")
        Dim added As String = Browser.Row(Nothing)
        ' The new edit row is the last data row, with three boxes that have no non-empty value,
        ' and the footer is gone.
        Assert.Equal(added, Browser.Row(Browser.Rows().Last()(0)))
        Dim boxes As MatchCollection = Regex.Matches(added, "<input[^>]*type=""text""[^>]*>")
        Assert.Equal(3, boxes.Count)
        Assert.All(boxes, Sub(box) Assert.DoesNotMatch("value=""[^""]", box.Value))
        Assert.DoesNotContain("colspan", Browser.Html)
    End Sub

    <Fact>
    Public Sub dg4tipsShowsEachVersionAndTheNextAfterAnUpdate()
        Browser.Open("dg4tips.aspx")
        ' The fifth cell shows the version: 0, 2, 0, 5, 0 for seed rows 46 to 50.
        Assert.Equal({"0", "2", "0", "5", "0"}, Browser.Rows().Select(Function(r) r(4)))
        EditAndUpdate("47", "Around the Horn", "Thomas Hardy", "(171) 555-7788")
        ' Row 47, the second data row, goes from version 2 to 3.
        Assert.Equal("3", Browser.Rows()(1)(4))
    End Sub

    <Fact>
    Public Sub dg4tipsStaleUpdateOrDeleteChangesNothing()
        Dim saveElsewhere As String = "UPDATE Customers SET CompanyName = 'Elsewhere', ConcurrencyID = ConcurrencyID + 1 WHERE CustomerID = "
        Browser.Open("dg4tips.aspx")
        Sql(saveElsewhere & "49")
        ' The page read row 49 before the outside save, so this delete is stale and the row must
        ' remain with the outside name.
        Browser.Click("49", "Delete")
        Assert.Equal("Elsewhere", Sql("SELECT CompanyName FROM Customers WHERE CustomerID = 49"))
        Browser.Click("47", "Edit")
        Sql(saveElsewhere & "47")
        ' Taken after the outside save of row 47, so the check proves the stale Update wrote
        ' nothing.
        Dim before As String = AllCustomers()
        Browser.Type(0, "Mine")
        Browser.Click("47", "Update")
        Assert.Equal(before, AllCustomers())
    End Sub
End Class

''' <summary>
''' Base of the data pages' tests: each test starts on fresh seed data and a new browser.
''' </summary>
Public MustInherit Class GridTests
    Protected ReadOnly Browser As Browser
    Private ReadOnly database As String

    Protected Sub New(site As SiteFixture)
        database = IO.Path.Combine(site.Root, "src", "webdb", "Nwind.mdb")
        Sql(".read " & IO.Path.Combine(site.Root, "src", "webdb", "Nwind.sql"))
        Browser = New Browser(site)
    End Sub

    ''' <summary>Runs SQL on the site's database with the sqlite3 command; returns its rows, fields split by |.</summary>
    Protected Function Sql(text As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo("sqlite3", {database, text}) With {.RedirectStandardOutput = True})
        Dim output As String = p.StandardOutput.ReadToEnd().Trim()
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
        Return output
    End Function

    Protected Function Customer(id As String) As String
        Return Sql("SELECT CompanyName, ContactName, Phone FROM Customers WHERE CustomerID = " & id)
    End Function

    ''' <summary>The grid shows exactly the customers above 45, in CustomerID order.</summary>
    Protected Sub AssertListsCustomers()
        Assert.Equal(Sql("SELECT CustomerID, CompanyName, ContactName, Phone FROM Customers WHERE CustomerID > 45 ORDER BY CustomerID"),
                     String.Join(vbLf, Browser.Rows().Select(Function(r) String.Join("|", r.Take(4)))))
    End Sub

    ''' <summary>Edits the row of the given customer, types new values and updates it.</summary>
    Protected Sub EditAndUpdate(id As String, ParamArray values As String())
        Browser.Click(id, "Edit")
        For i As Integer = 0 To values.Length - 1
            Browser.Type(i, values(i))
        Next
        Browser.Click(id, "Update")
    End Sub

    Protected Sub AssertNotEditing()
        Assert.DoesNotContain("type=""text""", Browser.Html)
    End Sub

    Protected Sub AssertUpdateSaves()
        EditAndUpdate("47", "日本商事", "山田 太郎", "03-1234-5678")
        Assert.Equal("日本商事|山田 太郎|03-1234-5678", Customer("47"))
        AssertNotEditing()
        AssertListsCustomers()
    End Sub

    ''' <summary>Add Row, values typed into the new row, Update: the customer is inserted and shown with its new ID.</summary>
    Protected Function AssertAddInserts() As String
        Dim last As String = Sql("SELECT MAX(CustomerID) FROM Customers")
        Browser.Press("Add Row")
        Browser.Type(0, "新規商事")
        Browser.Type(1, "Ann Newman")
        Browser.Type(2, "555-0100")
        Browser.Click(Nothing, "Update")
        Dim id As String = Sql("SELECT CustomerID FROM Customers WHERE CustomerID > " & last)
        Assert.Equal("新規商事|Ann Newman|555-0100", Customer(id))
        Assert.Equal(id, Browser.Rows().Last()(0))
        AssertNotEditing()
        Return id
    End Function

    Protected Sub AssertCancelOfAddInsertsNothing()
        Dim before As String = Sql("SELECT * FROM Customers")
        Browser.Press("Add Row")
        Browser.Type(0, "Never saved")
        Browser.Click(Nothing, "Cancel")
        Assert.Equal(before, Sql("SELECT * FROM Customers"))
        AssertNotEditing()
        AssertListsCustomers()
    End Sub

    Protected Sub AssertDeleteRemoves()
        Browser.Click("49", "Delete")
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM Customers WHERE CustomerID = 49"))
        AssertListsCustomers()
    End Sub

    ''' <summary>While row 47 is in edit, the action shows the warning, changes nothing and leaves 47 in edit.</summary>
    Protected Sub AssertRefusedWhileEditing(action As Action)
        Dim before As String = Sql("SELECT * FROM Customers")
        Browser.Click("47", "Edit")
        action()
        Assert.Equal(Unsaved, Browser.Message())
        Assert.Equal(before, Sql("SELECT * FROM Customers"))
        Assert.Contains("type=""text""", Browser.Row("47"))
    End Sub

    ''' <summary>Row 47 changed in the database after the page loaded: Update shows the conflict and saves nothing.</summary>
    Protected Sub AssertConflictRefused()
        Browser.Click("47", "Edit")
        Sql("UPDATE Customers SET CompanyName = 'Elsewhere' WHERE CustomerID = 47")
        Browser.Type(0, "Mine")
        Browser.Click("47", "Update")
        Assert.Equal(Conflict, Browser.Message())
        Assert.Equal("Elsewhere", Sql("SELECT CompanyName FROM Customers WHERE CustomerID = 47"))
    End Sub

    Protected Const Unsaved As String = "編集中のデータがまだ保存されていません！"
    Protected Const Conflict As String = "他のユーザーから変更されています！ 再試行してください..."
End Class

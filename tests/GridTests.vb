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

    Protected Const Unsaved As String = "編集中のデータがまだ保存されていません！"
    Protected Const Conflict As String = "他のユーザーから変更されています！ 再試行してください..."
End Class

''' <summary>
''' Base of the data pages' tests: each test starts on fresh seed data and a new browser.
''' </summary>
Public MustInherit Class GridTests
    Protected ReadOnly Browser As Browser
    Private ReadOnly database As String

    Protected Const Unsaved As String = "編集中のデータがまだ保存されていません！"
    Protected Const Conflict As String = "他のユーザーから変更されています！ 再試行してください..."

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

    ''' <summary>The first four cells of each row shown, joined as the sqlite3 command prints rows.</summary>
    Protected Function Shown() As String
        Return String.Join(vbLf, Browser.Rows().Select(Function(r) String.Join("|", r.Take(4))))
    End Function

    Protected Sub AssertNotEditing()
        Assert.DoesNotContain("type=""text""", Browser.Html)
    End Sub
End Class

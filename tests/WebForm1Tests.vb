''' <summary>
''' Opens Webform1.aspx, the page SiteFixture polls while starting, and checks that Form1 holds view
''' state but no visible input, list, text area or link.
''' </summary>
<Collection("site")>
Public Class WebForm1Tests
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub ShowsItsFormWithNoControls()
        Dim html As String = New Browser(site).Open("Webform1.aspx")
        Dim form As String = Regex.Match(html, "<form[^>]*id=""Form1""[^>]*>(.*?)</form>", RegexOptions.Singleline).Groups(1).Value
        Assert.Contains("__VIEWSTATE", form)
        Assert.Empty(Regex.Matches(form, "<input(?![^>]*type=""hidden"")|<select|<textarea|<a "))
    End Sub
End Class

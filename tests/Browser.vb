''' <summary>
''' Opens a page and posts back its form as a browser does: cookies kept, every hidden field, text
''' input and selected option sent back, with __EVENTTARGET for a link or the pressed button.
''' </summary>
Public Class Browser
    Public Html As String
    Private ReadOnly client As Http.HttpClient
    Private ReadOnly cookies As New CookieContainer()
    Private page As String

    Public Sub New(site As SiteFixture)
        client = New Http.HttpClient(New Http.HttpClientHandler With {.CookieContainer = cookies}) With {
            .BaseAddress = New Uri(site.BaseUrl)}
    End Sub

    Public Function Open(path As String) As String
        page = path
        Return Load(client.GetAsync(path).Result)
    End Function

    ''' <summary>Drops the session cookie, as when the session has ended on the server.</summary>
    Public Sub LoseSession()
        For Each cookie As Cookie In cookies.GetAllCookies()
            cookie.Expired = True
        Next
    End Sub

    ''' <summary>Clicks the link or push button labelled <paramref name="label"/> in the grid row whose first cell is <paramref name="key"/>.</summary>
    Public Function Click(key As String, label As String) As String
        Dim tr As String = WebUtility.HtmlDecode(Row(key))
        Dim link As Match = Regex.Match(tr, "__doPostBack\('([^']+)',''\)""[^>]*>" & label & "</a>")
        If link.Success Then Return Post(link.Groups(1).Value)
        Return Press(Regex.Match(tr, "<input[^>]*value=""" & label & """[^>]*>").Value)
    End Function

    ''' <summary>Presses the submit button whose input tag is given, or whose value is given.</summary>
    Public Function Press(button As String) As String
        If Not button.StartsWith("<") Then button = Regex.Match(Html, "<input[^>]*type=""submit""[^>]*value=""" & button & """[^>]*>").Value
        Return Post("", Attr(button, "name"), Attr(button, "value"))
    End Function

    ''' <summary>Types into the text input of the given number (from 0) in the row in edit mode.</summary>
    Public Sub Type(cell As Integer, text As String)
        Dim input As String = Regex.Matches(Row(Nothing), "<input[^>]*type=""text""[^>]*>")(cell).Value
        Html = Html.Replace(input, Regex.Replace(input, "value=""[^""]*""", "").Replace("<input", $"<input value=""{WebUtility.HtmlEncode(text)}"""))
    End Sub

    ''' <summary>Selects the option of the given value in the page's list.</summary>
    Public Sub Choose(value As String)
        Html = Html.Replace(" selected=""selected""", "").Replace($"<option value=""{value}"">", $"<option selected=""selected"" value=""{value}"">")
    End Sub

    ''' <summary>The grid row whose first cell is key, or the one with text inputs when key is Nothing.</summary>
    Public Function Row(key As String) As String
        Return Regex.Matches(Html, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline).Cast(Of Match)().Select(Function(m) m.Value).First(
            Function(r) If(key Is Nothing, r.Contains("type=""text"""), Regex.IsMatch(r, "^<tr[^>]*>\s*<td[^>]*>" & key & "</td>")))
    End Function

    ''' <summary>The text of each data row's cells, header and footer left out.</summary>
    Public Function Rows() As List(Of String())
        Return Regex.Matches(Html, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().Skip(1).
            Select(Function(r) Regex.Matches(r.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Select(
                Function(c) WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")).Trim()).ToArray()).
            Where(Function(r) r.Length > 1).ToList()
    End Function

    Public Function Message() As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "<span id=""lblMessage""[^>]*>(.*?)</span>", RegexOptions.Singleline).Groups(1).Value)
    End Function

    Private Function Post(target As String, Optional name As String = Nothing, Optional value As String = Nothing) As String
        Dim form As New List(Of KeyValuePair(Of String, String))
        For Each input As Match In Regex.Matches(Html, "<input[^>]*>")
            If {"hidden", "text"}.Contains(Attr(input.Value, "type")) Then form.Add(KeyValuePair.Create(Attr(input.Value, "name"), Attr(input.Value, "value")))
        Next
        For Each list As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim selected As Match = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not selected.Success Then selected = Regex.Match(list.Groups(2).Value, "<option[^>]*value=""([^""]*)""")
            form.Add(KeyValuePair.Create(list.Groups(1).Value, WebUtility.HtmlDecode(selected.Groups(1).Value)))
        Next
        form.RemoveAll(Function(f) f.Key = "__EVENTTARGET" OrElse f.Key = "__EVENTARGUMENT")
        form.Add(KeyValuePair.Create("__EVENTTARGET", target))
        form.Add(KeyValuePair.Create("__EVENTARGUMENT", ""))
        If name IsNot Nothing Then form.Add(KeyValuePair.Create(name, value))
        Return Load(client.PostAsync(page, New Http.FormUrlEncodedContent(form)).Result)
    End Function

    Private Function Load(response As Http.HttpResponseMessage) As String
        Html = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, Html)
        Return Html
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), If(name = "type", "text", ""))
    End Function
End Class

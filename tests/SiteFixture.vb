''' <summary>
''' Starts the site with start.sh on a loopback port of its own, waits for it, and stops all it
''' started at the end. Every test class shares it through the "site" collection, one at a time.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly BaseUrl As String
    Private ReadOnly server As Process

    Public Sub New()
        Root = AppContext.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(Root, "start.sh"))
            Root = IO.Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        BaseUrl = $"http://127.0.0.1:{port}/"
        server = Process.Start("bash", {IO.Path.Combine(Root, "start.sh"), port.ToString()})
        Dim until As Date = Date.Now.AddMinutes(3)
        Using client As New Http.HttpClient()
            Do
                Try
                    If client.GetAsync(BaseUrl & "Webform1.aspx").Result.IsSuccessStatusCode Then Exit Do
                Catch ex As AggregateException
                End Try
                If server.HasExited OrElse Date.Now > until Then Throw New Exception("The site did not start.")
                Threading.Thread.Sleep(500)
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill(True)
        server.WaitForExit()
    End Sub
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

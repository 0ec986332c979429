''' <summary>
''' Runs SAGHttpService against throwaway HttpListener servers on this machine. Serve takes a port
''' from FreePort and answers a set number of requests on a background task: it runs the test's
''' handler, then writes a fixed UTF-8 body. It returns the base URL. Handlers record what each
''' request carried, so tests can compare it with what the service was told to send.
''' </summary>
Public Class SAGHttpServiceTests

    Private Shared Function FreePort() As Integer
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    ' Answers vCount requests with vHandler and the body vText.
    Private Shared Function Serve(ByVal vCount As Integer, ByVal vText As String, ByVal vHandler As Action(Of HttpListenerContext)) As String
        Dim Listener As New HttpListener
        Dim Port As Integer = FreePort()
        ' The wildcard host lets the listener accept requests whose Host is not localhost, such as
        ' the proxied requests in the proxy test.
        Listener.Prefixes.Add("http://*:" & Port & "/")
        Listener.Start()
        Dim Bytes() As Byte = Encoding.UTF8.GetBytes(vText)
        Task.Run(Sub()
                     For i As Integer = 1 To vCount
                         Dim Context As HttpListenerContext = Listener.GetContext
                         ' The handler runs before the length and body are written, because status
                         ' and headers can only change before output starts.
                         vHandler(Context)
                         Context.Response.ContentLength64 = Bytes.Length
                         Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                         Context.Response.Close()
                     Next
                 End Sub)
        Return "http://localhost:" & Port & "/"
    End Function

    <Fact>
    Public Sub SendRequestPostsBodyWithUserAgentAndKeepsCookies()
        Dim Seen As New List(Of String)
        ' Each entry joins method, User-Agent, body and Cookie, so POST, -UA-, a=ü and no cookie
        ' give POST-UA-a=ü; every reply sets id=7 for path /.
        Dim URL As String = Serve(3, "día", Sub(c)
            Seen.Add(c.Request.HttpMethod & c.Request.UserAgent & New StreamReader(c.Request.InputStream).ReadToEnd & c.Request.Headers("Cookie"))
            c.Response.AppendHeader("Set-Cookie", "id=7; Path=/")
        End Sub)
        Dim Http As New SAGHttpService
        Http.SetUserAgent("-UA-")
        Assert.Equal("OK", Http.SendRequest("POST", URL, "a=ü"))
        Assert.Equal("día", Http.ResponseBody)
        Assert.Equal("OK", Http.SendRequest("GET", URL & "next", ""))
        Assert.Equal("OK", Http.SendRequest("GET", URL, ""))
        Assert.Equal({"POST-UA-a=ü", "GET-UA-id=7", "GET-UA-id=7"}, Seen)
    End Sub

    <Fact>
    Public Sub ResponseHeadersAndFileComeFromResponse()
        Dim Http As New SAGHttpService
        Http.SendRequest("GET", Serve(1, "saved ✓", Sub(c) c.Response.AddHeader("X-Job", "headers")), "")
        Assert.Equal("headers", Http.GetResponseHeader("X-Job"))
        Assert.Equal("", Http.GetResponseHeader("X-None"))
        Assert.Contains("X-Job: headers", Http.getAllResponseHeaders)
        Dim FileName As String = Path.GetTempFileName
        Http.SaveToFileWHR(FileName)
        Assert.Equal(Encoding.UTF8.GetBytes("saved ✓"), File.ReadAllBytes(FileName))
    End Sub

    <Fact>
    Public Sub SetProxySendsCredentialsAfterChallenge()
        Dim Seen As New List(Of String)
        Dim ProxyURL As String = Serve(2, "", Sub(c)
            Seen.Add(c.Request.Url.Host & " " & c.Request.Headers("Proxy-Authorization"))
            ' In a single-line If, both statements after Then are conditional, so only the first
            ' request gets the 407 Basic challenge.
            If Seen.Count = 1 Then c.Response.StatusCode = 407 : c.Response.AddHeader("Proxy-Authenticate", "Basic")
        End Sub)
        Dim Http As New SAGHttpService
        Http.SetProxy(ProxyURL, "user", "pw")
        Assert.Equal("OK", Http.SendRequest("GET", "http://example.invalid/page", ""))
        ' Host stays example.invalid because the proxy receives the target URL; only the retried
        ' request carries Basic with the Base64 of user:pw.
        Assert.Equal({"example.invalid ", "example.invalid Basic dXNlcjpwdw=="}, Seen)
    End Sub

    <Fact>
    Public Sub AbortAnswersOkOnceAndFailuresComeBackAsText()
        Dim Http As New SAGHttpService
        Assert.StartsWith("ERROR:", Http.Abort)
        Http.SendRequest("GET", Serve(1, "", Sub(c) c.Response.StatusCode = 200), "")
        Assert.Equal("OK", Http.Abort)
        ' Abort answers OK only once after a request; a repeat, like a call before any request,
        ' gives ERROR: text.
        Assert.StartsWith("ERROR:", Http.Abort)
        ' Nothing listens on a fresh free port, so SendRequest returns the connection failure as
        ' text instead of throwing.
        Assert.StartsWith("ERROR:", Http.SendRequest("GET", "http://localhost:" & FreePort() & "/", ""))
    End Sub

End Class

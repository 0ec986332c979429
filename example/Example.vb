''' <summary>
''' GETs the first argument's URL, through an optional proxy given as the third, and prints the
''' result. Only on OK does it print headers and body, save to the second argument's path and print
''' Abort's answer.
''' </summary>
Module Example

    Sub Main(ByVal vArgs() As String)
        Dim Http As New SAGHttpService
        Http.SetUserAgent("SAGHttpService45 example")
        If vArgs.Length > 2 Then Http.SetProxy(vArgs(2), "", "")
        Dim Result As String = Http.SendRequest("GET", vArgs(0), "")
        Console.WriteLine(Result)
        If Result <> "OK" Then Return
        Console.WriteLine(Http.getAllResponseHeaders)
        Console.WriteLine(Http.GetResponseHeader("Content-Type"))
        Console.WriteLine(Http.ResponseBody)
        Http.SaveToFileWHR(vArgs(1))
        Console.WriteLine(Http.Abort)
    End Sub

End Module

' Wraps HttpWebRequest as a COM-visible HTTP client. Callers may set a proxy and user agent first,
' then call SendRequest, which stores the response object and its whole body in fields. The
' header, body and file-save members read those fields afterwards, and a failed send leaves the
' earlier response in place. Send and abort failures come back as "ERROR:" strings rather than
' exceptions.
Imports System.Net
Imports System.IO
Imports System.Text


<ComClass(SAGHttpService.ClassId, SAGHttpService.InterfaceId, SAGHttpService.EventsId)>
Public Class SAGHttpService

    Public Const ClassId As String = "6f9d8253-32fb-4bc5-9b96-0e8cff794765"
    Public Const InterfaceId As String = "227394be-f6ec-4265-ab6c-4bcb342daedc"
    Public Const EventsId As String = "11329018-058f-4a0b-9fde-53d8286c4367"

    Private req As HttpWebRequest
    Private resp As HttpWebResponse
    Private RespBody As String
    Private logincookie As CookieContainer
    Private RespBytes() As Byte
    ''' <summary>
    ''' One container is shared by every request, so cookies set by one response are sent on later
    ''' calls.
    ''' </summary>
    Private Cookies As New CookieContainer
    Private MyProxy As IWebProxy
    Private mUserAgentWHR As String


    Public Sub SetProxy(ByVal vURL As String, ByVal vUID As String, ByVal vPWD As String)
        ' An empty URL falls back to the system proxy; default network credentials are applied
        ' only to an explicit proxy without a user or password.
        If vURL <> "" Then
            MyProxy = New WebProxy(vURL)
        Else
            MyProxy = WebRequest.GetSystemWebProxy
        End If
        If vUID <> "" Or vPWD <> "" Then
            MyProxy.Credentials = New NetworkCredential(vUID, vPWD)
        ElseIf vURL <> "" Then
            MyProxy.Credentials = CredentialCache.DefaultNetworkCredentials
        End If
    End Sub

    Public Sub SetUserAgent(ByVal vUserAgent As String)
        mUserAgentWHR = vUserAgent
    End Sub

    Public Function SendRequest(ByVal vMethod As String, ByVal vURL As String, ByVal vData As String) As String
        Dim Result As String
        Try
            req = CType(WebRequest.Create(vURL), HttpWebRequest)
            req.Method = vMethod
            req.CookieContainer = Cookies
            If MyProxy IsNot Nothing Then req.Proxy = MyProxy
            If mUserAgentWHR IsNot Nothing Then req.UserAgent = mUserAgentWHR
            ' A body is written only for non-empty data, encoded as UTF-8.
            If vData <> "" Then
                Dim DataBytes() As Byte = Encoding.UTF8.GetBytes(vData)
                Using ReqStream As Stream = req.GetRequestStream
                    ReqStream.Write(DataBytes, 0, DataBytes.Length)
                End Using
            End If
            resp = CType(req.GetResponse, HttpWebResponse)
            ' The whole body is buffered so ResponseBody and SaveToFileWHR can each read it any
            ' number of times.
            Using Body As New MemoryStream, RespStream As Stream = resp.GetResponseStream
                RespStream.CopyTo(Body)
                RespBytes = Body.ToArray
            End Using
            Result = "OK"
        Catch ex As Exception
            Result = "ERROR:" + ex.ToString
        End Try
        Return Result
    End Function

    Public Function GetResponseHeader(ByVal vHName As String) As String
        ' Appending "" turns a missing header (Nothing) into an empty string.
        Return resp.Headers(vHName) & ""
    End Function

    Public Sub SaveToFileWHR(ByVal vFlNm As String)
        File.WriteAllBytes(vFlNm, RespBytes)
    End Sub
    Public Function ResponseBody() As String
        Return Encoding.UTF8.GetString(RespBytes)
    End Function

    Public Function getAllResponseHeaders() As String
        Return resp.Headers.ToString
    End Function

    Public Function Abort() As String
        Dim Result As String
        Try
            ' If req or resp is Nothing, the exception is returned and neither field is cleared.
            req.Abort()
            resp.Close()
            req = Nothing
            resp = Nothing
            Result = "OK"
        Catch ex As Exception
            Result = "ERROR:" + ex.ToString
        End Try
        Return Result
    End Function

End Class

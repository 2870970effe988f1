Imports System.IO
Imports System.Text
Imports System.Web
Imports Xunit

' HttpContext.Current and the cached configuration are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A request of the tests for HttpContext: a path and query, an optional POST body with its content
''' type, a cookie header, the client's address and user agent, and http or https. The response is
''' kept in Status, Headers and Body.
''' </summary>
Public Class TestRequest
    Inherits HttpWorkerRequest

    ''' <summary>
    ''' These are set once in the constructor, and the overrides below hand them to HttpContext on
    ''' request.
    ''' </summary>
    Private ReadOnly _path, _query, _remoteAddress, _userAgent, _cookie, _contentType As String
    Private ReadOnly _body As Byte()
    Private ReadOnly _https As Boolean
    ''' <summary>
    ''' Stays 200 unless SendStatus is called.
    ''' </summary>
    Public Status As Integer = 200
    ''' <summary>
    ''' Headers and Body hold only what the response has flushed to this worker request.
    ''' </summary>
    Public ReadOnly Headers As New Dictionary(Of String, String)
    Public ReadOnly Body As New MemoryStream

    Public Sub New(ByVal path As String, Optional ByVal query As String = "", Optional ByVal remoteAddress As String = "127.0.0.1",
                   Optional ByVal userAgent As String = "TestAgent", Optional ByVal cookie As String = Nothing,
                   Optional ByVal contentType As String = Nothing, Optional ByVal body As Byte() = Nothing, Optional ByVal https As Boolean = False)
        _path = path : _query = query : _remoteAddress = remoteAddress : _userAgent = userAgent
        _cookie = cookie : _contentType = contentType : _body = body : _https = https
    End Sub

    ''' <summary>Makes a context over this request and sets it as the current one.</summary>
    Public Function Start() As HttpContext
        ' What ASP.NET's host sets in its domain; the web configuration that SmtpClient reads needs it.
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        ' Both values are set before HttpContext is built, so that they are in place for anything
        ' the context reads while it is made.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        ' This replaces any earlier context; HandlerTests.Dispose sets it back to Nothing.
        HttpContext.Current = New HttpContext(Me)
        Return HttpContext.Current
    End Function

    ''' <summary>A multipart/form-data body with text fields and one file.</summary>
    Public Shared Function Multipart(ByVal fields As Dictionary(Of String, String), ByVal fileField As String, ByVal fileName As String, ByVal fileContent As String, ByRef contentType As String) As Byte()
        ' Each part opens with "--b" and the body closes with "--b--", which matches the boundary
        ' that is returned in contentType.
        Dim text As New StringBuilder
        For Each field In fields
            text.AppendFormat("--b{0}Content-Disposition: form-data; name=""{1}""{0}{0}{2}{0}", vbCrLf, field.Key, field.Value)
        Next
        ' The file part is declared as text/csv, after the plain fields.
        text.AppendFormat("--b{0}Content-Disposition: form-data; name=""{1}""; filename=""{2}""{0}Content-Type: text/csv{0}{0}{3}{0}--b--{0}", vbCrLf, fileField, fileName, fileContent)
        ' The content type comes back ByRef so the caller can pass it to the constructor together
        ' with the body.
        contentType = "multipart/form-data; boundary=b"
        Return Encoding.UTF8.GetBytes(text.ToString)
    End Function

    Public Overrides Function GetUriPath() As String
        Return _path
    End Function
    Public Overrides Function GetQueryString() As String
        Return _query
    End Function
    Public Overrides Function GetRawUrl() As String
        ' VB's "=" treats Nothing as "", so a query of Nothing also gives the bare path.
        Return If(_query = "", _path, _path & "?" & _query)
    End Function
    Public Overrides Function GetHttpVerbName() As String
        ' The verb follows the body: POST when one was given, otherwise GET.
        Return If(_body Is Nothing, "GET", "POST")
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/1.1"
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return _remoteAddress
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return 50000
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return "127.0.0.1"
    End Function
    Public Overrides Function GetLocalPort() As Integer
        ' The port follows the scheme: 443 for https and 8080 otherwise.
        Return If(_https, 443, 8080)
    End Function
    Public Overrides Function GetServerName() As String
        Return "localhost"
    End Function
    Public Overrides Function IsSecure() As Boolean
        Return _https
    End Function
    Public Overrides Function GetServerVariable(ByVal name As String) As String
        ' Only HTTPS is answered; every other server variable reads as absent.
        Return If(name = "HTTPS", If(_https, "on", "off"), Nothing)
    End Function
    Public Overrides Function GetAppPath() As String
        Return "/"
    End Function
    Public Overrides Function GetAppPathTranslated() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
    Public Overrides Function GetFilePath() As String
        Return _path
    End Function
    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        ' The leading "/" and "~" are trimmed because Path.Combine drops the base when the second
        ' path is rooted; for example "~/a.txt" maps to BaseDirectory/a.txt.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c, "~"c))
    End Function
    ''' <summary>
    ''' Only these headers are supplied, and any other known header reads as Nothing, meaning it was
    ''' not sent.
    ''' </summary>
    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Select Case index
            Case HeaderUserAgent : Return _userAgent
            Case HeaderCookie : Return _cookie
            Case HeaderContentType : Return _contentType
            ' The length is sent only when there is a body, taken from the byte count.
            Case HeaderContentLength : Return If(_body Is Nothing, Nothing, _body.Length.ToString)
            Case HeaderHost : Return "localhost"
        End Select
        Return Nothing
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _body
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        ' The whole body is already given by GetPreloadedEntityBody, so HttpRequest never asks for
        ' more.
        Return True
    End Function
    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Status = statusCode
    End Sub
    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        ' The header index is turned into its name by
        ' HttpWorkerRequest.GetKnownResponseHeaderName.
        Headers(GetKnownResponseHeaderName(index)) = value
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Headers(name) = value
    End Sub
    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        ' Each flush appends, so Body builds up the whole response.
        Body.Write(data, 0, length)
    End Sub
    ''' <summary>
    ''' Sending from a file is ignored; no test serves a file.
    ''' </summary>
    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
    End Sub
    Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
    End Sub
    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
    End Sub
End Class

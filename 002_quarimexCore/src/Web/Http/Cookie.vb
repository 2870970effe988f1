Imports System.Web

Namespace Web.Http
''' <summary>
''' Provides cookie utilities
''' </summary>
Public NotInheritable Class Cookie
    ''' <summary>
    ''' Reads a cookie value by its name.
    ''' </summary>
    ''' <param name="name">The cookie name.</param>
    ''' <param name="defaultValue">If the cookie value doesn't exists this value is returned.</param>
    ''' <returns>If the cookie exists returns its value, otherwise returns its default value.</returns>
    Public Shared Function ReadValue(ByVal name As String, ByVal defaultValue As String) As String
        ReadValue = defaultValue

        If Len(name) > 0 Then
            Try
                Dim context As HttpContext = HttpContext.Current
                Dim cookie As HttpCookie = GetCookie(name)

                If Not IsNothing(cookie) Then
                    ReadValue = cookie.Value
                End If

                ' Skipping values equal to defaultValue keeps an absent cookie, which left the
                ' default in place, away from decryption.
                If Len(ReadValue) > 0 AndAlso String.Compare(ReadValue, defaultValue) <> 0 Then
                    ' The key joins the client address and user agent, so a cookie decrypts only
                    ' for the same pair it was written with. WriteValue must build the key the
                    ' same way.
                    Dim key As String = context.Request.ServerVariables("REMOTE_ADDR") & context.Request.ServerVariables("HTTP_USER_AGENT")
                    ' Decoding runs before decrypting because WriteValue encrypts first and
                    ' URL-encodes second. The scope must also match the one used when writing.
                    ReadValue = Security.DpApi.Decrypt(context.Server.UrlDecode(ReadValue), key, Security.DpApi.Scope.LocalMachine)
                End If
            Catch
                ' Failures are not rethrown; the default is returned instead.
                Err.Clear()
                ReadValue = defaultValue
            End Try
        End If
    End Function

    ''' <summary>
    ''' Writes a cookie value with expiration date timespan=(0,0,0).
    ''' </summary>
    ''' <param name="name">The cookie name.</param>
    ''' <param name="value">The cokie value.</param>
    Public Shared Sub WriteSessionValue(ByVal name As String, ByVal value As String)
        Try
            ' Zero offsets leave Expires unset, so the browser keeps the cookie only for its
            ' session.
            WriteValue(name, value, 0, 0, 0, 0)
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a cookie value with expiration date timespan=(0,0,0).
    ''' </summary>
    ''' <param name="name">The cookie name.</param>
    ''' <param name="value">The cokie value.</param>
    Public Shared Sub WriteSessionValue(ByVal name As String, ByVal value As String, ByVal domain As String)
        Try
            WriteValue(name, value, domain, 0, 0, 0, 0)
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a cookie value.
    ''' </summary>
    ''' <param name="name">The cookie name.</param>
    ''' <param name="value">The cookie value.</param>
    ''' <param name="expirationDays">The expiration date offset in days.</param>
    ''' <param name="hours">The expiration date offset in hours.</param>
    ''' <param name="minutes">The expiration date offset in minutes.</param>
    ''' <param name="seconds">The expiration date offset in seconds.</param>
    Public Shared Sub WriteValue(ByVal name As String, ByVal value As String, ByVal expirationDays As Integer, ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Integer)
        Try
            WriteValue(name, value, "", expirationDays, hours, minutes, seconds)
        Catch
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a cookie value.
    ''' </summary>
    ''' <param name="name">The cookie name.</param>
    ''' <param name="value">The cookie value.</param>
    ''' <param name="expirationDays">The expiration date offset in days.</param>
    ''' <param name="hours">The expiration date offset in hours.</param>
    ''' <param name="minutes">The expiration date offset in minutes.</param>
    ''' <param name="seconds">The expiration date offset in seconds.</param>
    Public Shared Sub WriteValue(ByVal name As String, ByVal value As String, ByVal domain As String, ByVal expirationDays As Integer, ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Integer)
        Try
            Dim context As HttpContext = HttpContext.Current
            Dim update As Boolean = True
            Dim cookie As HttpCookie = Nothing
            Dim cookieValue As String = value

            If Not IsNothing(context) AndAlso Len(name) > 0 Then
                Dim key As String = context.Request.ServerVariables("REMOTE_ADDR") & context.Request.ServerVariables("HTTP_USER_AGENT")

                ' URL encoding keeps the encrypted text to characters a cookie value can carry.
                cookieValue = context.Server.UrlEncode(Security.DpApi.Encrypt(value, key, Security.DpApi.Scope.LocalMachine))
                cookie = GetCookie(name)

                ' A cookie already sent with the request is replaced in the response with Set. A
                ' new one is added.
                If IsNothing(cookie) Then
                    cookie = New HttpCookie(name)
                    update = False
                End If

                cookie.Value = cookieValue

                ' Expiry is set only when the offsets sum to a non-zero value. A negative sum,
                ' such as hours -1, sets a past date, which makes the browser delete the cookie.
                If expirationDays + hours + minutes + seconds <> 0 Then
                    cookie.Expires = Now.Add(New TimeSpan(expirationDays, hours, minutes, seconds))
                End If

                ' An empty domain leaves Domain unset, so the cookie stays with the host that set
                ' it.
                If Len(domain) > 0 Then
                    cookie.Domain = domain
                End If

                If update Then
                    context.Response.Cookies.Set(cookie)
                Else
                    context.Response.Cookies.Add(cookie)
                End If
            End If
        Catch
            Err.Clear()
        End Try
    End Sub

    Private Shared Function GetCookie(ByVal name As String) As HttpCookie
        GetCookie = Nothing

        Try
            ' With no current context the error is caught and Nothing is returned, the same as for
            ' an absent cookie.
            GetCookie = HttpContext.Current.Request.Cookies.Get(name)
        Catch
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Private so the shared-only class cannot be instantiated.
    ''' </summary>
    Private Sub New()
        'dummy
    End Sub
End Class
End Namespace

Imports System.Web
Imports quarimex.Core.Web.Http
Imports Xunit

''' <summary>
''' Checks the web helpers against simulated requests, where each TestRequest.Start installs an
''' HttpContext that Page, Cookie and Convert then read. The tests cover form and query parameter
''' lookup, page address building, option-list HTML, encrypted cookies and CSV uploads. Several
''' tests set HttpContext.Current to Nothing midway to show that the helpers fall back to defaults
''' or empty strings when there is no request. Dispose clears the context after each test, so no
''' request carries over into the next one.
''' </summary>
Public Class WebTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the test instance after each test, so this resets the shared static context
    ''' between tests.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
    End Sub

    ''' <summary>
    ''' The query string is always the same, and only the form body changes, so a test can show the
    ''' form value winning over the query value for the same key.
    ''' </summary>
    Private Shared Function Form(ByVal body As String) As TestRequest
        Return New TestRequest("/app/list.aspx", "id=5&name=O'Neil&when=2026-12-16&blank=%20", contentType:="application/x-www-form-urlencoded",
                               body:=System.Text.Encoding.UTF8.GetBytes(body))
    End Function

    <Fact>
    Public Sub GetParameterPrefersTheFormAndFallsBackToTheDefault()
        ' The form sets id to 7 over the query's 5, and an empty blank over the query's encoded
        ' space.
        Form("id=7&blank=").Start()
        Assert.Equal(7, Page.GetParameter("id", 0))
        ' Without a dialect argument the apostrophe is doubled, and SqlDialect.None returns the
        ' raw text.
        Assert.Equal("O''Neil", Page.GetParameter("name", ""))
        Assert.Equal("O'Neil", Page.GetParameter("name", "", Page.SqlDialect.None))
        Assert.Equal(#12/16/2026#, Page.GetParameter("when", #1/1/2000#))
        ' The blank value is empty in the form and a space in the query, and the default 9 comes
        ' back.
        Assert.Equal(9, Page.GetParameter("blank", 9))
        Assert.Equal("it's", Page.GetParameter("missing", "it's"))
        ' The text O'Neil cannot convert to Double, so the default 2.5 is returned.
        Assert.Equal(2.5, Page.GetParameter("name", 2.5))

        HttpContext.Current = Nothing
        Assert.Equal(3, Page.GetParameter("id", 3))
        Assert.Equal("", Page.CurrentPageQueryString)
    End Sub

    <Fact>
    Public Sub PageAddressesComeFromTheRequest()
        Form("").Start()
        Assert.Equal("list.aspx", Page.Name)
        Assert.Equal("http://localhost:8080/app/", Page.GetUrlPath())
        ' The whole path and query is URL-encoded with lowercase hex, and the space becomes a plus
        ' sign.
        Assert.Equal("%2fapp%2flist.aspx%3fid%3d5%26name%3dO%27Neil%26when%3d2026-12-16%26blank%3d+", Page.CurrentPageQueryString)

        Call New TestRequest("/list.aspx", https:=True).Start()
        ' An HTTPS request on the default port gives port 443 in the address.
        Assert.Equal("https://localhost:443/", Page.GetUrlPath())
    End Sub

    <Fact>
    Public Sub HtmlFillComboBoxMarksOnlyTheMatchingOption()
        Call New TestRequest("/list.aspx").Start()
        ' The value " 1 " is trimmed to 1. A single text field is title-cased, but a list of
        ' fields with False keeps its case. Both forms are HTML-encoded.
        Dim records() As Dictionary(Of String, Object) = {
            New Dictionary(Of String, Object) From {{"id", " 1 "}, {"name", "ANA <LOPEZ>"}, {"city", "LEON"}},
            New Dictionary(Of String, Object) From {{"id", "2"}, {"name", "LUIS"}, {"city", "PUEBLA"}}}
        Dim tables() As Hashtable = records.Select(Function(r) New Hashtable(r)).ToArray()

        Dim expected As String = "<option value=""1"">Ana &lt;Lopez&gt;</option><option value=""2"" selected=""selected"">Luis</option>"
        Assert.Equal(expected, Page.Html.FillComboBox("2", records, "id", "name"))
        Assert.Equal(expected, Page.Html.FillComboBox("2", tables, "id", "name"))
        expected = "<option value=""1"" selected=""selected"">ANA &lt;LOPEZ&gt; / LEON</option><option value=""2"">LUIS / PUEBLA</option>"
        Assert.Equal(expected, Page.Html.FillComboBox("1", records, "id", {"name", "city"}, False, " / "))
        Assert.Equal(expected, Page.Html.FillComboBox("1", tables, "id", {"name", "city"}, False, " / "))
        Assert.DoesNotContain("selected", Page.Html.FillComboBox("3", records, "id", "name"))
        ' A value field that no record has gives an empty string, not options without values.
        Assert.Equal("", Page.Html.FillComboBox("1", tables, "missing", {"name"}))

        HttpContext.Current = Nothing
        Assert.Equal("", Page.Html.FillComboBox("2", records, "id", "name"))
    End Sub

    <Fact>
    Public Sub CookiesDecryptOnlyForTheSameAddressAndAgent()
        Dim context As HttpContext = New TestRequest("/p.aspx", remoteAddress:="10.1.1.1", userAgent:="Agent A").Start()
        ' The expiry lands about 24 hours later, so the first count here acts as days.
        Cookie.WriteValue("visitor", "Ana López", 1, 0, 0, 0)
        Dim written As HttpCookie = context.Response.Cookies("visitor")
        Assert.InRange(written.Expires, Now.AddHours(23), Now.AddHours(25))
        Cookie.WriteSessionValue("session", "x")
        Assert.Equal(DateTime.MinValue, context.Response.Cookies("session").Expires)

        Call New TestRequest("/p.aspx", remoteAddress:="10.1.1.1", userAgent:="Agent A", cookie:="visitor=" & written.Value).Start()
        Assert.Equal("Ana López", Cookie.ReadValue("visitor", "none"))
        Assert.Equal("none", Cookie.ReadValue("other", "none"))
        Call New TestRequest("/p.aspx", remoteAddress:="10.1.1.2", userAgent:="Agent A", cookie:="visitor=" & written.Value).Start()
        ' A different remote address makes decryption fail, which gives an empty string rather
        ' than the default "none".
        Assert.Equal("", Cookie.ReadValue("visitor", "none"))
    End Sub

    <Fact>
    Public Sub ToArrayReadsTheUploadedCsvFile()
        Dim contentType As String = Nothing
        Dim body As Byte() = TestRequest.Multipart(New Dictionary(Of String, String) From {{"name", "Ana"}}, "csv", "rows.csv", "id,name" & vbCrLf & "1,""Ana, L""" & vbCrLf, contentType)
        Dim context As HttpContext = New TestRequest("/upload.aspx", contentType:=contentType, body:=body).Start()

        Dim rows As Array = Convert.ToArray(context.Request.Files("csv"))
        Assert.Equal({"id", "name"}, CType(rows.GetValue(0), String()))
        ' Lines are split on every comma with no quote handling, so "Ana, L" breaks in two.
        Assert.Equal({"1", """Ana", " L"""}, CType(rows.GetValue(1), String()))
        ' The final line break leaves one trailing row holding a single empty field.
        Assert.Equal({""}, CType(rows.GetValue(2), String()))
        Assert.Equal(3, rows.Length)
        Assert.Empty(Convert.ToArray(Nothing))
    End Sub

End Class

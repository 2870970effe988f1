Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Xml
Imports System.Configuration
Imports quarimex.Core.ExceptionHandler
Imports Xunit

''' <summary>
''' The CoreExceptionHandler section of app.config sets LogPath, ErrorPage and the mail keys. Once a
''' test has made an HttpContext, Mono's ConfigurationManager reads web.config instead, so each test
''' hands the section of the test's config file to ConfigurationSection's cache.
''' </summary>
Public Class HandlerTests
    Implements IDisposable

    ''' <summary>
    ''' The log is read from here, so the LogPath of the test config's section must resolve to this
    ''' file.
    ''' </summary>
    Private ReadOnly logPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "handler-log.txt")

    ' ConfigurationSection caches the section once; setting the cache stands for another section.
    Private Shared Sub SetSection(ByVal values As NameValueCollection)
        ' This reaches the private shared cache by name through reflection, so renaming or
        ' retyping that field breaks every test here.
        GetType(HttpModule).Assembly.GetType("quarimex.Core.ExceptionHandler.ConfigurationSection") _
            .GetField("configurationValuesCollection", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, values)
    End Sub

    Public Sub New()
        ' The section node is parsed the way NameValueSectionHandler parses it, which avoids
        ' ConfigurationManager and its switch to web.config.
        Dim document As New XmlDocument
        document.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        SetSection(CType(New NameValueSectionHandler().Create(Nothing, Nothing, document.SelectSingleNode("/configuration/CoreExceptionHandler")), NameValueCollection))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing the cache, the current context and the log means the next test starts without
        ' this test's section, request or file.
        SetSection(Nothing)
        HttpContext.Current = Nothing
        ' File.Delete does not throw when the file is missing, as in tests that never log.
        File.Delete(logPath)
    End Sub

    ''' <summary>
    ''' Throwing and catching the exception gives it a stack trace that names this method, which the
    ''' log assertion looks for.
    ''' </summary>
    Private Shared Function Thrown() As Exception
        Try
            Throw New InvalidOperationException("Falla de prueba")
        Catch ex As Exception
            Return ex
        End Try
    End Function

    <Fact>
    Public Sub LogsTheErrorAndRedirectsToTheErrorPage()
        Dim request As New TestRequest("/app/page.aspx", "id=5")
        Dim context As HttpContext = request.Start()
        ' AddError puts the exception in context.Error, so the handler's ClearError can be seen
        ' afterward.
        context.AddError(Thrown())

        Call New Handler().HandleException(context.Error)

        Dim log As String = File.ReadAllText(logPath)
        Assert.Contains("Falla de prueba", log)
        Assert.Contains("at quarimex.Core.Tests.HandlerTests.Thrown", log)
        Assert.Contains("/app/page.aspx?id=5", log)
        ' The handler builds the subject as "Unhandled exception: " plus the message, and this
        ' waits for that subject at the SMTP server.
        Dim mail As String = MailTests.Received("Unhandled exception: Falla de prueba")
        Assert.Contains("To: soporte@empresa.com.mx", mail)
        Assert.Contains("/app/page.aspx?id=5", mail)
        ' A cleared error together with the 302 to the ErrorPage shows the redirect path was
        ' taken; Redirect with False sets the status and location without ending the request.
        Assert.Null(context.Error)
        Assert.Equal(302, context.Response.StatusCode)
        Assert.Equal("/error.htm", context.Response.RedirectLocation)
    End Sub

    <Fact>
    Public Sub WithoutARequestItOnlyLogs()
        ' With no HttpContext.Current the report gets no Url line and nothing is redirected, yet
        ' the log is still written.
        Call New Handler().HandleException(Thrown())
        Assert.Contains("Falla de prueba", File.ReadAllText(logPath))
        Assert.DoesNotContain("Url:", File.ReadAllText(logPath))
    End Sub

    <Fact>
    Public Sub WithNoKeysNothingIsWrittenAndTheErrorStays()
        ' An empty collection gives every key a length of 0, so there is no log, no mail and no
        ' redirect.
        SetSection(New NameValueCollection)
        Dim context As HttpContext = New TestRequest("/app/page.aspx").Start()
        context.AddError(Thrown())

        Call New Handler().HandleException(context.Error)

        Assert.False(File.Exists(logPath))
        Assert.NotNull(context.Error)
        ' The status stays at 200 because Redirect was never called.
        Assert.Equal(200, context.Response.StatusCode)
    End Sub

End Class

Imports System.Web

Namespace ExceptionHandler
    ''' <summary>
    ''' An HttpModule that allows you to add version/source/stack-trace information to your
    ''' unhandled exceptions when using custom errors <see href="http://msdn.microsoft.com/en-us/library/h0hfz6fc(v=vs.71).aspx">mode (web.config)</see>, and
    ''' "on errors" <see href="http://msdn.microsoft.com/en-us/library/ms178473(VS.85).aspx">redirect (Error.aspx)</see> the user to the error page.
    ''' The module handles all the dirty work and can be plugged into any ASP.NET web application with only 2 steps.
    ''' <seealso href="HowToSetUP_HttpModule.md">How to use this module?</seealso>
    ''' </summary>
    ''' <remarks>Register the module with the web.config (see above how to)</remarks>
    Public Class HttpModule
        Implements IHttpModule

        ''' <summary>
        ''' Nothing to release; the only state is the event subscription made in Init.
        ''' </summary>
        Public Sub Dispose() Implements IHttpModule.Dispose
            ' Do nothing
        End Sub

        Public Sub Init(ByVal Application As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init
            ' ASP.NET calls Init once for each HttpApplication instance it creates, so each pooled
            ' instance gets its own subscription.
            AddHandler Application.Error, AddressOf OnError
        End Sub

        Protected Overridable Sub OnError(ByVal sender As Object, ByVal args As EventArgs)
            Dim application As HttpApplication = DirectCast(sender, HttpApplication)

            ' Crease an instance of Handler (this class should be put in the App_Code folder
            'in the root of your web application)
            Dim exceptionHandler = New Handler()

            ' The error is read but not cleared here, so whether ASP.NET's own custom error
            ' redirect still runs depends on Handler.
            exceptionHandler.HandleException(application.Server.GetLastError())
        End Sub
    End Class
End Namespace

Imports System.Web
Imports System.Text
Imports System.Reflection

Namespace ExceptionHandler
    ''' <summary>
    ''' Reports an unhandled exception to the log file and the mail address that the
    ''' CoreExceptionHandler section names, and sends the user to its error page.
    ''' </summary>
    Public Class Handler

        Public Sub HandleException(ByVal ex As Exception)
            If ex Is Nothing Then Return

            Dim context As HttpContext = HttpContext.Current
            Dim location As String = Assembly.GetExecutingAssembly.Location
            Dim version As FileVersionInfo = FileVersionInfo.GetVersionInfo(location)
            Dim report As New StringBuilder

            ' The same fields that ConfigurationSection.Load writes for its own errors.
            report.AppendFormat("Product name:{0}{1}{2}{0}{0}", vbCrLf, vbTab, version.ProductName)
            report.AppendFormat("Application name:{0}{1}{2}{0}{0}", vbCrLf, vbTab, location)
            report.AppendFormat("Version:{0}{1}{2}.{3}.{4}{0}{0}", vbCrLf, vbTab, version.FileMajorPart, version.FileMinorPart, version.FileBuildPart)
            If context IsNot Nothing Then
                report.AppendFormat("Url:{0}{1}{2}{0}{0}", vbCrLf, vbTab, context.Request.Url)
            End If
            report.AppendFormat("Source:{0}{1}{2}{0}{0}", vbCrLf, vbTab, ex.Source)
            report.AppendFormat("Message:{0}{1}{2}{0}{0}", vbCrLf, vbTab, ex.Message)
            report.AppendFormat("StackTrace:{0}{1}{0}{0}", vbCrLf, ex.ToString)

            If Len(ConfigurationSection.GetString("LogPath")) > 0 Then
                IO.File.AppendAllText(ConfigurationSection.GetPath("LogPath"), report.ToString)
            End If

            If Len(ConfigurationSection.GetString("MailTo")) > 0 Then
                Web.Net.Mail.SendMail(ConfigurationSection.GetString("MailFrom"), ConfigurationSection.GetString("MailTo"), _
                                      "Unhandled exception: " & ex.Message, False, report.ToString, CType(Nothing, String()), _
                                      ConfigurationSection.GetString("SmtpServer"), ConfigurationSection.GetInteger("SmtpPort", 25))
            End If

            ' Without an error page the error stays for ASP.NET's own customErrors.
            If context IsNot Nothing AndAlso Len(ConfigurationSection.GetString("ErrorPage")) > 0 Then
                context.Server.ClearError()
                context.Response.Redirect(ConfigurationSection.GetString("ErrorPage"), False)
            End If
        End Sub

    End Class
End Namespace

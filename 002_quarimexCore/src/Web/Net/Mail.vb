' Validates e-mail address strings against a regular expression and sends SMTP messages through
' three SendMail overloads that differ in how the attachment is given: a list of file paths, one
' file path, or a ready-made Attachment. Every overload builds a MailMessage, adds the
' attachments, creates an SmtpClient for the given server and port, sets credentials only when
' supplied, sends, then disposes what it created. On any failure each overload releases the same
' objects and rethrows the original exception. No state is kept between calls.
Imports System.Net
Imports System.Net.Mail
Imports Exceptions = quarimex.Core.Exceptions
Imports System.Text.RegularExpressions
Imports System.Diagnostics.CodeAnalysis

Namespace Web.Net
Public NotInheritable Class Mail

    ''' <summary>
    ''' Only shared members exist, so the private constructor keeps callers from creating instances.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns if email is valid.
    ''' </summary>
    ''' <version>Posted $Date: 2010-05-05 22:33:56 -0300 (mi?, 05 may 2010) $</version>
    Public Shared Function IsEmailValid(ByVal email As String) As Boolean

        Try
            Const Pattern As String = "^([a-zA-Z0-9_\-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([a-zA-Z0-9\-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$"
            Dim Regex As New Regex(Pattern)
            ' AndAlso returns False for Nothing before any conversion runs; the pattern is matched
            ' against the Convert.FromMsTsql result, not the raw input.
            Return Not IsNothing(email) AndAlso Regex.IsMatch(Convert.FromMsTsql(email))

        Catch

            ' Any exception, including one from the conversion, is swallowed and the Err object
            ' reset, so this function reports failure only through its False result.
            Err().Clear()

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Sends a message with attachments, to the specified server and port.
    ''' </summary>
    ''' <version>Posted $Date: 2010-05-05 22:33:56 -0300 (mi?, 05 may 2010) $</version>
    Public Shared Sub SendMail(ByVal from As String, ByVal [to] As String, ByVal subject As String, _
                               ByVal isBodyHtml As Boolean, ByVal body As String, _
                               ByVal attachmentsPaths As String(), _
                               ByVal server As String, ByVal port As Integer, _
                               Optional ByVal credentials As NetworkCredential = Nothing)

        Dim myMessage As MailMessage = Nothing

        Try

            myMessage = New MailMessage(from, [to], subject, body)
            myMessage.IsBodyHtml = isBodyHtml

            ' IsArray is False for Nothing, so a null array sends the message without attachments.
            If IsArray(attachmentsPaths) AndAlso attachmentsPaths.Length > 0 Then
                For Each attachmentPath As String In attachmentsPaths
                    ' Trim turns Nothing into an empty string, so null and blank entries are
                    ' skipped; {"a.pdf", " ", Nothing} attaches one file.
                    If Len(Trim(attachmentPath)) > 0 Then
                        ' Building the attachment opens the file, so a missing path throws here
                        ' and the Catch block disposes the files already attached.
                        Dim attachment As New System.Net.Mail.Attachment(attachmentPath, "application/octet-stream")
                        myMessage.Attachments.Add(attachment)
                        attachment = Nothing
                    End If
                Next
            End If

            Dim client As New SmtpClient(server, port)

            ' When no credentials are passed, the client's own credential setting is left
            ' untouched.
            If credentials IsNot Nothing Then
                client.Credentials = credentials
            End If

            client.Send(myMessage)

            ' Disposing the attachments releases the opened files; Mono's MailMessage.Dispose
            ' leaves them open.
            myMessage.Attachments.Dispose()
            myMessage.Dispose()
            myMessage = Nothing

            client = Nothing

        Catch

            ' Releases the attachments already opened before rethrowing.
            If Not IsNothing(myMessage) Then
                myMessage.Attachments.Dispose()
                myMessage.Dispose()
            End If
            myMessage = Nothing

            ' A bare Throw keeps the original exception and its stack trace.
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Sends a message with attachment, to the specified server and port.
    ''' </summary>
    ''' <version>Posted $Date: 2010-05-05 22:33:56 -0300 (mi?, 05 may 2010) $</version>
    Public Shared Sub SendMail(ByVal from As String, ByVal [to] As String, ByVal subject As String, _
                               ByVal isBodyHtml As Boolean, ByVal body As String, _
                               ByVal attachmentPath As String, _
                               ByVal server As String, ByVal port As Integer, _
                               Optional ByVal timeoutInSeconds As Integer = 100, _
                               Optional ByVal credentials As NetworkCredential = Nothing)

        Dim myMessage As MailMessage = Nothing
        Dim client As SmtpClient = Nothing
        Dim attachment As Attachment = Nothing

        Try

            myMessage = New MailMessage(from, [to], subject, body)
            myMessage.IsBodyHtml = isBodyHtml

            ' A Nothing or blank path sends the message without an attachment.
            If Not IsNothing(attachmentPath) AndAlso Len(Trim(attachmentPath)) > 0 Then
                attachment = New System.Net.Mail.Attachment(attachmentPath, "application/octet-stream")
                myMessage.Attachments.Add(attachment)
            End If

            client = New SmtpClient(server, port)

            ' avoids "Thread was being aborted" bug
            client.Timeout = timeoutInSeconds * 1000

            If credentials IsNot Nothing Then
                client.Credentials = credentials
            End If

            client.Send(myMessage)

            ' The single attachment is disposed directly, releasing its file before the message
            ' itself is disposed.
            If Not IsNothing(attachment) Then attachment.Dispose()
            attachment = Nothing

            If Not IsNothing(myMessage) Then myMessage.Dispose()
            myMessage = Nothing

            client = Nothing

        Catch

            ' Either object may still be Nothing, depending on where the failure happened, hence
            ' each check before disposing.
            If Not IsNothing(attachment) Then attachment.Dispose()
            attachment = Nothing

            If Not IsNothing(myMessage) Then myMessage.Dispose()
            myMessage = Nothing

            client = Nothing

            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Sends a message with attachment, to the specified server and port.
    ''' </summary>
    ''' <version>Posted $Date: 2010-05-05 22:33:56 -0300 (mi?, 05 may 2010) $</version>
    Public Shared Sub SendMail(ByVal from As String, ByVal [to] As String, ByVal subject As String, _
                               ByVal isBodyHtml As Boolean, ByVal body As String, _
                               ByVal attachment As Attachment, _
                               ByVal server As String, ByVal port As Integer, _
                               Optional ByVal credentials As NetworkCredential = Nothing)

        Dim myMessage As MailMessage = Nothing
        Dim client As SmtpClient = Nothing

        Try

            myMessage = New MailMessage(from, [to], subject, body)
            myMessage.IsBodyHtml = isBodyHtml

            ' The attachment belongs to the caller and is added as given; Nothing sends the
            ' message without one.
            If Not IsNothing(attachment) Then
                myMessage.Attachments.Add(attachment)
            End If

            client = New SmtpClient(server, port)

            If credentials IsNot Nothing Then
                client.Credentials = credentials
            End If

            client.Send(myMessage)

            ' Unlike the path overloads, nothing here disposes the attachment or the collection
            ' directly; only the message is disposed.
            myMessage.Dispose()
            myMessage = Nothing

            client = Nothing

        Catch

            If Not IsNothing(myMessage) Then myMessage.Dispose()
            myMessage = Nothing

            client = Nothing

            Throw

        End Try

    End Sub

End Class
End Namespace

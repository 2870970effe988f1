Imports System.IO
Imports System.Net.Mail
Imports System.Threading
Imports quarimex.Core.Web.Net
Imports Xunit

''' <summary>
''' Sends to Python's SMTP debugging server, started by the test command on 127.0.0.1:SMTP_PORT with
''' its output in SMTP_LOG.
''' </summary>
Public Class MailTests

    ''' <summary>
    ''' SMTP_PORT falls back to 2525; CInt throws if the variable holds something that is not a
    ''' number.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("SMTP_PORT"), "2525"))
    Private Shared ReadOnly LogPath As String = If(Environment.GetEnvironmentVariable("SMTP_LOG"), "/tmp/quarimex-smtp.log")

    ''' <summary>The message with that subject as the server printed it, or "" when none came.</summary>
    Friend Shared Function Received(ByVal subject As String) As String
        ' The server writes its log on its own, so this polls 50 times with 100 ms pauses, about 5
        ' seconds in all, before it gives "".
        For i As Integer = 1 To 50
            ' This throws if the server has not yet made the log file.
            Dim log As String = File.ReadAllText(LogPath)
            Dim at As Integer = log.IndexOf("Subject: " & subject, StringComparison.Ordinal)
            ' Both the subject and a later END MESSAGE must be present, so a message that is still
            ' being written is not returned.
            If at >= 0 AndAlso log.IndexOf("END MESSAGE", at, StringComparison.Ordinal) > 0 Then
                ' The search goes backward from the subject to the start of its block; the result
                ' runs from MESSAGE FOLLOWS up to, but not including, END MESSAGE.
                Dim start As Integer = log.LastIndexOf("MESSAGE FOLLOWS", at, StringComparison.Ordinal)
                Return log.Substring(start, log.IndexOf("END MESSAGE", at, StringComparison.Ordinal) - start)
            End If
            Thread.Sleep(100)
        Next
        Return ""
    End Function

    Private Shared Function Attachment(ByVal content As String) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(path, content)
        Return path
    End Function

    ''' <summary>
    ''' Attachments travel base64-encoded in the message, so the content is compared in that form,
    ''' from its UTF-8 bytes.
    ''' </summary>
    Private Shared Function Base64(ByVal content As String) As String
        Return System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(content))
    End Function

    <Fact>
    Public Sub EachFormDeliversItsMessageAndAttachments()
        ' A GUID subject lets Received find only this message in a log that all runs share.
        Dim subject As String = "list " & Guid.NewGuid().ToString("N")
        Dim first As String = Attachment("recibo uno")
        Mail.SendMail("portal@empresa.com.mx", "ana@empresa.com.mx", subject, False, "Recibos adjuntos",
                      {first, "  ", Attachment("recibo dos")}, "127.0.0.1", Port)
        ' Overwriting the first attachment checks that SendMail closed it after sending.
        File.WriteAllText(first, "released")
        Dim message As String = Received(subject)
        Assert.Contains("To: ana@empresa.com.mx", message)
        Assert.Contains(Base64("recibo uno"), message)
        Assert.Contains(Base64("recibo dos"), message)
        ' Splitting on the content type gives one more piece than there are matches, so 2 here
        ' means the blank "  " entry was skipped and only the two real files were attached.
        Assert.Equal(2, message.Split({"application/octet-stream"}, StringSplitOptions.None).Length - 1)

        subject = "single " & Guid.NewGuid().ToString("N")
        Mail.SendMail("portal@empresa.com.mx", "ana@empresa.com.mx", subject, True, "<b>Recibo</b>", Attachment("recibo tres"), "127.0.0.1", Port, 10)
        Assert.Contains(Base64("recibo tres"), Received(subject))
        ' The True flag sends the body as text/html.
        Assert.Contains("text/html", Received(subject))

        subject = "attachment " & Guid.NewGuid().ToString("N")
        ' This form takes a ready-made Attachment, here built over an in-memory stream.
        Mail.SendMail("portal@empresa.com.mx", "ana@empresa.com.mx", subject, False, "Recibo",
                      New Attachment(New MemoryStream(System.Text.Encoding.UTF8.GetBytes("recibo cuatro")), "recibo.txt"), "127.0.0.1", Port)
        Assert.Contains(Base64("recibo cuatro"), Received(subject))
    End Sub

    <Fact>
    Public Sub AMissingAttachmentOrServerThrowsAndSendsNothing()
        Dim subject As String = "missing " & Guid.NewGuid().ToString("N")
        Dim opened As String = Attachment("")
        Dim missing As String = opened & ".missing"
        ' The missing second path throws FileNotFoundException, and the first file is already open
        ' at that point.
        Assert.Throws(Of FileNotFoundException)(Sub() Mail.SendMail("a@b.mx", "c@d.mx", subject, False, "x", {opened, missing}, "127.0.0.1", Port))
        ' The write succeeds only if the failed send closed the first file.
        File.WriteAllText(opened, "released")
        Assert.Throws(Of FileNotFoundException)(Sub() Mail.SendMail("a@b.mx", "c@d.mx", subject, False, "x", missing, "127.0.0.1", Port))
        Dim marker As String = "marker " & Guid.NewGuid().ToString("N")
        ' Waiting for a later marker message gives any earlier send time to reach the log before
        ' the test checks that the failed subject is absent.
        Mail.SendMail("a@b.mx", "c@d.mx", marker, False, "x", CType(Nothing, String()), "127.0.0.1", Port)
        Assert.NotEqual("", Received(marker))
        Assert.DoesNotContain(subject, File.ReadAllText(LogPath))

        ' Nothing is expected to listen on port 1, so the connection fails with SmtpException.
        Assert.Throws(Of SmtpException)(Sub() Mail.SendMail("a@b.mx", "c@d.mx", "x", False, "x", CType(Nothing, Attachment), "127.0.0.1", 1))
    End Sub

End Class

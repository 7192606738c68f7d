Imports System.Net.Mail

Public Class Mailer
    ''' <summary>
    ''' Returns True once sent. On any failure it sets err_msg and returns False. mail_to and
    ''' mail_from are local parts only, because "@" plus mail_domain is appended to each. The
    ''' sender's display name falls back to mail_from when user_name is empty.
    ''' </summary>
    Public Shared Function SendExchangeMail(ByVal subject As String, ByVal body As String, ByVal mail_to As String, ByVal user_name As String, ByVal mail_from As String, ByVal mail_domain As String, ByRef err_msg As String, Optional ByVal stream As System.IO.Stream = Nothing, Optional ByVal file_name As String = Nothing) As Boolean
        Try
            Dim mail_item As New System.Net.Mail.MailMessage()
            mail_item.To.Add(New System.Net.Mail.MailAddress(mail_to + "@" + mail_domain))
            mail_item.From = New System.Net.Mail.MailAddress(mail_from + "@" + mail_domain, CStr(IIf(user_name <> "", user_name, mail_from)))
            mail_item.Subject = subject
            mail_item.Body = body
            mail_item.IsBodyHtml = True
            If (stream Is Nothing = False) Then
                ' The attachment reads the caller's stream under file_name; no attachment is added
                ' when stream is Nothing.
                mail_item.Attachments.Add(New System.Net.Mail.Attachment(stream, file_name))
            End If
            ' The parameterless SmtpClient takes its host, port and credentials from the
            ' application's mail settings configuration.
            Using SmtpMail As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient()
                SmtpMail.Send(mail_item)
            End Using
            Return True
        Catch ex As Exception
            err_msg = ex.Message
            Return False
        End Try
    End Function
End Class

' Sends one plain-text email over SMTP with MailKit, decrypting the stored password through
' CryptoHelper just before authenticating.
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

Public Class MailSender
    Public Shared Function Send(settings As MailSettings, subject As String, body As String) As Boolean
        ' Inactive settings return False, the same result as a failure.
        If Not settings.Active Then Return False

        Try
            Dim message As New MimeMessage()
            message.From.Add(MailboxAddress.Parse(settings.FromAddress))
            message.To.Add(MailboxAddress.Parse(settings.ToAddress))
            message.Subject = subject
            message.Body = New TextPart("plain") With {.Text = body}

            Using client As New SmtpClient()
                client.Connect(settings.Host, settings.Port, SecureSocketOptions.Auto)
                client.Authenticate(settings.User, CryptoHelper.Decrypt(settings.EncPassword))
                client.Send(message)
                client.Disconnect(True)
            End Using

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

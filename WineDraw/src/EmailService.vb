Imports System.Net.Mail
Imports Microsoft.AspNet.Identity

''' <summary>
''' Sends through the SMTP server and sender that Web.config's mailSettings name.
''' </summary>
Public Class EmailService
    Implements IIdentityMessageService

    Public Async Function SendAsync(message As IdentityMessage) As Task Implements IIdentityMessageService.SendAsync
        Using client As New SmtpClient(), mail As New MailMessage With {.Subject = message.Subject, .Body = message.Body}
            mail.To.Add(message.Destination)
            Await client.SendMailAsync(mail)
        End Using
    End Function
End Class

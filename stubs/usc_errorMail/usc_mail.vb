' Stand-in for the vendor's error-mail library usc_errorMail, which can't be had: only what
' MonitorService calls. It really sends the mail with System.Net.Mail through the SMTP server, port
' and sender that the program's config names (system.net/mailSettings/smtp).
Public Class usc_mail

    Public Enum MailType
        Errormail
    End Enum

    ''' <summary>
    ''' The caller hands in its settings folder; the stand-in takes its mail settings from the
    ''' program's config instead.
    ''' </summary>
    Public Sub New(ByVal path As String)
    End Sub

    ''' <summary>
    ''' Mono's MailMessage takes no sender from the config, so it is read here. A failed send throws,
    ''' as SmtpClient does.
    ''' </summary>
    Public Sub sendMail(ByVal type As MailType, ByVal subject As String, ByVal body As String, ByVal recipient As String)
        Dim smtp As SmtpSection = ConfigurationManager.GetSection("system.net/mailSettings/smtp")

        Using client As New SmtpClient()
            client.Send(New MailMessage(smtp.From, recipient, subject, body))
        End Using
    End Sub
End Class

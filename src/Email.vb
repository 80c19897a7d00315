''' <summary>
''' Sends one mail through System.Web.Mail, taking a missing server, sender or subject from the
''' SMTPServer, DefaultSender and DefaultSubject app settings. The server is set on the shared
''' SmtpMail class just before the send. The result is True on success and False when sending raises
''' HttpException; other exceptions propagate.
''' </summary>
Public Class Email

    Public Shared Function SendEmail(ByVal toAddress As String, ByVal msg As String, _
                ByVal Optional subject As String = Nothing, ByVal Optional cc As String = Nothing, _
                ByVal Optional From As String = Nothing, ByVal Optional smtpServer As String = Nothing, _
                        ByVal Optional mode As System.Web.Mail.MailFormat = Nothing) As Boolean

        If smtpServer = Nothing Then
            smtpServer = System.Configuration.ConfigurationSettings.AppSettings("SMTPServer")
            If smtpServer.Length = 0 Then smtpServer = Nothing
        End If
        If From = Nothing Then From = System.Configuration.ConfigurationSettings.AppSettings("DefaultSender")
        If subject = Nothing Then subject = System.Configuration.ConfigurationSettings.AppSettings("DefaultSubject")
        Dim retVal As Boolean = False
        Dim mailMsg As New System.Web.Mail.MailMessage
        mailMsg.To = toAddress
        mailMsg.From = From
        mailMsg.Cc = cc
        mailMsg.Subject = subject
        ' Left as Nothing, mode is the MailFormat zero value, Text.
        mailMsg.BodyFormat = mode
        mailMsg.Body = msg
        Try
            System.Web.Mail.SmtpMail.SmtpServer = smtpServer
            System.Web.Mail.SmtpMail.Send(mailMsg)
            retVal = True
        Catch e As System.Web.HttpException
        End Try
        Return retVal
    End Function

End Class

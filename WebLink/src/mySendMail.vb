Imports System.Net
Imports System.Net.Mail

Public Class mySendMail
    ''' <summary>
    ''' Sends one HTML message to a single recipient. It authenticates as senderEmail, which is also
    ''' used as the From address. A malformed toAddress or senderEmail throws FormatException from
    ''' MailAddress. Send failures surface as exceptions to the caller.
    ''' </summary>
    Public Sub SendMessage(ByVal subject As String, _
                   ByVal messageBody As String, _
                   ByVal fromAddress As String, _
                   ByVal toAddress As String, _
                   ByVal ccAddress As String, _
                   ByVal attachfilepath As String, _
                   ByVal smtpServer As String, _
                   ByVal portNumber As Integer, _
                   ByVal senderEmail As String, _
                   ByVal senderPassword As String, _
                   ByVal useSSL As Boolean, _
                   ByVal useSPA As Boolean)

        Dim smtp As New SmtpClient(smtpServer)
        ' With System.Net.Mail, EnableSsl upgrades the connection with STARTTLS; it does not open
        ' an implicit TLS connection.
        smtp.EnableSsl = useSSL

        ' STEP 1: Compose Email
        ' Set the recipient address of the mail message
        Dim MyRecipient As New System.Net.Mail.MailAddress(toAddress)
        Dim mailMessage As New MailMessage

        mailMessage.[To].Add(MyRecipient)
        ' Set the sender address of the mail message             
        mailMessage.From = New MailAddress(senderEmail)
        ' Set the subject and body of the mail message
        mailMessage.IsBodyHtml = True
        mailMessage.Subject = subject
        mailMessage.Body = messageBody

        ' Step 2: Configure the SMTP Client
        smtp.Credentials = New NetworkCredential(senderEmail, senderPassword)
        smtp.DeliveryMethod = SmtpDeliveryMethod.Network
        smtp.Port = portNumber

        ' Step 3: Send the MailMessage object, then release it and the server connection.
        Try
            smtp.Send(mailMessage)
        Finally
            mailMessage.Dispose()
            smtp.Dispose()
        End Try

    End Sub
    Public Sub SendMessage2(ByVal subject As String, _
                 ByVal messageBody As String, _
                 ByVal fromAddress As String, _
                 ByVal toAddress As String, _
                 ByVal ccAddress As String, _
                 ByVal attachfilepath As String, _
                 ByVal smtpServer As String, _
                 ByVal portNumber As Integer, _
                 ByVal senderEmail As String, _
                 ByVal senderPassword As String, _
                 ByVal useSSL As Boolean, _
                 ByVal useSPA As Boolean)

        Dim smtp As New SmtpClient(smtpServer)
        ' Always connects on port 587, the mail submission port.
        smtp.Port = 587

        ' STEP 1: Compose Email
        ' Set the recipient address of the mail message

        Dim MyRecipient As New System.Net.Mail.MailAddress(toAddress)
        Dim mailMessage As New MailMessage

        mailMessage.[To].Add(MyRecipient)
        ' Set the sender address of the mail message             
        mailMessage.From = New MailAddress(senderEmail)
        ' Set the subject and body of the mail message
        mailMessage.IsBodyHtml = True
        mailMessage.Subject = subject
        mailMessage.Body = messageBody

        ' This must come before Credentials, because setting UseDefaultCredentials replaces
        ' whatever credentials were set earlier.
        smtp.UseDefaultCredentials = False
        smtp.Credentials = New NetworkCredential(senderEmail, senderPassword)


        smtp.EnableSsl = useSSL
        Try
            smtp.Send(mailMessage)
        Finally
            mailMessage.Dispose()
            smtp.Dispose()
        End Try

    End Sub

    Public Shared Function ValidateServerCertificate() As Boolean
        'Don't use the following code in production. Instead, implement some validation of the callback.
        Return True
    End Function
    ''' <summary>
    ''' Certificate check callback: accepts a server certificate only when there are no policy
    ''' errors. Any error is written to the console and rejected.
    ''' </summary>
    Public Shared Function ValidateServerCertificate(ByVal sender As Object, _
                   ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
                   ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
                   ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        If sslPolicyErrors = Net.Security.SslPolicyErrors.None Then
            Return True
        Else
            Console.WriteLine("Certificate error: {0}", sslPolicyErrors)
            ' Do not allow this client to communicate with unauthenticated servers.
            Return False
        End If
    End Function
End Class

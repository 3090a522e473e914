''' <summary>
''' Mail goes to an SMTP server on this machine: the one the test's config names (port 2525), and
''' the submission port that SendMessage2 always uses.
''' </summary>
Public Class MailTests
    Implements IDisposable
    ''' <summary>
    ''' Listens on the port named by the test configuration's mail settings, so mail sent without an
    ''' explicit server arrives here.
    ''' </summary>
    Private ReadOnly server As New SmtpSink(2525)

    Public Sub New()
        ' Mono's SmtpClient finds the config's mail settings only once System.Configuration is
        ' loaded, as it always is under the web host.
        Assert.NotNull(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener frees port 2525 for the next test's sink.
        server.Dispose()
    End Sub

    <Fact>
    Public Sub Notification_GoesThroughTheConfiguredServer()
        ' The zone text and duration appear word for word in the body; an unparseable recipient
        ' makes the method return False instead of throwing.
        Assert.True(New SMTP_email().sendNotificationEmail("ops@example.com", "3 (Lobby)", "2 hours"))
        Dim mail As String = Assert.Single(server.Messages)
        Assert.Contains("RCPT TO:<ops@example.com>", mail)
        Assert.Contains("Subject: Override started at ", mail)
        Assert.Contains("Override started on Zone 3 (Lobby). Scheduled to last 2 hours", mail)
        Assert.False(New SMTP_email().sendNotificationEmail("not an address", "3 (Lobby)", "2 hours"))
    End Sub

    <Fact>
    Public Sub GenericMail_CarriesItsAttachmentAndFailsWithoutTheFile()
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "invoice-" & Guid.NewGuid.ToString("N") & ".txt")
        IO.File.WriteAllText(sFile, "invoice text")
        Assert.True(New SMTP_email().sendGenericEmailwithAttachment("ops@example.com", "Invoices", "See attached", sFile))
        Dim mail As String = Assert.Single(server.Messages)
        Assert.Contains("Subject: Invoices", mail)
        Assert.Contains("filename=" & IO.Path.GetFileName(sFile), mail)
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("invoice text")), mail)
        ' A missing attachment file fails before anything is sent, so the sink still holds only
        ' the first message.
        Assert.False(New SMTP_email().sendGenericEmailwithAttachment("ops@example.com", "Invoices", "See attached", sFile & ".missing"))
        Assert.Single(server.Messages)
    End Sub

    <Fact>
    Public Sub SendMessage_UsesTheGivenServerAndSendMessage2ThePort587()
        Dim sender As New mySendMail
        sender.SendMessage("Hello", "<b>Hi</b>", "", "to@example.com", "", "", "127.0.0.1", 2525, "from@example.com", "pw", False, False)
        Dim mail As String = Assert.Single(server.Messages)
        Assert.Contains("MAIL FROM:<from@example.com>", mail)
        Assert.Contains("RCPT TO:<to@example.com>", mail)
        Assert.Contains("text/html", mail)

        ' SendMessage2 is handed port 2525 but is expected at this second sink on 587, so that
        ' sink must be listening during the call.
        Using submission As New SmtpSink(587)
            sender.SendMessage2("Hello again", "<b>Hi</b>", "", "to@example.com", "", "", "127.0.0.1", 2525, "from@example.com", "pw", False, False)
            Assert.Contains("Subject: Hello again", Assert.Single(submission.Messages))
        End Using
        ' Unlike the SMTP_email methods, SendMessage lets a malformed address escape as
        ' FormatException.
        Assert.Throws(Of FormatException)(Sub() sender.SendMessage("x", "y", "", "not an address", "", "", "127.0.0.1", 2525, "from@example.com", "pw", False, False))
    End Sub
End Class

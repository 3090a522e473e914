' Builds plain-text emails from a fixed sender address and sends them through a default-configured
' SmtpClient, either as a zone override notice or as an arbitrary message with one file attached.
' Both functions return True on success and turn any exception into False instead of throwing.
Imports Microsoft.VisualBasic
Imports System
Imports System.web.UI.WebControls
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.UI.Page
Imports System.Web.HttpApplicationState
Imports System.Web
Imports ZoneDialDB
Imports System.Net.Mail


Public Class SMTP_email

    ''' <summary>
    ''' Returns True only after Send completes; if anything throws, the Catch swallows it and the
    ''' function ends without Return, so VB yields the Boolean default False.
    ''' </summary>
    Public Function sendNotificationEmail(ByVal sRecipient As String, ByVal sZone As String, ByVal sDuration As String) As Boolean

        Try
            Dim bRetVal As Boolean = False

            Dim Mail As New System.Net.Mail.MailMessage("zonedial@mailer.example", sRecipient)
            Mail.Subject = "Override started at " & DateTime.Now
            Mail.Body = "Override started on Zone " & sZone & ". Scheduled to last " & sDuration

            ' The parameterless SmtpClient reads its host and delivery settings from the
            ' application's mail configuration.
            Dim smtp As New System.Net.Mail.SmtpClient
            smtp.Send(Mail)
            bRetVal = True
            Return bRetVal
        Catch ex As Exception
            'unable to send email
        Finally
        End Try

    End Function

    Public Function sendGenericEmailwithAttachment(ByVal sRecipient As String, ByVal sSubject As String, ByVal sBody As String, ByVal sAttachmentFile As String) As Boolean

        Try
            Dim bRetVal As Boolean = False

            Dim Mail As New System.Net.Mail.MailMessage("zonedial@mailer.example", sRecipient)
            Dim attachment As System.Net.Mail.Attachment
            ' A missing or unreadable path makes this throw, giving False before any send is
            ' attempted.
            attachment = New System.Net.Mail.Attachment(sAttachmentFile)
            Mail.Subject = sSubject
            Mail.Body = sBody
            Mail.Attachments.Add(attachment)

            Dim smtp As New System.Net.Mail.SmtpClient
            ' Disposing the message closes the attachment's file, sent or not.
            Try
                smtp.Send(Mail)
            Finally
                Mail.Dispose()
                smtp.Dispose()
            End Try

            bRetVal = True
            Return bRetVal
        Catch ex As Exception
            'unable to send email
        Finally
        End Try

    End Function

End Class

' Sends one email over SMTP. Callers fill an SmtpMailMessage and an SmtpMailServer and pass both
' to the shared SendMail, which builds the message, attaches a file if one is given, configures
' the client and sends. Success and any exception are both written through ErrorLog.Log rather
' than raised, so callers get no result back.
Imports System.Net.Mail

Public Class ClassMail

#Region "Objects"

    Public Class SmtpMailMessage
        Public [To] As String
        Public [From] As String
        Public Subject As String
        Public Body As String
        Public BodyHtml As String
        Public AttachmentPath As String
    End Class

    Public Class SmtpMailServer
        Public Host As String
        ''' <summary>
        ''' Held as text and converted to an integer when assigned to SmtpClient.Port; non-numeric
        ''' text throws inside SendMail and ends up logged as a failure.
        ''' </summary>
        Public Port As String
        Public Usr As String
        Public Pwd As String
        Public Ssl As Boolean
    End Class

#End Region

#Region "Functies"

    Public Shared Sub SendMail(ByVal Mail As SmtpMailMessage, ByVal Server As SmtpMailServer)
        Try
            Dim mailmessage As New MailMessage(Mail.From, Mail.To)
            mailmessage.Subject = Mail.Subject
            mailmessage.Body = Mail.Body

            ' In VB a Nothing string compares equal to "", so a path that is either empty or
            ' Nothing skips the attachment; the file is always sent as application/octet-stream.
            If Mail.AttachmentPath <> "" Then
                Dim att = New System.Net.Mail.Attachment(Mail.AttachmentPath, "application/octet-stream")
                mailmessage.Attachments.Add(att)
            End If

            Dim impersonatedsmtpclient As New SmtpClient(Server.Host)
            impersonatedsmtpclient.Port = Server.Port
            impersonatedsmtpclient.EnableSsl = Server.Ssl

            ' Len of Nothing is 0, so credentials are set only when a user or password is present;
            ' with both blank the client's Credentials stay unset.
            If Len(Server.Usr) + Len(Server.Pwd) > 0 Then
                ' determine client user
                impersonatedsmtpclient.Credentials = New System.Net.NetworkCredential(Server.Usr, Server.Pwd)
            End If
            ' send message
            impersonatedsmtpclient.Send(mailmessage)
            ErrorLog.Log("Message sent to " & mailmessage.To.ToString)
            impersonatedsmtpclient.Dispose()
            mailmessage.Dispose()
        Catch ex As Exception
            ' failed to send
            ErrorLog.Log("Failed to send email message: " & ex.Message)
        End Try
    End Sub

#End Region

End Class

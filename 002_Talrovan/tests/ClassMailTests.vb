''' <summary>
''' Each test starts the SMTP stand-in (stubs/smtp, copied beside this assembly) on a free loopback
''' port with its own mail folder, and stops it afterwards.
''' </summary>
Public Class ClassMailTests
    Implements IDisposable

    ''' <summary>
    ''' Unique to each test instance, so mail from other tests never appears here.
    ''' </summary>
    Private ReadOnly sMailFolder As String = Path.Combine(Path.GetTempPath(), "talrovan-mail-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Port stays unset here and is filled in once a free one is found.
    ''' </summary>
    Private ReadOnly oServer As New ClassMail.SmtpMailServer With {.Host = "127.0.0.1", .Usr = "lab", .Pwd = "secret", .Ssl = False}
    Private ReadOnly pStub As Process

    ''' <summary>
    ''' Binding to port 0 lets the system choose a free port. The listener is stopped at once so the
    ''' stub can take that port.
    ''' </summary>
    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        oServer.Port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port.ToString()
        probe.Stop()
        Dim sStub As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SmtpStub.exe")
        ' The stub gets the port and the folder where it saves each mail it receives.
        pStub = Process.Start(New ProcessStartInfo("mono", """" & sStub & """ " & oServer.Port & " """ & sMailFolder & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Waiting for this line keeps a test from connecting before the stub listens.
        pStub.StandardOutput.ReadLine() ' "listening on ..." once it accepts connections
    End Sub

    Private Function NewMessage(ByVal sAttachmentPath As String) As ClassMail.SmtpMailMessage
        Return New ClassMail.SmtpMailMessage With {.From = "monitor@lab.test", .To = "admin@lab.test",
            .Subject = "OL Monitor report", .Body = "All settings backed up.", .AttachmentPath = sAttachmentPath}
    End Function

    <Fact>
    Public Sub SendMailDeliversWithAndWithoutAttachment()
        ' An empty AttachmentPath sends the message without an attachment.
        ClassMail.SendMail(NewMessage(""), oServer)
        ' Single also checks that exactly one mail was saved.
        Dim sMail As String = File.ReadAllText(Directory.GetFiles(sMailFolder).Single())
        ' The stub records the envelope recipient and the authenticated user as X- headers.
        Assert.Contains("X-Envelope-To: admin@lab.test", sMail)
        Assert.Contains("X-Auth-User: lab", sMail)
        Assert.Contains("Subject: OL Monitor report", sMail)
        Assert.Contains("All settings backed up.", sMail)

        Dim sAttachment As String = Path.Combine(sMailFolder, "OlMon.ini")
        File.WriteAllText(sAttachment, "[Main]")
        ClassMail.SendMail(NewMessage(sAttachment), oServer)
        Assert.Equal(2, Directory.GetFiles(sMailFolder, "*.eml").Length)
        ' The stub numbers its files, so the second mail ends in -2.eml.
        sMail = File.ReadAllText(Directory.GetFiles(sMailFolder, "*-2.eml").Single())
        Assert.Contains("Subject: OL Monitor report", sMail)
        Assert.Contains("All settings backed up.", sMail)
        Assert.Contains("filename=OlMon.ini", sMail)
        ' The attachment's bytes appear Base64-encoded in the mail.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("[Main]")), sMail)
    End Sub

    <Fact>
    Public Sub SendMailDeliversWithoutUserAndPassword()
        oServer.Usr = ""
        oServer.Pwd = ""
        ClassMail.SendMail(NewMessage(""), oServer)
        ' Empty credentials and never-set credentials both send without authenticating.
        ClassMail.SendMail(NewMessage(""), New ClassMail.SmtpMailServer With {.Host = oServer.Host, .Port = oServer.Port})
        Dim sMails() As String = Directory.GetFiles(sMailFolder, "*.eml")
        Assert.Equal(2, sMails.Length)
        Assert.All(sMails, Sub(s) Assert.Contains("X-Envelope-To: admin@lab.test", File.ReadAllText(s)))
        Assert.All(sMails, Sub(s) Assert.DoesNotContain("X-Auth-User: lab", File.ReadAllText(s)))
    End Sub

    <Fact>
    Public Sub SendMailLogsWhyItFailed()
        Dim oLog As New ErrorLog("TalrovanMailTests")
        Try
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            ' Same free-port step, but nothing is started on the port, so the send must fail.
            oServer.Port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port.ToString()
            probe.Stop()
            ClassMail.SendMail(NewMessage(""), oServer) ' nothing listens on that port
            ' SendMail does not throw; it logs the reason after the fixed text, and \S checks that
            ' the reason is not blank.
            Assert.Matches("\|Failed to send email message: \S", File.ReadAllText(oLog.pLogPath))
        Finally
            ' Removes the log folder so later runs start without old lines.
            Directory.Delete(Path.GetDirectoryName(oLog.pLogPath), True)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The stub does not stop on its own. Waiting for it to exit before deleting the folder
        ' lets it release its files.
        pStub.Kill()
        pStub.WaitForExit()
        Directory.Delete(sMailFolder, True)
    End Sub

End Class

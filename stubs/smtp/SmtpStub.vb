' Stand-in for the outside SMTP mail server that ClassMail.SendMail (002_Talrovan) sends through. It
' listens on loopback only and speaks enough SMTP for System.Net.Mail.SmtpClient: EHLO/HELO, AUTH
' LOGIN or PLAIN (any user is accepted), MAIL, RCPT, DATA, RSET, NOOP and QUIT. Each message it
' receives is saved as a .eml file, after X-Envelope-From, X-Envelope-To and X-Auth-User lines.
' Usage: mono SmtpStub.exe [port] [folder]; without arguments the port comes from SMTP_STUB_PORT
' (else 2525) and the folder from SMTP_STUB_DIR (else "mail").
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module SmtpStub

    Private iCount As Integer = 0

    Sub Main(ByVal args As String())
        Dim sPort As String = If(args.Length > 0, args(0), If(Environment.GetEnvironmentVariable("SMTP_STUB_PORT"), "2525"))
        Dim sFolder As String = If(args.Length > 1, args(1), If(Environment.GetEnvironmentVariable("SMTP_STUB_DIR"), "mail"))
        Directory.CreateDirectory(sFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(sPort))
        listener.Start()
        Console.WriteLine("SMTP stand-in listening on 127.0.0.1:" & sPort & ", saving to " & Path.GetFullPath(sFolder))
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(client.GetStream(), sFolder)
                Catch ex As Exception
                    Console.WriteLine("Connection ended: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(ByVal stream As NetworkStream, ByVal sFolder As String)
        Dim reader As New StreamReader(stream, Encoding.UTF8)
        Dim writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
        Dim sFrom As String = ""
        Dim sUser As String = ""
        Dim lsTo As New List(Of String)
        writer.WriteLine("220 localhost SMTP stand-in ready")
        Do
            Dim sLine As String = reader.ReadLine()
            If sLine Is Nothing Then Exit Do
            Dim sWords() As String = sLine.Split(" "c)
            Select Case sWords(0).ToUpperInvariant()
                Case "EHLO"
                    writer.WriteLine("250-localhost")
                    writer.WriteLine("250 AUTH LOGIN PLAIN")
                Case "HELO"
                    writer.WriteLine("250 localhost")
                Case "AUTH"
                    Select Case If(sWords.Length > 1, sWords(1).ToUpperInvariant(), "")
                        Case "PLAIN"
                            ' PLAIN carries authzid NUL user NUL password in one base64 answer.
                            sUser = FromBase64(If(sWords.Length > 2, sWords(2), Ask(reader, writer, ""))).Split(ChrW(0))(1)
                            writer.WriteLine("235 Authentication successful")
                        Case "LOGIN"
                            sUser = FromBase64(If(sWords.Length > 2, sWords(2), Ask(reader, writer, "VXNlcm5hbWU6")))
                            Ask(reader, writer, "UGFzc3dvcmQ6")
                            writer.WriteLine("235 Authentication successful")
                        Case Else
                            writer.WriteLine("504 Unrecognized authentication type")
                    End Select
                Case "MAIL"
                    sFrom = Address(sLine)
                    lsTo.Clear()
                    writer.WriteLine("250 OK")
                Case "RCPT"
                    lsTo.Add(Address(sLine))
                    writer.WriteLine("250 OK")
                Case "DATA"
                    If lsTo.Count = 0 Then
                        writer.WriteLine("503 Need RCPT first")
                    Else
                        writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        writer.WriteLine("250 OK saved as " & Save(reader, sFolder, sFrom, lsTo, sUser))
                        lsTo.Clear()
                    End If
                Case "RSET"
                    sFrom = ""
                    lsTo.Clear()
                    writer.WriteLine("250 OK")
                Case "NOOP"
                    writer.WriteLine("250 OK")
                Case "QUIT"
                    writer.WriteLine("221 Bye")
                    Exit Do
                Case Else
                    writer.WriteLine("502 Command not implemented")
            End Select
        Loop
    End Sub

    ' Reads the message up to the line holding a single dot, undoes the dot-stuffing and writes it out.
    Private Function Save(ByVal reader As StreamReader, ByVal sFolder As String, ByVal sFrom As String, ByVal lsTo As List(Of String), ByVal sUser As String) As String
        Dim sb As New StringBuilder
        sb.Append("X-Envelope-From: " & sFrom & vbCrLf)
        sb.Append("X-Envelope-To: " & String.Join(", ", lsTo) & vbCrLf)
        sb.Append("X-Auth-User: " & sUser & vbCrLf)
        Do
            Dim sLine As String = reader.ReadLine()
            If sLine Is Nothing OrElse sLine = "." Then Exit Do
            If sLine.StartsWith(".") Then sLine = sLine.Substring(1)
            sb.Append(sLine & vbCrLf)
        Loop
        iCount += 1
        Dim sFile As String = Path.Combine(sFolder, Now.ToString("yyyyMMdd-HHmmss") & "-" & iCount & ".eml")
        File.WriteAllText(sFile, sb.ToString())
        Console.WriteLine("Saved " & sFile)
        Return Path.GetFileName(sFile)
    End Function

    Private Function Ask(ByVal reader As StreamReader, ByVal writer As StreamWriter, ByVal sPrompt As String) As String
        writer.WriteLine("334 " & sPrompt)
        Return reader.ReadLine()
    End Function

    Private Function FromBase64(ByVal sText As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(sText))
    End Function

    ' "MAIL FROM:<a@b>" or "RCPT TO:<a@b>": the address between the angle brackets.
    Private Function Address(ByVal sLine As String) As String
        Dim iStart As Integer = sLine.IndexOf("<") + 1
        If iStart = 0 Then Return sLine.Substring(sLine.IndexOf(":") + 1).Trim()
        Return sLine.Substring(iStart, sLine.IndexOf(">") - iStart)
    End Function

End Module

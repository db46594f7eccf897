''' <summary>
''' Starts an executable through the shell and blocks until that process exits, reporting failures
''' through SLError and progress through SLLog. Launch uses its argument when it is non-empty and
''' otherwise falls back to the ExePath property. If neither is set, or the chosen file does not
''' exist, it raises SLError and returns False. Arguments are passed on unchanged. True means the
''' process started and exited, not that it succeeded, because its exit code is never read. Any
''' exception is reported through SLError and gives False.
''' </summary>
Public Class SetupLaunch
    Public Event SLError(ByVal sMsg As String, ByRef ex As Exception)
    Public Event SLLog(ByVal sMsg As String)
    Public Property ExePath As String

    Public Function Launch(Optional ByVal sExePath As String = "", Optional ByVal sArguments As String = "") As Boolean
        Try
            If sExePath Is Nothing OrElse sExePath = "" Then
                If ExePath Is Nothing OrElse ExePath = "" Then
                    RaiseEvent SLError("No exe file specified", New Exception)
                    Return False
                Else
                    sExePath = ExePath
                End If
            End If
            If sExePath Is Nothing OrElse Not System.IO.File.Exists(sExePath) Then
                RaiseEvent SLError("The exe file specified did not exist: " & sExePath, New Exception)
                Return False
            End If
            Dim pr As New ProcessStartInfo
            If sExePath Is Nothing OrElse sExePath = "" Then
                pr.FileName = ExePath
            Else
                pr.FileName = sExePath
            End If
            Dim lp As String = IO.Path.GetDirectoryName(pr.FileName)
            Debug.Print(lp)
            pr.Arguments = sArguments
            RaiseEvent SLLog("Launch: " & pr.FileName & pr.Arguments)
            pr.UseShellExecute = True
            Using cmd As New Process
                cmd.StartInfo = pr
                cmd.Start()
                cmd.WaitForExit()
            End Using
            RaiseEvent SLLog("Apparent launch success")
            Return True
        Catch ex As Exception
            RaiseEvent SLError("Error in Launch: " & ex.Message, ex)
        End Try
        Return False
    End Function

End Class

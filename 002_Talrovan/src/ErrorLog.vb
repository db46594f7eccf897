''' <summary>
''' Appends time-stamped lines to a log file and can delete it. The constructor takes the path from
''' the ErrorLogPath registry value under the application's HKEY_CURRENT_USER\Software key, or else
''' uses a machine-named errors.log in an AppData folder named after the application. It stores that
''' path both in the shared LogPath, used by Log and Wipe, and in the instance pLogPath, used by
''' pLog and pWipe. A failed wipe sets the shared DeletePending flag, and the next Log or pLog
''' retries the wipe first and writes its report ahead of the message. Logging returns False rather
''' than throwing.
''' </summary>
Public Class ErrorLog
    Private Shared LogPath As String
    Private mLogPath As String
    Private Shared DeletePending As Boolean = False

    Public Shared Function GetFormattedTime() As String
        Try
            GetFormattedTime = "|" & Format(Now, "hh:mm MM/dd") & "|"
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Function Log(ByVal strText As String) As Boolean
        Try
            Dim strExtra As String
            Dim streamW As System.IO.StreamWriter

            If DeletePending Then
                strExtra = strExtra & "Shared-log. Delete was pending, attempting..." & vbCrLf
                strExtra = strExtra & Wipe() & vbNewLine
            End If
            streamW = System.IO.File.AppendText(LogPath)
            If strExtra <> "" Then strText = strExtra & strText

            strText = GetFormattedTime() & strText
            streamW.WriteLine(strText)

            strText = ""
            streamW.Close()

            Log = True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function Wipe() As String

        Try
            If System.IO.File.Exists(LogPath) Then

                Wipe = Wipe & "Shared-Wipe Attempting to delete: " & LogPath & vbNewLine
                Kill(LogPath)
                Wipe = Wipe & LogPath & " deleted." & vbNewLine

            Else
                Wipe = Wipe & "The logfile: " & LogPath & " could not be found for deletion." & vbNewLine
            End If

            DeletePending = False
            Return Wipe
        Catch ex As Exception
            Debug.Print("Error on shared Wipe: " & ex.Message)
            Wipe = Wipe & "Error in Errorlog.Wipe: " & ex.Message & " DeletePending set to true."
            DeletePending = True
            Return Wipe
        End Try

    End Function

    Public Sub New(ByVal AppName As String)

        Try
            Dim sFullPath As String
            If AppName = "" Then
                AppName = ToString()
            End If
            sFullPath = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\" & AppName, "ErrorLogPath", "")
            If sFullPath = "" Then
                sFullPath = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
                If Not System.IO.Directory.Exists(sFullPath & "\" & AppName) Then
                    System.IO.Directory.CreateDirectory(sFullPath & "\" & AppName)
                End If

                sFullPath = sFullPath & "\" & AppName & "\" & Environment.MachineName & "_errors.log"
            End If
            ErrorLog.LogPath = sFullPath
            pLogPath = sFullPath
        Catch ex As Exception
        End Try

    End Sub


    Public Function pLog(ByVal strText As String) As Boolean
        Try
            Dim strExtra As String
            Dim streamW As System.IO.StreamWriter

            If DeletePending Then
                strExtra = strExtra & "Instance-log. Delete was pending, attempting..." & vbCrLf
                strExtra = strExtra & pWipe() & vbNewLine
            End If
            streamW = System.IO.File.AppendText(pLogPath)
            If strExtra <> "" Then strText = strExtra & strText

            strText = GetFormattedTime() & strText

            streamW.WriteLine(strText)

            strText = ""
            streamW.Close()

            pLog = True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function pWipe() As String

        Try
            If System.IO.File.Exists(pLogPath) Then

                pWipe = pWipe & "Instance-Wipe Attempting to delete: " & pLogPath & vbNewLine
                Kill(pLogPath)
                pWipe = pWipe & pLogPath & " deleted." & vbNewLine

            Else
                pWipe = pWipe & "The logfile: " & pLogPath & " could not be found for deletion." & vbNewLine
            End If

            DeletePending = False
            Return pWipe
        Catch ex As Exception
            Debug.Print("Error on pWipe: " & ex.Message)
            pWipe = pWipe & "Error in Instance-Errorlog.Wipe: " & ex.Message & " DeletePending set to true."
            DeletePending = True
            Return pWipe
        End Try

    End Function

    Public Property pLogPath() As String
        Get
            Return mLogPath
        End Get
        Set(value As String)
            mLogPath = value
        End Set
    End Property

End Class

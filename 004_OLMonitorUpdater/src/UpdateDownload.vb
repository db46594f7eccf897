' Downloads a file from a URL into a folder, by default the user's Downloads folder, and never
' replaces a file that already has the target name. The folder is found lazily through the
' DownLoadsFolder property and cached. The lookup first tries the Downloads subfolder of the user
' profile and otherwise asks the shell's known-folder API. Both download methods pick a free name,
' fetch the file with WebClient, record the saved path in LastDownLoadedFileName and return True.
' Every failure raises UDError and returns False.
Imports System.Net
Imports System.Runtime.InteropServices

Public Class UpdateDownload
    ''' <summary>
    ''' Known-folder ID passed to SHGetKnownFolderPath by GetDLFolderDll.
    ''' </summary>
    Private FolderDownloads As New Guid("374DE290-123F-4565-9164-39C4925E467B")
    <DllImport("shell32.dll")>
    Private Shared Function SHGetKnownFolderPath(<MarshalAs(UnmanagedType.LPStruct)> rfid As Guid, dwFlags As UInt32, hToken As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByRef pszPath As System.Text.StringBuilder) As Integer
    End Function
    Public Event UDError(ByVal sMsg As String, ByRef ex As Exception)
    Private Sub UDErrorHandler(ByVal sMsg As String, ByRef ex As Exception)

    End Sub

    Public Property DownLoadsFolder As String
        Get
            ' VB treats Nothing as equal to an empty string. So the first read, any read after a
            ' failed lookup, and any read after an empty value was set all call GetDownloadsFolder
            ' again.
            If _DownloadsFolder = "" Then _DownloadsFolder = GetDownloadsFolder()
            Return _DownloadsFolder
        End Get
        Set(value As String)
            _DownloadsFolder = value
        End Set
    End Property
    Private _DownloadsFolder As String
    Public Property LastDownLoadedFileName As String

    ''' <summary>
    ''' The profile's Downloads subfolder is used whenever it exists, and the shell is asked only
    ''' otherwise. On an exception it raises UDError and returns Nothing, which the property treats
    ''' as empty.
    ''' </summary>
    Public Function GetDownloadsFolder() As String
        Try

            Dim my_userProfileDir As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            Dim my_downloadFolderDir As String = my_userProfileDir & "\Downloads"
            If IO.Directory.Exists(my_downloadFolderDir) Then
                Return my_downloadFolderDir
            End If
            Return GetDLFolderDll()

        Catch ex As Exception
            RaiseEvent UDError("Error in: GetDownloadsFolder: " & ex.Message, ex)
        End Try
    End Function

    Private Function GetDLFolderDll() As String
        Try

            ' The builder starts with a capacity of 128, and its text after the call becomes the
            ' result; the call's return code is not checked.
            Dim folderPath As System.Text.StringBuilder = New System.Text.StringBuilder(128)
            SHGetKnownFolderPath(FolderDownloads, 0, IntPtr.Zero, folderPath)
            Return folderPath.ToString()
        Catch ex As Exception
            RaiseEvent UDError("Error in: GetDLFolderDll: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves under the fixed setup file name from Constants, not a name taken from the URL. Apart
    ''' from that it follows the same steps as DownLoadFile.
    ''' </summary>
    Public Function DownloadSetupFile(ByVal sTempLoc As String, ByVal sUrl As String) As Boolean
        Try
            ' set up download defaults
            If sTempLoc = "" Then sTempLoc = DownLoadsFolder
            If sTempLoc = "" Then
                RaiseEvent UDError("Unable to find downloads folder", New Exception)
                Return False
            End If
            If sUrl = "" Then
                RaiseEvent UDError("No url specified", New Exception)
                Return False
            End If
            sTempLoc &= "\" & Constants.OlMonitor1SetupFileName
            ' If the name is taken, " (1)" to " (99)" is inserted before the extension, e.g.
            ' setup.msi becomes setup (1).msi, or setup (2).msi if that name exists too. If all 99
            ' names exist, the loop ends on the (99) name anyway.
            If IO.File.Exists(sTempLoc) Then
                Dim sFile As String = ""
                For i As Integer = 1 To 99
                    sFile = IO.Path.GetDirectoryName(sTempLoc) & "\" & IO.Path.GetFileNameWithoutExtension(sTempLoc) _
                        & " (" & i.ToString & ")" & IO.Path.GetExtension(sTempLoc)
                    If Not IO.File.Exists(sFile) Then Exit For
                Next
                sTempLoc = sFile
            End If
            Using DLWeb As New WebClient()
                DLWeb.Headers.Add("User-Agent", "Mozilla/4.0 (compatible; MSIE 8.0)")
                ' DownloadFile blocks until the whole response has been written to sTempLoc.
                DLWeb.DownloadFile(New Uri(sUrl), sTempLoc)
            End Using
            ' The path is recorded only when the file is found afterwards, so after any failure
            ' LastDownLoadedFileName keeps its earlier value.
            If IO.File.Exists(sTempLoc) Then
                LastDownLoadedFileName = sTempLoc
                Return True
            Else
                RaiseEvent UDError("File downloaded without error but could not be found: " & sTempLoc, New Exception)
                Return False
            End If

        Catch ex As Exception
            RaiseEvent UDError("Error in: DownloadFile: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as DownloadSetupFile, except that the caller names the saved file. An empty URL or
    ''' file name is rejected before any network access.
    ''' </summary>
    Public Function DownLoadFile(ByVal sTempLoc As String, ByVal sFileName As String, ByVal sUrl As String) As Boolean
        Try
            ' set up download defaults
            If sTempLoc = "" Then sTempLoc = DownLoadsFolder
            If sTempLoc = "" Then
                RaiseEvent UDError("Unable to find downloads folder", New Exception)
                Return False
            End If
            If sUrl = "" Or sFileName = "" Then
                RaiseEvent UDError("No url/Filename specified", New Exception)
                Return False
            End If
            ' From here sTempLoc holds the full target path, which the renaming loop splits back
            ' into folder, base name and extension.
            sTempLoc &= "\" & sFileName
            If IO.File.Exists(sTempLoc) Then
                Dim sFile As String = ""
                For i As Integer = 1 To 99
                    sFile = IO.Path.GetDirectoryName(sTempLoc) & "\" & IO.Path.GetFileNameWithoutExtension(sTempLoc) _
                        & " (" & i.ToString & ")" & IO.Path.GetExtension(sTempLoc)
                    If Not IO.File.Exists(sFile) Then Exit For
                Next
                sTempLoc = sFile
            End If
            Using DLWeb As New WebClient()
                DLWeb.Headers.Add("User-Agent", "Mozilla/4.0 (compatible; MSIE 8.0)")
                DLWeb.DownloadFile(New Uri(sUrl), sTempLoc)
            End Using
            If IO.File.Exists(sTempLoc) Then
                LastDownLoadedFileName = sTempLoc
                Return True
            Else
                RaiseEvent UDError("File downloaded without error but could not be found: " & sTempLoc, New Exception)
                Return False
            End If

        Catch ex As Exception
            RaiseEvent UDError("Error in: DownloadFile: " & ex.Message, ex)
            Return False
        End Try
    End Function

End Class

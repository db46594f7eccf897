Imports System.IO
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Locates the monitoring tool's files and folders through shared functions; each catches its own
''' exceptions, raises PthErrorS and then returns the type's default (Nothing for strings), so
''' callers must test the result.
''' </summary>
Public Class EPath



#Region "Properties"
    ''' <summary>
    ''' CSIDL folder identifiers passed to SHGetFolderPath by the common desktop and common
    ''' documents lookups.
    ''' </summary>
    Public Const CSIDL_COMMON_DESKTOPDIRECTORY As Integer = &H19
    Private Const CSIDL_COMMON_DOCUMENTS As Long = &H2E
    ''' <summary>
    ''' Candidate drive roots tried by GetKdrivePrefix; each ends in a backslash so a subfolder name
    ''' can be appended directly.
    ''' </summary>
    Public Shared ReadOnly KDriveHL As String = "K:\HL2GEN05\"
    Public Shared ReadOnly KDrive As String = "K:\"
    Public Shared ReadOnly SystemD As String = "D:\Documents and Settings\All Users\Documents\System"
    Public Shared ReadOnly SystemG As String = "G:\Documents and Settings\All Users\Documents\System"
    Public Shared ReadOnly OlMonitor As String = "OlMonitor"
    ''' <summary>
    ''' Only GetPathToOlMonitorSessionFile writes this; while it is Nothing or empty, the next call
    ''' repeats the full search.
    ''' </summary>
    Public Shared PathToOlMonitorSessionFile As String  'This is to keep from attempting to read the OL eSessions ini file every time we need a path from there.


#End Region

#Region "Functions"


    Public Sub New()

    End Sub


#Region "Events"

    ''' <summary>
    ''' Shared functions can raise only shared events, so PthErrorS and PthLog carry all reporting
    ''' from them.
    ''' </summary>
    Public Shared Event PthErrorS(ByVal sMsg As String, ByRef ex As Exception)

    Public Event PthError(ByVal sMsg As String, ByRef ex As Exception)

    Public Sub PTHErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.PthError, Me.PthErrorS

    End Sub

    Public Shared Event PthLog(ByVal sMsg As String)

#End Region

    Public Shared Function Test(str As String) As String
        MsgBox(KDriveHL)
        Return "this"
    End Function

    ''' <summary>
    ''' Returns KDriveHL when that folder exists, otherwise K:\ only if it also holds an OlMonitor
    ''' folder, otherwise an empty string, so callers get "" rather than Nothing when no drive
    ''' applies.
    ''' </summary>
    Public Shared Function GetKdrivePrefix() As String
        Try
            If Directory.Exists(KDriveHL) Then
                Return KDriveHL
            End If
            If Directory.Exists(KDrive) AndAlso Directory.Exists(KDrive & OlMonitor) Then
                Return KDrive
            End If
            Return ""
        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetKdrivePrefix: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Tries five candidate locations in order and keeps the existing file with the newest last
    ''' write time; the registry and INI candidates hold the session file path, so only its folder
    ''' is reused with the log file name.
    ''' </summary>
    Public Shared Function GetPathToOlMonitorOlProcessLogFile() As String
        Try
            Dim sPath As String = Nothing
            ' Candidates 0 and 1 read the registry, 2 and 3 read OlMon.ini sections named after
            ' the registry hives, and 4 assumes the common documents folder.
            For indx As Int32 = 0 To 4
                Dim tmppath As String
                Select Case indx
                    Case 0
                        'First check the common user registry
                        tmppath = SettingsBase.GetOlMonitorRegValue("FileLocations", "SessionFile", SettingsBase.Locs.HKCU, "Dorlafen", True)

                    Case 1
                        'Then check hklm
                        tmppath = SettingsBase.GetOlMonitorRegValue("FileLocations", "SessionFile", SettingsBase.Locs.HKLM, "Dorlafen", True)

                    Case 2
                        'Then check for an ini file
                        tmppath = SettingsFromINI.ProfileGetItem(Constants.HKCU & Constants.OlMonitorRegTitle & "FileLocations", "SessionFile", "", GetINIFileLoc)

                    Case 3
                        'Then check for an ini file
                        tmppath = SettingsFromINI.ProfileGetItem(Constants.HKLM & Constants.OlMonitorRegTitle & "FileLocations", "SessionFile", "", GetINIFileLoc)

                    Case 4
                        'then check presuming its in common documents
                        tmppath = GetCommonDocumentsFolder() & "\OlMonitor\" & Constants.OlProcessLogFileName
                End Select
                ' For example a session path of C:\Data\OlMonitor.stw becomes C:\Data\ plus the
                ' log file name; candidate 4 already ends with that name, so this leaves it
                ' unchanged.
                If tmppath.Trim <> Nothing Then tmppath = Path.GetDirectoryName(tmppath) & "\" & Constants.OlProcessLogFileName
                RaiseEvent PthLog("GetPathToOlMonitorOlProcessLogFile iX: " & indx.ToString & " retrieved path: " & tmppath)
                If Not tmppath.Trim = Nothing AndAlso File.Exists(tmppath) Then
                    If Not IsNothing(sPath) AndAlso sPath.Trim <> Nothing AndAlso File.Exists(sPath) Then
                        ' Strictly newer wins, so on equal timestamps the earlier candidate
                        ' (registry before INI before common documents) is kept.
                        If File.GetLastWriteTime(tmppath) > File.GetLastWriteTime(sPath) Then
                            RaiseEvent PthLog("GetPathToOlMonitorOlProcessLogFile file: " & tmppath & " was newest: " & File.GetLastWriteTime(tmppath).ToString)
                            sPath = tmppath
                        End If
                    Else

                        RaiseEvent PthLog("GetPathToOlMonitorOlProcessLogFile file: " & tmppath & " first file found.")
                        sPath = tmppath
                    End If
                End If
            Next
            ' Nothing when none of the five candidates exists.
            Return sPath
        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetPathToOlMonitorOlProcessLogFile: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same five-step newest-file search as the log lookup, but for the session file
    ''' itself, and keeps the result in PathToOlMonitorSessionFile so later calls skip the registry,
    ''' INI and disk checks; bLog only controls whether PthLog events are raised.
    ''' </summary>
    Public Shared Function GetPathToOlMonitorSessionFile(Optional bLog As Boolean = False) As String
        Try
            If IsNothing(PathToOlMonitorSessionFile) OrElse PathToOlMonitorSessionFile = "" Then
                Dim sPath As String = Nothing
                For indx As Int32 = 0 To 4
                    Dim tmppath As String
                    Select Case indx
                        Case 0
                            'First check the common user registry
                            tmppath = SettingsBase.GetOlMonitorRegValue("FileLocations", "SessionFile", SettingsBase.Locs.HKCU, "Dorlafen", False)

                        Case 1
                            'Then check hklm
                            tmppath = SettingsBase.GetOlMonitorRegValue("FileLocations", "SessionFile", SettingsBase.Locs.HKLM, "Dorlafen", False)

                        Case 2
                            'Then check for an ini file
                            tmppath = SettingsFromINI.ProfileGetItem(Constants.HKCU & Constants.OlMonitorRegTitle & "FileLocations", "SessionFile", "", GetINIFileLoc)

                        Case 3
                            'Then check for an ini file
                            tmppath = SettingsFromINI.ProfileGetItem(Constants.HKLM & Constants.OlMonitorRegTitle & "FileLocations", "SessionFile", "", GetINIFileLoc)

                        Case 4
                            'then check presuming its in common documents
                            tmppath = GetCommonDocumentsFolder() & "\OlMonitor\OlMonitor.stw"
                    End Select
                    If bLog Then RaiseEvent PthLog("GetPathToOlMonitorSessionFile iX: " & indx.ToString & " retrieved path: " & tmppath)
                    ' A missing registry or INI value is tolerated here because tmppath is tested
                    ' for Nothing before it is trimmed.
                    If Not tmppath Is Nothing AndAlso Not tmppath.Trim = Nothing AndAlso File.Exists(tmppath) Then
                        If Not IsNothing(sPath) AndAlso sPath.Trim <> Nothing AndAlso File.Exists(sPath) Then
                            If File.GetLastWriteTime(tmppath) > File.GetLastWriteTime(sPath) Then
                                If bLog Then RaiseEvent PthLog("Newer file was: " & tmppath)
                                sPath = tmppath
                            End If
                        Else
                            If bLog Then RaiseEvent PthLog("First found file was: " & tmppath)
                            sPath = tmppath
                        End If
                    End If
                Next
                ' When no candidate exists this stores Nothing, which leaves the cache empty, so
                ' the search runs again on the next call.
                PathToOlMonitorSessionFile = sPath
                Return sPath
            Else
                Return PathToOlMonitorSessionFile
            End If
        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetPathToOlMonitorSessionFile: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Decides where settings live: the session file's UseProfiles flag wins, then a Root value in
    ''' HKCU, then one in HKLM, and HKCU is the fallback when neither names its own hive.
    ''' </summary>
    Public Shared Function GetSettingsRoot() As SettingsBase.Locs
        Try
            Dim sSessionFile As String = GetPathToOlMonitorSessionFile()
            Dim sUseProfiles As String = SettingsFromINI.ProfileGetItem("Session Settings", "UseProfiles", "", sSessionFile)
            ' The comparison ignores case, so "True" or "TRUE" in the session file also selects
            ' INI settings.
            If sUseProfiles.ToLower = "true" Then
                Return SettingsBase.Locs.INI
            Else

                Dim sSettingsRoot As String = SettingsBase.GetOlMonitorRegValue("Settings", "Root", SettingsBase.Locs.HKCU, "Dorlafen", True)
                Debug.Print("Root string from HKCU was: " & sSettingsRoot)
                ' The Root value must equal the hive constant itself, so HKCU is chosen only when
                ' HKCU's Root holds Constants.HKCU.
                If sSettingsRoot = Constants.HKCU Then
                    Return SettingsBase.Locs.HKCU
                ElseIf SettingsBase.GetOlMonitorRegValue("Settings", "Root", SettingsBase.Locs.HKLM, "Dorlafen", False) = Constants.HKLM Then
                    Return SettingsBase.Locs.HKLM
                Else
                    Debug.Print("We have a contradiction here!")
                    RaiseEvent PthLog("No root setting found in any of 3 locations. Defaulting to HKCU")
                    Return SettingsBase.Locs.HKCU
                End If
            End If
        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetSettingsRoot: " & ex.Message, ex)
        End Try
    End Function

    Public Shared Function GetSessionsFolder() As String
        Try
            ' Opens the FileLocations key under whatever root GetSettingsRoot picks, which means a
            ' session file lookup on each call unless that path is already cached.
            Dim regkey As RegistryKey = SettingsBase.GetOlMonitorRegKey("\OlMonitor\FileLocations", GetSettingsRoot, "Dorlafen")
            If regkey IsNot Nothing Then
                Dim sReg As String = CStr(regkey.GetValue("UserSessionsLocation"))
                regkey.Close()
                ' An empty or absent UserSessionsLocation gives Nothing, not an empty string.
                If sReg <> "" Then
                    Return sReg
                Else
                    Return Nothing
                End If
            End If
            Return Nothing
        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetSessionsFolder: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the OlMon.ini path from the OS name: when "XP" appears after its first character the
    ''' file sits under Program Files in "OlMonitor VIM", otherwise under the common documents
    ''' folder in "OlMonitor".
    ''' </summary>
    Public Shared Function GetINIFileLoc() As String
        Try
            Dim sString As String
            Dim sOS As String = My.Computer.Info.OSFullName
            ' IndexOf is case-sensitive and returns -1 when the text is absent, so only an
            ' uppercase "XP" past position 0 selects the first branch.
            Dim index As Integer = sOS.IndexOf("XP")
            If index > 0 Then
                sString = GetProgFilesDir()
                sString &= "\OlMonitor VIM\OlMon.ini"
            Else
                sString = GetCommonDocumentsFolder()
                sString &= "\OlMonitor\OlMon.ini"
            End If
            Return sString
        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetINIFileLoc: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Collects existing folders in a fixed order: Smarterm under common documents, Smarterm under
    ''' the user's documents, then the tool's own folder, which lies under Program Files on XP and
    ''' under common documents elsewhere.
    ''' </summary>
    Public Shared Function GetOlMonRelatedRootFolders() As String()
        Try
            Dim folders As New List(Of String)
            Dim sOS As String = My.Computer.Info.OSFullName
            Dim index As Integer = sOS.IndexOf("XP")
            If index > 0 Then
                Dim dir As String = GetCommonDocumentsFolder()
                ' The base folder is checked before the subfolder is appended and the result is
                ' checked again, so a missing base never adds anything, because the unappended
                ' path then fails the second test.
                If Not dir = Nothing AndAlso Directory.Exists(dir) Then dir &= "\Smarterm"
                If Not dir = Nothing AndAlso Directory.Exists(dir) Then
                    folders.Add(dir)
                End If
                Dim smartermdocs As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                ' Falls back to the My namespace documents folder only when the environment gives
                ' an empty path.
                If smartermdocs = Nothing Then smartermdocs = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                If Not smartermdocs = Nothing AndAlso Directory.Exists(smartermdocs) Then smartermdocs &= "\Smarterm"
                If Not smartermdocs = Nothing AndAlso Directory.Exists(smartermdocs) Then
                    folders.Add(smartermdocs)
                End If
                Dim oldmon As String = GetProgFilesDir()
                If Not oldmon = Nothing AndAlso Directory.Exists(oldmon) Then oldmon &= "\" & Constants.OlMonitorVIMProgFilesSubFolder
                If Not oldmon = Nothing AndAlso Directory.Exists(oldmon) Then folders.Add(oldmon)
                ' When no folder exists the function returns Nothing rather than an empty array.
                If folders.Count > 0 Then
                    Return folders.ToArray
                End If
            Else
                Dim dir As String = GetCommonDocumentsFolder()
                If Not dir = Nothing AndAlso Directory.Exists(dir) Then dir &= "\Smarterm"
                If Not dir = Nothing AndAlso Directory.Exists(dir) Then
                    folders.Add(dir)
                End If
                Dim smartermdocs As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                If smartermdocs = Nothing Then smartermdocs = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                If Not smartermdocs = Nothing AndAlso Directory.Exists(smartermdocs) Then smartermdocs &= "\Smarterm"
                If Not smartermdocs = Nothing AndAlso Directory.Exists(smartermdocs) Then
                    folders.Add(smartermdocs)
                End If
                ' Outside XP the tool folder is named by Constants.OlMonitorWindowTitle under
                ' common documents, instead of the Program Files subfolder.
                Dim oldmon As String = GetCommonDocumentsFolder()
                If Not oldmon = Nothing AndAlso Directory.Exists(oldmon) Then oldmon &= "\" & Constants.OlMonitorWindowTitle
                If Not oldmon = Nothing AndAlso Directory.Exists(oldmon) Then folders.Add(oldmon)
                If folders.Count > 0 Then
                    Return folders.ToArray
                End If
            End If
        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetOlMonRelatedRootFolders: " & ex.Message, ex)
        End Try
    End Function
    Public Shared Function GetProgFilesDir() As String
        Try
            ' The x86 variable is tried first, so a 64-bit system yields the 32-bit Program Files
            ' folder; where that variable is absent, PROGRAMFILES is used.
            Dim str As String = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)")
            If str <> "" Then
                Return str
            End If
            str = Environment.GetEnvironmentVariable("PROGRAMFILES")
            If str <> "" Then
                Return str
            End If
            str = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            If str <> "" Then
                Return str
            End If
        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetProgFilesDir: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Asks the shell for the common documents folder and, when the call leaves the buffer empty,
    ''' reads the "Common Documents" entry from the machine's User Shell Folders key instead;
    ''' GetINIFileLoc, both file searches and GetOlMonRelatedRootFolders build on this path.
    ''' </summary>
    Public Shared Function GetCommonDocumentsFolder() As String
        Try
            Dim sbString As New StringBuilder(300)
            ' The return code is ignored; only an empty buffer triggers the registry fallback.
            SHGetFolderPath(0, CSIDL_COMMON_DOCUMENTS, 0, 0, sbString)
            Dim sString As String = sbString.ToString
            If sString Is Nothing OrElse sString.Trim = Nothing Then
                Dim regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders")
                sString = CStr(regkey.GetValue("Common Documents"))
                regkey.Close()
            End If
            Debug.Print(sString)
            Return sString


        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetCommonDocumentsFolder: " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Same two-step lookup as GetCommonDocumentsFolder, using the common desktop identifier and
    ''' the "Common Desktop" registry entry.
    ''' </summary>
    Public Shared Function GetCommonDesktopFolder() As String
        Try
            Dim sbString As New StringBuilder(300)
            SHGetFolderPath(0, CSIDL_COMMON_DESKTOPDIRECTORY, 0, 0, sbString)
            Dim sString As String = sbString.ToString
            If sString Is Nothing OrElse sString.Trim = Nothing Then
                Dim regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders")
                sString = CStr(regkey.GetValue("Common Desktop"))
                regkey.Close()
            End If
            Debug.Print(sString)
            Return sString


        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetCommonDocumentsFolder: " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' The StringBuilder is the output buffer, so callers must give it room for a full path; the
    ''' 300-character capacity used above exceeds MAX_PATH (260).
    ''' </summary>
    Private Declare Function SHGetFolderPath Lib "shell32.dll" Alias _
        "SHGetFolderPath" (ByVal hwndOwner As IntPtr, ByVal _
        nFolder As Integer, ByVal hToken As IntPtr, _
        ByVal dwFlags As UInt32, ByVal pszPath As StringBuilder) _
        As Integer

#End Region

End Class

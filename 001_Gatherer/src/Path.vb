Option Explicit On
Option Strict On
Imports Gatherer.SettingsBase
Imports Gatherer.SettingsFromINI
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
''' <summary>
''' Contains static utility methods and properties for path operations, etc.
''' </summary>
Public Class Path
    'DECLARATIONS--------------------------------------------------------------------------
    Shared Event PthErrorS(ByVal sMsg As String, ByRef ex As System.Exception)
    Event PthError(ByVal sMsg As String, ByRef ex As System.Exception)


    'Constants----------------
    Const CSIDL_COMMON_DOCUMENTS As Int64 = &H2E
    ''' <summary>
    ''' Shell folder identifier that GetCommonDesktopFolder passes to SHGetFolderPath.
    ''' </summary>
    Public Const CSIDL_COMMON_DESKTOPDIRECTORY As Integer = &H19
    ''' <summary>
    ''' Preferred K drive root, checked before KDrive by GetKdrivePrefix.
    ''' </summary>
    Public Shared ReadOnly KDriveHL As String = "K:\HL2GEN05\"
    Public Shared ReadOnly KDrive As String = "K:\"
    Public Shared ReadOnly SystemD As String = "D:\Documents and Settings\All Users\Documents\System"
    Public Shared ReadOnly SystemG As String = "G:\Documents and Settings\All Users\Documents\System"
    ''' <summary>
    ''' Folder name that must exist under KDrive before the generic drive is accepted.
    ''' </summary>
    Public Shared ReadOnly OlMonitor As String = "OlMonitor"

    'Win Api declarations e.g. <DLLImport>. Namespace System.Runtime.InteropServices has to be imported up top.
    <DllImport("shell32.dll")> Private Shared Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As UInt32, ByVal pszPath As StringBuilder) As Integer
    End Function

    'METHODS----------------------------------------------------------------------------------------------------------------------
    Public Shared Function Test(ByVal str As String) As String
        ' Shows KDriveHL in a message box and returns a fixed string; str is not used.
        MsgBox(KDriveHL)
        Return "this"

    End Function

    ''' <summary>
    ''' Returns either the HL configured K drive path, currently:  K:\HL2GEN05\ or the generic K drive, or an empty string if neither can be confirmed to exist. 
    ''' </summary>
    Public Shared Function GetKdrivePrefix() As String
        ' Checks the HL path first, then the generic drive, and returns the empty string when
        ' neither qualifies; if an exception is raised the function falls through and returns
        ' Nothing.
        Try

            If Directory.Exists(KDriveHL) Then
                'Prefer the HL path
                Return KDriveHL
            ElseIf (Directory.Exists(KDrive) AndAlso Directory.Exists(KDrive & OlMonitor)) Then
                ' The generic drive counts only if it holds the OlMonitor folder: with K:\ present
                ' but no K:\OlMonitor, the result is the empty string.
                Return KDrive
            Else
                Return ""
            End If

        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetKdrivePrefix: " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Tries to find the OlMonitor session file path in available locations. 
    ''' </summary>
    Public Shared Function GetPathToOlMonitorSessionFile() As String
        Dim sPath As String
        ' Tries HKCU, then HKLM, then the INI file, moving on whenever the path is empty or no
        ' file exists there; on an exception the function returns Nothing.
        Try

            'For OlMonitor 3.9+ we are now two times removed from the session file.
            'We need the ProgramFiles folder first and foremost, which is not necessarily in the registry.
            'Then in this folder is a file called OlMon.ini which contains the path to the session file.

            'First choice for location of OlMon.ini is HKCU
            'Second choice is HKLM
            'Note that in Win7 PCs running 3.8x these entries sometimes do not seem to exist

            sPath = SettingsBase.GetOlMonitorRegValue("FileLocations", "SessionFile", Locs.HKCU, "Sunquest")
            ' Comparing with "" is also True for Nothing, so a missing registry value falls
            ' through like an empty one.
            If sPath = "" OrElse Not File.Exists(sPath) Then
                sPath = SettingsBase.GetOlMonitorRegValue("FileLocations", "SessionFile", Locs.HKLM, "Sunquest")

            End If
            If sPath = "" OrElse Not File.Exists(sPath) Then
                ' The last resort reads the section built from the HKCU and registry title
                ' constants plus FileLocations; this result is returned without a File.Exists
                ' check.
                sPath = SettingsFromINI.ProfileGetItem(Constants.HKCU & Constants.OlMonitorRegTitle & "FileLocations", "SessionFile", "", SettingsFromINI.GetINIFileLoc)

            End If

            Return sPath

        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetPathToOlMonitorSessionFile: " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Figures out and returns the registry root key, i.e. one of : SettingsBase.Locs.HKCU or ...HKLM for:
    ''' HKCU\\Sunquest\OlMonitor or HKLM\\Sunquest\OlMonitor
    ''' </summary>
    Public Shared Function GetSettingsRoot() As SettingsBase.Locs
        Dim sSessionFile As String
        Dim sRootFromHKCU As String
        Dim sItem As String

        ' Picks INI when the session file sets UseProfiles to true, HKCU when the HKCU
        ' Settings/Root value equals Constants.HKCU, and HKLM otherwise; on an exception it
        ' returns Locs.UNKNOWN, for which no settings key is opened.
        Try
            'Prefer the commands in the enviroment file session file, namely UseProfiles=true/false
            'This new method is necessary now that we have trials of OlMonitor v3.9+

            sSessionFile = GetPathToOlMonitorSessionFile()
            sItem = SettingsFromINI.ProfileGetItem("Session Settings", "UseProfiles", "", sSessionFile)
            ' ToLower makes True and TRUE match too; any other value, empty included, falls
            ' through to the registry check.
            If sItem.ToLower = "true" Then
                'UseProfiles=true essentially means we are using profile settings where we should use HKCU/INI only
                Return Locs.INI
            End If

            'Try HKCU and HKLM.
            sRootFromHKCU = SettingsBase.GetOlMonitorRegValue("Settings", "Root", Locs.HKCU, "Sunquest")

            Debug.Print("Root string from HKCU was: " & sRootFromHKCU)
            If sRootFromHKCU = Constants.HKCU Then
                Return Locs.HKCU
            End If

            ' The HKLM value is only compared for debug output; whatever it holds, the result is
            ' HKLM.
            If SettingsBase.GetOlMonitorRegValue("Settings", "Root", Locs.HKLM, "Sunquest") <> Constants.HKLM Then
                Debug.Print("We have a contradiction here!")
            End If

            'If we are still here we can't find any root info, so we will make root HKLM
            Return SettingsBase.Locs.HKLM

        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetSettingsRoot: " & ex.Message, ex)
            Return SettingsBase.Locs.UNKNOWN
        End Try

    End Function

    Public Shared Function GetSessionsFolder() As String
        Dim kMonRootkey As RegistryKey
        Dim sPath As String
        ' Returns the UserSessionsLocation value from FileLocations under the root that
        ' GetSettingsRoot chooses, or Nothing when the key or value is missing or empty; the path
        ' is not checked for existence.
        Try

            'Look in the registry first for a location
            kMonRootkey = SettingsBase.GetOlMonitorRegKey("\OlMonitor\FileLocations", Path.GetSettingsRoot, "Sunquest")
            If Not kMonRootkey Is Nothing Then
                ' CStr of a missing value gives Nothing, which the <> "" test treats like an empty
                ' string.
                sPath = CStr(kMonRootkey.GetValue("UserSessionsLocation"))
                If sPath <> "" Then
                    'Need to test this and get a real path to session settings file and see if it truely exists
                    Return sPath
                End If
            End If

            Return Nothing

        Catch ex As System.Exception
            RaiseEvent PthErrorS("Error in: GetSessionsFolder: " & ex.Message, ex)
        End Try

    End Function

    Public Shared Function GetINIFileLoc() As String
        Dim sPath, sOS As String
        ' Chooses the OlMon.ini location by OS name: any name containing XP uses Program
        ' Files\OlMonitor VIM, and every other name uses the common documents OlMonitor folder.
        Try
            sOS = My.Computer.Info.OSFullName
            ' Example: "Microsoft Windows 7 Professional" holds no XP, so the result is the common
            ' documents folder plus \OlMonitor\OlMon.ini.
            If sOS.IndexOf("XP") > 0 Then
                'Windows XP
                sPath = GetProgFilesDir()
                sPath &= "\OlMonitor VIM\OlMon.ini"

            Else
                'Windows 7
                sPath = GetCommonDocumentsFolder()
                ' If the base folder lookup returned Nothing, concatenation treats it as empty and
                ' the result is only the relative tail.
                sPath &= "\OlMonitor\OlMon.ini"

            End If
            Return sPath
        Catch ex As System.Exception
            RaiseEvent PthErrorS("Error in: GetINIFileLoc: " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Queries the Path class which is a procedural, utility module (there is no need to instantiate it) for various locations such as the common documents folder, my 
    ''' documents, etc., and returns an array of strings representing directories that we are interested in
    ''' searching for ini files and log files and sqlite dbs. if no directories can be found, Nothing is 
    ''' returned.
    ''' </summary>
    Public Shared Function GetOlMonRelatedRootFolders() As String()
        ' Builds the list of existing folders in priority order; each candidate gets its subfolder
        ' appended only if the base exists, and is added only if the full path exists, so a
        ' missing base is skipped without error. There is no Try block here, so exceptions reach
        ' the caller.
        Dim alFolders As New List(Of String)
        Dim sMyDoc As String = Nothing
        Dim sSmarterm As String = Nothing
        Dim sCommon As String = Nothing
        Dim sOl As String = Nothing
        Dim sol2 As String = Nothing
        Dim sOS As String = Nothing
        ' XP and other systems share the first two candidates and differ only in the third.
        If My.Computer.Info.OSFullName.IndexOf("XP") > 0 Then
            'Windows XP

            '1.  Common Docs\Sm
            sCommon = Path.GetCommonDocumentsFolder
            ' String comparison with Nothing also rejects an empty path; if the base is missing,
            ' nothing is appended and the second Exists check fails too.
            If sCommon <> Nothing AndAlso IO.Directory.Exists(sCommon) Then sCommon &= "\Smarterm"
            If sCommon <> Nothing AndAlso IO.Directory.Exists(sCommon) Then alFolders.Add(sCommon)

            '2.  My Docs\Sm
            sMyDoc = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            ' Falls back to the Visual Basic special-directory lookup when the environment call
            ' gives an empty string.
            If sMyDoc = Nothing Then sMyDoc = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            If sMyDoc <> Nothing AndAlso IO.Directory.Exists(sMyDoc) Then sMyDoc &= "\Smarterm"
            If sMyDoc <> Nothing AndAlso IO.Directory.Exists(sMyDoc) Then alFolders.Add(sMyDoc)

            '3.  Pr Fi\OlVim
            sOl = Path.GetProgFilesDir
            ' XP only: the third candidate is the product's Program Files subfolder.
            If sOl <> Nothing AndAlso IO.Directory.Exists(sOl) Then sOl &= "\" & Constants.OlMonitorVIMProgFilesSubFolder
            If sOl <> Nothing AndAlso IO.Directory.Exists(sOl) Then alFolders.Add(sOl)

            ' An empty list yields Nothing rather than an empty array, so callers must test for
            ' Nothing before looping.
            If alFolders.Count > 0 Then
                Return alFolders.ToArray
            Else
                Return Nothing
            End If

        Else
            'Windows 7
            '1.  Common Docs\SM
            sCommon = Path.GetCommonDocumentsFolder
            If sCommon <> Nothing AndAlso IO.Directory.Exists(sCommon) Then sCommon &= "\Smarterm"
            If sCommon <> Nothing AndAlso IO.Directory.Exists(sCommon) Then alFolders.Add(sCommon)

            '2.  My Docs\SM
            sMyDoc = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            If sMyDoc = Nothing Then sMyDoc = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            If sMyDoc <> Nothing AndAlso IO.Directory.Exists(sMyDoc) Then sMyDoc &= "\Smarterm"
            If sMyDoc <> Nothing AndAlso IO.Directory.Exists(sMyDoc) Then alFolders.Add(sMyDoc)

            '3.  Common Docs\Ol
            sol2 = GetCommonDocumentsFolder()
            ' Non-XP: the third candidate is a subfolder of common documents named by
            ' Constants.OlMonitorWindowTitle.
            If sol2 <> Nothing AndAlso IO.Directory.Exists(sol2) Then sol2 &= "\" & Constants.OlMonitorWindowTitle
            If sol2 <> Nothing AndAlso IO.Directory.Exists(sol2) Then alFolders.Add(sol2)

            If alFolders.Count > 0 Then
                Return alFolders.ToArray
            Else
                Return Nothing
            End If
        End If

    End Function

    Public Shared Function GetProgFilesDir() As String
        Dim str32 As String
        Try
            ' PROGRAMFILES(X86) is set only on 64-bit Windows, so it is tried first to get the
            ' 32-bit Program Files folder there; 32-bit systems fall to PROGRAMFILES, and if
            ' nothing is returned the function yields Nothing.
            str32 = System.Environment.GetEnvironmentVariable("PROGRAMFILES(X86)")
            If str32 <> "" Then Return str32

            str32 = System.Environment.GetEnvironmentVariable("PROGRAMFILES")
            If str32 <> "" Then Return str32

            str32 = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
            If str32 <> "" Then Return str32

        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetProgFilesDir: " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Fetches the common documents folder from the Win API function and falls back to the value in the registry if that is empty.
    ''' </summary>
    Public Shared Function GetCommonDocumentsFolder() As String
        Dim path As StringBuilder
        Dim hToken As IntPtr = Nothing
        Dim hMkey As RegistryKey

        Try
            ' 300 characters exceed the 260-character path limit of the folder the API writes
            ' into.
            path = New StringBuilder(300)
            ' Success is judged by the buffer alone: an empty or blank result triggers the
            ' registry fallback below.
            SHGetFolderPath(Nothing, CSIDL_COMMON_DOCUMENTS, Nothing, 0, path)
            Dim commonDoc As String
            commonDoc = path.ToString

            ' Trim = Nothing is True for an empty or all-blank string, so whitespace-only results
            ' also use the registry.
            If commonDoc Is Nothing OrElse commonDoc.Trim = Nothing Then
                hMkey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders")
                ' User Shell Folders values may hold environment variables, which
                ' RegistryKey.GetValue expands by default; a missing key leaves hMkey Nothing, the
                ' call throws, and the function returns Nothing after raising PthErrorS.
                commonDoc = CStr(hMkey.GetValue("Common Documents"))
                hMkey.Close()
            End If

            Debug.Print(commonDoc)
            Return commonDoc

        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetCommonDocumentsFolder: " & ex.Message, ex)
        End Try

    End Function

    Public Shared Function GetCommonDesktopFolder() As String
        Dim path As StringBuilder
        Dim hToken As IntPtr = Nothing
        Dim hMkey As RegistryKey

        Try
            path = New StringBuilder(300)
            ' Same steps as GetCommonDocumentsFolder, but with the common desktop identifier and
            ' the Common Desktop registry value as fallback.
            Dim iReturnCode As Integer = SHGetFolderPath(Nothing, CSIDL_COMMON_DESKTOPDIRECTORY, Nothing, 0, path)
            Dim commonDesktop As String
            commonDesktop = path.ToString
            If commonDesktop Is Nothing OrElse commonDesktop.Trim = Nothing Then
                hMkey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders")
                commonDesktop = CStr(hMkey.GetValue("Common Desktop"))
                hMkey.Close()
            End If

            Debug.Print(commonDesktop)
            Return commonDesktop

        Catch ex As Exception
            RaiseEvent PthErrorS("Error in: GetCommonDocumentsFolder: " & ex.Message, ex)
        Finally

        End Try

    End Function

End Class

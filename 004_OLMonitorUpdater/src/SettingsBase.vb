Imports System.Security.AccessControl
Imports System.Xml
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Holds one loaded settings source (Source, Location, Tree) so that the same registry branch can
''' be shown as a tree, written back and saved to a file. Its shared helpers read and write single
''' values, serials, versions and notifications, and each of them tries two registry branches before
''' falling back to the INI file. Errors are not thrown to callers. They are raised as SBError
''' (shared helpers) or SBInsError (instance methods), and the method then returns its default
''' value.
''' </summary>
Public Class SettingsBase
    ''' <summary>
    ''' The full hive paths below are also used as search strings. RecurWalk and WriteNode test a
    ''' node's Text or Name with IndexOf against HKLM or HKCU to decide which hive the node belongs
    ''' to.
    ''' </summary>
    Public Const HKCU As String = "HKEY_CURRENT_USER\Software\BasicScript Program Settings"
    Public Const HKLM As String = "HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings"
    Public Const HKCUCERNER As String = "HKEY_CURRENT_USER\Software\VB and VBA Program Settings"
    Public Const HKLMCERNER As String = "HKEY_LOCAL_MACHINE\Software\VB and VBA Program Settings"
    ''' <summary>
    ''' GetOlMonitorVersion tries INSTALLBRANCH first, in both hives, and only then INSTALLBRANCHN.
    ''' </summary>
    Public Const INSTALLBRANCH As String = "Software\TallaVia\OLMonitor VIM"
    Public Const INSTALLBRANCHN As String = "Software\TallaVia\OLMonitor VIM_N"

    ''' <summary>
    ''' These are the lab-system names passed as LabSystem. Only the one matched by the first Case
    ''' in the path helpers switches the base branch to "VB and VBA Program Settings"; every other
    ''' value uses "BasicScript Program Settings".
    ''' </summary>
    Public Const SUNQUEST As String = "Sunquest"
    Public Const CERNER As String = "Cerner"
    Public Const HMS As String = "HMS"
    Public Const CPL As String = "CPL"

    ''' <summary>
    ''' These double as value names under the Status branch: SendNotification writes them and
    ''' GetNotification reads them.
    ''' </summary>
    Public Const TRAYNOTIFICATION As String = "TRAYNOTIFICATION"
    Public Const MESSAGEBARNOTIFICATION As String = "MESSAGEBARNOTIFICATION"
    Public Const UPDATENOTIFY As String = "UPDATE"
    Public Const NOUPDATENOTIFY As String = "NOUPDATE"

    ''' <summary>
    ''' The shared helpers only branch on HKCU and HKLM, and every other member falls through to the
    ''' INI path. WriteNode stops writing for owners whose Location is FILE or INI.
    ''' </summary>
    Public Enum Locs
        HKCU
        HKLM
        INI
        FILE
        UNKNOWN
        USERCONFIG
        HKCUCERNER
        HKLMCERNER
    End Enum

    Private Const CSIDL_COMMON_DOCUMENTS As Long = &H2E
    Public Const CSIDL_COMMON_DESKTOPDIRECTORY = &H19

    ''' <summary>
    ''' Source is matched against 0 (HKCU) and 1 (HKLM) in LoadSettings. Any other value makes
    ''' LoadSettings return Nothing.
    ''' </summary>
    Public KeyRoot As Microsoft.Win32.RegistryKey
    Public Source As String
    Public Location As Locs
    Public Name As String
    Public IsSelected As Boolean = False
    Public Backup As Boolean = True
    ''' <summary>
    ''' BackupToFile uses this when it is given an empty path.
    ''' </summary>
    Public BackupPath As String
    Public Found As Boolean = False
    ''' <summary>
    ''' GetSerial and GetOlMonitorVersion set this to the branch they opened or tried last, so
    ''' callers can tell where a value came from.
    ''' </summary>
    Public Shared LastRoot As String
    ''' <summary>
    ''' LoadSettings creates and fills this tree. BackupToFile returns False while it is Nothing.
    ''' </summary>
    Public Tree As TreeView
    Public LV As ListView

    ''' <summary>
    ''' BackupToFile only appends an extension for Reg and Ini. An Xml request for a file name
    ''' without an extension returns False.
    ''' </summary>
    Public Enum FileType
        Reg = 0
        Ini = 1
        Xml = 3
    End Enum

    ''' <summary>
    ''' Raised with a fresh, empty Exception for plain status messages as well as real errors,
    ''' including the success message in MakeOlMonRegBranchIfNotExist.
    ''' </summary>
    Public Shared Event SBError(ByVal sMsg As String, ByRef ex As Exception)
    Public Event SBInsError(ByVal sMsg As String, ByRef ex As Exception)

    Public Shared SetCol As New Collection

    ''' <summary>
    ''' Both events are routed here, but the body is empty, so messages are only seen by other
    ''' subscribers.
    ''' </summary>
    Public Sub SBErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.SBError, Me.SBInsError
    End Sub

    ''' <summary>
    ''' Builds the path as base branch &amp; "\" &amp; sKeyName and opens it read-only. If that
    ''' fails, it retries once under the base branch's OlMonitor child. For example, "\Status" with
    ''' the default lab system tries "Software\BasicScript Program Settings\Status" and then
    ''' "Software\BasicScript Program Settings\OlMonitor\Status". Any Root other than HKCU or HKLM
    ''' goes to SettingsFromINI.GetRegKeyFromIni. On an exception it raises SBError and returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetOlMonitorRegKey(sKeyName As String, Root As Locs, Optional ByVal LabSystem As String = SUNQUEST) As Microsoft.Win32.RegistryKey
        Try
            ' The leading backslash is stripped so that the concatenation below does not produce a
            ' doubled separator.
            If sKeyName.StartsWith("\") Then sKeyName = sKeyName.Substring(1)
            Dim key As Microsoft.Win32.RegistryKey
            Dim sOlMon As String

            Select Case LabSystem
                Case CERNER
                    sOlMon = "Software\VB and VBA Program Settings"
                Case Else
                    sOlMon = "Software\BasicScript Program Settings"
            End Select

            Select Case Root
                Case Locs.HKCU
                    key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sOlMon & "\" & sKeyName)
                Case Locs.HKLM
                    key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sOlMon & "\" & sKeyName)
                Case Else   'ini
                    key = SettingsFromINI.GetRegKeyFromIni(sOlMon & "\" & sKeyName)
            End Select

            ' The second attempt returns whatever it finds, including Nothing, so only two
            ' locations are ever tried.
            If key Is Nothing Then
                'Try other location if nothing found
                Select Case LabSystem
                    Case CERNER
                        sOlMon = "Software\VB and VBA Program Settings\OlMonitor"
                    Case Else
                        sOlMon = "Software\BasicScript Program Settings\OlMonitor"
                End Select
                Select Case Root
                    Case Locs.HKCU
                        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sOlMon & "\" & sKeyName)
                        Return key
                    Case Locs.HKLM
                        key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sOlMon & "\" & sKeyName)
                        Return key
                    Case Else   'ini
                        key = SettingsFromINI.GetRegKeyFromIni(sOlMon & "\" & sKeyName)
                        Return key
                End Select
            End If
            Return key
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetOlMonitorRegKey: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads one value with the same two-branch search as GetOlMonitorRegKey. For a Root that is
    ''' not HKCU or HKLM, the first Select opens nothing, so the INI file is only read in the
    ''' fallback branch. It returns "" when the branch is missing, raising SBError only when bLog is
    ''' True. If the branch exists but the value does not, GetValue yields Nothing and that is what
    ''' is returned.
    ''' </summary>
    Public Shared Function GetOlMonitorRegValue(ByVal sOlMonBranch As String, _
    sKeyName As String, Root As Locs, Optional ByVal LabSystem As String = SUNQUEST, Optional ByVal bLog As Boolean = True) As String
        Try
            Dim registryKey As Microsoft.Win32.RegistryKey
            Dim sOlMon As String

            Select Case LabSystem
                Case CERNER
                    sOlMon = "Software\VB and VBA Program Settings"
                Case Else
                    sOlMon = "Software\BasicScript Program Settings"
            End Select

            Select Case Root
                Case Locs.HKCU
                    registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sOlMon & "\" & sOlMonBranch)
                Case Locs.HKLM
                    registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sOlMon & "\" & sOlMonBranch)
            End Select
            If registryKey Is Nothing Then
                'Try other location if nothing found
                Select Case LabSystem
                    Case CERNER
                        sOlMon = "Software\VB and VBA Program Settings\OlMonitor"
                    Case Else
                        sOlMon = "Software\BasicScript Program Settings\OlMonitor"
                End Select
                Select Case Root
                    Case Locs.HKCU
                        registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sOlMon & "\" & sOlMonBranch)
                    Case Locs.HKLM
                        registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sOlMon & "\" & sOlMonBranch)
                    Case Else
                        ' The INI section comes from the OlMonitor path: "Software\BasicScript
                        ' Program Settings\OlMonitor\Status" gives Constants.HKLM & "OlMonitor" &
                        ' "Status", whatever hive Root names.
                        Dim sSection As String = GetINISectionFromRegPath(Constants.HKLM, sOlMon & "\" & sOlMonBranch)
                        Return INIAccess.INIRead(EPath.GetINIFileLoc, sSection, sKeyName)
                End Select
                If registryKey Is Nothing Then
                    If bLog Then RaiseEvent SBError("Could not open settings branch: " & sOlMonBranch & ". Does not exist?", New Exception)
                    Return ""
                End If
            End If
            ' The Object returned by GetValue is converted to String implicitly.
            Dim q As String = registryKey.GetValue(sKeyName)
            registryKey.Close()
            Return q
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetOlMonitorRegValue: " & ex.Message, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Searches for the serial in a fixed order: the HKLM install branch, then its WOW6432Node
    ''' twin, then (unless OnlyGetInstallSerial) HKCU Options, then its WOW6432Node twin, then the
    ''' INI file. Each WOW6432Node twin is only tried when the branch before it could not be opened,
    ''' not when it opened with an empty serial. The install branch and the Options branch use
    ''' different value names (SerialRegName and SerialRegNameBS). On an exception it returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetSerial(Optional OnlyGetInstallSerial As Boolean = False) As String
        'This is seriously optimizeable if we ever care to make it faster...
        Try
            Dim RegKey As Microsoft.Win32.RegistryKey
            Dim sSerial As String = ""
            Dim sBranch As String
            sBranch = "SOFTWARE\TallaVia\OLMonitor VIM"
            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sBranch)
            If RegKey IsNot Nothing Then
                sSerial = RegKey.GetValue(Constants.SerialRegName)
                LastRoot = Constants.HKLM & sBranch
                If sSerial IsNot Nothing AndAlso sSerial <> "" Then
                    Return sSerial
                Else
                    RaiseEvent SBError("GetSerial: Opened HKLM reg key but no serial existed.", New Exception)
                End If
            Else
                'Actually the check has to be for 32 bit PCs where they end up opening WOW6432, 64 bit OSs
                'don't allow the WOW6432 stuff to be opened with the local machine-level RegKey variable.
                sBranch = "SOFTWARE\WOW6432Node\TallaVia\OLMonitor VIM"
                RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sBranch)
                If RegKey IsNot Nothing Then
                    sSerial = RegKey.GetValue(Constants.SerialRegName)
                    LastRoot = Constants.HKLM & sBranch
                    If sSerial IsNot Nothing AndAlso sSerial <> "" Then
                        Return sSerial
                    Else
                        RaiseEvent SBError("GetSerial: Opened HKLM WOW6432 reg key but no serial existed.", New Exception)
                    End If
                End If
            End If

            'For a programmer, we probably want to avoid any filecheck stuff and only
            'pull the serials from any saved-previously serial under the registry.
            'OnlyGetInstallSerial sort of does this, sort of. It's too intricately tied to the actual ON machines, if
            'those are on the same machine as the development for this project, they could provide a serial.
            If OnlyGetInstallSerial Then Return sSerial

            'If we got this far, the serial is not saved normally under a currentuser\Software\BasicScript... ?
            'Place to look: HKCU.
            sBranch = "Software\BasicScript Program Settings\OlMonitor\Options"
            RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sBranch)
            If RegKey IsNot Nothing Then
                sSerial = RegKey.GetValue(Constants.SerialRegNameBS)
                LastRoot = Constants.HKCU & sBranch
                If sSerial IsNot Nothing AndAlso sSerial <> "" Then
                    Return sSerial
                Else
                    RaiseEvent SBError("GetSerial: Opened HKCU reg key but no serial existed.", New Exception)
                End If
            Else
                'Same logic here possibilities that HKCU stored on 64bit machine under a WOW6432 segment.
                sBranch = "Software\WOW6432Node\BasicScript Program Settings\OlMonitor\Options"
                RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sBranch)
                If RegKey IsNot Nothing Then
                    sSerial = RegKey.GetValue(Constants.SerialRegNameBS)
                    LastRoot = Constants.HKCU & sBranch
                    If sSerial IsNot Nothing AndAlso sSerial <> "" Then
                        Return sSerial
                    Else
                        RaiseEvent SBError("GetSerial: Opened HKCU WOW6432 reg key but no serial existed.", New Exception)
                    End If
                End If
            End If

            'If we got this far, the last place to find the serial can be the INI file.
            sBranch = "Software\BasicScript Program Settings\OlMonitor\Options"
            ' The section for this branch is Constants.HKLM & "OlMonitor" & "Options". LastRoot
            ' gets an "INI " prefix so callers can tell this source from the registry ones.
            Dim sSec As String = GetINISectionFromRegPath(Constants.HKLM, sBranch)
            LastRoot = "INI " & sBranch
            Return INIAccess.INIRead(EPath.GetINIFileLoc, sSec, Constants.SerialRegNameBS)
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetOlMonitorRegValue: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps a registry path to an INI section name by joining sLoc with the third and fourth path
    ''' segments. For example, "Software\X\OlMonitor\Settings\Sub" gives sLoc &amp;
    ''' "OlMonitorSettings", and deeper segments are dropped. A path with fewer than four segments
    ''' throws on the index, raises SBError and returns Nothing.
    ''' </summary>
    Public Shared Function GetINISectionFromRegPath(ByVal sLoc As String, sRegPath As String) As String
        Try
            ' Removing "WOW6432Node\" makes the 32-bit and 64-bit views of a branch map to the
            ' same section.
            If sRegPath.Contains("WOW6432Node") Then sRegPath = sRegPath.Replace("WOW6432Node\", "")
            Dim sRet As String
            Dim sHive As String, sProgram As String, sBranch As String, sSection As String

            sHive = sLoc
            Dim sSplit As String() = Split(sRegPath, "\")
            Debug.Print(sSplit(0))
            sProgram = sSplit(2)
            sBranch = sSplit(3)

            sSection = sHive & sProgram & sBranch
            GetINISectionFromRegPath = sSection
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetINISectionFromRegPath: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes a string value using the same two-branch search, with keys opened writable. It never
    ''' creates keys: if neither branch exists it returns False without raising an event, and
    ''' MakeOlMonRegBranchIfNotExist is what builds the branch. For a Root that is not HKCU or HKLM,
    ''' the value goes to the INI file in the fallback branch and True is returned without reading
    ''' it back. On an exception it returns False.
    ''' </summary>
    Public Shared Function SetOlMonitorRegValue(ByVal sOlMonBranch As String, _
    sKeyName As String, Root As Locs, ByVal sVal As String, Optional ByVal LabSystem As String = SUNQUEST) As Boolean
        Try
            ' In VB a string compares equal to Nothing when it is Nothing or "", so both are
            ' rejected.
            If sOlMonBranch = Nothing Or sKeyName = Nothing Then Return False
            Dim rightModKey As Microsoft.Win32.RegistryKey
            Dim sOlMon As String

            Select Case LabSystem
                Case CERNER
                    sOlMon = "Software\VB and VBA Program Settings"
                Case Else
                    sOlMon = "Software\BasicScript Program Settings"
            End Select

            Select Case Root
                Case Locs.HKCU
                    rightModKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sOlMon & "\" & sOlMonBranch, True)
                Case Locs.HKLM
                    rightModKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sOlMon & "\" & sOlMonBranch, True)
            End Select
            If rightModKey Is Nothing Then
                'Try other location if nothing found
                Select Case LabSystem
                    Case CERNER
                        sOlMon = "Software\VB and VBA Program Settings\OlMonitor"
                    Case Else
                        sOlMon = "Software\BasicScript Program Settings\OlMonitor"
                End Select
                Select Case Root
                    Case Locs.HKCU
                        rightModKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sOlMon & "\" & sOlMonBranch, True)
                    Case Locs.HKLM
                        rightModKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sOlMon & "\" & sOlMonBranch, True)
                    Case Else
                        '1.4.4 support for INI
                        Dim sIniSec As String = GetINISectionFromRegPath(Constants.HKLM, sOlMon & "\" & sOlMonBranch)
                        INIAccess.INIWrite(EPath.GetINIFileLoc, sIniSec, sKeyName, sVal)
                        Return True
                End Select
                If rightModKey Is Nothing Then
                    Return False
                End If
            End If

            Select Case Root
                Case Locs.HKCU
                Case Locs.HKLM
                    rightModKey.GetAccessControl(AccessControlSections.All)
            End Select
            ' The value is read back after writing, and True is returned only if the stored text
            ' equals sVal. A mismatch raises SBError and returns False.
            Dim prevVal As String = rightModKey.GetValue(sKeyName)
            Debug.Print("SetOlMonitorRegValue: prev val for " & sKeyName & "-" & prevVal & ". New: " & sVal)
            rightModKey.SetValue(sKeyName, sVal)
            prevVal = rightModKey.GetValue(sKeyName)
            rightModKey.Close()
            If prevVal = sVal Then Return True
            RaiseEvent SBError("SetOlMonitorRegValue setting did not stick.", New Exception)
            Debug.Print("SetOlMonitorRegValue: possible fail to set key: " & sKeyName)
            Return False
        Catch ex As Exception
            RaiseEvent SBError("Error in: SetOlMonitorRegValue: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Tries INSTALLBRANCH in HKCU, then in HKLM, then INSTALLBRANCHN in HKCU, then in HKLM,
    ''' stopping at the first key that opens. LastRoot is updated on every attempt, so it ends at
    ''' the opened branch, or at the last HKLM branch tried when none exists. Returns "" when no
    ''' branch exists and Nothing when the branch has no Version value.
    ''' </summary>
    Public Shared Function GetOlMonitorVersion() As String
        Try
            Dim registryKey As RegistryKey
            Dim sBranch As String = INSTALLBRANCH
            registryKey = Registry.CurrentUser.OpenSubKey(sBranch & "\")
            LastRoot = Constants.HKCU & sBranch
            If registryKey Is Nothing Then
                registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sBranch & "\")
                LastRoot = Constants.HKLM & sBranch
            End If

            If registryKey Is Nothing Then
                sBranch = INSTALLBRANCHN
                registryKey = Registry.CurrentUser.OpenSubKey(sBranch & "\")
                LastRoot = Constants.HKCU & sBranch
            End If
            If registryKey Is Nothing Then
                registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sBranch & "\")
                LastRoot = Constants.HKLM & sBranch
            End If
            If registryKey Is Nothing Then
                Return "" ' it is an OM without properly added reg
            End If
            Return registryKey.GetValue("Version")
        Catch ex As Exception
            RaiseEvent SBError("Error in GetOlMonitorVersion: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Stores a notification as "&lt;Now.ToString&gt;|&lt;sType&gt;|&lt;sNote&gt;" under the Status
    ''' branch of the root given by EPath.GetSettingsRoot. An empty sTarget writes both the tray and
    ''' message-bar values. For example, SendNotification("Done", UPDATENOTIFY) writes the current
    ''' time, then "|UPDATE|Done", to both values. The date part follows the current culture's
    ''' format.
    ''' </summary>
    Public Shared Function SendNotification(ByVal sNote As String, ByVal sType As String, _
     Optional ByVal sTarget As String = "") As Boolean
        Try
            ' The empty Then branch accepts only "", TRAYNOTIFICATION or MESSAGEBARNOTIFICATION.
            ' Anything else is rejected before any write.
            If sTarget = "" Or sTarget = TRAYNOTIFICATION Or sTarget = MESSAGEBARNOTIFICATION Then
            Else
                RaiseEvent SBError("Invalid notification destination passed: " & sTarget, New Exception)
                Return False
            End If
            If sNote Is Nothing OrElse sNote.Trim = "" OrElse sType Is Nothing OrElse sType.Trim = "" Then
                RaiseEvent SBError("Invalid parameter sent to SendNotification", New Exception)
                Return False
            End If
            Dim sSplNote As String = Now.ToString & "|" & sType & "|" & sNote
            Dim Root = EPath.GetSettingsRoot()
            Dim bRet As Boolean = True
            If sTarget = "" Or sTarget = TRAYNOTIFICATION Then _
                bRet = SetOlMonitorRegValue("Status", TRAYNOTIFICATION, Root, sSplNote, SUNQUEST)

            ' The return value reflects the last write attempted. A failure of the tray write is
            ' reported only through this event.
            If Not bRet Then RaiseEvent SBError("Error setting value", New Exception)
            If sTarget = "" Or sTarget = MESSAGEBARNOTIFICATION Then _
                bRet = SetOlMonitorRegValue("Status", MESSAGEBARNOTIFICATION, Root, sSplNote, SUNQUEST)

            If Not bRet Then RaiseEvent SBError("Error setting value", New Exception)
            Return (bRet)
        Catch ex As Exception
            RaiseEvent SBError("Error in: SendNotification: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the tray notification if it is non-empty; otherwise it returns the message-bar
    ''' notification. With an empty sTarget, the message bar is therefore only read when the tray
    ''' value is empty. With bErase, the value returned is cleared by writing "", so each
    ''' notification is consumed once. A Nothing from GetOlMonitorRegValue counts as empty because
    ''' Nothing = "" is True in VB.
    ''' </summary>
    Public Shared Function GetNotification(Optional ByVal SetLoc As Locs = Locs.UNKNOWN, Optional ByVal sTarget As String = "", _
    Optional ByVal bErase As Boolean = False) As String
        Try
            If SetLoc = Locs.UNKNOWN Then SetLoc = EPath.GetSettingsRoot()
            If sTarget = "" Or sTarget = TRAYNOTIFICATION Or sTarget = MESSAGEBARNOTIFICATION Then
            Else
                RaiseEvent SBError("Invalid notification destination passed: " & sTarget, New Exception)
                Return ""
            End If
            Dim sNoti As String = ""
            ' bLog keeps its default of True, so a missing Status branch raises SBError on every
            ' call.
            If sTarget = "" Or sTarget = TRAYNOTIFICATION Then sNoti = _
                GetOlMonitorRegValue("Status", TRAYNOTIFICATION, SetLoc, SUNQUEST)
            If Not sNoti = "" Then
                If bErase Then SetOlMonitorRegValue("Status", TRAYNOTIFICATION, SetLoc, "", SUNQUEST)
                Return sNoti
            End If
            If sTarget = "" Or sTarget = MESSAGEBARNOTIFICATION Then sNoti = _
               GetOlMonitorRegValue("Status", MESSAGEBARNOTIFICATION, SetLoc, SUNQUEST)
            If Not sNoti = "" Then
                If bErase Then SetOlMonitorRegValue("Status", MESSAGEBARNOTIFICATION, SetLoc, "", SUNQUEST)
                Return sNoti
            End If
            Return sNoti
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetNotification: " & ex.Message, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks for the Status branch first through the INI reader, then under HKCU. Only when both
    ''' fail does it create the HKCU branch chain and its Status, Settings and FileLocations
    ''' children. The outcome is reported through SBError messages.
    ''' </summary>
    Public Shared Function MakeOlMonRegBranchIfNotExist(Optional ByVal Root As String = HKCU) As Boolean
        Try
            'get INI status branch
            Dim RegKey As Microsoft.Win32.RegistryKey = GetOlMonitorRegKey(Constants.StatusRegBranchName, Locs.INI, SUNQUEST)
            If RegKey Is Nothing Then
                'If IniKey is null, try to get CurrentUser status branch
                RaiseEvent SBError("INI file not found.", New Exception)
                RegKey = GetOlMonitorRegKey(Constants.StatusRegBranchName, Locs.HKCU, SUNQUEST)
                If RegKey Is Nothing Then
                    'Status branch not found under HKCU either; create the OlMonitor branch
                    RaiseEvent SBError("OlMonitor registry settings not found. Will try to create branch", New Exception)
                    ' CreateSubKey's returned key is discarded, so each new level is reopened
                    ' writable before its own children are created.
                    RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Constants.SoftWareRegBranch, True)
                    RegKey.CreateSubKey(Constants.BasicScriptRegBranch)
                    RegKey = RegKey.OpenSubKey(Constants.BasicScriptRegBranch, True)
                    RegKey.CreateSubKey(Constants.OlMonitorRegTitle)
                    RegKey = RegKey.OpenSubKey(Constants.OlMonitorRegTitle, True)
                    RegKey.CreateSubKey(Constants.StatusRegBranchName)
                    RegKey.CreateSubKey(Constants.SettingsRegBranchName)
                    RegKey.CreateSubKey(Constants.FileLocationsRegBranchName)
                    RegKey = RegKey.OpenSubKey(Constants.StatusRegBranchName)
                    If RegKey Is Nothing Then
                        RaiseEvent SBError("Unable to create OLMonitor registry branch.", New Exception)
                    Else
                        RaiseEvent SBError("Success creating OLMonitor registry branch so that notifications will work.", New Exception)
                    End If
                End If
            End If
            Return RegKey IsNot Nothing
        Catch ex As Exception
            RaiseEvent SBError("Error in: MakeOlMonRegBranchIfNotExist: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens the "BasicScript Program Settings" base branch in the hive chosen by Source and
    ''' mirrors it into a new TreeView through CreateNodes. The root node's Text is the key's full
    ''' name, and it has no value nodes of its own. The new tree replaces any earlier Tree, and LV
    ''' is reset to an empty ListView. Other sources are left to overrides, and this method returns
    ''' Nothing for them.
    ''' </summary>
    Public Overridable Function LoadSettings() As TreeView
        Try
            Dim registryKey As RegistryKey

            Dim sBranch As String = "Software\BasicScript Program Settings"

            Select Case Source
                Case Locs.HKCU
                    registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sBranch)
                Case Locs.HKLM
                    registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sBranch)
                Case Else
                    Debug.Print("Needed overload here")
                    Return Nothing
            End Select

            If registryKey Is Nothing Then
                Return Nothing
            End If

            Dim parentNode As New ETreeNode()
            parentNode.Text = registryKey.Name

            parentNode = CreateNodes(parentNode, registryKey)
            registryKey.Close()
            Tree = New TreeView
            Tree.Nodes.Add(parentNode)

            LV = New ListView

            Return Tree
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: LoadSettings: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds one node per subkey. Each key node's Text is the full key name and it gets no Name
    ''' here; its children are built first, so child key nodes come before value nodes. Each value
    ''' node's Text is the value name, its ToolTipText is the data, its Tag is this instance, its
    ''' Name is the key path &amp; "\" &amp; the value name, and its SelectedImageKey is the key
    ''' path. RecurWalk relates on the empty Name to tell keys from values, and WriteNode relies on
    ''' Tag and SelectedImageKey.
    ''' </summary>
    Public Overridable Function CreateNodes(ByVal vParentNode As ETreeNode, ByVal vRegKey As RegistryKey) As ETreeNode
        Try
            ' Obtain the sub key from the RegistryKey 
            Dim subkeyStringBuffer() As String = vRegKey.GetSubKeyNames()
            Dim s As String

            For Each s In subkeyStringBuffer
                Try
                    ' Obtain the Registry sub key  
                    Dim _RegSubKey As RegistryKey = vRegKey.OpenSubKey(s, RegistryKeyPermissionCheck.Default, RegistryRights.ExecuteKey)
                    ' Create a tree node and set the text on it; then add it to the parent node 
                    Dim treeNode As New ETreeNode()
                    treeNode.Text = _RegSubKey.Name
                    treeNode = CreateNodes(treeNode, _RegSubKey)

                    Dim KeyVal As String
                    For Each KeyVal In _RegSubKey.GetValueNames

                        ' Binary and multi-string data have no text form here, so such a value is
                        ' left out rather than its whole key.
                        If TypeOf _RegSubKey.GetValue(KeyVal) Is Array Then Continue For
                        treeNode.Nodes.Add(KeyVal)
                        treeNode.Nodes(treeNode.Nodes.Count - 1).Tag = Me
                        treeNode.Nodes(treeNode.Nodes.Count - 1).ToolTipText = _RegSubKey.GetValue(KeyVal)
                        treeNode.Nodes(treeNode.Nodes.Count - 1).Name = _RegSubKey.ToString & "\" & KeyVal
                        treeNode.Nodes(treeNode.Nodes.Count - 1).SelectedImageKey = _RegSubKey.ToString
                    Next
                    _RegSubKey.Close()
                    ' Add the node to the parent node 
                    vParentNode.Nodes.Add(treeNode)
                Catch _SecurityException As System.Security.SecurityException
                Catch _Exception As System.Exception
                End Try
            Next
            Return vParentNode
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: CreateNodes: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search for the first node whose Name contains strText at an index above 0, so a
    ''' match at the very start of the Name is not counted. A matching node whose Name equals
    ''' strSkip is not returned; its children are searched instead. A matching node with no skip is
    ''' returned without looking at its children. Returns Nothing when nothing matches.
    ''' </summary>
    Public Function FindNode(ByVal strText As String, _
            ByVal pCollection As TreeNodeCollection, _
            Optional ByVal strSkip As String = "") As TreeNode
        Try
            For Each curNode As TreeNode In pCollection
                If curNode.Name Is Nothing Then Continue For

                If curNode.Name.IndexOf(strText) > 0 Then
                    If strSkip <> "" Then
                        Debug.Print("check" & strSkip)
                        If strSkip = curNode.Name Then
                            FindNode = FindNode(strText, curNode.Nodes, strSkip)
                        Else
                            FindNode = curNode
                        End If
                    Else
                        FindNode = curNode
                    End If
                ElseIf curNode.GetNodeCount(False) > 0 Then
                    FindNode = FindNode(strText, curNode.Nodes, strSkip)
                End If
                ' FindNode keeps its value across iterations, so the first non-Nothing result ends
                ' the loop.
                If FindNode Is Nothing Then
                    Continue For
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: FindNode: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Only the children of each top node are handed to WriteNode, because the top node is the
    ''' branch root, which has no Tag. WriteNode catches and reports its own errors, so True only
    ''' means the walk ran.
    ''' </summary>
    Public Overridable Function WriteSettings(ByRef TV As TreeView) As Boolean
        Try
            For Each nd As TreeNode In TV.Nodes
                WriteNode(nd.Nodes)
            Next
            Return True
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: WriteSettings: " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Fills pszPath with the folder path for nFolder. The HRESULT it returns is ignored by the
    ''' caller, which checks the buffer instead.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shell32.dll")> _
    Private Shared Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As UInteger, ByVal pszPath As System.Text.StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' Prefers PROGRAMFILES(X86), which is defined on 64-bit Windows, and falls back to
    ''' PROGRAMFILES. An unset variable comes back as Nothing, and Nothing &lt;&gt; "" is False in
    ''' VB, so it is skipped.
    ''' </summary>
    Public Shared Function SGetProgFilesDir() As String
        Try
            Dim str As String
            str = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)")
            If str <> "" Then
                Return str
            End If
            str = Environment.GetEnvironmentVariable("PROGRAMFILES")
            If str <> "" Then
                Return str
            End If
            'Used as a last ditch if for some reason the above won't work.
            str = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) 'CSIDL_PROGRAM_FILES;
            If str <> "" Then
                Return str
            End If
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetProgFilesDir: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Asks the shell for the common documents folder using a 300-character buffer. If the buffer
    ''' comes back blank, it reads "Common Documents" from Explorer's User Shell Folders key
    ''' instead. On an exception it returns Nothing.
    ''' </summary>
    Public Shared Function SGetCommonDocumentsFolder() As String
        Try
            Dim sVal As String
            Dim pathBuilder As System.Text.StringBuilder = New System.Text.StringBuilder(300)
            SHGetFolderPath(IntPtr.Zero, CSIDL_COMMON_DOCUMENTS, IntPtr.Zero, 0, pathBuilder)
            sVal = pathBuilder.ToString
            If sVal Is Nothing OrElse sVal.Trim = Nothing Then
                Dim registryKey As Microsoft.Win32.RegistryKey = _
                        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders")
                sVal = registryKey.GetValue("Common Documents")
                registryKey.Close()
            End If
            Debug.Print(sVal)

            Return sVal
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetCommonDocumentsFolder: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the local path of OlMon.ini: under Program Files in an "OlMonitor VIM" folder when
    ''' the OS name contains "XP" past its first character, otherwise under common documents in an
    ''' "OlMonitor" folder. BackupToFile compares its target with this path to protect the live INI
    ''' file.
    ''' </summary>
    Private Shared Function SBGetINIFileLoc() As String
        Try
            Dim sVal As String
            Dim sInfo As String = My.Computer.Info.OSFullName
            If sInfo.IndexOf("XP") > 0 Then 'windows xp machines
                sVal = SGetProgFilesDir()
                sVal &= "\OlMonitor VIM\OlMon.ini"
            Else
                sVal = SGetCommonDocumentsFolder()
                sVal &= "\OlMonitor\OlMon.ini"
            End If

            Return sVal
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetINIFileLoc: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Resolves the target file and writes the lines from TreeViewToRegFile to it. A path with an
    ''' extension is taken as a file: "C:\Bk\Set.reg" gives "Set.reg" in "C:\Bk". A path without one
    ''' is taken as a folder, and the file name comes from Name, cut at its first backslash, with
    ''' ".reg" or ".ini" added. For example, "C:\Bk\Out" with Name "HKCU\Foo" and Reg gives
    ''' "C:\Bk\Out\HKCU.reg". Returns False on an empty path with no BackupPath, when Tree is
    ''' Nothing, or when the user declines to overwrite.
    ''' </summary>
    Public Overridable Function BackupToFile(ByVal sFullPath As String, ByVal FileType As FileType) As Boolean
        Try
            If sFullPath = "" Then
                If BackupPath = "" Then Return False
                sFullPath = BackupPath
            End If
            If Tree Is Nothing Then Return False
            Dim sFilename As String
            Dim sFolder As String
            If Not Path.GetExtension(sFullPath) = "" Then
                Debug.Print("Got a path with file specified")
                sFilename = Path.GetFileName(sFullPath)
                sFolder = Path.GetDirectoryName(sFullPath)
            Else
                Debug.Print("Got a folder or something else")
                sFolder = Path.GetDirectoryName(sFullPath)
            End If
            If sFilename = "" Then sFilename = Name
            If sFilename.IndexOf("\") > 0 Then sFilename = sFilename.Substring(0, sFilename.IndexOf("\"))
            If Path.GetExtension(sFilename) = "" Then
                Select Case FileType
                    Case FileType.Ini
                        sFilename &= ".ini"
                    Case FileType.Reg
                        sFilename &= ".reg"
                    Case Else
                        Return False
                End Select
            End If

            Debug.Print("Filename: " & sFilename)
            Debug.Print("Folder path: " & sFolder)

            ' This check is skipped when the path already holds the file name, as it does in the
            ' file form.
            If Not sFullPath.Contains(sFilename) Then sFullPath = sFullPath & "\" & sFilename
            If Directory.Exists(sFolder) Then
                If Not Directory.Exists(Path.GetDirectoryName(sFullPath)) Then
                    ' A file occupying the name of the needed directory is deleted, once the user
                    ' agrees, so the directory can be created.
                    If File.Exists(Path.GetDirectoryName(sFullPath)) Then
                        If MessageBox.Show("File " & Path.GetDirectoryName(sFullPath) & " already exists. Delete it to make a folder?", "File exists", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then Return False
                        File.Delete(Path.GetDirectoryName(sFullPath))
                    End If
                    Directory.CreateDirectory(Path.GetDirectoryName(sFullPath))
                End If
                If File.Exists(sFullPath) Then
                    Dim sMsg As String
                    ' When the target is the live INI file, the existing copy is first saved by
                    ' MakeFileCopy as "<name>_OSMBk<n>" in the same folder.
                    If SBGetINIFileLoc() = sFullPath Then sMsg = vbCrLf & "(Ini file will saved to numbered backup in target folder.)"
                    If MessageBox.Show("File " & sFilename & " already exists. Overwrite?" & sMsg, "File exists", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                        Return False
                    Else
                        If SBGetINIFileLoc() = sFullPath Then MakeFileCopy(sFullPath, "OSMBk", True, 10)
                    End If
                End If
            Else
                Directory.CreateDirectory(Path.GetDirectoryName(sFullPath))
            End If

            Dim ls As List(Of String)
            Select Case FileType
                Case FileType.Ini
                    ls = TreeViewToRegFile(Me.Tree, FileType)
                Case FileType.Reg
                    ls = TreeViewToRegFile(Me.Tree, FileType)
            End Select
            If ls Is Nothing Then Return False
            Dim sw As New StreamWriter(sFullPath)
            For Each s As String In ls
                sw.WriteLine(s)
            Next
            sw.Close()
            Return True
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: BackupToFile: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the output lines. Reg output starts with the regedit header and a blank line; Ini
    ''' output has no header. A top node's Name is written only when it is non-empty, and the root
    ''' built by LoadSettings has an empty Name, so output starts with its child keys. Returns
    ''' Nothing on an exception.
    ''' </summary>
    Public Overridable Function TreeViewToRegFile(ByVal tv As TreeView, ByVal FileType As FileType) As List(Of String)
        Try
            Dim ls As New List(Of String)
            Select Case FileType
                Case FileType.Ini
                Case FileType.Reg
                    ls.Add("Windows Registry Editor Version 5.00")
                    ls.Add("")
            End Select
            For Each nd As TreeNode In tv.Nodes
                Debug.Print(nd.Name)
                If Not nd.Name = "" Then
                    ls.Add(nd.Name)
                End If
                If nd.Nodes.Count > 0 Then
                    'recursively write the ini
                    RecurWalk(nd.Nodes, ls, FileType)
                End If
            Next
            Return ls
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: TreeViewToRegFile: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes each key node (empty Name) as a section header and each value node as a name/data
    ''' line, recursing into children in tree order. For Ini, the header is the text after the last
    ''' "\OlMonitor" with backslashes removed, prefixed with the hive. For example,
    ''' "HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Status" gives
    ''' "[HKCUOlMonitorStatus]". For Reg, the header is the full key path in brackets, and values
    ''' are written as "name"="data".
    ''' </summary>
    Private Function RecurWalk(ByVal tColl As TreeNodeCollection, ByRef ls As List(Of String), ByVal FileType As FileType) As TreeNode
        Try
            Dim str As String
            For Each nd As TreeNode In tColl
                If nd.Name Is Nothing Then
                    Debug.Print("what is?  Text: " & nd.Text & " TT: " & nd.ToolTipText)
                    Continue For
                End If

                Debug.Print("Add Name:" & nd.Name & " Text: " & nd.Text & " TT: " & nd.ToolTipText)
                If nd.Name = "" Then
                    Select Case FileType
                        Case FileType.Ini
                            ' HKLM is tested before HKCU. Headers are only built for keys under
                            ' one of those two full constant paths.
                            If Not nd.Text.IndexOf(HKLM) < 0 Then
                                str = nd.Text.Substring(nd.Text.LastIndexOf("\OlMonitor") + 1)
                                str = str.Replace("\", "")
                                str = "HKLM" & str
                                str = "[" & str & "]"
                            ElseIf Not nd.Text.IndexOf(HKCU) < 0 Then
                                str = nd.Text.Substring(nd.Text.LastIndexOf("\OlMonitor") + 1)
                                str = str.Replace("\", "")
                                str = "HKCU" & str
                                str = "[" & str & "]"
                            Else
                                Debug.Print("Neither?")
                            End If
                            ls.Add(str)
                        Case FileType.Reg
                            ls.Add("[" & nd.Text & "]")
                    End Select
                Else
                    Select Case FileType
                        Case FileType.Ini
                            ls.Add(nd.Text & "=" & nd.ToolTipText)
                        Case FileType.Reg
                            ls.Add("""" & nd.Text & """=""" & nd.ToolTipText.Replace("\", "\\").Replace("""", "\""") & """")
                    End Select
                End If
                ' A blank line is added before descending into a key whose first child is itself a
                ' key, and after the last leaf among siblings. This keeps each header directly
                ' above its own values.
                If nd.GetNodeCount(False) > 0 Then
                    'Try to keep "[" all together with no lines in between
                    If nd.Nodes(0).Name = "" Then
                        'we found a folder, will write its name next loop
                        Debug.Print("add space")
                        ls.Add("")
                    End If
                    RecurWalk = RecurWalk(nd.Nodes, ls, FileType)
                Else
                    If nd.NextNode Is Nothing Then
                        'only add space on subfolder end or last folder end
                        Debug.Print("add a space")
                        ls.Add("")
                    End If
                End If
                If RecurWalk Is Nothing Then Continue For
                Exit For
            Next
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: RecurWalk: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes value nodes back to the registry. A value node is recognised by its Tag, which
    ''' CreateNodes sets to the owning SettingsBase. The hive is HKLM when the node's Name contains
    ''' the HKLM path and HKCU otherwise. The key path is SelectedImageKey from "Software" onward:
    ''' "HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Status" gives
    ''' "Software\BasicScript Program Settings\OlMonitor\Status". Child collections are always
    ''' walked, whether or not the node itself was written.
    ''' </summary>
    Public Overridable Sub WriteNode(ByRef nColl As TreeNodeCollection)
        Try
            For Each nd As TreeNode In nColl
                Debug.Print(" ")
                Debug.Print("ND Name: " & nd.Name)
                Debug.Print("ND Tooltip: " & nd.ToolTipText)
                Debug.Print("ND Text: " & nd.Text)
                Debug.Print("ND SelectedImageKey: " & nd.SelectedImageKey)
                If nd.Tag Is Nothing Then
                Else
                    Debug.Print("ND Tag: " & nd.Tag.ToString)

                    Dim par As SettingsBase = CType(nd.Tag, SettingsBase)
                    ' Exit Sub leaves this whole collection, so the remaining siblings and their
                    ' children are not visited either.
                    If par.Location = Locs.FILE Or par.Location = Locs.INI Then Exit Sub 'ini settings writes are done at program exit so that defaults don't compete with updates until then - revisit

                    Dim vReg As Microsoft.Win32.RegistryKey
                    If Not nd.Name.IndexOf(HKLM, StringComparison.OrdinalIgnoreCase) < 0 Then
                        vReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey( _
                        nd.SelectedImageKey.Substring(nd.SelectedImageKey.IndexOf("Software", StringComparison.OrdinalIgnoreCase)), True)
                    Else
                        vReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey( _
                        nd.SelectedImageKey.Substring(nd.SelectedImageKey.IndexOf("Software", StringComparison.OrdinalIgnoreCase)), True)
                    End If
                    If vReg Is Nothing Then
                        Debug.Print("WriteNode: vReg nothing")
                    Else
                        ' A write happens only when the value is missing or its string form
                        ' differs from ToolTipText. The data is passed as a String, so it is
                        ' stored as a string value.
                        If vReg.GetValue(nd.Text) Is Nothing OrElse vReg.GetValue(nd.Text).ToString <> nd.ToolTipText.ToString Then
                            If vReg.GetValue(nd.Text) Is Nothing Then
                            Else
                                Debug.Print("Overwriting: " & vReg.GetValue(nd.Text).ToString & " with: " & nd.ToolTipText.ToString)
                            End If
                            vReg.SetValue(nd.Text, nd.ToolTipText)
                        Else
                            Debug.Print("Setting same " & nd.ToolTipText.ToString & " no write.")
                        End If
                    End If
                End If

                If nd.Nodes.Count > 0 Then
                    WriteNode(nd.Nodes)
                End If
            Next
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: WriteNode: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies sFullPath into its own folder as "&lt;name&gt;_&lt;sApString&gt;" and returns no
    ''' status. With bNumCopies, it takes the first free name among
    ''' "&lt;name&gt;_&lt;sApString&gt;0&lt;ext&gt;" to
    ''' "&lt;name&gt;_&lt;sApString&gt;&lt;iCopyLimit&gt;&lt;ext&gt;". When all iCopyLimit + 1 names
    ''' exist, it reuses the one with the oldest FileDateTime. For example, OlMon.ini with "OSMBk"
    ''' and 10 cycles through OlMon_OSMBk0.ini to OlMon_OSMBk10.ini. It has no Try block, so errors
    ''' reach the caller.
    ''' </summary>
    Public Function MakeFileCopy(ByVal sFullPath As String, ByVal sApString As String, ByVal bNumCopies As Boolean _
                                 , ByVal iCopyLimit As Integer) As Boolean
        Dim sFolder As String
        Dim sFilename As String
        Dim sExt As String

        sFolder = Path.GetDirectoryName(sFullPath)
        Debug.Print("root: " & sFolder)
        sFilename = Path.GetFileName(sFullPath)
        sExt = Path.GetExtension(sFilename)
        sFilename = Path.GetFileNameWithoutExtension(sFilename)
        Dim sFinalFilename As String
        sFinalFilename = sFilename & "_" & sApString
        If bNumCopies Then
            Dim s As String
            Dim sNewName As String = ""
            For i = 0 To iCopyLimit
                s = sFinalFilename & CStr(i) & sExt
                If Not IO.File.Exists(sFolder & "\" & s) Then
                    sNewName = s
                    Exit For
                Else
                    If sNewName = "" Then
                        sNewName = s
                    Else
                        ' Keeps the older of the current candidate and this file, so after a full
                        ' loop sNewName is the least recently written copy.
                        If FileDateTime(sFolder & "\" & s) < FileDateTime(sFolder & "\" & sNewName) Then
                            sNewName = s
                        Else
                            Continue For
                        End If
                    End If
                End If
            Next
            sFinalFilename = sNewName
        End If
        Dim sTargetString As String = sFolder & "\" & sFinalFilename
        ' The target is deleted before copying so that an existing backup is replaced.
        If File.Exists(sTargetString) Then Kill(sTargetString)
        FileCopy(sFullPath, sTargetString)
    End Function

End Class

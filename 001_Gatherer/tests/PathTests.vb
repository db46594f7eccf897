' Pins where Path finds things. The common folders come from the environment values that Scratch
' sets, and Program Files comes from PROGRAMFILES(X86) before PROGRAMFILES. The session file,
' settings root and sessions folder come from the registry, OlMon.ini and the session file. Each
' test uses a fresh Scratch, whose Dispose removes the registry values set here.
Imports Microsoft.Win32

Public Class PathTests

    <Fact>
    Public Sub FoldersComeFromTheShellAndTheEnvironment()
        Using s As New Scratch
            Assert.Equal(s.Folder, Path.GetCommonDocumentsFolder)
            Assert.Equal(s.Folder & "/Desktop", Path.GetCommonDesktopFolder)
            ' OlMon.ini sits in an OlMonitor folder under common documents, joined with
            ' backslashes.
            Assert.Equal(s.Folder & "\OlMonitor\OlMon.ini", Path.GetINIFileLoc)
            Dim x86 As String = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)")
            Dim pf As String = Environment.GetEnvironmentVariable("PROGRAMFILES")
            ' Environment variables are process-wide, so the original Program Files values are
            ' restored in Finally.
            Try
                Environment.SetEnvironmentVariable("PROGRAMFILES", Nothing)
                Environment.SetEnvironmentVariable("PROGRAMFILES(X86)", Nothing)
                ' The system's own Program Files folder comes last; Mono has none.
                Assert.Null(Path.GetProgFilesDir)
                Environment.SetEnvironmentVariable("PROGRAMFILES", "/opt/pf")
                Assert.Equal("/opt/pf", Path.GetProgFilesDir)
                Environment.SetEnvironmentVariable("PROGRAMFILES(X86)", "/opt/pf86")
                ' Once both are set, PROGRAMFILES(X86) wins.
                Assert.Equal("/opt/pf86", Path.GetProgFilesDir)
            Finally
                Environment.SetEnvironmentVariable("PROGRAMFILES(X86)", x86)
                Environment.SetEnvironmentVariable("PROGRAMFILES", pf)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SessionFileIsSoughtInHKCUThenHKLMThenOlMonIni()
        Using s As New Scratch
            Dim fromIni As String = s.Folder & "\ini.ses"
            s.WriteFile("OlMonitor\OlMon.ini", "[HKCUOlMonitorFileLocations]" & vbCrLf & "SessionFile=" & fromIni & vbCrLf)
            ' With no registry entry, the OlMon.ini value is returned even though no file exists
            ' there.
            Assert.Equal(fromIni, Path.GetPathToOlMonitorSessionFile)

            Dim fromLM As String = s.WriteFile("lm.ses", "")
            s.SetRegValue(Registry.LocalMachine, "OlMonitor\FileLocations", "SessionFile", fromLM)
            ' An HKLM entry naming an existing file outranks OlMon.ini.
            Assert.Equal(fromLM, Path.GetPathToOlMonitorSessionFile)

            s.SetRegValue(Registry.CurrentUser, "OlMonitor\FileLocations", "SessionFile", s.Folder & "\missing.ses")
            ' An HKCU entry whose file is missing is passed over, so HKLM still answers.
            Assert.Equal(fromLM, Path.GetPathToOlMonitorSessionFile)
            Dim fromCU As String = s.WriteFile("cu.ses", "")
            s.SetRegValue(Registry.CurrentUser, "OlMonitor\FileLocations", "SessionFile", fromCU)
            Assert.Equal(fromCU, Path.GetPathToOlMonitorSessionFile)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsRootAndSessionsFolderFollowTheSessionFileAndRegistry()
        Using s As New Scratch
            Dim session As String = s.WriteFile("cu.ses", "[Session Settings]" & vbCrLf & "UseProfiles=True" & vbCrLf)
            s.SetRegValue(Registry.CurrentUser, "OlMonitor\FileLocations", "SessionFile", session)
            s.SetRegValue(Registry.CurrentUser, "OlMonitor\FileLocations", "UserSessionsLocation", "/cu/sessions")
            s.SetRegValue(Registry.LocalMachine, "OlMonitor\FileLocations", "UserSessionsLocation", "/lm/sessions")
            ' UseProfiles=True in the session file makes the root INI, and then there is no
            ' sessions folder.
            Assert.Equal(SettingsBase.Locs.INI, Path.GetSettingsRoot)
            Assert.Null(Path.GetSessionsFolder)

            IO.File.WriteAllText(session, "[Session Settings]" & vbCrLf & "UseProfiles=False" & vbCrLf)
            ' With profiles off and no Settings\Root value, the root is HKLM and the sessions
            ' folder comes from HKLM's UserSessionsLocation.
            Assert.Equal(SettingsBase.Locs.HKLM, Path.GetSettingsRoot)
            Assert.Equal("/lm/sessions", Path.GetSessionsFolder)

            ' A Root of HKCU under the user's Settings key moves both the root and the sessions
            ' folder to the user's values.
            s.SetRegValue(Registry.CurrentUser, "OlMonitor\Settings", "Root", "HKCU")
            Assert.Equal(SettingsBase.Locs.HKCU, Path.GetSettingsRoot)
            Assert.Equal("/cu/sessions", Path.GetSessionsFolder)
        End Using
    End Sub

    <Fact>
    Public Sub RelatedRootFoldersAreTheExistingOnes()
        Using s As New Scratch
            ' Gives Nothing, not an empty array, when neither folder exists.
            Assert.Null(Path.GetOlMonRelatedRootFolders)
            IO.Directory.CreateDirectory(s.Folder & "/Smarterm")
            IO.Directory.CreateDirectory(s.Folder & "/OlMonitor")
            ' Smarterm comes before OlMonitor, and the paths come back joined with backslashes
            ' though they were made with slashes.
            Assert.Equal({s.Folder & "\Smarterm", s.Folder & "\OlMonitor"}, Path.GetOlMonRelatedRootFolders)
        End Using
    End Sub

    <Fact>
    Public Sub KdrivePrefixIsEmptyWithoutAKdrive()
        ' Mono finds no folder for a drive-letter path, so neither K drive candidate exists on this host.
        Assert.Equal("", Path.GetKdrivePrefix)
    End Sub
End Class

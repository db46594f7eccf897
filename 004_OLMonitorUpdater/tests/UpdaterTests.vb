' Drives the Updater window in this process through UpdaterTest.Open, and runs the program itself
' for the paths that end its process. Each test arranges settings, files and the installed
' version, then clicks buttons. It checks the status log, the dialog texts the closer timer
' collected, and the setup launches listed by SetupRuns. After another process writes the
' registry, FreshRegistry drops Mono's cached keys so the next read sees the new values. Tests
' that turn the window's timer on turn it off again, so no automatic check runs in the middle of
' an assert.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports OLMonitor_Updater

' The Updater's tests through its window; the update server stand-in must be running
' (stubs/updateserver/serve.sh start).
Public Class UpdaterTests
    Inherits UpdaterTest

    <Fact>
    Sub OpensUpgradesListsEarlierSetupFilesAndWritesItsVersion()
        ' Both files have the same content, so the start-up check sees a duplicate; the " (1)"
        ' name is the one expected to be deleted.
        Dim kept = Downloads & "\Ol_MonitorVIM.exe", dupe = Downloads & "\Ol_MonitorVIM (1).exe"
        File.WriteAllText(kept, "setup 1.5.1")
        File.WriteAllText(dupe, "setup 1.5.1")
        Dim sf As New SetupFiles With {.SFiles = New List(Of SetupFile)}
        sf.AddFile(kept, "1.5.1")
        sf.AddFile(dupe, "1.5.1")
        ' AddFile on a SetupFiles whose SFiles list was never set returns "0", which is why the
        ' list is created above.
        Assert.Equal("0", New SetupFiles().AddFile(kept, "1.5.1"))
        ' This entry is for a file that was never written, which triggers the not-found message at
        ' start-up.
        sf.SFiles.Add(New SetupFile With {.FilePath = Downloads & "\Ol_MonitorVIM (2).exe", .FileName = "Ol_MonitorVIM (2).exe", .MD5 = "gone", .Version = "1.5.0"})
        Settings.SetupFiles = sf
        ' Setting the upgrade flag makes the start-up path run the settings upgrade; Open is
        ' expected to clear the flag.
        Settings.SettingUpgradeNeeded = True
        Settings.Save()

        Open()
        Assert.True(Form.Visible)
        Assert.False(Settings.SettingUpgradeNeeded)
        ' Only the original is listed: the duplicate by content and the missing file are both
        ' dropped.
        Assert.Equal({"Ol_MonitorVIM.exe|1.5.1"}, Form.lvVersions.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "|" & i.SubItems(1).Text))
        Assert.False(File.Exists(dupe))
        Assert.Contains("Removed duplicate setup file: Ol_MonitorVIM (1).exe", Log)
        Assert.Contains("Previously downloaded setup file was not found: Ol_MonitorVIM (2).exe", Log)

        ' The program itself (hidden, up to date, so it ends by itself) writes its version to the Status branch.
        Installed("1.5.2")
        ' With /h the window stays hidden, and with 1.5.2 installed there is nothing to update, so
        ' the process should exit within RunProgram's 30 seconds.
        Assert.True(RunProgram("/h"))
        FreshRegistry()
        Assert.Equal("1.0.0.0", Registry.CurrentUser.OpenSubKey(StatusKey).GetValue("OLMonitorUpdater"))
    End Sub

    <Fact>
    Sub EachSwitchTakesEffect()
        ' Each switch is logged as it is parsed, and with /h the window stays hidden even after
        ' Show.
        Open("/s", "/h", "/i")
        Assert.Contains("> Silent install option", Log)
        Assert.Contains("> Hide updator option", Log)
        Assert.Contains("> Install updates option", Log)
        Assert.False(Form.Visible)

        ' /m opens on the versions tab. Even with the timer running for 1.5 seconds, no automatic
        ' version check starts.
        Open("/m", "/r")
        Assert.Contains("> Manual operation option", Log)
        Assert.Contains("> Rollback updates option", Log)
        Assert.Same(Form.tpAvailableVersions, Form.TabControl1.SelectedTab)
        Form.Timer1.Enabled = True
        Pump(1500)
        Assert.DoesNotContain("Getting current Ol Monitor version", Log)

        Open("/n")
        Assert.Contains("> Notify only option", Log)
    End Sub

    <Fact>
    Sub ForbiddenPairOrUnknownSwitchShowsTheMessageAndExits()
        ' The test runs twice. The outer run starts a second runner on this same method with
        ' UPDATER_TEST_OUT set, and that inner run uses switches that make the program end its
        ' process.
        Dim sOut = Environment.GetEnvironmentVariable("UPDATER_TEST_OUT")
        If sOut IsNot Nothing Then
            ' The run inside a second runner: the program ends that process.
            Directory.Delete(Downloads)
            Open("/s", "/n", "/x")
            ' The collected dialogs are saved at once. If the program did not exit, the 10-second
            ' pump ends and "still running" is appended, which the outer assert rejects.
            File.WriteAllLines(sOut, Dialogs)
            Pump(10000)
            File.AppendAllText(sOut, "still running")
            Return
        End If
        Dim out = Path.Combine(Downloads, "dialogs.txt")
        ' The runner this process was started with is run again on this assembly, limited to this
        ' one method.
        Dim psi As New ProcessStartInfo("mono", """" & Environment.GetCommandLineArgs()(0) & """ """ & GetType(UpdaterTests).Assembly.Location &
            """ -noshadow -method OLMonitorUpdater.Tests.UpdaterTests.ForbiddenPairOrUnknownSwitchShowsTheMessageAndExits")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("UPDATER_TEST_OUT") = out
        Using p = Process.Start(psi)
            ' Standard output is drained before waiting, so a full pipe cannot stall the child.
            p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(30000))
        End Using
        ' The message lists all switches, then gives one sentence each for /s and /n used with
        ' another switch, one for the unknown /x, and then Exiting. No "still running" may follow.
        Assert.Equal("Invalid command line argument(s): /s" & vbCrLf & "/n" & vbCrLf & "/x" & vbCrLf &
                     "Invalid command line argument used along with /s argument." &
                     "Invalid command line argument used along with /n argument." &
                     "Unknown command line parameter used: /x" & vbCrLf & "Exiting." & vbLf, File.ReadAllText(out).Replace(vbCrLf & vbLf, vbLf))
    End Sub

    <Fact>
    Sub CheckComparesTheInstalledWithTheFeedVersion()
        ' 1.5.2 equals the version the server reports, so the check finds nothing newer.
        Installed("1.5.2")
        Open()
        Form.TabControl1.SelectedTab = Form.tpControls
        Form.cmdCheckForUpdate.PerformClick()
        Assert.Equal({"Your current version: 1.5.2 is up-to-date."}, Dialogs)
        ' The same message again at once is not shown, and leaves the window and later dialogs working.
        Form.cmdCheckForUpdate.PerformClick()
        Assert.Single(Dialogs)

        ' No installed version: it offers a fresh install (answered No).
        Installed(Nothing)
        ' Cancel makes the closer timer press cmdCancel, which answers No to the download offer.
        Answer = DialogResult.Cancel
        Form.cmdCheckForUpdate.PerformClick()
        ' The index is 1 because the repeated up-to-date message added nothing to Dialogs.
        Assert.Equal("Error getting OlMonitor version from registry." & vbCrLf & "Do you want to download latest version?", Dialogs(1))
        Assert.Contains("> Unable to retrieve OL Monitor version from registry", Log)

        ' Versions compare part by part: 1.5.10 is newer than the feed's 1.5.2.
        Installed("1.5.10")
        ' Its text differs from the earlier up-to-date message, so it is not suppressed as a
        ' repeat.
        Form.cmdCheckForUpdate.PerformClick()
        Assert.Equal("Your current version: 1.5.10 is up-to-date.", Dialogs.Last())

        ' With /n the program writes a notification instead, and ends.
        Installed("1.4.4")
        ' /n writes the notification that GetNotification reads back. The child wrote it, so
        ' FreshRegistry comes before the read.
        Assert.True(RunProgram("/n"))
        FreshRegistry()
        Assert.EndsWith("|UPDATE|An OL Monitor update is available. New version: 1.5.2. Current version: 1.4.4", SettingsBase.GetNotification())
    End Sub

    <Fact>
    Sub UpdateDownloadsKeepsOneCopyPerMd5AndLaunchesTheSetup()
        ' An older file already holds the plain setup name, so the download is saved under " (1)".
        File.WriteAllText(Downloads & "\Ol_MonitorVIM.exe", "an older setup")
        Installed("1.4.4")
        ' With /s the launch passes /silent to the setup, as the launch entry shows.
        Open("/s")
        Form.TabControl1.SelectedTab = Form.tpControls
        Form.cmdCheckForUpdate.PerformClick()
        Assert.StartsWith("There is a new version of Ol Monitor on the server: 1.5.2" & vbCrLf & "Your current version is: 1.4.4", Dialogs(0))
        Assert.StartsWith("We need to close Ol Monitor to update it.", Dialogs(1))
        ' Mono gives every process the window title "null", so no window is found to close.
        Assert.Contains("> ShutDownSmarterm called but window: SmarTerm - was not found.", Log)
        Assert.Contains("> ShutDownOlMonitor called but window: OlMonitor/Ol_Monitor was not found.", Log)
        Assert.Equal({"Ol_MonitorVIM (1).exe|1.5.2"}, Form.lvVersions.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "|" & i.SubItems(1).Text))
        Assert.EndsWith("Ol_MonitorVIM (1).exe args: /silent", SetupRuns().Single())
        FreshRegistry()
        ' FreshRegistry drops the cached 1.4.4, so this read sees the version left after the
        ' launch.
        Assert.Equal("1.5.2", Registry.CurrentUser.OpenSubKey(InstallKey).GetValue("Version"))

        ' The same file again: it comes down as " (2)", is dropped for " (1)" by MD5, and " (1)" is launched.
        Installed("1.4.4")
        ' Clearing LastDialogMessage lets the same update dialogs show again instead of being
        ' suppressed as repeats.
        TimedNotify.LastDialogMessage = Nothing
        Form.cmdCheckForUpdate.PerformClick()
        Assert.False(File.Exists(Downloads & "\Ol_MonitorVIM (2).exe"))
        Assert.EndsWith("Ol_MonitorVIM (1).exe args: /silent", SetupRuns()(1))
        ' Still one item, because the second download was not added as a version of its own.
        Assert.Equal(1, Form.lvVersions.Items.Count)
    End Sub

    <Fact>
    Sub VersionsTabShowsHistoryInstallsAndHides()
        Dim setup = Downloads & "\Ol_MonitorVIM.exe"
        Call New Net.WebClient().DownloadFile("http://downloads.example/Ol_MonitorVIM.exe", setup)
        Settings.SetupFiles = New SetupFiles With {.SFiles = New List(Of SetupFile)}
        Settings.SetupFiles.AddFile(setup, "1.5.1")
        Settings.Save()
        Installed("1.4.4")
        Open()
        Form.TabControl1.SelectedTab = Form.tpAvailableVersions
        ' The history button works on the selected version, 1.5.1 here.
        Form.lvVersions.Items(0).Selected = True
        Form.cmdVersionHistory.PerformClick()
        ' With 1.4.4 installed and 1.5.1 selected, the view lists the 1.5.0 and 1.5.1 entries,
        ' oldest first. Blank lines are removed before the compare.
        Assert.Equal({"2020-06-05 (1.5.0)", "Notifications in the message bar.", "2020-11-20 (1.5.1)", "Settings backup to an INI file."},
                     Form.rtbChangeView.Lines.Where(Function(l) l <> ""))
        Assert.True(Form.rtbChangeView.Visible)
        Assert.False(Form.lvVersions.Visible)
        ' The history is shown without leaving History.txt in the download folder.
        Assert.False(File.Exists(Downloads & "\History.txt"))
        ' Versions compare part by part: 1.4.10 lies between 1.4.4 and 1.5.0, and 1.10.0 is newer than 1.5.1.
        Installed("1.4.10")
        Form.cmdVersionHistory.PerformClick()
        Assert.Equal({"2020-06-05 (1.5.0)", "Notifications in the message bar.", "2020-11-20 (1.5.1)", "Settings backup to an INI file."},
                     Form.rtbChangeView.Lines.Where(Function(l) l <> ""))
        Installed("1.10.0")
        Form.cmdVersionHistory.PerformClick()
        Assert.StartsWith("YOUR CURRENT VERSION IS NEWER THAN THIS FILE", Form.rtbChangeView.Text)

        ' An installed version just one step above the selected one, 1.5.2, also gives the full
        ' history, down to the 1.4.4 entry.
        Installed("1.5.2")
        Form.cmdVersionHistory.PerformClick()
        Assert.StartsWith("YOUR CURRENT VERSION IS NEWER THAN THIS FILE, DISPLAYING ALL VERSIONS HISTORY: ", Form.rtbChangeView.Text)
        Assert.Contains("2020-01-15 (1.4.4)", Form.rtbChangeView.Text)

        Form.cmdHideChangeView.PerformClick()
        Assert.True(Form.lvVersions.Visible)
        Assert.False(Form.rtbChangeView.Visible)
        ' The selected file is launched with no arguments, because /s was not given.
        Form.cmdInstallVersion.PerformClick()
        Assert.EndsWith("Ol_MonitorVIM.exe args: ", SetupRuns().Single())
        ' The path asked for is launched, whatever ExePath holds.
        File.Copy(setup, Downloads & "\other.exe")
        Assert.True((New SetupLaunch With {.ExePath = setup}).Launch(Downloads & "\other.exe"))
        Assert.EndsWith("other.exe args: ", SetupRuns()(1))
    End Sub

    <Fact>
    Sub BrowsedOrTypedFolderIsTheDownloadFolderAcrossRestarts()
        Dim browsed = Directory.CreateDirectory(Path.Combine(Downloads, "browsed")).FullName
        Dim typed = Directory.CreateDirectory(Path.Combine(Downloads, "typed")).FullName
        Open()
        Form.TabControl1.SelectedTab = Form.tpControls
        ' BrowseTo makes the closer timer put this path into the folder dialog before closing it,
        ' so Browse takes it as the choice.
        BrowseTo = browsed
        Form.cmdBrowseDownload.PerformClick()
        Assert.Equal(browsed, Form.tbDownloadLocation.Text)
        Assert.Equal(browsed, Settings.DownloadLocation)
        ' A folder that does not exist is not saved, so the browsed folder stays in the settings.
        Form.tbDownloadLocation.Text = Path.Combine(Downloads, "missing")
        Assert.Equal(browsed, Settings.DownloadLocation)
        Form.tbDownloadLocation.Text = typed
        ' The program saves its settings when it shuts down; the next start shows the folder.
        GetType(ApplicationServices.WindowsFormsApplicationBase).GetMethod("OnShutdown", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(OLMonitor_Updater.My.MyProject.Application, Nothing)
        ' With the in-memory value cleared, the next window can only show the typed folder if
        ' shutdown saved it.
        Settings.DownloadLocation = ""
        Open()
        Assert.Equal(typed, Form.tbDownloadLocation.Text)
    End Sub

    <Fact>
    Sub PauseTabPausesAndResumesAutomaticChecks()
        Open()
        Dim mouseUp = GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance)
        Form.Timer1.Enabled = True
        Form.TabControl1.SelectedTab = Form.tpPause
        ' Selecting the tab alone does not toggle anything; the toggle happens on mouse-up over
        ' the tab strip, so OnMouseUp is called directly.
        mouseUp.Invoke(Form.TabControl1, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
        Assert.False(Form.Timer1.Enabled)
        Assert.Equal("Resume AutoUpdate", Form.tpPause.Text)
        ' After the toggle, the first tab is selected again and the Pause tab's text changes to
        ' offer the opposite action.
        Assert.Equal(0, Form.TabControl1.SelectedIndex)
        Assert.Contains("> Autoupdating is paused", Log)

        Form.TabControl1.SelectedTab = Form.tpPause
        mouseUp.Invoke(Form.TabControl1, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
        Assert.True(Form.Timer1.Enabled)
        ' Resuming turned the timer back on; it is stopped again so no automatic check runs later
        ' in the test.
        Form.Timer1.Enabled = False
        Assert.Equal("Pause AutoUpdate", Form.tpPause.Text)
        Assert.Contains("> Autoupdating is resumed", Log)
    End Sub

    <Fact>
    Sub HelpIsSeenAndItsErrorIsReportedWhileTheUpdaterKeepsRunning()
        Installed("1.5.2")
        Open()
        Form.TabControl1.SelectedTab = Form.tpControls
        ' An alpha of 255 at pixel (8,8) shows the help button's image is loaded and opaque there.
        Assert.Equal(255, DirectCast(Form.cmdHelp.Image, Drawing.Bitmap).GetPixel(8, 8).A)
        ' This Mono hands the address to no program, so Process.Start throws.
        Form.cmdHelp.PerformClick()
        ' The failure is caught and logged under the handler's name instead of ending the program.
        Assert.Contains("> Error in: cmdHelp_Click: ", Log)
        Assert.True(Form.Visible)
        ' A check afterwards still shows its dialog, so the error left the window working.
        Form.cmdCheckForUpdate.PerformClick()
        Assert.Equal({"Your current version: 1.5.2 is up-to-date."}, Dialogs)
    End Sub
End Class

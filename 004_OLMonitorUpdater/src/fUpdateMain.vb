
''' <summary>
''' Checks for, downloads and launches updates for another installed program, on a timer or on
''' demand. Load reads the settings, prunes the stored list of setup files and turns command-line
''' switches into the mode flags. Each Timer1 tick calls Checkstatus, which throttles by the stored
''' last-check time and then calls CheckForOlMonitorUpdate. That method compares the installed
''' version with the one in an online XML feed and then either notifies, asks the user, or calls
''' UpdateOlMonitor. UpdateOlMonitor kills the running processes, downloads the setup, drops MD5
''' duplicates through EvalDownloadedFile and launches it. My.Settings.SetupFiles is mirrored in
''' lvVersions, and every method reports failures through OUError, so Load must attach its handler
''' before anything else runs.
''' </summary>
Public Class fUpdateMain

    ''' <summary>
    ''' Sentinel that GetOlMonitorVersion returns in place of a version when nothing is installed
    ''' but an install should go ahead. CheckForOlMonitorUpdate then skips the version comparison,
    ''' and GetLatestOlMonitorVersion maps it back to "" so the default feed is used.
    ''' </summary>
    Private Const UPDATEOL = "Update"
    ''' <summary>
    ''' Stored as the Version of setup files that GetExistingSetupFiles finds on disk, since their
    ''' version cannot be read from the file name alone.
    ''' </summary>
    Private Const UNKNOWN = "Unknown"
    ''' <summary>
    ''' Every method catches its own exceptions and raises this instead. Load routes it to
    ''' OUErrorHandler, so failures end up as lines in the status box rather than crashing the form.
    ''' </summary>
    Public Event OUError(ByVal sMessage As String, ByRef ex As Exception)
    ''' <summary>
    ''' Set the first time Checkstatus skips a check and never cleared afterwards, so the "check was
    ''' recent" line is logged once per run instead of on every tick.
    ''' </summary>
    Private bNotifiedUpdateTooRecent As Boolean = False
    ''' <summary>
    ''' Set by /h. It suppresses dialogs, keeps the form invisible, and makes Timer1_Tick exit the
    ''' process after the first tick.
    ''' </summary>
    Private bHide As Boolean = False
    ''' <summary>
    ''' Set by /s. UpdateOlMonitor then passes "/silent" to the setup program.
    ''' </summary>
    Private bSilent As Boolean = False
    ''' <summary>
    ''' Set by /n. Results go out through SettingsBase.SendNotification, and UpdateOlMonitor refuses
    ''' to install while it is set.
    ''' </summary>
    Private bNotifyOnly As Boolean = False
    ''' <summary>
    ''' True unless /m is given; when False, timer ticks no longer trigger Checkstatus and checks
    ''' happen only through the Check button.
    ''' </summary>
    Private bAutomatic As Boolean = True
    ''' <summary>
    ''' Set by /i or /r and cleared by /n. With it, a newer version installs without asking, and a
    ''' missing installed version yields UPDATEOL instead of a prompt.
    ''' </summary>
    Private bInstallUpdates As Boolean = False

    ''' <summary>
    ''' Forwards only the message text to the status box. Any exception while logging is swallowed,
    ''' so reporting one error can never raise a second one from inside a Catch block.
    ''' </summary>
    Private Sub OUErrorHandler(ByVal sMessage As String, ByRef ex As Exception)
        ' Log error message to rtb and Application eventlog
        Try
            LogBox(sMessage)

        Catch exc As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Appends the message as a new line prefixed with "&gt; " by reassigning the whole Text. It is
    ''' public and is also wired to SetupLaunch.SLLog, so the setup launcher writes into the same
    ''' box.
    ''' </summary>
    Public Sub LogBox(sMessage As String)
        ' Displays message in status window textbox
        Try
            rtbStatus.Text = rtbStatus.Text & "> " & sMessage & vbCrLf

            ' The caret must be moved to the end first; ScrollToCaret scrolls to wherever the
            ' caret is, so without this the newest line would not come into view.
            rtbStatus.SelectionStart = rtbStatus.TextLength
            rtbStatus.ScrollToCaret()

        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs once before the form is shown. It restores settings, rebuilds the setup-file list, and
    ''' validates switches, exiting on any bad one. It also records this utility's name and version
    ''' in the registry and applies /h.
    ''' </summary>
    Private Sub fUpdateMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Initialization activities
        ' Gather together any existing setup files
        Dim sMsg As String = ""
        Dim al As New List(Of String)

        ' Attached before any other work, so errors raised later in Load, for example by
        ' GetExistingSetupFiles, already reach the status box.
        AddHandler OUError, AddressOf OUErrorHandler
        rtbStatus.Text = ""

        ' Update upgrade settings
        If My.Settings.SettingUpgradeNeeded Then
            ' When SettingUpgradeNeeded is set, values from the previous settings version are
            ' pulled in, then the flag is cleared and saved so this runs only once per upgrade.
            My.Settings.Upgrade()
            My.Settings.SettingUpgradeNeeded = False
            My.Settings.Save()
        End If
        ' After reloading, the last-check timestamp is blanked on the next statement, so the first
        ' Checkstatus of every run performs a real check regardless of when the last one happened.
        My.Settings.Reload()

        ' Post STUB
        My.Settings.LastOlMonitorUpdateCheck = ""

        ' Get download location
        If Not My.Settings.DownloadLocation Is Nothing _
            AndAlso My.Settings.DownloadLocation <> "" Then
            ' Assigning the text fires tbDownloadLocation_TextChanged, which writes it back to
            ' settings only if the directory exists.
            tbDownloadLocation.Text = My.Settings.DownloadLocation
        End If


        ' Pruning runs only when a non-empty list was saved. GetExistingSetupFiles first adds
        ' matching files found in the download folder, then the loop drops duplicates and entries
        ' whose files have vanished.
        If Not My.Settings.SetupFiles Is Nothing AndAlso
            Not My.Settings.SetupFiles.SFiles Is Nothing AndAlso
            My.Settings.SetupFiles.SFiles.Count > 0 Then
            ' Remove dupes
            GetExistingSetupFiles()
            ' Walks backwards so that RemoveAt never shifts an index not yet visited. With three
            ' entries, removing index 2 leaves indexes 0 and 1 where the loop expects them.
            For i As Integer = My.Settings.SetupFiles.SFiles.Count - 1 To 0 Step -1
                With My.Settings.SetupFiles
                    ' When IsDupeSetupFile reports the entry as a duplicate, its file is deleted
                    ' from disk as well as the entry removed from the list.
                    If .IsDupeSetupFile(.SFiles(i)) Then
                        If IO.File.Exists(.SFiles(i).FilePath) Then
                            My.Computer.FileSystem.DeleteFile(.SFiles(i).FilePath)
                        End If
                        LogBox("Removed duplicate setup file: " & .SFiles(i).FileName)
                        .SFiles.RemoveAt(i)
                    Else
                        ' Make sure file exists and remove
                        If Not IO.File.Exists(.SFiles(i).FilePath) Then
                            ' A missing file only loses its list entry; nothing is deleted because
                            ' there is nothing on disk.
                            LogBox("Previously downloaded setup file was not found: " &
                                   .SFiles(i).FileName)
                            .SFiles.RemoveAt(i)
                        End If
                    End If
                End With

            Next
            Dim mySf As SetupFile
            ' lvVersions is filled only from the surviving settings entries, so the listview
            ' always starts as a copy of the pruned list.
            For Each mySf In My.Settings.SetupFiles.SFiles
                AddFileToListview(mySf)
            Next
        End If


        ' Command line options
        For Each s As String In My.Application.CommandLineArgs
            ' al holds every argument trimmed and lower-cased, so the conflict checks below are
            ' case-insensitive ("/S" equals "/s") and independent of argument order.
            al.Add(s.Trim.ToLower)
        Next

        ' Each conflict appends to sMsg rather than stopping, so all switches are processed and
        ' every problem is reported together. A conflicting pair only needs to be caught from one
        ' side: for "/s /r", the /s branch flags /r even though the /r branch does not check /s.
        For Each sArg As String In My.Application.CommandLineArgs
            Select Case sArg.Trim.ToLower
                Case "/s"
                    ' Run in silent mode
                    If al.Contains("/n") Or al.Contains("/m") Or al.Contains("/r") Then
                        sMsg += "Invalid command line argument used along with /s argument."
                    Else
                        bSilent = True
                        LogBox("Silent install option")
                    End If

                Case "/n"
                    ' Just notify that version exists
                    If al.Contains("/s") Or al.Contains("/i") Or al.Contains("/r") Then
                        sMsg += "Invalid command line argument used along with /n argument."
                    Else
                        bNotifyOnly = True
                        ' /n also clears any install request, so notify-only mode cannot install
                        ' even if /i set the flag earlier in the loop.
                        bInstallUpdates = False
                        LogBox("Notify only option")
                    End If
                Case "/h"
                    ' Hide this updator utility
                    If al.Contains("/m") Or al.Contains("/r") Then
                        sMsg += "Invalid command line argument used along with /h argument."
                    Else
                        bHide = True
                        LogBox("Hide updator option")
                    End If
                Case "/m"
                    ' Manual operation, automatic will be off
                    If al.Contains("/s") Or al.Contains("/h") Then
                        sMsg += "Invalid command line argument used along with /m argument."
                    Else
                        bAutomatic = False
                        LogBox("Manual operation option. Click 'Controls' to check for updates")
                    End If
                Case "/i"
                    ' Install updates
                    If al.Contains("/n") Or al.Contains("/r") Then
                        sMsg += "Invalid command line argument used along with /i argument."
                    Else
                        bInstallUpdates = True
                        LogBox("Install updates option")
                    End If
                Case "/r"
                    ' Rollback to version
                    If al.Contains("/h") Then
                        sMsg += "Invalid command line argument used along with /r argument."
                    Else
                        ' /r reuses the install flag and opens the versions tab, where a stored
                        ' setup file can be picked and launched manually.
                        bInstallUpdates = True
                        LogBox("Rollback updates option - displaying Versions tab")
                        TabControl1.SelectedTab = tpAvailableVersions
                    End If
                ' Any unrecognized argument is both logged and added to sMsg, so a single unknown
                ' switch makes the whole run exit.
                Case Else
                    ' Unknown argument
                    Debug.Print("arg was: " & sArg)
                    sMsg += "Unknown command line parameter used: " & sArg
                    LogBox("Unknown command line parameter used: " & sArg)
            End Select
        Next

        ' Bail if error
        If sMsg.Trim <> "" Then
            ' Stopping Timer1 first keeps a tick from starting an update check while the error box
            ' is open or the form is closing.
            Timer1.Enabled = False
            Dim sNote As String = ""
            For Each n As String In al
                sNote += n & vbCrLf
            Next
            ' The box lists the parsed (lower-cased) arguments followed by the accumulated errors.
            MsgBox(sNote & sMsg & vbCrLf & "Exiting.",
               MsgBoxStyle.OkOnly, "Invalid command line argument(s)")
            Dim myTimerCallback As _
                 New System.Threading.TimerCallback(
                 Sub()
                     End
                 End Sub)
            ' A one-shot System.Threading.Timer: it is due after 2500 ms, and a period of -1 means
            ' it never repeats. Its callback runs End, which terminates the process in case
            ' Application.Exit has not done so by then.
            Dim tmrCheckForExit As _
                 New System.Threading.Timer(
                 myTimerCallback, Nothing, 2500, -1)
            Application.Exit()
        End If

        ' To show on supportcenter page
        SettingsBase.SetOlMonitorRegValue(Constants.StatusRegBranchName,
                             Application.ProductName.Trim.Replace(" ", ""),
                             EPath.GetSettingsRoot,
                             Application.ProductVersion.Trim.Replace(" ", ""),
                             "Dorlafen")

        ' Hiding here alone does not last, because showing the form makes it visible after Load;
        ' fUpdateMain_Shown repeats the same step.
        If bHide Then
            Me.Visible = False
        End If

        ' lvVersions and rtbChangeView share the same area; this puts the version list on top, and
        ' ListviewGetVersionHistory and cmdHideChangeView swap the two later.
        lvVersions.BringToFront()

    End Sub
    ''' <summary>
    ''' Runs after the form first becomes visible, so /h takes effect even though Show overrides the
    ''' Visible value set during Load.
    ''' </summary>
    Private Sub fUpdateMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        If bHide Then
            Me.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Checkstatus runs synchronously on the UI thread, so in /h or /n mode the exit below is
    ''' scheduled only after that one check has finished. Those modes therefore perform a single
    ''' check per run.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        If bAutomatic Then
            Checkstatus()

        End If


        ' Uses the same 2.5 second hard-exit fallback as the bad-argument path in Load.
        If bHide Or bNotifyOnly Then
            Dim myTimerCallback As New System.Threading.TimerCallback(
                Sub()
                    End
                End Sub)
            Dim tmrCheckForExit As New System.Threading.Timer(myTimerCallback, Nothing, 2500, -1)
            Application.Exit()
        End If

    End Sub

    ''' <summary>
    ''' Looks in the download folder for the setup file name and for numbered copies of it, "name
    ''' (0).ext" through "name (99).ext". For a name like a.exe that means a.exe, a (0).exe and so
    ''' on. Each file found and not already listed is added with version UNKNOWN. Returns True on
    ''' success and False when an exception was reported. The caller must make sure
    ''' My.Settings.SetupFiles exists.
    ''' </summary>
    Private Function GetExistingSetupFiles() As Boolean
        ' Gets any existing and downloaded setup files from before and maybe from
        ' a downgrade (we find them and add them to go back to a setup files
        Try

            Dim sFname As String = Constants.OlMonitor1SetupFileName
            Dim sPath As String = My.Settings.DownloadLocation
            Dim sFpath As String = sPath & "\" & sFname
            If IO.File.Exists(sFpath) And
                    Not My.Settings.SetupFiles.ContainsFileOfPath(sFpath) Then
                My.Settings.SetupFiles.AddFile(sFpath, UNKNOWN)
            End If
            ' Check for additional files that may have been downloaded with a down grade
            Dim sLook As String
            ' 100 numbered candidates are probed; copies numbered above 99 are never picked up.
            For i As Integer = 0 To 99
                sLook = sPath & "\" & IO.Path.GetFileNameWithoutExtension(sFname) &
                    " (" & i.ToString & ")" &
                    IO.Path.GetExtension(sFname)
                Debug.Print(sLook)
                If IO.File.Exists(sLook) Then
                    If Not My.Settings.SetupFiles.ContainsFileOfPath(sLook) Then
                        My.Settings.SetupFiles.AddFile(sLook, UNKNOWN)
                    End If
                End If
            Next

            Return True

        Catch ex As Exception
            RaiseEvent OUError("Error in: GetExistingSetupFiles: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a check is due. It is due when the stored timestamp is blank, or when it is
    ''' a date more than TimeBetweenUpdateChecks minutes old ("n" in DateDiff means minutes). With a
    ''' 60-minute interval and a last check at 10:00, a tick at 11:05 gives 65 and checks. A tick at
    ''' 10:30 gives 30 and skips, logging "10:00" and showing "Next update check: 11:00".
    ''' </summary>
    Private Function Checkstatus() As Boolean
        ' Will start update process if needed
        ' Checks the last timestamp to see
        ' if we need to update

        Try

            If (IsDate(My.Settings.LastOlMonitorUpdateCheck) _
                    AndAlso
                    DateAndTime.DateDiff("n",
                                      My.Settings.LastOlMonitorUpdateCheck,
                                      Now) > Constants.TimeBetweenUpdateChecks) _
                    OrElse
                    (My.Settings.LastOlMonitorUpdateCheck = "") Then

                ' Pause timer while we determine if we perform update
                Timer1.Enabled = False

                ' Timer1 stays disabled while this runs, because the dialogs inside pump messages
                ' and could otherwise let another tick start a second, overlapping check.
                CheckForOlMonitorUpdate()

                ' Restart timer for next check
                Timer1.Enabled = True
            Else

                ' Last check was recent, ignore
                If Not bNotifiedUpdateTooRecent Then
                    LogBox("Last update check was recent: " &
                           Format(Hour(CDate(My.Settings.LastOlMonitorUpdateCheck)), "00") &
                           ":" &
                           Format(Minute(CDate(My.Settings.LastOlMonitorUpdateCheck)), "00"))
                    bNotifiedUpdateTooRecent = True
                    If Not My.Settings.LastOlMonitorUpdateCheck Is Nothing _
                    AndAlso IsDate(My.Settings.LastOlMonitorUpdateCheck) Then
                        ' The next due time is the last check plus the interval, formatted as
                        ' 24-hour HH:mm.
                        sbLabel1.Text = "Next update check: " & DateAdd(DateInterval.Minute,
                        Constants.TimeBetweenUpdateChecks,
                        CDate(My.Settings.LastOlMonitorUpdateCheck)).ToString("HH:mm")
                    End If
                Else

                End If

            End If

        Catch ex As Exception
            RaiseEvent OUError("Error in: Checkstatus: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Central decision path. It gets the installed version, fetches the latest from the feed, and
    ''' compares them. It then either notifies and stops, asks the user, or continues to
    ''' UpdateOlMonitor. The timestamp is written first, so a check that later fails still counts
    ''' toward Checkstatus throttling.
    ''' </summary>
    Private Sub CheckForOlMonitorUpdate()

        Try

            ' Timestamp when we did our check
            My.Settings.LastOlMonitorUpdateCheck = Now.ToString

            ' version
            Dim sCurVersion As String = GetOlMonitorVersion(False)
            ' An empty result means no version was found and no install was chosen. In /n mode the
            ' notification service is told the program seems not to be installed.
            If sCurVersion = "" Then
                LogBox("Could not get Ol Monitor version")
                If bNotifyOnly Then
                    SettingsBase.SendNotification("OL Monitor does not appear to be installed.", "NOUPDATE", "")
                End If
                Exit Sub
            End If

            Dim bUpdateGiven As Boolean = True
            ' UPDATEOL means install from scratch, so the version comparison below is skipped and
            ' control falls through to UpdateOlMonitor.
            If sCurVersion = UPDATEOL Then
                LogBox("OL monitor will be installed as new, you will need your serial number...")
                ' Ok, bail we are installing as new
                bUpdateGiven = False
            End If

            ' Version online
            Dim sLatest As String = GetLatestOlMonitorVersion(sCurVersion)
            ' Empty, or Nothing, which equals "" in a Visual Basic string comparison, means the
            ' feed could not be read or parsed; GetLatestOlMonitorVersion has already reported
            ' why.
            If sLatest = "" Then
                Exit Sub
            End If

            If sCurVersion = UPDATEOL Then
                ' Just update it
            Else
                ' Make decision, update?
                If CompareVersions(sCurVersion, sLatest) < 0 Then

                    ' A negative result from CompareVersions means the installed version is older
                    ' than the feed's version.
                    LogBox("New version is available")

                    ' Unattended modes never prompt. /n sends a notification and stops, /h without
                    ' /i stops, and /i continues straight to the install.
                    If bNotifyOnly Or bHide Or bInstallUpdates Then

                        If bNotifyOnly Then
                            Dim s As String = "An OL Monitor update is available. New version: " & sLatest & ". Current version: " & sCurVersion
                            If SettingsBase.SendNotification(s, "UPDATE", "") Then
                                LogBox("Sent notification: " & s)
                            Else
                                LogBox("Error sending notification.")
                            End If
                            LogBox("Notify only option /n set, exiting update")
                            Exit Sub

                        ElseIf Not bInstallUpdates Then
                            LogBox("New version on server but option /i not set, exiting update")
                            Exit Sub
                        Else
                            LogBox("New version on server, will update ")

                        End If
                    Else
                        ' Ask user
                        Dim o As New TimedNotify(15, "There is a new version of Ol Monitor on the server: " & sLatest & vbCrLf &
                                             "Your current version is: " & sCurVersion &
                                             " Would you like to download it?" &
                                             vbCrLf & "(You can still cancel the install after downloading)",
                                             DialogResult.Cancel)

                        ' Only a response other than Cancel continues to the install; any other
                        ' path out of the dialog exits here.
                        If Not o.IsDisposed Then o.ShowDialog()
                        If o.Response = DialogResult.Cancel Then
                            LogBox("Update cancelled")
                            o.Dispose()
                            o = Nothing
                            Exit Sub
                        Else
                            ' Go ahead
                            o.Dispose()
                            o = Nothing

                        End If
                    End If

                Else
                    ' Current version is up to date
                    LogBox("Current version is up to date. Source: " & SettingsBase.LastRoot)
                    ' Being up to date ends the run on every path. Hidden mode stays silent, /n
                    ' sends a NOUPDATE notification, and interactive mode shows a notice for 10
                    ' seconds.
                    If bHide Or bNotifyOnly Then
                        If bNotifyOnly Then
                            Dim s As String = "Your current version: " & sCurVersion &
                                        " is up-to-date."
                            If SettingsBase.SendNotification(s, "NOUPDATE", "") Then
                                LogBox("Sent notification: " & s)
                            Else
                                LogBox("Error sending notification.")
                            End If
                            LogBox("Notify only option /n set, exiting update")
                        End If

                    Else
                        ' Show message
                        Dim o As New TimedNotify(10, "Your current version: " & sCurVersion &
                                             " is up-to-date.",
                                             DialogResult.OK)

                        If Not o.IsDisposed Then o.ShowDialog()
                        o.Dispose()
                        o = Nothing


                    End If
                    ' Current version is up to date

                    Exit Sub

                End If

            End If


            ' Let's update
            UpdateOlMonitor(False, sLatest)

        Catch ex As Exception
            ' Reaching the end without an exception means UpdateOlMonitor was called with the
            ' feed's version, so the download picks the setup for that version's major number.
            RaiseEvent OUError("Error in CheckForOlMonitorUpdate: " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the installed version read through SettingsBase. When that is empty, hidden and
    ''' notify modes fall through and return the empty value. Otherwise /i returns UPDATEOL,
    ''' bGetOnly returns the empty value without asking, and any other case asks the user and
    ''' returns UPDATEOL or "".
    ''' </summary>
    Private Function GetOlMonitorVersion(Optional bGetOnly As Boolean = False) As String
        ' Gets olMonitor version
        Try
            LogBox("Getting current Ol Monitor version")

            ' Retrieve version from reg
            Dim sVer As String = SettingsBase.GetOlMonitorVersion()

            ' A Nothing result is returned as is when no branch below returns; callers compare it
            ' with "", which Visual Basic treats as equal to Nothing.
            If sVer Is Nothing OrElse sVer = "" Then

                If bHide Or bNotifyOnly Then
                    If bNotifyOnly Then
                        ' nothing
                    End If
                Else
                    ' If we are installing updates, we want the latest
                    ' version
                    If bInstallUpdates Then
                        Return UPDATEOL
                    End If

                    ' Callers that only need the value, such as UpdateOlMonitor and the
                    ' version-history view, pass True so that no prompt appears.
                    If Not bGetOnly Then

                        ' Download and install
                        Dim o As New TimedNotify(10, "Error getting OlMonitor version from registry." & vbCrLf &
                                             "Do you want to download latest version?",
                                             DialogResult.OK)
                        o.OkButtonText = "Yes"
                        o.CancelButtonText = "No"
                        If Not o.IsDisposed Then o.ShowDialog()
                        o.Dispose()
                        If o.Response = DialogResult.OK Then
                            LogBox("Unable to retrieve OL Monitor version from registry, will attempt install")
                            Return UPDATEOL
                        Else
                            ' Give up
                            LogBox("Unable to retrieve OL Monitor version from registry")
                            Return ""

                        End If
                    End If
                End If

            End If

            LogBox("Current version is: " & sVer)
            Return sVer

        Catch ex As Exception
            RaiseEvent OUError("Error in GetOlMonitorVersion: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Picks the feed by the installed version. A version ending in "n" uses the N feed, major "2"
    ''' uses the version 2 feed, and anything else uses the version 1 feed. It then reads the
    ''' "new-version" attribute of the first "program" element. "2.4.1" splits into "2" and selects
    ''' OLMonitor2XMLUrl. "" splits into a single empty element and falls to Case Else, the version
    ''' 1 feed.
    ''' </summary>
    Private Function GetLatestOlMonitorVersion(Optional sCurVersion As String = "") As String
        ' Gets version from web site and parses XML
        Try
            ' Look for latest version
            If sCurVersion = UPDATEOL Then
                ' Mapping the sentinel to "" sends a fresh install to the default (version 1)
                ' feed.
                sCurVersion = ""
            End If

            LogBox("Checking online for latest version of Ol Monitor")
            Dim xdoc As New Xml.XmlDocument
            Dim sUrl As String = ""
            ' See if N version or otherwise, variable is the xml web file location
            If sCurVersion.EndsWith("n") Then
                ' Find latest version of OLMonitor
                sUrl = "http://www.vendor.example/OlMonitorVIM_N.xml"
            Else
                ' Parse version of current install
                Dim slines() As String = Split(sCurVersion, ".")
                If slines.GetUpperBound(0) >= 0 Then
                    ' Got version
                    Select Case slines(0).Trim
                        Case "1"
                            sUrl = Constants.OLMonitor1XMLUrl
                        Case "2"
                            sUrl = Constants.OLMonitor2XMLUrl
                        Case Else
                            sUrl = Constants.OLMonitor1XMLUrl
                    End Select
                Else
                    sUrl = Constants.OLMonitor1XMLUrl
                End If

            End If
            ' XmlDocument.Load with a URL downloads and parses the document; a network or parse
            ' failure throws, is reported in the Catch block, and the function returns Nothing.
            xdoc.Load(sUrl)

            If xdoc Is Nothing Then
                LogBox("Failed to get XML")
                If bHide Or bNotifyOnly Then

                Else
                    Dim o As New TimedNotify(5, "Unable to get new version number from server.",
                                             DialogResult.OK)
                    If Not o.IsDisposed Then o.ShowDialog()
                    o.Dispose()

                End If

                Return ""
            End If

            LogBox("XML retrieved, finding version entry")

            ' A missing "program" element or "new-version" attribute throws NullReferenceException
            ' here, which is reported the same way.
            Dim sLatest As String = xdoc.GetElementsByTagName("program").Item(0).Attributes.GetNamedItem("new-version").Value
            ' An empty attribute is logged and then returned as "", which makes
            ' CheckForOlMonitorUpdate stop.
            If sLatest = "" Then
                LogBox("Unable to parse version from XML document")
                If bHide Or bNotifyOnly Then

                Else
                    Dim o As New TimedNotify(5, "Unable to get new version number from XML document.",
                                             DialogResult.OK)
                    If Not o.IsDisposed Then o.ShowDialog()
                    o.Dispose()
                End If
            End If

            ' version online
            LogBox("Online version is: " & sLatest)

            Return sLatest

        Catch ex As Exception
            RaiseEvent OUError("Error in GetLatest-OlMonitor-Version: " & ex.Message, ex)
        End Try


    End Function

    ''' <summary>
    ''' Version.TryParse accepts two to four numeric parts, so "1.10" against "1.9" returns 1.
    ''' Anything else, such as a version with an "n" suffix or an empty string, falls back to
    ''' StrComp text order, returning -1, 0 or 1.
    ''' </summary>
    Private Function CompareVersions(sVer1 As String, sVer2 As String) As Integer
        ' Compares part by part (1.10 is newer than 1.9) when both are versions, else as text
        Dim v1, v2 As Version
        If Version.TryParse(sVer1, v1) AndAlso Version.TryParse(sVer2, v2) Then Return v1.CompareTo(v2)
        Return StrComp(sVer1, sVer2)
    End Function


    ''' <summary>
    ''' The parameter bSilent shadows the field, so the field is reached as Me.bSilent. Steps are:
    ''' refuse in /n mode, give the interactive user a 10 second notice with a chance to cancel,
    ''' kill the processes, download, deduplicate through EvalDownloadedFile, then launch. "/silent"
    ''' is passed when either flag is set.
    ''' </summary>
    Private Sub UpdateOlMonitor(Optional bSilent As Boolean = False,
                          Optional sVersion As String = "")
        ' Fires setup file after any preIO.Action

        Try
            ' /n must never install, while /h proceeds without any dialog.
            If bHide Or bNotifyOnly Then
                If bNotifyOnly Then
                    LogBox("Error: call to update ol monitor but switch /n notify only")
                    Exit Sub
                Else
                    ' Bail, not our choice right now
                End If
            Else
                ' Create 10 second pause while silently downloading new setup file
                ' Inform the user update cycle has begun and they need to close OlMonitor
                ' if they want to do it themselves
                Dim o As New TimedNotify(10, "We need to close Ol Monitor to update it.  Please close Ol Monitor. " &
                                 vbCrLf &
                                 "Ol Monitor will be automatically closed in: ",
                                DialogResult.OK)

                ' TimedNotify may already be disposed right after construction; that case is
                ' reported as an error instead of showing the dialog.
                If o.IsDisposed Then
                    RaiseEvent OUError("UpdateOlMonitor, the TimedNotify object was disposed.", New Exception)
                    Exit Sub

                Else
                    o.ShowDialog()
                    o.Dispose()
                    If o.Response = DialogResult.Cancel Then
                        LogBox("Updating cancelled.")
                        Exit Sub
                    Else
                        ' Go ahead
                    End If
                End If
            End If

            LogBox("Shutting down Smarterm")

            ' Both process kills happen before the download starts, so the notice above is the
            ' user's last chance to close those programs themselves.
            ShutDownSmarterm()

            ' Shutdown
            LogBox("Shutting down Ol Monitor")

            ShutDownOlMonitor()

            LogBox("Downloading setup file from server")


            ' Download
            Dim UDown As New UpdateDownload
            ' Download errors go to the same handler as this form's own errors.
            AddHandler UDown.UDError, AddressOf OUErrorHandler
            If Not My.Settings.DownloadLocation Is Nothing _
                AndAlso Not My.Settings.DownloadLocation = "" Then
                UDown.DownLoadsFolder = My.Settings.DownloadLocation
            End If
            Dim sUrl As String = ""
            ' Uses the same major-version mapping as the feed selection. "1.8.0" gets the version
            ' 1 setup, and so does any unrecognized major number.
            If sVersion.EndsWith("n") Then
                ' N version of OL Monitor
                sUrl = Constants.OlMonitor1NSetupExeUrl
            Else
                ' Regular OlMonitor versions
                If sVersion = "" Then
                    ' When called without a version, the installed version is re-read with
                    ' bGetOnly set, so no prompt can appear here.
                    sVersion = GetOlMonitorVersion(True)
                End If
                Dim slines() As String = Split(sVersion, ".")
                If slines.GetUpperBound(0) >= 0 Then
                    ' Got version
                    ' We try to get setup file from VersionX folder for different versions
                    Select Case slines(0).Trim
                        Case "1"
                            sUrl = Constants.OlMonitor1SetupExeUrl
                        Case "2"
                            sUrl = Constants.OlMonitor2SetupExeUrl
                        Case Else
                            sUrl = Constants.OlMonitor1SetupExeUrl
                    End Select
                Else
                    sUrl = Constants.OlMonitor1SetupExeUrl
                End If
            End If

            LogBox("Downloading file: " & sUrl)

            sbLabel1.Text = "Downloading update..."
            ' The download runs on the UI thread; DoEvents and the short sleep let the status
            ' label repaint before it blocks.
            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
            If UDown.DownloadSetupFile("", sUrl) Then
                LogBox("Setup file downloaded to: " & UDown.LastDownLoadedFileName)
            Else
                LogBox("There was a problem downloading the setup file")
                ' A failed download ends the update here; the processes killed above stay stopped.
                Exit Sub
            End If

            If My.Settings.DownloadLocation Is Nothing _
                OrElse My.Settings.DownloadLocation = "" Then
                ' No Download location defined, read from UDown logic 
                My.Settings.DownloadLocation = UDown.DownLoadsFolder
                tbDownloadLocation.Text = UDown.DownLoadsFolder
            End If

            sbLabel1.Text = ""

            ' Run some integrity checks
            Dim sFinalFilePath As String = UDown.LastDownLoadedFileName
            ' May return the path of an earlier identical copy instead of the file just
            ' downloaded.
            sFinalFilePath = EvalDownloadedFile(UDown.LastDownLoadedFileName, sVersion)

            LogBox("Launching setup")
            Dim SLaunch As New SetupLaunch
            SLaunch.ExePath = sFinalFilePath
            AddHandler SLaunch.SLLog, AddressOf LogBox
            AddHandler SLaunch.SLError, AddressOf OUErrorHandler
            If bSilent Or Me.bSilent = True Then
                SLaunch.Launch("", "/silent")
            Else
                SLaunch.Launch("", "")
            End If

        Catch ex As Exception
            RaiseEvent OUError("Error in UpdateOlMonitor: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a SetupFile record with the MD5 from Efile and creates the settings list on first
    ''' use. If IsDupeSetupFile matches, it returns the stored path for that MD5 and deletes the new
    ''' download. Otherwise it records the file in settings and in the listview. The result is the
    ''' path to launch; on an exception it falls back to the downloaded path.
    ''' </summary>
    Private Function EvalDownloadedFile(sFilePath As String, sVersion As String) As String
        ' handles duplicate setup files found with md5 checks
        ' If a file exists that is the same md5, we delete the newly
        ' downloaded file and return the original
        Try
            Dim fUtil As New Efile(sFilePath, IO.Path.GetDirectoryName(sFilePath))
            Dim SFile As New SetupFile
            ' Populate setup file of the primary downloaded file
            SFile.FileName = IO.Path.GetFileName(sFilePath)
            SFile.FilePath = sFilePath
            SFile.MD5 = fUtil.Md5
            SFile.Version = sVersion

            ' The settings value can be Nothing on first run, so both the container and its list
            ' are created before use.
            If My.Settings.SetupFiles Is Nothing Then
                My.Settings.SetupFiles = New SetupFiles
            End If
            If My.Settings.SetupFiles.SFiles Is Nothing Then
                My.Settings.SetupFiles.SFiles = New List(Of SetupFile)
            End If

            ' Default, keep the downloaded file
            Dim sFinalFilePath As String = sFilePath

            ' see if we got dupe
            If My.Settings.SetupFiles.IsDupeSetupFile(SFile) Then
                ' Get path of original dupe
                sFinalFilePath = My.Settings.SetupFiles.GetPathOfMD5(SFile.MD5)
                ' The version logged is the one just requested, not necessarily the version stored
                ' with the existing copy.
                LogBox("File was already downloaded, using existing file: " &
                       IO.Path.GetFileName(sFinalFilePath) &
                       " Ver: " & SFile.Version &
                       " MD5: " & SFile.MD5)
                ' 150 sleeps of 10 ms give a pause of roughly 1.5 seconds before the duplicate is
                ' deleted.
                For i As Integer = 1 To 150
                    ' Wait 1.5 secs - to let other processes leave it alone
                    System.Threading.Thread.Sleep(10)
                Next
                ' Delete the new setup file
                My.Computer.FileSystem.DeleteFile(SFile.FilePath)
            Else
                ' Add new setup file name etc to settings
                My.Settings.SetupFiles.SFiles.Add(SFile)
                ' Keeping the listview in step with settings avoids a reload before the new file
                ' appears on the versions tab.
                AddFileToListview(SFile)
            End If

            Return sFinalFilePath

        Catch ex As Exception
            RaiseEvent OUError("Error in: EvalDownloadedFile: " & ex.Message, ex)
            Return sFilePath
        End Try
    End Function


    ''' <summary>
    ''' Adds one row per setup file. The six columns are created on the first call. A row gets six
    ''' cells when the file exists and only four, without dates, when it does not.
    ''' </summary>
    Private Function AddFileToListview(ByRef SetFile As SetupFile) As Boolean
        ' Adds file to the listview tab
        Try
            If lvVersions.Columns.Count = 0 Then
                lvVersions.Columns.Add("FileName")
                lvVersions.Columns.Add("Version")
                lvVersions.Columns.Add("Path")
                lvVersions.Columns.Add("MD5")
                lvVersions.Columns.Add("Created")
                lvVersions.Columns.Add("Modified")
            End If

            Dim lvi As ListViewItem = lvVersions.Items.Add(SetFile.FileName)
            lvi.SubItems.Add(SetFile.Version)
            lvi.SubItems.Add(SetFile.FilePath)
            lvi.SubItems.Add(SetFile.MD5)
            ' Created and modified times are read from disk at the moment of adding, not stored in
            ' settings.
            If IO.File.Exists(SetFile.FilePath) Then
                lvi.SubItems.Add(CStr(IO.File.GetCreationTime(SetFile.FilePath)))
                lvi.SubItems.Add(CStr(IO.File.GetLastWriteTime(SetFile.FilePath)))
            End If

            ' Column widths follow the widest content after every insert.
            lvVersions.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

        Catch ex As Exception
            RaiseEvent OUError("Error in: AddFileToListview: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Enumerates every process and kills those whose main window title equals either of two title
    ''' constants. The match is exact after trimming and lower-casing. Kill does not wait for the
    ''' process to exit. When nothing matched, that fact is logged.
    ''' </summary>
    Private Sub ShutDownOlMonitor(Optional bForceShutdown As Boolean = False)
        ' Terminates running Ol Monitor windows

        Try

            Dim kpResult As Boolean = False
            Dim CheckFor As Long = Constants.OlMonitorRestartWaitInterval + 1

            ' Find ol monitor and terminate it
            Dim myProcessList() As Process
            myProcessList = Process.GetProcesses

            For Each kpProcess As Process In myProcessList

                If kpProcess.MainWindowTitle.Trim.ToLower = Constants.OlMonitorWindowTitle.Trim.ToLower Or
                    kpProcess.MainWindowTitle.Trim.ToLower = Constants.OlMonitorWindow_Title.Trim.ToLower Then
                    kpResult = True

                    LogBox("Terminating " & kpProcess.MainWindowTitle & " at: " & Now.ToString)

                    kpProcess.Kill()
                End If
            Next
            If kpResult = False Then
                LogBox("ShutDownOlMonitor called but window: " & Constants.OlMonitorWindowTitle &
                       "/" & Constants.OlMonitorWindow_Title &
                       " was not found.")
            End If

        Catch ex As Exception
            RaiseEvent OUError("Error in ShutDownOlMonitor: " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same procedure as ShutDownOlMonitor, but it kills any process whose title merely contains
    ''' the constant, so titles with extra text around it also match.
    ''' </summary>
    Private Sub ShutDownSmarterm(Optional bForceShutdown As Boolean = False)
        ' Terminates running Smarterm windows

        Try

            Dim kpResult As Boolean = False
            Dim CheckFor As Long = Constants.OlMonitorRestartWaitInterval + 1

            Dim myProcessList() As Process
            myProcessList = Process.GetProcesses

            For Each kpProcess As Process In myProcessList

                If kpProcess.MainWindowTitle.Trim.ToLower.Contains(Constants.SmartermWindowTitle.Trim.ToLower) Then
                    kpResult = True

                    LogBox("Terminating " & kpProcess.MainWindowTitle & " at: " & Now.ToString)

                    kpProcess.Kill()
                End If
            Next
            If kpResult = False Then
                LogBox("ShutDownSmarterm called but window: " & Constants.SmartermWindowTitle &
                       " was not found.")
            End If

        Catch ex As Exception
            RaiseEvent OUError("Error in ShutDownSmarterm: " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Launches the path in the third column (SubItems(2)) of the first selected row. With no row
    ''' selected, SelectedItems(0) throws and the error is reported. No log or error handlers are
    ''' attached to this launcher.
    ''' </summary>
    Private Sub ListviewLaunchSelectedVersion()
        ' Launches selected version
        Try
            ' Find out selected and launch it
            Dim sSetupPath As String = lvVersions.SelectedItems(0).SubItems(2).Text

            Dim SLaunch As New SetupLaunch
            SLaunch.Launch(sSetupPath, "")

        Catch ex As Exception
            RaiseEvent OUError("Error in: ListviewLaunchSelectedVersion: " & ex.Message, ex)
        End Try


    End Sub

    ''' <summary>
    ''' Downloads History.txt into the download folder, reads it and deletes it. If the installed
    ''' version is newer than the selected one, all history is shown under a banner. Otherwise only
    ''' sections between the two versions are captured. The result replaces the listview in the
    ''' shared area.
    ''' </summary>
    Private Sub ListviewGetVersionHistory()
        ' Gets version history of selection

        Try
            ' Find out selected and show what's new
            Dim sVselected As String = lvVersions.SelectedItems(0).SubItems(1).Text

            ' Zap existing history file and download a fresher one
            ' delete the history file as well don't remove until new one is
            ' downloaded succesfully
            Dim UDown As New UpdateDownload
            UDown.DownLoadFile(My.Settings.DownloadLocation, "History.txt", "http://www.vendor.example/History.txt")
            Dim sHistPath As String = UDown.LastDownLoadedFileName
            ' Find current version
            Dim sCurVer As String = GetOlMonitorVersion(True)
            ' GetOlMonitorVersion can return Nothing, and the .ToLower calls below need a real
            ' string.
            If sCurVer Is Nothing Then
                sCurVer = ""
            End If
            Dim bOverRide As Boolean = False
            Dim sOverRide As String = ""

            Dim sHistTxt As String = My.Computer.FileSystem.ReadAllText(sHistPath)
            ' Kill it, we have read it
            IO.File.Delete(sHistPath)

            ' Version history text box has all versions since release
            ' Parse history until we get to the current version
            ' We must start with selected version descending until we get
            ' to the version of current install.  Overrides are allowed

            If CompareVersions(sCurVer, sVselected) > 0 Then
                ' CompareVersions(installed, selected) > 0 means the selected file is older than
                ' the install, so there is no range to cut out and everything is shown.
                bOverRide = True
                sOverRide = "YOUR CURRENT VERSION IS NEWER THAN THIS FILE, DISPLAYING ALL VERSIONS HISTORY: " &
                    vbCrLf & sHistTxt
            End If


            ' Parse out what needs to be displayed
            If Not bOverRide Then
                ' Lines are split on CRLF only; a file with bare LF endings arrives as a single
                ' line.
                Dim saLines() As String = Split(sHistTxt, vbCrLf)
                Dim bCapture As Boolean = False
                ' We loop relying on two things.  History is a list with the versions at the start of the line
                ' not in the version date format
                For Each s As String In saLines
                    Dim sVer As String = ""
                    Dim VerLine() As String = Split(s, "(")
                    Debug.Print(s)
                    If Not VerLine Is Nothing Then
                        ' A header line must contain "(", and its text before the first "(" must
                        ' parse as a date. The version is the next piece with ")" removed, so
                        ' "<date> (1.3)" gives "1.3".
                        If VerLine.GetUpperBound(0) > 0 Then
                            If IsDate(VerLine(0)) Then
                                If VerLine.GetUpperBound(0) >= 1 Then
                                    sVer = VerLine(1).Replace(")", "")
                                End If
                                Debug.Print(sVer)
                                ' Is this our line?
                                If sVer.ToLower.Trim = sCurVer.ToLower.Trim Then
                                    Debug.Print(s)

                                End If
                                ' Start of our history
                                If CompareVersions(sVer.ToLower.Trim, sCurVer.ToLower.Trim) > 0 Then
                                    Debug.Print(s)
                                    bCapture = True
                                End If
                                ' End of our history
                                If CompareVersions(sVer.ToLower.Trim, sVselected.ToLower.Trim) > 0 Then
                                    Debug.Print(s)
                                    bCapture = False
                                End If

                            End If
                        End If
                    End If



                    ' A header line that turns capture on is included itself; one that turns it
                    ' off is not.
                    If bCapture Then
                        sOverRide += s & vbCrLf
                    End If

                Next

            Else
            End If
            Debug.Print(sOverRide)
            ' Display history
            rtbChangeView.Text = sOverRide
            ' Shows the history over the version list; cmdHideChangeView restores the list.
            rtbChangeView.BringToFront()
            lvVersions.Visible = False
            rtbChangeView.Visible = True

        Catch ex As Exception
            RaiseEvent OUError("Error in: ListviewGetVersionHistory: " & ex.Message, ex)
        End Try


    End Sub

    Private Sub tlpVersions_Paint(sender As Object, e As PaintEventArgs) Handles tlpVersions.Paint

    End Sub

    Private Sub pnChangeView_Paint(sender As Object, e As PaintEventArgs) Handles pnChangeView.Paint

    End Sub

    ''' <summary>
    ''' A manual check skips the Checkstatus throttle and does not pause Timer1 while it runs.
    ''' </summary>
    Private Sub cmdCheckForUpdate_Click(sender As Object, e As EventArgs) Handles cmdCheckForUpdate.Click
        CheckForOlMonitorUpdate()
    End Sub

    Private Sub cmdBrowseDownload_Click(sender As Object, e As EventArgs) Handles cmdBrowseDownload.Click
        ' Open Folder select dialog
        Try
            Dim FBrowse As FolderBrowserDialog = FolderBrowserDialog1
            If Not tbDownloadLocation.Text = "" Then
                FBrowse.SelectedPath = tbDownloadLocation.Text
            End If
            ' After a cancel, SelectedPath keeps its previous value, so the text box is simply set
            ' to the same path again.
            FBrowse.ShowDialog()
            If Not FBrowse.SelectedPath = "" Then
                tbDownloadLocation.Text = FBrowse.SelectedPath
            End If
            FBrowse = Nothing
        Catch ex As Exception
            RaiseEvent OUError("Error in: cmdBrowseDownload_Click: " & ex.Message, ex)
        End Try

    End Sub

    Private Sub tbDownloadLocation_TextChanged(sender As Object, e As EventArgs) Handles tbDownloadLocation.TextChanged
        Try
            ' Only existing directories are saved, so a partly typed path leaves the stored
            ' setting unchanged until it names a real folder.
            If System.IO.Directory.Exists(tbDownloadLocation.Text) Then
                My.Settings.DownloadLocation = tbDownloadLocation.Text
            End If
        Catch ex As Exception
            RaiseEvent OUError("Error in: tbDownloadLocation_TextChanged: " & ex.Message, ex)
        End Try

    End Sub

    Private Sub cmdVersionHistory_Click(sender As Object, e As EventArgs) Handles cmdVersionHistory.Click
        ListviewGetVersionHistory()
    End Sub

    Private Sub cmdInstallVersion_Click(sender As Object, e As EventArgs) Handles cmdInstallVersion.Click
        ListviewLaunchSelectedVersion()
    End Sub

    Private Sub cmdHideChangeView_Click(sender As Object, e As EventArgs) Handles cmdHideChangeView.Click
        rtbChangeView.SendToBack()
        rtbChangeView.Visible = False
        lvVersions.Visible = True

    End Sub

    Private Sub tpPause_Click(sender As Object, e As EventArgs)


    End Sub

    Private Sub tpPause_TabIndexChanged(sender As Object, e As EventArgs)
        Debug.Print("tabindexchenage")

    End Sub

    ''' <summary>
    ''' The pause tab acts as a toggle button, and its caption holds the state. "Pause..." means
    ''' updates are running, so clicking it disables Timer1 and renames it "Resume AutoUpdate". The
    ''' next click re-enables Timer1. Either way the view returns to the first tab.
    ''' </summary>
    Private Sub TabControl1_MouseUp(sender As Object, e As MouseEventArgs) Handles TabControl1.MouseUp
        Debug.Print("mousup")
        If TabControl1.SelectedTab.Text = tpPause.Text Then
            Debug.Print("now")
            ' Toggle Pause/resume

            If tpPause.Text.Contains("Pause") Then
                Timer1.Enabled = False
                tpPause.Text = "Resume AutoUpdate"
                LogBox("Autoupdating is paused")
            Else
                Timer1.Enabled = True
                tpPause.Text = "Pause AutoUpdate"
                LogBox("Autoupdating is resumed. Will check for update momentarily")
            End If

            ' Return to update tab
            TabControl1.SelectedIndex = 0

        End If
    End Sub

    Private Sub Test()

    End Sub


    Private Sub cmdHelp_Click(sender As Object, e As EventArgs) Handles cmdHelp.Click
        Try
            ' Opens the support page through Process.Start with a URL, which hands it to the
            ' system's default browser.
            Process.Start("http://www.vendor.example/Home/Support")
        Catch ex As Exception
            RaiseEvent OUError("Error in: cmdHelp_Click: " & ex.Message, ex)
        End Try
    End Sub
End Class

Imports System.IO
Imports Talrovan

Public Class OlMonitorSettingsManager

#Region "Declarations"
    ''' <summary>
    ''' Values of this enum are stored in clbCopyKey.AccessibleName so the shared check list knows
    ''' whether it is choosing copy targets or backup targets; clbCopyKey_MouseUp only touches
    ''' Backup flags when it holds BackupSettings.
    ''' </summary>
    Public Enum ComboListTask
        CopySettings
        BackupSettings
    End Enum
    ''' <summary>
    ''' Settings drives saving, the copy-target check list and applying copied values, while backup,
    ''' the check-box flags and closing a tab work on the shared SettingsBase.SetCol; the two are
    ''' separate collections, so a location must be in the right one for each feature to see it.
    ''' </summary>
    Public Settings As New List(Of SettingsBase)
    ''' <summary>
    ''' Nodes whose value was changed by label editing; ListView_AfterLabelEdit adds a node only
    ''' when no node with the same Name is already listed.
    ''' </summary>
    Friend changeNodes As New List(Of TreeNode)
    ''' <summary>
    ''' cmdMoveSettings_Click looks up the container whose Name equals the selected tab's Name and
    ''' hosts the gbLv panel in its Panel2, so each settings tab needs a matching entry here.
    ''' </summary>
    Public SplitContainers As New List(Of SplitContainer)
    ''' <summary>
    ''' Selection state shared between handlers: ListView_SelectedIndexChanged sets the item, list
    ''' and node, cmdLvEdit_Click reads the item and node, and TreeView1_AfterSelect clears them
    ''' when another tree node is chosen.
    ''' </summary>
    Friend selectedLvItem As ListViewItem
    Friend selectedListView As ListView
    Friend selectedTvNode As TreeNode
    ''' <summary>
    ''' Every method's Catch raises this with "Error in: &lt;method&gt;: " plus the exception
    ''' message, so errors end in OSMErrorHandler instead of propagating to the caller.
    ''' </summary>
    Public Event OSMError(ByVal sMsg As String, ByRef ex As Exception)
#End Region

#Region "Handlers"
    ''' <summary>
    ''' Only the message text is passed to the dialog; the exception object itself is not used.
    ''' </summary>
    Private Sub OSMErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.OSMError
        HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notify")
    End Sub
#End Region

#Region "Form Events"
    ''' <summary>
    ''' Startup upgrades the stored settings, then interprets command-line arguments: any argument
    ''' containing "backall" runs an unattended backup, and exactly three arguments starting with
    ''' "/r" restore a backup file to a destination, e.g. /r source.ini target.ini, and close the
    ''' form.
    ''' </summary>
    Private Sub OlMonitorSettingsManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        My.Settings.Reload()
        ' NeedUpgrade gates a one-time Upgrade of the stored user settings; clearing it and saving
        ' stops the upgrade from repeating on later starts.
        If My.Settings.NeedUpgrade Then
            My.Settings.Upgrade()
            My.Settings.NeedUpgrade = False
            My.Settings.Save()
        End If

        ExceptionHandler.AddHandler(False)

        tb1.Dock = DockStyle.Fill

        ' The status label echoes every argument followed by a space; the "backall" test is a
        ' lower-cased substring match, so "-backall" or "/BackAll" also triggers it.
        For Each s As String In My.Application.CommandLineArgs
            If s.ToLower().Contains("backall") Then
                BackAll()
            End If
            sl1.Text += s + " "
        Next
        sl1.Text += " " + My.Application.CommandLineArgs.Count.ToString + " command line arguments."
        Dim sArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
        ' Restore mode: argument 0 must be "/r" in any case, argument 1 is the backup file and
        ' argument 2 the live destination; the form is closed whether or not the source exists.
        If sArgs.Count = 3 Then
            If sArgs(0).ToLower() = "/r" Then
                Dim sSrcFile As String = sArgs(1)
                Dim sDestination As String = sArgs(2)
                ' A missing or unreadable source only produces a warning; nothing is written.
                If Not IO.File.Exists(sSrcFile) Then
                    MessageBox.Show("The file: " + sSrcFile + " does not exist or was not accessible.", "Source file not found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Me.Close()
                Else
                    ' The destination is trimmed here, and OverWriteSettingsWithFile uses it only
                    ' if its folder exists, otherwise keeping the default INI location.
                    OverWriteSettingsWithFile(sSrcFile, sDestination.Trim())
                    Me.Close()
                End If
            End If
        End If
    End Sub

#End Region

#Region "Extra Routines"
    ''' <summary>
    ''' Load up the settings from registry and ini file to tabs
    ''' </summary>
    ''' <remarks></remarks>
    Private Function LoadUpSettings(ByVal Base As SettingsBase.Locs, ByVal strFileLoc As String) As SettingsBase
        ' Returns the SettingsBase built for the location with Found set from whether a tab was
        ' made, or Nothing once an exception has been reported through OSMError;
        ' OverWriteSettingsWithFile uses the returned object directly.
        Try
            Dim TPLocation As New TabPage
            Dim TPSettings As New TabPage
            Dim strTabName As String
            Dim setf1 As SettingsBase

            ' Each location picks a tab caption and a SettingsBase subclass: HKCU and HKLM use the
            ' enum name, while INI and FILE use the file name, e.g. "C:\bk\cu.reg" gives
            ' "cu.reg", falling back to "INI" or "FILE" when no path is given.
            Select Case Base
                Case (SettingsBase.Locs.HKCU)
                    TPLocation.Name = SettingsBase.Locs.HKCU.ToString
                    strTabName = SettingsBase.Locs.HKCU.ToString
                    TPSettings.ToolTipText = SettingsBase.Locs.HKCU.ToString
                    setf1 = New SettingsFromCU
                Case (SettingsBase.Locs.HKLM)
                    TPLocation.Name = SettingsBase.Locs.HKLM.ToString
                    strTabName = SettingsBase.Locs.HKLM.ToString
                    TPSettings.ToolTipText = SettingsBase.Locs.HKLM.ToString
                    setf1 = New SettingsFromLM
                Case (SettingsBase.Locs.INI)
                    If strFileLoc <> "" Then
                        TPLocation.Name = IO.Path.GetFileName(strFileLoc)
                        strTabName = IO.Path.GetFileName(strFileLoc)
                        TPSettings.ToolTipText = strFileLoc
                    Else
                        TPLocation.Name = SettingsBase.Locs.INI.ToString
                        strTabName = SettingsBase.Locs.INI.ToString
                        TPSettings.ToolTipText = SettingsBase.Locs.INI.ToString
                    End If
                    setf1 = New SettingsFromINI(strFileLoc)
                Case (SettingsBase.Locs.FILE)
                    If strFileLoc <> "" Then
                        TPLocation.Name = IO.Path.GetFileName(strFileLoc)
                        strTabName = IO.Path.GetFileName(strFileLoc)
                        TPSettings.ToolTipText = strFileLoc
                    Else
                        TPLocation.Name = "FILE"
                        strTabName = "FILE"
                        TPSettings.ToolTipText = SettingsBase.Locs.FILE.ToString
                    End If
                    setf1 = New SettingsFromFILE(strFileLoc)

                Case Else
                    sl1.Text = "Unknown settings location not loaded."
            End Select
            Debug.Print("Settings name is: " & setf1.Name & " Tab name:" & strTabName)
            ' For a .reg backup the Name reported by the loaded settings replaces the file name as
            ' caption, so two different files holding the same location get the same caption and
            ' the second counts as a duplicate.
            If setf1.Name <> "" Then
                If setf1.Source = SettingsBase.Locs.FILE Then
                    strTabName = setf1.Name
                End If

            End If
            ' Existing tabs are compared by their Text against strTabName, so loading the same
            ' location twice does not create a second tab.
            Dim bFound As Boolean = False
            For Each tp As TabPage In tb1.TabPages
                If strTabName = tp.Text Then
                    bFound = True
                End If
            Next
            If Not bFound Then
                TPSettings = TabPageFactory.MakeSettingsTab(tb1, setf1, TabPageFactory.TabType.SettingsView, strTabName, Me)
            Else
                Debug.Print("Already have a tab named: " & strTabName)
                sl1.Text = "Already have a tab named: " & strTabName
                ' On a duplicate the loop walks SettingsBase.SetCol, which is indexed from 1,
                ' printing each entry and removing only the entry at index Count.
                For i As Integer = 1 To SettingsBase.SetCol.Count
                    Debug.Print(SettingsBase.SetCol(i).ToString)
                    If i = SettingsBase.SetCol.Count Then
                        Debug.Print("Deleting that last")
                        SettingsBase.SetCol.Remove(i)
                    End If
                Next
            End If
            ' TPSettings is Nothing only when MakeSettingsTab returned Nothing; on a duplicate it still
            ' holds the placeholder page created above, so that path counts as Found and reports
            ' the placeholder's tooltip.
            If TPSettings Is Nothing Then
                Dim strFile As String
                ' strFile is the part of Name before the first backslash, e.g. "Root\Software\Key"
                ' gives "Root"; when Name is Nothing it stays Nothing and the message ends after
                ' the colon.
                If setf1.Name Is Nothing Then
                ElseIf setf1.Name.IndexOf("\") > 0 Then
                    strFile = setf1.Name.Substring(0, setf1.Name.IndexOf("\"))
                Else
                    strFile = setf1.Name
                End If
                setf1.Found = False
                sl1.Text = sl1.Text & "  No settings found for location: " & strTabName & ":" & strFile
            Else
                setf1.Found = True
                sl1.Text = sl1.Text & "  " & TPSettings.ToolTipText
            End If
            Return setf1
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: LoadUpSettings: " & Ex.Message, Ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unattended backup: hides the form, loads the three live locations, writes every SetCol entry
    ''' flagged for backup into a dated folder, shows one summary message and closes the form.
    ''' </summary>
    Private Function BackAll() As Boolean
        Try
            ' Backup all loaded tabs
            Me.Visible = False
            sl1.Text = ""
            sl1.Spring = True
            LoadUpSettings(SettingsBase.Locs.HKCU, "")
            LoadUpSettings(SettingsBase.Locs.HKLM, "")
            LoadUpSettings(SettingsBase.Locs.INI, "")

            Dim lastPath As String = My.Settings.LastPath
            ' The base folder falls through LastPath, then My Documents, then the Desktop, then a
            ' fixed shared Documents path, each taken only when the previous one is blank.
            If Trim(lastPath) = "" Then
                lastPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            End If
            If lastPath.Trim <> "" Then
            Else

                lastPath = My.Computer.FileSystem.SpecialDirectories.Desktop
            End If

            If lastPath.Trim <> "" Then
            Else
                lastPath = "C:\documents and settings\all users\Documents"
            End If
            ' Backups go into a subfolder named month_day_year from the local clock without zero
            ' padding, so runs on the same day share one folder.
            lastPath = lastPath & "\" & Now.Month.ToString & "_" & Now.Day.ToString & "_" & Now.Year.ToString
            Dim strBackup As String
            ' Only entries whose Backup flag is already true are written; each summary line starts
            ' with the entry's Name up to the first backslash and ends with Success, FAIL when
            ' settings were found but the write failed, or a no-settings note when Found is false.
            For Each set1 As SettingsBase In SettingsBase.SetCol
                If set1.Backup = True Then
                    set1.BackupPath = lastPath
                    Debug.Print("Backup " & set1.Name & " to: " & set1.BackupPath)
                    If set1.Name.Contains("\") Then
                        strBackup += set1.Name.Substring(0, set1.Name.IndexOf("\"))
                    Else
                        strBackup += set1.Name
                    End If
                    ' INI locations are written in INI format and every other source, registry or
                    ' .reg file, in REG format.
                    Select Case set1.Source
                        Case SettingsBase.Locs.INI
                            If set1.BackupToFile(set1.BackupPath, SettingsBase.FileType.Ini) Then
                                strBackup += "- Success." & vbNewLine
                            Else
                                If set1.Found = True Then
                                    strBackup += "- FAIL." & vbNewLine
                                Else
                                    strBackup += "- No settings found to backup." & vbNewLine
                                End If
                            End If
                        Case Else
                            If set1.BackupToFile(set1.BackupPath, SettingsBase.FileType.Reg) Then
                                strBackup += "- Success." & vbNewLine
                            Else
                                If set1.Found = True Then
                                    strBackup += "- FAIL." & vbNewLine
                                Else
                                    strBackup += "- No settings found to backup." & vbNewLine
                                End If
                            End If
                    End Select

                End If
            Next
            MessageBox.Show("Settings backup to: " & lastPath & vbNewLine & strBackup, "Backed up", MessageBoxButtons.OK)
            Me.Close()
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: BackAll: " & Ex.Message, Ex)
        End Try

    End Function

    ''' <summary>
    ''' Restores a backup: the file is loaded as a tab through LoadUpSettings, then an .ini backup
    ''' is written over the live INI file with BackupToFile, while a .reg backup writes its tree
    ''' through WriteSettings. Callers pass "" to keep the default INI location.
    ''' </summary>
    Private Sub OverWriteSettingsWithFile(ByVal sFileName As String, Optional ByVal sLiveDestination As String = Nothing)
        Try
            Dim sBackupName As String = SettingsFromINI.GetINIFileLoc
            ' A given destination replaces the default only if its parent folder exists; otherwise
            ' the location from SettingsFromINI.GetINIFileLoc is kept without notice.
            If (sLiveDestination.Trim <> Nothing) Then
                If IO.Directory.Exists(IO.Path.GetDirectoryName(sLiveDestination)) Then
                    sBackupName = sLiveDestination
                End If
            End If

            Dim eSource As SettingsBase.Locs
            ' The extension check runs before anything is loaded, so a wrong file type leaves
            ' every location untouched.
            If Not (IsBackupFile(sFileName)) Then
                MsgBox("File: " & sFileName & " is not correct file type.")
                Exit Sub
            End If
            Dim s As SettingsBase
            ' Only .ini and .reg get this far: .ini loads as INI, .reg loads as FILE.
            Select Case IO.Path.GetExtension(sFileName)
                Case ".ini"
                    eSource = SettingsBase.Locs.INI
                Case ".reg"
                    eSource = SettingsBase.Locs.FILE
            End Select


            s = LoadUpSettings(eSource, sFileName)
            Select Case eSource
                Case SettingsBase.Locs.INI
                    s.BackupToFile(sBackupName, SettingsBase.FileType.Ini)
                Case SettingsBase.Locs.HKCU, SettingsBase.Locs.HKLM, SettingsBase.Locs.FILE
                    s.WriteSettings(s.Tree)
                Case Else
                    MsgBox("Unable to write settings to location: " & eSource.ToString)
                    Exit Sub
            End Select
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: OverWriteSettingsWithFile: " & Ex.Message, Ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when the extension, dot included, equals ".ini" or ".reg"; a file with no extension or
    ''' any other extension gives False.
    ''' </summary>
    Private Function IsBackupFile(ByVal sFileName As String) As Boolean
        Try               ' return true if backup or reg file.
            Dim sList() As String = Split(".ini,.reg", ",")
            Dim bFound As Boolean = False
            For Each sExt As String In sList
                If IO.Path.GetExtension(sFileName) = sExt Then
                    bFound = True
                End If
            Next
            Return bFound
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: IsBackupFile: " & Ex.Message, Ex)
        End Try
    End Function

    ''' <summary>
    ''' Double-click in a browse tab: the selected item's Tag carries the full file path, which is
    ''' restored to the default INI location, and its folder is then remembered as LastPath.
    ''' </summary>
    Private Sub BrowseListViewItemDoubleClicked(ByRef sender As Object, ByVal e As System.EventArgs)
        Try
            Dim lv1 As ListView = CType(sender, ListView)
            If lv1 Is Nothing Then Exit Sub
            If lv1.SelectedItems.Count = 0 Then Exit Sub
            Dim sBackupFileName As String = CStr(lv1.SelectedItems(0).Tag)
            OverWriteSettingsWithFile(sBackupFileName, "")
            My.Settings.LastPath = System.IO.Path.GetDirectoryName(sBackupFileName)
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: BrowseListViewItemDoubleClicked: " & Ex.Message, Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the button caption, so the captions "Import" and "Close tab" passed to
    ''' MakeBrowseTab in cmdBrowseFiles_Click must match these cases exactly.
    ''' </summary>
    Private Sub cButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim cb As ToolStripButton = CType(sender, ToolStripButton)
            If cb Is Nothing Then Exit Sub
            Select Case cb.Text
                Case "Import"
                    ' The Import button's Tag holds its ExplorerTabPage; the first selected file
                    ' in its list is restored as a double-click would do it, and with nothing
                    ' selected SelectedItems(0) throws and the error is reported.
                    Dim etp As ExplorerTabPage = CType(cb.Tag, ExplorerTabPage)
                    If etp Is Nothing Then Exit Sub
                    Dim sBackupFileName As String = CStr(etp.EListView1.listV.SelectedItems(0).Tag)
                    OverWriteSettingsWithFile(sBackupFileName, "")
                    My.Settings.LastPath = System.IO.Path.GetDirectoryName(sBackupFileName)

                Case "Close tab"
                    ExplorerTabPage.cmdCloseTab_Click(sender, e)
                Case Else

            End Select

        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cButton_Click: " & Ex.Message, Ex)
        End Try
    End Sub
#End Region

#Region "Toolbar Button Events"
    ''' <summary>
    ''' Loads the user registry, machine registry and INI file in that order; each call appends its
    ''' outcome to the status label cleared here, and locations already open are not duplicated.
    ''' </summary>
    Private Sub cmdLoadSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLoadSettings.Click
        sl1.Text = ""
        sl1.Spring = True
        LoadUpSettings(SettingsBase.Locs.HKCU, "")
        LoadUpSettings(SettingsBase.Locs.HKLM, "")
        LoadUpSettings(SettingsBase.Locs.INI, "")
    End Sub

    Private Sub cmdOpenBackupFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenBackupFile.Click
        Try
            If fd1.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub
            Dim strFileLoc As String
            If fd1.FileName <> "" Then strFileLoc = fd1.FileName Else Exit Sub
            Dim bIsIni As Boolean = False
            ' Only the extension of the chosen file decides the loader; anything other than .ini
            ' or .reg is rejected in the status bar.
            Select Case System.IO.Path.GetExtension(strFileLoc)
                Case ".ini"
                    bIsIni = True
                Case ".reg"
                    bIsIni = False
                Case Else
                    sl1.Text = "Invalid filetype"
                    Exit Sub
            End Select

            If bIsIni Then
                LoadUpSettings(SettingsBase.Locs.INI, strFileLoc)
            Else
                LoadUpSettings(SettingsBase.Locs.FILE, strFileLoc)
            End If
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdOpenBackupFile_Click: " & Ex.Message, Ex)
        End Try
    End Sub


    ''' <summary>
    ''' Requires at least one open tab and a confirmation, then writes every entry of the Settings
    ''' list from its own Tree, so the values held in the tree nodes are what gets saved.
    ''' </summary>
    Private Sub cmdSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveSettings.Click
        Try
            If tb1.TabCount > 0 Then
            Else
                sl1.Text = "Load some settings to make changes and save."
                Exit Sub
            End If
            If MessageBox.Show("This will save any changes you have made to the registry and/or backup reg or ini file tabs that are open", "Confirm write", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then Exit Sub

            For Each setf As SettingsBase In Settings
                setf.WriteSettings(setf.Tree)
            Next
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdSaveSettings_Click: " & Ex.Message, Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the copy-whole-tab panel: gbLv moves into Panel2 of the SplitContainer named like the
    ''' selected tab and fills it, and the check list offers every other loaded location by Name.
    ''' </summary>
    Private Sub cmdMoveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMoveSettings.Click
        Try

            If tb1.TabCount > 0 Then
                sl1.Text = "Select a location to copy to."
            Else
                sl1.Text = "No settings loaded for copying."
                Exit Sub
            End If


            Dim sTabname As String = tb1.SelectedTab.Name

            Dim sp As SplitContainer
            For Each spTemp As SplitContainer In SplitContainers
                If sTabname = spTemp.Name Then
                    sp = spTemp
                    Exit For
                End If
            Next
            sp.Panel2.Controls.Add(gbLv)
            gbLv.Visible = True
            gbLv.Dock = DockStyle.Fill
            gbLv.Visible = True
            gbLv.BringToFront()
            clbCopyKey.Items.Clear()

            ' The selected tab's Tag must hold its SettingsBase; locations are compared by Name,
            ' so any location with the same Name as the current one is left out.
            Dim set2select As SettingsBase = CType(tb1.SelectedTab.Tag, SettingsBase)
            For Each set1 As SettingsBase In Settings
                If Not set1.Name = set2select.Name Then
                    clbCopyKey.Items.Add(set1.Name)
                End If
            Next


            ' With the designer label at left 130 and width 66, the list starts at 130+66+5 = 201
            ' and is gbLv.Width minus 206 wide, leaving 5 pixels at the right edge.
            clbCopyKey.Left = lblCopyKey.Left + lblCopyKey.Width + 5
            clbCopyKey.Width = gbLv.Width - lblCopyKey.Left - lblCopyKey.Width - 10
            gbLv.Visible = True
            lblCopyKey.Text = "Copy all settings in tree to:"
            lblCopyKey.Left = cmdLvEdit.Left + cmdLvEdit.Width
            lblCopyKey.Visible = True
            clbCopyKey.Visible = True
            ' Apply sits just left of the list, 201−56−5 = 140 with designer sizes, and Cancel
            ' goes directly above it with a 5 pixel gap.
            cmdLvApply.Left = clbCopyKey.Left - cmdLvApply.Width - 5
            cmdLvApply.Visible = True
            ' Apply stays disabled until clbCopyKey_MouseUp sees at least one checked location,
            ' and then copies the whole tab, not the node last selected.
            cmdLvApply.Enabled = False
            cmdLvApply.Tag = Nothing
            ' The warning label is created fresh each time and is found again by its leading text
            ' in cmdLVCancel_Click, which disposes it; changing this text means changing that
            ' search too.
            Dim lblWarning As New Label
            lblWarning.Text = "*This will copy all settings on this tab not just the selected branch*"
            lblWarning.Width = 120
            lblWarning.Left = cmdLvApply.Left - lblWarning.Width
            lblWarning.Height = cmdLvApply.Height + cmdLVCancel.Height
            lblWarning.Top = cmdLVCancel.Top
            gbLv.Controls.Add(lblWarning)
            lblWarning.Visible = True
            cmdLVCancel.Left = cmdLvApply.Left
            cmdLVCancel.Top = cmdLvApply.Top - cmdLVCancel.Height - 5
            cmdLVCancel.Visible = True

        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdMoveSettings_Click: " & Ex.Message, Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only writes diagnostics to the debug output; the button is hidden by the designer.
    ''' </summary>
    Private Sub cmdEditSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditSettings.Click
        Try

            Dim tv1 As TreeView = Me.tv1
            Debug.Print(sl1.Text)
            Debug.Print("OlMonsetman: " & Application.LocalUserAppDataPath.ToString & "\" & Application.ProductVersion.ToString)
            For Each n1 As TreeNode In tv1.Nodes
                Debug.Print(tv1.Nodes.Count)

            Next
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdEditSettings_Click: " & Ex.Message, Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a file-browser tab filtered to .reg, .ini and .tx* files and wires its double-click
    ''' and button events to BrowseListViewItemDoubleClicked and cButton_Click.
    ''' </summary>
    Private Sub cmdBrowseFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseFiles.Click
        Try
            Dim etp1 As ExplorerTabPage
            etp1 = TabPageFactory.MakeBrowseTab(tb1, TabPageFactory.TabType.ExplorerView, "Browse files", Me, "*.reg,*.ini,*.tx*", "Double-click a backup file to restore settings", "Import", "Close tab")
            etp1.eTView.treeV.SelectedNode?.EnsureVisible()
            AddHandler etp1.EListView1.ListItemDoubleClicked, AddressOf BrowseListViewItemDoubleClicked
            AddHandler etp1.ETPButtonClicked, AddressOf cButton_Click
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdBrowseFiles_Click: " & Ex.Message, Ex)

        End Try

    End Sub

    Private Sub cmdBackupToFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBackupToFile.Click
        Try
            ' A backup tab is only offered when something is loaded; the tab itself is built by
            ' TabPageFactory.MakeBackupTab.
            If tb1.TabCount > 0 Then
                sl1.Text = "Backup settings to file."
            Else
                sl1.Text = "No settings loaded for backup."
                Exit Sub
            End If
            Dim tp1 As New TabPage
            tp1 = TabPageFactory.MakeBackupTab(tb1, TabPageFactory.TabType.BackupView, "Backup to folder", Me)

        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdBackupToFile_Click: " & Ex.Message, Ex)
        End Try
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ' Opens the online manual with the system's default handler for the address.
        Process.Start("http://www.manuals.example/ManualOLMonitorSettingsManager/index.htm")
    End Sub

    ''' <summary>
    ''' The button's Tag holds the tab to close. A tab whose Tag is a SettingsBase also drops the
    ''' first SetCol entry with the same Name, so backup and check lists stop using it; a tab with
    ''' any other Tag is just disposed, and a tab with no Tag stays open.
    ''' </summary>
    Private Sub cmdCloseTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim cmd1 As ToolStripButton = CType(sender, ToolStripButton)
            Dim tp1 As TabPage
            tp1 = cmd1.Tag
            If TypeOf tp1.Tag Is SettingsBase Then
                Debug.Print("Is settingsbase")
            Else
                If tp1.Tag Is Nothing Then
                    Debug.Print("nothing")
                    Exit Sub
                Else
                    Debug.Print("Not settingsbase")
                End If
                tp1.Dispose()
                Exit Sub
            End If
            Dim set2close As SettingsBase = CType(tp1.Tag, SettingsBase)
            For i As Integer = 1 To SettingsBase.SetCol.Count
                Dim setTry As SettingsBase = CType(SettingsBase.SetCol(i), SettingsBase)
                If setTry.Name = set2close.Name Then
                    SettingsBase.SetCol.Remove(i)
                    Exit For
                End If
            Next
            set2close = Nothing

            tp1.Dispose()
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdCloseTab_Click: " & Ex.Message, Ex)
        End Try
    End Sub

#End Region

#Region "Menu Item Events"
    ''' <summary>
    ''' Each menu item forwards to its toolbar handler with the matching toolbar button as sender,
    ''' so both paths run identical code.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenToolStripMenuItem.Click
        cmdOpenBackupFile_Click(Me.cmdOpenBackupFile, Nothing)
    End Sub

    Private Sub mnuSaveAllChanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveAllChanges.Click
        cmdSaveSettings_Click(Me.cmdSaveSettings, Nothing)
    End Sub

    Private Sub SaveAllOpenTabsToBackupFolderToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAllOpenTabsToBackupFolderToolStripMenuItem1.Click
        cmdBackupToFile_Click(Me.cmdBackupToFile, Nothing)
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

#End Region

#Region "Tabbed Interface Events"
    Private Sub tb1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb1.SelectedIndexChanged
        ' SelectedIndex is -1 when no tab is left, which is why it is checked before indexing
        ' TabPages.
        If tb1.SelectedIndex > -1 Then
            sl1.Text = tb1.TabPages.Item(tb1.SelectedIndex).ToolTipText
        End If
    End Sub

    Private Sub tb1_TabIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb1.TabIndexChanged
    End Sub

#End Region

#Region "ListView Events"
    ''' <summary>
    ''' Gray items are the read-only name and source rows added by TreeView1_AfterSelect; selecting
    ''' the value row, the only one not gray, moves gbLv into the list's SplitterPanel, docks it on
    ''' top, shows Edit and Copy, and records the item, list and node for cmdLvEdit_Click.
    ''' </summary>
    Private Sub ListView_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim lv As ListView
            lv = CType(sender, ListView)
            Dim liv As ListViewItem
            Dim lvnec As ListView.SelectedListViewItemCollection = lv.SelectedItems
            For Each liv In lvnec

                Debug.Print(liv.SubItems.Item(0).Text)
                If liv.ForeColor <> Color.Gray Then
                    Debug.Print("Item selected: " & liv.Text & " is editable.")
                    Dim sp As SplitterPanel = CType(lv.Parent, SplitterPanel)
                    Debug.Print(sp.ToString)
                    cmdLvEdit.Visible = True
                    cmdLvEdit.Text = "Edit"
                    cmdLvCopy.Visible = True
                    cmdLvCopy.Text = "Copy"
                    sp.Controls.Add(gbLv)
                    ' Height is the edit button plus 20 pixels, 29+20 = 49 with designer sizes, so
                    ' only the button row shows until cmdLvCopy_Click enlarges the group.
                    gbLv.Height = cmdLvEdit.Height + 20
                    gbLv.Visible = True
                    gbLv.Dock = DockStyle.Top
                    selectedLvItem = liv
                    selectedListView = lv
                    selectedListView.Visible = True
                    selectedTvNode = CType(lv.Tag, TreeNode)
                End If
            Next
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: ListView_SelectedIndexChanged: " & Ex.Message, Ex)
        End Try
    End Sub

    Private Sub ListView_AfterLabelEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LabelEditEventArgs)
        Try
            ' e.Label is Nothing when the edit is cancelled or left unchanged, so nothing is
            ' marked in that case; an emptied value ("") is a change.
            If e.Label Is Nothing Then
                Debug.Print("Nothing changed.")
                Exit Sub
            End If
            Dim lv As ListView = CType(sender, ListView)
            Dim tn As TreeNode
            tn = CType(lv.Tag, TreeNode)

            ' The new text becomes the node's ToolTipText, which is where each tree node keeps its
            ' value; red on the row and node marks it as edited, and TreeView1_AfterSelect later
            ' turns red into the "edited" tooltip.
            tn.ToolTipText = e.Label
            lv.Items(0).BackColor = Color.Red
            tn.BackColor = Color.Red
            Dim bAdd As Boolean = True
            ' Duplicates are detected by node Name, so a node edited twice is listed once.
            For Each tnode As TreeNode In changeNodes
                If tnode.Name = tn.Name Then
                    tnode = tn
                    bAdd = False
                    Exit For
                End If
            Next
            If bAdd Then
                changeNodes.Add(tn)
            End If


        Catch Ex As Exception
            RaiseEvent OSMError("Error in: ListView_AfterLabelEdit: " & Ex.Message, Ex)
        End Try
    End Sub

    Private Sub ListView_BeforeLabelEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LabelEditEventArgs)
    End Sub
#End Region

#Region "Registry Tree View Events"

#End Region

#Region "File Manager Tree View Events"

#End Region

    ''' <summary>
    ''' Depends on ListView_SelectedIndexChanged having set selectedLvItem and selectedTvNode;
    ''' BeginEdit needs the list's LabelEdit enabled, and the result arrives in
    ''' ListView_AfterLabelEdit.
    ''' </summary>
    Private Sub cmdLvEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLvEdit.Click
        sl1.Text = "Edit " & selectedLvItem.Text & " of node: " & selectedTvNode.Name
        selectedLvItem.BeginEdit()
    End Sub
    Private Sub cmdLvEdit_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLvEdit.MouseHover
        sl1.Text = "Edit value"
    End Sub

    ''' <summary>
    ''' Offers copying the selected value to other locations: the check list moves into gbLv, which
    ''' grows to hold it, and is filled with every loaded location except the one on the current
    ''' tab.
    ''' </summary>
    Private Sub cmdLvCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLvCopy.Click
        Try
            sl1.Text = "Select a location to copy to"
            gbLv.Controls.Add(clbCopyKey)
            ' With designer sizes the group grows to 29+109+20 = 158 pixels.
            gbLv.Height = cmdLvEdit.Height + clbCopyKey.Height + 20
            gbLv.PerformLayout()
            clbCopyKey.Items.Clear()

            Dim set2copyFrom As SettingsBase = CType(tb1.SelectedTab.Tag, SettingsBase)
            For Each st As SettingsBase In Settings
                If Not st.Name = set2copyFrom.Name Then
                    clbCopyKey.Items.Add(st.Name)
                End If
            Next

            clbCopyKey.Left = lblCopyKey.Left + lblCopyKey.Width + 5
            clbCopyKey.Width = gbLv.Width - lblCopyKey.Left - lblCopyKey.Width - 10
            ' Marks the list as serving a copy, so clbCopyKey_MouseUp sets IsSelected but leaves
            ' Backup flags alone.
            clbCopyKey.AccessibleName = ComboListTask.CopySettings


            gbLv.Visible = True
            lblCopyKey.Visible = True
            clbCopyKey.Visible = True

            cmdLvApply.Left = clbCopyKey.Left - cmdLvApply.Width - 5
            clbCopyKey.BringToFront()
            clbCopyKey.Update()
            clbCopyKey.PerformLayout()
            cmdLvApply.Visible = True
            cmdLvApply.Enabled = False
            cmdLVCancel.Left = cmdLvApply.Left
            cmdLVCancel.Top = cmdLvApply.Top - cmdLVCancel.Height - 5
            cmdLVCancel.Visible = True
            With clbCopyKey
                Debug.Print(.Visible.ToString)
                .Visible = True
                .BringToFront()
                .Invalidate()
                .BeginUpdate()
                .EndUpdate()
                .Focus()
                .PerformLayout()
                .Refresh()
                .ResumeLayout()
                .Select()
                .Show()
                .Update()
            End With
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdLvCopy_Click: " & Ex.Message, Ex)
        End Try
    End Sub

    Private Sub cmdBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBackup.Click
        For Each set1 As SettingsBase In SettingsBase.SetCol
            If set1.Backup = True Then
                Debug.Print("Backup " & set1.Name & " to: " & set1.BackupPath)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects the checked location names, then copies the value of the node stored in
    ''' cmdLvApply.Tag into matching nodes of those locations; the Tag is the node last chosen in
    ''' TreeView1_AfterSelect, and with no node the whole-tab branch runs and returns before any
    ''' node changes.
    ''' </summary>
    Private Sub cmdLvApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLvApply.Click
        Try
            Dim checkedLocations As New List(Of String)
            For y As Integer = 0 To clbCopyKey.Items.Count - 1
                If clbCopyKey.GetItemCheckState(y) = CheckState.Checked Then
                    Debug.Print("Would apply the change to: " & clbCopyKey.Items(y).ToString)
                    checkedLocations.Add(clbCopyKey.Items(y).ToString)
                End If
            Next

            Dim tnApplyMe As TreeNode
            If cmdLvApply.Tag Is Nothing Then
                ' copy entire tree to locations

                Debug.Print("Tab name" & tb1.TabPages.Item(tb1.SelectedIndex).ToString)
                Dim setf As SettingsBase
                Dim bFound As Boolean = False
                For Each setf In Settings
                    Debug.Print(setf.Name)
                    If tb1.TabPages(tb1.SelectedIndex).ToolTipText.Contains(setf.Name) Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then

                    For Each set1 As SettingsBase In Settings
                        If Not checkedLocations.IndexOf(set1.Name) < 0 Then

                            MsgBox("Entire tree of " & setf.Name & " would have been copied over to: " & set1.Name & vbNewLine & "Unfortunately this feature has not been implemented yet.", MsgBoxStyle.Information, MessageBoxButtons.OK)
                        End If
                    Next
                End If

                Exit Sub
            Else
                tnApplyMe = CType(cmdLvApply.Tag, TreeNode)
                If tnApplyMe.Name Is Nothing OrElse tnApplyMe.Name = "" Then
                    MessageBox.Show("There was a problem with the node, it has no name loaded")
                End If
            End If

            Dim tnApplyList As New List(Of TreeNode)
            ' Matching ignores the location prefix: the node Name is cut at its first backslash,
            ' e.g. "Root\Software\Key" becomes "\Software\Key", which FindNode then looks for
            ' inside each target's node names.
            Dim strTrimName As String = tnApplyMe.Name.Substring(tnApplyMe.Name.IndexOf("\"))
            Dim tn As TreeNode
            For Each setf As SettingsBase In Settings
                If Not checkedLocations.IndexOf(setf.Name) < 0 Then

                    ' Each target contributes up to two nodes: the first match, and a second one
                    ' found by searching again while skipping the first match's Name.
                    tn = FindNode(strTrimName, setf.Tree.Nodes)
                    If tn Is Nothing Then
                    Else
                        tnApplyList.Add(tn)
                        tn = FindNode(strTrimName, setf.Tree.Nodes, tn.Name)
                        If tn Is Nothing Then
                        Else

                            tnApplyList.Add(tn)
                        End If
                    End If
                Else
                End If
            Next

            Debug.Print("The node in question is: " & tnApplyMe.Name)
            Debug.Print("The setting name is: " & tnApplyMe.Text)
            Debug.Print("The key value is: " & tnApplyMe.ToolTipText.ToString)
            ' Only the value is copied, and only into the tree nodes; yellow marks each target as
            ' copied into and orange marks the source as copied from, colors that
            ' TreeView1_AfterSelect shows as tooltips.
            For Each tn2work2 As TreeNode In tnApplyList
                Debug.Print("The target key value is: " & tn2work2.ToolTipText.ToString & " Write to node: " & tn2work2.Name)
                tn2work2.ToolTipText = tnApplyMe.ToolTipText
                ' In registry only update values. 
                ' program cannot recreate entries that might seem obsolete but are used
                tn2work2.BackColor = Color.Yellow
                tnApplyMe.BackColor = Color.Orange
            Next


            gbLv.Visible = False
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: cmdLvApply_Click: " & Ex.Message, Ex)
        End Try


    End Sub

    Private Sub cmdLVCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLVCancel.Click
        ' Hiding gbLv keeps its controls for reuse; only the warning label added by
        ' cmdMoveSettings_Click is disposed, found by its leading text.
        gbLv.Visible = False
        For Each c As Control In gbLv.Controls
            If c.Text.IndexOf("*This will copy") >= 0 Then
                c.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The list box's Tag holds the tree to navigate; the selected text is taken as a full folder
    ''' path, each root is drilled into to expand along it, and the node whose Tag equals the path
    ''' is then selected.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        Try
            Dim lb As ListBox = CType(sender, ListBox)
            Dim tv As TreeView = CType(lb.Tag, TreeView)
            Dim sSearchFor As String = lb.SelectedItem.ToString
            For Each n As TreeNode In tv.Nodes
                DrillDownToNode(n, sSearchFor)
            Next
            tv.SelectedNode = FindFileNode(sSearchFor, tv.Nodes)
            tv.Select()

        Catch Ex As Exception
            RaiseEvent OSMError("Error in: ListBox1_SelectedIndexChanged: " & Ex.Message, Ex)

        End Try
    End Sub

    Private Sub clbCopyKey_ItemCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles clbCopyKey.ItemCheck
        Dim clb As CheckedListBox = CType(sender, CheckedListBox)

    End Sub

    ''' <summary>
    ''' Runs on mouse up rather than in ItemCheck because ItemCheck fires before the new check state
    ''' is stored, while here GetItemCheckState already reports it. Each name sets IsSelected, and
    ''' Backup too in backup mode, on every SetCol entry with that Name.
    ''' </summary>
    Private Sub clbCopyKey_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles clbCopyKey.MouseUp
        Try
            Dim bEnableApply As Boolean = False
            For i As Integer = 0 To clbCopyKey.Items.Count - 1
                Debug.Print(clbCopyKey.GetItemCheckState(i))
                Select Case clbCopyKey.GetItemCheckState(i)
                    Case CheckState.Checked
                        bEnableApply = True
                        For Each s As SettingsBase In SettingsBase.SetCol
                            Debug.Print(s.Name)
                            If s.Name = clbCopyKey.Items(i).ToString Then
                                s.IsSelected = True
                                If clbCopyKey.AccessibleName = ComboListTask.BackupSettings Then
                                    s.Backup = True
                                End If
                            End If
                        Next
                    Case Else
                        For Each s As SettingsBase In SettingsBase.SetCol
                            Debug.Print(s.Name)
                            If s.Name = clbCopyKey.Items(i).ToString Then
                                s.IsSelected = False
                                If clbCopyKey.AccessibleName = ComboListTask.BackupSettings Then
                                    s.Backup = False
                                End If
                            End If
                        Next
                End Select

            Next
            ' Apply is enabled only while at least one location is checked.
            If bEnableApply Then
                cmdLvApply.Enabled = True
            Else
                cmdLvApply.Enabled = False
            End If
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: clbCopyKey_MouseUp: " & Ex.Message, Ex)
        End Try
    End Sub

    Private Sub clbCopyKey_ParentChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clbCopyKey.ParentChanged
        Dim clb As CheckedListBox = CType(sender, CheckedListBox)
        If clb.Parent Is Nothing Then
            Debug.Print("I am orphan")
        Else
            Debug.Print("my new par is: " & clb.Parent.ToString)
        End If
    End Sub

    Private Sub clbCopyKey_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clbCopyKey.SelectedValueChanged
    End Sub

    Private Sub lblCopyKey_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCopyKey.TextChanged
        Dim lb As Label = CType(sender, Label)
        Debug.Print("Textbox text changed to: " & lb.Text)
    End Sub


    ''' <summary>
    ''' Shows the selected setting in its location's list view: row 0 is the editable value from
    ''' ToolTipText, colored like the node, followed by the node Name and the owning location as
    ''' gray read-only rows. Nodes with no Tag hide the current list instead.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Try
            ' sender is late-bound here, so SelectedNode is read at run time from whichever tree
            ' raised the event.
            Dim tn As TreeNode = CType(sender.selectednode, TreeNode)
            If tn.SelectedImageKey Is Nothing Then
                Debug.Print("No SelectedImageKey this node!")
            Else
                Debug.Print("SelImgKy is: " & tn.SelectedImageKey)
            End If

            If tn.Tag Is Nothing Then
                If selectedListView Is Nothing Then
                    ' Nothing to hide
                Else
                    selectedListView.Visible = False
                End If
                selectedListView = Nothing
            Else
                Debug.Print("Tag of node is: " & tn.Tag.ToString & " Text: " & tn.Text & " Value: " & tn.ToolTipText)
                ' A node's Tag must be the SettingsBase it belongs to; that location's LV serves
                ' all its nodes, so the rows are cleared and rebuilt on each selection.
                Dim set1 As SettingsBase = CType(tn.Tag, SettingsBase)
                With set1
                    .LV.Items.Clear()
                    .LV.Items.Add(tn.ToolTipText)
                    .LV.Items(0).BackColor = tn.BackColor
                    .LV.ShowItemToolTips = True

                    Select Case tn.BackColor
                        Case Color.Red
                            .LV.Items(0).ToolTipText = "This item has been edited."
                        Case Color.Yellow
                            .LV.Items(0).ToolTipText = "(Copied over from other location.)"
                        Case Color.Orange
                            .LV.Items(0).ToolTipText = "(Has been copied to other location.)"
                    End Select

                    .LV.Items.Add(tn.Name).ForeColor = Color.Gray
                    .LV.Items.Add(tn.Tag.ToString).ForeColor = Color.Gray
                    For i As Integer = 0 To .LV.Columns.Count - 1
                        .LV.Columns(i).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                    Next
                    ' The node becomes the list's Tag for ListView_AfterLabelEdit and
                    ' cmdLvApply.Tag for cmdLvApply_Click.
                    .LV.Tag = tn
                    selectedListView = .LV
                    .LV.Visible = True
                    cmdLvApply.Tag = tn
                End With

            End If
            ' Earlier edit or copy state is dropped so Edit and Copy only act on a row picked
            ' after this selection.
            gbLv.Visible = False
            selectedLvItem = Nothing
            selectedTvNode = Nothing
            sl1.Text = tb1.TabPages(tb1.SelectedIndex).ToolTipText

            cmdLvCopy.Visible = False
            cmdLvEdit.Visible = False
            gbLv.Visible = False
            lblCopyKey.Visible = False
            clbCopyKey.Visible = False

        Catch Ex As Exception
            RaiseEvent OSMError("Error in: TreeView1_AfterSelect: " & Ex.Message, Ex)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the folder path from the chosen node up through its parents, stores the node's Tag as
    ''' LastPath and saves settings at once, then shows the path in the lbPath label of the
    ''' neighbouring panel with txtSubFolder placed right after it.
    ''' </summary>
    Private Sub fTree_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Try
            Dim tn As TreeNode = CType(sender.selectednode, TreeNode)

            Debug.Print("Selected: " & tn.Text)
            Dim strPath As String = tn.Text
            My.Settings.LastPath = tn.Tag.ToString
            My.Settings.Save()
            Dim tnP As New TreeNode
            tnP = tn.Parent
            ' A backslash is inserted only when the parent text has none after its first
            ' character, so a drive root keeps its own: root "C:\", child "bk", leaf "sub" gives
            ' "bk\sub" and then "C:\bk\sub".
            If tnP Is Nothing Then
            Else
                If tnP.Text.IndexOf("\") > 0 Then
                    strPath = tnP.Text & strPath
                Else
                    strPath = tnP.Text & "\" & strPath
                End If
                While tnP IsNot Nothing
                    tnP = tnP.Parent
                    If tnP Is Nothing Then
                    Else
                        If tnP.Text.IndexOf("\") > 0 Then
                            strPath = tnP.Text & strPath
                        Else
                            strPath = tnP.Text & "\" & strPath
                        End If
                    End If
                End While
            End If
            Debug.Print("The derived path was: " & strPath & " should also be in tag: " & tn.Tag.ToString)
            Debug.Print(tn.TreeView.Parent.ToString)

            Dim sp As SplitterPanel
            sp = CType(tn.TreeView.Parent, SplitterPanel)
            Dim spl As SplitContainer = CType(sp.Parent, SplitContainer)
            If spl Is Nothing Then
            Else
                Dim lblPath As Label
                Dim txtSubFolder As TextBox
                Dim lbpath As ListBox
                ' Controls are found by Name in Panel2 of the enclosing SplitContainer; the text
                ' box is placed at the label's right edge, 3 pixels above its top.
                For Each C1 As Control In spl.Panel2.Controls

                    If C1.Name = "lbPath" Then lblPath = CType(C1, Label)
                    If C1.Name = "txtSubFolder" Then txtSubFolder = CType(C1, TextBox)
                    If C1.Name = "cbPath" Then lbpath = CType(C1, ListBox)

                Next

                If lblPath Is Nothing Then
                Else
                    lblPath.Text = strPath & "\"
                    lblPath.Update()
                    txtSubFolder.Left = lblPath.Left + lblPath.Width
                    txtSubFolder.Top = lblPath.Top - 3
                    txtSubFolder.BringToFront()
                End If
            End If

        Catch Ex As Exception
            RaiseEvent OSMError("Error in: fTree_AfterSelect: " & Ex.Message, Ex)
        End Try


    End Sub

    ''' <summary>
    ''' Lazy folder loading: on expand the children, including the "*DUMMY*" placeholder, are
    ''' replaced by the subfolders of the path in the node's Tag, and each new node gets its own
    ''' placeholder so it shows an expand sign before its folders are read. An unreadable folder
    ''' leaves the node empty after the error is reported.
    ''' </summary>
    Private Sub fTree_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tv1.BeforeExpand
        Try
            ' Clear the child nodes
            e.Node.Nodes.Clear()
            Dim info As New System.IO.DirectoryInfo(e.Node.Tag.ToString())

            ' For each directory found, add a new tree node. 
            For Each info2 As System.IO.DirectoryInfo In info.GetDirectories()
                Dim newNode As New TreeNode()
                newNode.Tag = info2.FullName
                newNode.Text = info2.Name
                newNode.Nodes.Add("*DUMMY*")
                e.Node.Nodes.Add(newNode)
            Next
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: fTree_BeforeExpand: " & Ex.Message, Ex)
        End Try

    End Sub

    ''' <summary>
    ''' Depth-first search returning the first node whose Tag text equals strText, or Nothing; a
    ''' node without a Tag is skipped together with its children.
    ''' </summary>
    Public Function FindFileNode(ByVal strText As String, ByVal pCollection As TreeNodeCollection) As TreeNode
        Try
            Dim n1 As TreeNode
            For Each n As TreeNode In pCollection
                If n.Tag Is Nothing Then
                    ' nothing
                ElseIf n.Tag.ToString = strText.ToString Then
                    n1 = n
                ElseIf n.GetNodeCount(False) > 0 Then
                    n1 = FindFileNode(strText, n.Nodes)
                End If
                If n1 Is Nothing Then
                Else
                    Exit For
                End If


            Next
            Return n1
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: FindFileNode: " & Ex.Message, Ex)
        End Try
    End Function

    ''' <summary>
    ''' Expands the path to strSearch: a node is expanded when its text occurs anywhere in
    ''' strSearch, and a child whose text ends strSearch stops the loop and selects the first tv1
    ''' node whose Name equals that text. Example: for "C:\bk\sub", child "bk" occurs but is not the
    ''' end, so the search recurses into it; "sub" ends the path.
    ''' </summary>
    Public Function DrillDownToNode(ByVal Root As TreeNode, ByVal strSearch As String)
        Try
            Dim blnFound As Boolean = False
            If InStr(strSearch, Root.Text) And Not blnFound Then Root.Expand()

            Dim tnc As TreeNodeCollection
            tnc = Root.Nodes
            For Each tn As TreeNode In tnc
                If InStr(strSearch, tn.Text) Then
                    If Not blnFound Then tn.Expand()
                    ' The InStr test above guarantees tn.Text is no longer than strSearch, so this
                    ' suffix Substring stays in range.
                    If strSearch.Substring(strSearch.Length - tn.Text.Length, tn.Text.Length) = tn.Text Then
                        blnFound = True
                        Dim p1() As TreeNode = tv1.Nodes.Find(tn.Text, True)
                        If p1 Is Nothing Then
                        Else
                            If p1.Count > 0 Then
                                tv1.SelectedNode = p1(0)
                            End If
                        End If
                        Exit For
                    Else
                        DrillDownToNode(tn, strSearch)
                    End If
                End If

            Next

            If blnFound Then
                Return Nothing
            End If
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: DrillDownToNode: " & Ex.Message, Ex)
        End Try
    End Function

#Region "TreeNode Search Routines"
    Private Sub FindNameFromEntireTree(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim n As TreeNode = CType(sender, TreeNode)
    End Sub
    ''' <summary>
    ''' Depth-first search for the first node whose Name contains strText after its first character;
    ''' non-matching nodes are searched through their children. When strSkip is given, a matching
    ''' node with exactly that Name is not returned but its children are searched, which is how
    ''' cmdLvApply_Click gets a second match.
    ''' </summary>
    Public Function FindNode(ByVal strText As String, ByVal pCollection As TreeNodeCollection, Optional ByVal strSkip As String = "") As TreeNode
        Try
            Dim n1 As TreeNode
            For Each n As TreeNode In pCollection
                If n.Name Is Nothing Then
                ElseIf n.Name.IndexOf(strText, StringComparison.OrdinalIgnoreCase) > 0 Then
                    If strSkip <> "" Then
                        Debug.Print("check" & strSkip)
                        If strSkip = n.Name Then
                            n1 = FindNode(strText, n.Nodes, strSkip)
                        Else
                            n1 = n
                        End If
                    Else
                        n1 = n
                    End If
                ElseIf n.GetNodeCount(False) > 0 Then
                    n1 = FindNode(strText, n.Nodes, strSkip)
                End If
                If n1 Is Nothing Then
                Else
                    Exit For
                End If
            Next
            Return n1
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: FindNode: " & Ex.Message, Ex)
        End Try
    End Function

    ''' <summary>
    ''' Same search as FindNode, but over node Text instead of Name.
    ''' </summary>
    Public Function FindNodeByText(ByVal strText As String, ByVal pCollection As TreeNodeCollection, Optional ByVal strSkip As String = "") As TreeNode
        Try
            Dim n1 As TreeNode
            For Each n As TreeNode In pCollection
                If n.Text Is Nothing Then
                ElseIf n.Text.IndexOf(strText, StringComparison.OrdinalIgnoreCase) > 0 Then
                    If strSkip <> "" Then
                        Debug.Print("check" & strSkip)
                        If strSkip = n.Text Then
                            n1 = FindNodeByText(strText, n.Nodes, strSkip)
                        Else
                            n1 = n
                        End If
                    Else
                        n1 = n
                    End If
                ElseIf n.GetNodeCount(False) > 0 Then
                    n1 = FindNodeByText(strText, n.Nodes, strSkip)
                End If

                If n1 Is Nothing Then
                Else
                    Exit For
                End If
            Next
            Return n1
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: FindNodeByText: " & Ex.Message, Ex)
        End Try
    End Function

#End Region
    ' End of treenode find functions



    Private Sub lbPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCopyKey.TextChanged
        ' Runs on lblCopyKey text changes; the label's Tag must hold a TextBox, and label text
        ' plus box text becomes the BackupPath of every SetCol entry, e.g. "C:\bk\" plus "sub"
        ' gives "C:\bk\sub".
        Try
            Dim lb As Label = CType(sender, Label)
            If lb Is Nothing Then Exit Sub
            Dim tb As TextBox = CType(lb.Tag, TextBox)
            If tb Is Nothing Then Exit Sub
            Dim strPath As String = lb.Text & tb.Text
            For Each set1 As SettingsBase In SettingsBase.SetCol
                set1.BackupPath = strPath
            Next
        Catch Ex As Exception
            RaiseEvent OSMError("Error in: lbPath_TextChanged: " & Ex.Message, Ex)
        End Try
    End Sub

    Sub test()
    End Sub

End Class

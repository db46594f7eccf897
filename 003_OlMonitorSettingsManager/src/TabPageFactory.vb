''' <summary>
''' Builds the three kinds of tab pages as shared factory methods. Each method creates a TabPage,
''' fills it with controls wired to a helper page object, adds it to the given TabControl and
''' returns it.
''' </summary>
Public Class TabPageFactory

    ''' <summary>
    ''' Shared event used by MakeBrowseTab and MakeSettingsTab to report caught exceptions.
    ''' MakeBackupTab has no Try block, so its exceptions reach the caller directly instead.
    ''' </summary>
    Public Shared Event TPFError(ByVal sMsg As String, ByRef ex As Exception)

    Enum TabType
        SettingsView
        BackupView
        ExplorerView
    End Enum

    ''' <summary>
    ''' Shows only the message text in the dialog; the exception object passed with the event is not
    ''' forwarded.
    ''' </summary>
    Shared Sub ETreeErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.TPFError
        Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub

    ''' <summary>
    ''' Builds the backup tab. On the left is a drive and folder tree. On the right are a Backup
    ''' button, the target path label with an editable subfolder box, a list of quick backup
    ''' locations and a checked list of settings to include.
    ''' </summary>
    Public Shared Function MakeBackupTab(ByRef TabC As System.Windows.Forms.TabControl, ByVal ttyp As TabPageFactory.TabType, ByVal Name As String, ByVal MEForm As OlMonitorSettingsManager) As System.Windows.Forms.TabPage

        Dim tabP As New TabPage
        Dim BTP As New BackupTabPage
        BTP.mForm = MEForm
        tabP.Name = "Backup to folder"
        tabP.Text = Name
        Dim sc As New SplitContainer
        tabP.Controls.Add(sc)
        sc.Dock = DockStyle.Fill

        ' Registers the split container in the form's shared collection, alongside those of the
        ' other tab kinds.
        OlMonitorSettingsManager.SplitContainers.Add(sc)

        With BTP
            .mTree = New TreeView
            AddHandler .mTree.AfterSelect, AddressOf .fTree_AfterSelect
            AddHandler .mTree.BeforeExpand, AddressOf .fTree_BeforeExpand
            sc.Panel1.Controls.Add(.mTree)
            .mTree.Dock = DockStyle.Fill 'Fill

            Dim dNode As New TreeNode

            ' Each drive root becomes a top-level node whose Tag holds the root path, e.g. "C:\".
            ' The placeholder child gives the node an expand button before its folders are read.
            For Each sDrive As IO.DriveInfo In My.Computer.FileSystem.Drives
                .mTree.Nodes.Add(sDrive.Name) 'save drive root dir in tag
                .mTree.Nodes(.mTree.Nodes.Count - 1).Tag = sDrive.Name
                .mTree.Nodes(.mTree.Nodes.Count - 1).Nodes.Add("*DUMMY*") 'add a dummy node to 'drill down'
            Next
            ' The page is added to the TabControl before its right-hand controls are built, and
            ' the helper keeps a reference to it.
            TabC.TabPages.Add(tabP)
            .mTabPage = tabP

            .cmdBackup = New Button
            .cmdBackup.Text = "Backup"
            ' Copies the form's own Backup button size so both buttons look the same.
            .cmdBackup.Size = MEForm.cmdBackup.Size
            .cmdBackup.Width = MEForm.cmdBackup.Width
            sc.Panel2.Controls.Add(.cmdBackup)
            .cmdBackup.Visible = True
            .cmdBackup.Top = sc.Panel2.Top + 20
            .cmdBackup.Anchor = AnchorStyles.Top
            ' This second assignment replaces the one above, so the final anchor is Top and Left.
            .cmdBackup.Anchor = AnchorStyles.Top Or AnchorStyles.Left

            AddHandler .cmdBackup.Click, AddressOf .cmdBackup_Click

            .lbPath = New Label
            .lbPath.Name = "lbPath"
            .lbPath.Text = "Full path of backup folder"
            .lbPath.Visible = True
            sc.Panel2.Controls.Add(.lbPath)

            ' Placed 10 pixels right of the button and 7 down, so the label text lines up with the
            ' button caption.
            .lbPath.Left = .cmdBackup.Left + .cmdBackup.Width + 10
            .lbPath.Top = .cmdBackup.Top + 7
            .lbPath.AutoSize = True
            AddHandler .lbPath.TextChanged, AddressOf .lbPath_TextChanged

            .lbPrev = New Label
            .lbPrev.Name = "lbPrev"
            .lbPrev.Text = "Quick find backup locations:"
            .lbPrev.Visible = True
            sc.Panel2.Controls.Add(.lbPrev)
            .lbPrev.Top = .cmdBackup.Top + .cmdBackup.Height + 3
            .lbPrev.Left = .cmdBackup.Left
            .lbPrev.AutoSize = True

            .cbPaths = New ListBox
            .cbPaths.Name = "cbPath"
            .cbPaths.Visible = True
            sc.Panel2.Controls.Add(.cbPaths)
            ' This position is temporary; it is reset below once the quick-find label has been
            ' placed.
            .cbPaths.Left = .cmdBackup.Left + .cmdBackup.Width + 10
            .cbPaths.Top = .cmdBackup.Top + .cmdBackup.Height + 7
            .cbPaths.Items.Add(My.Computer.FileSystem.SpecialDirectories.Desktop)
            .cbPaths.Items.Add(My.Computer.FileSystem.SpecialDirectories.MyDocuments)

            ' PathHistory is a comma-separated list. For "C:\A,,D:\B" the empty middle part is
            ' skipped, giving two entries after Desktop and MyDocuments. Entries are added
            ' untrimmed, so a space after a comma stays in the path.
            Dim array() As String = Split(My.Settings.PathHistory, ",")
            If UBound(array) >= 0 Then
                For Each str As String In array
                    If Trim(str) <> "" Then
                        .cbPaths.Items.Add(str)
                    End If
                Next
            End If
            .cbPaths.AutoSize = True

            AddHandler .cbPaths.SelectedIndexChanged, AddressOf .ListBox1_SelectedIndexChanged
            ' The list keeps a reference to the tree in its Tag.
            .cbPaths.Tag = .mTree
            .cbPaths.Left = .lbPrev.Left
            .cbPaths.Top = .lbPrev.Top + .lbPrev.Height + 3
            .cbPaths.Width = 400

            .cLab = New Label
            .cLab.Name = "cLab"
            .cLab.Text = "Settings to be backed up:"
            sc.Panel2.Controls.Add(.cLab)
            .cLab.Left = .cbPaths.Left
            .cLab.Top = .cbPaths.Top + .cbPaths.Height + 6
            .cLab.Width = .cbPaths.Width
            .cLab.AutoSize = True
            .cLab.Visible = True
            .clbCopyKey = New CheckedListBox
            sc.Panel2.Controls.Add(.clbCopyKey)
            .clbCopyKey.Left = .cLab.Left
            .clbCopyKey.Top = .cLab.Top + .cLab.Height + 1
            .clbCopyKey.Items.Clear()

            ' Every named setting is listed, checked and marked IsSelected, so a fresh tab starts
            ' with everything chosen. Unnamed ones are only logged. When any are skipped, list
            ' positions no longer match positions in SetCol.
            For Each mSet As SettingsBase In SettingsBase.SetCol
                If mSet.Name Is Nothing Then
                    Debug.Print("Error: " + mSet.Source)
                Else
                    .clbCopyKey.Items.Add(mSet.Name)
                    mSet.IsSelected = True
                    .clbCopyKey.SetItemChecked(.clbCopyKey.Items.Count - 1, True)
                End If
            Next
            .clbCopyKey.Visible = True
            .clbCopyKey.AccessibleName = OlMonitorSettingsManager.ComboListTask.BackupSettings
            AddHandler .clbCopyKey.MouseUp, AddressOf .clbCopyKey_MouseUp
            .clbCopyKey.Width = 400

            .txtSubFolder = New TextBox
            .txtSubFolder.Name = "txtSubFolder"
            ' Default subfolder name is month_day_year without zero padding, e.g. month 3 and day
            ' 5 give "3_5_" followed by the year.
            .txtSubFolder.Text = Now.Month.ToString + "_" + Now.Day.ToString + "_" + Now.Year.ToString
            sc.Panel2.Controls.Add(.txtSubFolder)
            ' The box sits right after the auto-sized path label, and the label's Tag points to
            ' it.
            .txtSubFolder.Left = .lbPath.Left + .lbPath.Width
            .txtSubFolder.Top = .lbPath.Top
            .lbPath.Tag = .txtSubFolder

            .mToolStrip = New ToolStrip

            Dim cmd1 As New ToolStripButton
            cmd1.Name = "Close"
            cmd1.Text = "Close tab"
            ' The button's Tag carries the page so the close handler knows which tab to remove.
            AddHandler cmd1.Click, AddressOf .cmdCloseTab_Click
            cmd1.Tag = tabP
            .mToolStrip.Items.Add(cmd1)
            cmd1.Alignment = ToolStripItemAlignment.Right
            tabP.Controls.Add(.mToolStrip)

        End With
        ' Reload rereads the saved user settings, so LastPath is the stored value rather than any
        ' unsaved in-memory change. The drill-down opens each drive's branch toward that path, and
        ' the matching node then becomes the selection.
        My.Settings.Reload()
        Debug.Print("We will attempt to drill down to last path: " + My.Settings.LastPath)
        For Each ndx As TreeNode In BTP.mTree.Nodes
            BTP.DrillDownToNode(ndx, My.Settings.LastPath)
        Next
        BTP.mTree.SelectedNode = BTP.FindFileNode(My.Settings.LastPath, BTP.mTree.Nodes)
        BTP.mTree.Select()

        Return tabP

    End Function

    ''' <summary>
    ''' Builds the file browser tab through the ExplorerTabPage constructor, starting at the saved
    ''' LastPath. On an exception, TPFError is raised and the function returns Nothing.
    ''' </summary>
    Public Shared Function MakeBrowseTab(ByRef TabC As System.Windows.Forms.TabControl, ByVal ttyp As TabPageFactory.TabType, ByVal Name As String, ByVal MEForm As OlMonitorSettingsManager, ByVal sMasks As String, ByVal sLabel As String, ByVal sButton1 As String, ByVal sButton2 As String) As ExplorerTabPage

        Try
            My.Settings.Reload()
            Dim ETP As New ExplorerTabPage(My.Settings.LastPath, sMasks, sLabel, sButton1, sButton2)
            ETP.mForm = MEForm

            With ETP
                ' The constructor already made the page; only its name and caption are set here
                ' before it is stored back and added.
                Dim mExplorerTabPage As TabPage = .mExplorerTabPage
                mExplorerTabPage.Name = "Browse files"
                mExplorerTabPage.Text = Name
                .mExplorerTabPage = mExplorerTabPage
                OlMonitorSettingsManager.SplitContainers.Add(.scMain)
                TabC.TabPages.Add(mExplorerTabPage)
                ' Drilling toward LastPath starts from the tree's top node and is only attempted
                ' when the tree has nodes.
                If .eTView.treeV.Nodes.Count > 0 Then
                    .eTView.DrillDownToNode(.eTView.treeV.TopNode, My.Settings.LastPath)
                End If

            End With
            Return ETP
        Catch ex As Exception
            RaiseEvent TPFError("Error in: MakeBrowseTab: " + ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a settings tab from CU: its loaded tree on the left, its list view of values on the
    ''' right and a toolstrip on top. Returns Nothing when CU yields no tree or on any exception.
    ''' </summary>
    Public Shared Function MakeSettingsTab(ByRef TabC As System.Windows.Forms.TabControl, ByRef CU As SettingsBase, ByVal TTyp As TabPageFactory.TabType, ByVal Name As String, ByRef MEForm As OlMonitorSettingsManager) As TabPage

        Try

            Dim tabP As New TabPage
            Dim STP As New SettingsTabPage

            tabP.Text = Name
            tabP.Name = Name

            STP.mForm = MEForm

            Dim sc As New SplitContainer

            tabP.Controls.Add(sc)

            sc.Dock = DockStyle.Fill
            sc.Name = tabP.Name.ToString

            ' A Nothing tree means there is no data, so the page is never added and its split
            ' container is not registered in SplitContainers.
            Dim mTree As TreeView = CU.LoadSettings()
            If mTree Is Nothing Then Return Nothing
            OlMonitorSettingsManager.SplitContainers.Add(sc)
            '--------------------------------------------
            '   Add this tab page to the tab control if we made it and had data
            '--------------------------------------------
            TabC.TabPages.Add(tabP)
            STP.mTabPage = tabP

            ' The source is recorded in the shared Settings collection only after its page has
            ' been added. The page's Tag also points back to it.
            OlMonitorSettingsManager.Settings.Add(CU)
            sc.Panel1.Controls.Add(mTree)
            STP.mSplitter = sc
            tabP.Tag = CU
            mTree.Visible = True
            mTree.BringToFront()
            mTree.Dock = DockStyle.Fill
            mTree.Width = OlMonitorSettingsManager.Width / 2
            STP.mTree = mTree

            AddHandler mTree.AfterSelect, AddressOf STP.TreeView1_AfterSelect

            ' The value list is owned by the source object; this tab only docks it and attaches
            ' handlers. Label editing is switched on so values can be renamed in place.
            Dim mList As ListView = CU.LV
            AddHandler mList.SelectedIndexChanged, AddressOf STP.ListView_SelectedIndexChanged
            mList.LabelEdit = True
            AddHandler mList.AfterLabelEdit, AddressOf STP.ListView_AfterLabelEdit

            sc.Panel2.Controls.Add(mList)
            mList.Visible = True
            mList.BringToFront()
            mList.Dock = DockStyle.Fill
            mList.Width = OlMonitorSettingsManager.Width / 2
            mList.Columns.Add("Value")
            mList.View = View.Details
            ' Sizes the single column to the content present at this moment.
            mList.Columns(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
            STP.mListview = mList

            Dim tStrip As New ToolStrip
            Dim cmd1 As New ToolStripButton
            cmd1.Name = "Close"
            cmd1.Text = "Close tab"

            AddHandler cmd1.Click, AddressOf STP.cmdCloseTab_Click
            cmd1.Tag = tabP

            ' Source is compared as text. "2" and "3" cast CU to SettingsFromINI or
            ' SettingsFromFILE and show its FileLocation as a clickable link. A failed cast is
            ' caught below.
            Select Case CU.Source
                Case CStr(SettingsBase.Locs.INI)
                    Dim fini As SettingsFromINI = CU
                    Debug.Print(fini.FileLocation)
                    Dim lLab As New ToolStripLabel
                    lLab.Text = fini.FileLocation
                    lLab.Visible = True
                    lLab.IsLink = True
                    lLab.LinkBehavior = LinkBehavior.HoverUnderline

                    AddHandler lLab.Click, AddressOf STP.lblLinkClick

                    tStrip.Items.Add(lLab)
                Case CStr(SettingsBase.Locs.FILE)
                    Dim ffile As SettingsFromFILE = CU
                    Debug.Print(ffile.FileLocation)
                    Dim lLab As New ToolStripLabel
                    lLab.Text = ffile.FileLocation
                    lLab.IsLink = True
                    lLab.LinkBehavior = LinkBehavior.HoverUnderline
                    AddHandler lLab.Click, AddressOf STP.lblLinkClick
                    lLab.Visible = True
                    tStrip.Items.Add(lLab)
                ' Any other source shows its Name as plain text with no click handler.
                Case Else
                    Dim lLab As New ToolStripLabel
                    lLab.Text = CU.Name
                    lLab.Visible = True
                    tStrip.Items.Add(lLab)
            End Select
            ' The close button is added after the label and aligned right, so it sits at the far
            ' end of the strip.
            tStrip.Items.Add(cmd1)
            cmd1.Alignment = ToolStripItemAlignment.Right
            tStrip.Dock = DockStyle.Top
            tabP.Controls.Add(tStrip)
            STP.mToolStrip = tStrip
            tabP.ToolTipText = CU.Name
            Return tabP
        Catch ex As Exception
            ' The error path also returns Nothing, so callers see the same result as for a source
            ' with no data.
            RaiseEvent TPFError("Error in: MakeSettingsTab: " + ex.Message, ex)
            Return Nothing
        End Try

    End Function
End Class

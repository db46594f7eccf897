<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OlMonitorSettingsManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(OlMonitorSettingsManager))
        Me.ts1 = New System.Windows.Forms.ToolStrip
        Me.cmdLoadSettings = New System.Windows.Forms.ToolStripButton
        Me.cmdOpenBackupFile = New System.Windows.Forms.ToolStripButton
        Me.cmdMoveSettings = New System.Windows.Forms.ToolStripButton
        Me.cmdEditSettings = New System.Windows.Forms.ToolStripButton
        Me.cmdSaveSettings = New System.Windows.Forms.ToolStripButton
        Me.cmdBackupToFile = New System.Windows.Forms.ToolStripButton
        Me.cmdHelp = New System.Windows.Forms.ToolStripButton
        Me.cmdBrowseFiles = New System.Windows.Forms.ToolStripButton
        Me.tv1 = New System.Windows.Forms.TreeView
        Me.tb1 = New System.Windows.Forms.TabControl
        Me.fd1 = New System.Windows.Forms.OpenFileDialog
        Me.stat1 = New System.Windows.Forms.StatusStrip
        Me.sl1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.cmdLvEdit = New System.Windows.Forms.Button
        Me.cmdLvCopy = New System.Windows.Forms.Button
        Me.gbLv = New System.Windows.Forms.GroupBox
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.cmdBackup = New System.Windows.Forms.Button
        Me.cmdLVCancel = New System.Windows.Forms.Button
        Me.cmdLvApply = New System.Windows.Forms.Button
        Me.clbCopyKey = New System.Windows.Forms.CheckedListBox
        Me.lblCopyKey = New System.Windows.Forms.Label
        Me.mnu1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSaveAllChanges = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveAllOpenTabsToBackupFolderToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CheckedListBox1 = New System.Windows.Forms.CheckedListBox
        Me.ts1.SuspendLayout()
        Me.stat1.SuspendLayout()
        Me.gbLv.SuspendLayout()
        Me.mnu1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ts1
        '
        Me.ts1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmdLoadSettings, Me.cmdOpenBackupFile, Me.cmdMoveSettings, Me.cmdEditSettings, Me.cmdSaveSettings, Me.cmdBackupToFile, Me.cmdHelp, Me.cmdBrowseFiles})
        Me.ts1.Location = New System.Drawing.Point(0, 24)
        Me.ts1.MinimumSize = New System.Drawing.Size(0, 39)
        Me.ts1.Name = "ts1"
        Me.ts1.Size = New System.Drawing.Size(946, 39)
        Me.ts1.TabIndex = 0
        Me.ts1.Text = "ToolStrip1"
        '
        'cmdLoadSettings
        '
        Me.cmdLoadSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdLoadSettings.Image = CType(resources.GetObject("cmdLoadSettings.Image"), System.Drawing.Image)
        Me.cmdLoadSettings.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cmdLoadSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdLoadSettings.Name = "cmdLoadSettings"
        Me.cmdLoadSettings.Size = New System.Drawing.Size(36, 36)
        Me.cmdLoadSettings.Text = "Load Settings"
        Me.cmdLoadSettings.ToolTipText = "Click here to Load all Current Settings from Registry and INI file"
        '
        'cmdOpenBackupFile
        '
        Me.cmdOpenBackupFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdOpenBackupFile.Image = CType(resources.GetObject("cmdOpenBackupFile.Image"), System.Drawing.Image)
        Me.cmdOpenBackupFile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cmdOpenBackupFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdOpenBackupFile.Name = "cmdOpenBackupFile"
        Me.cmdOpenBackupFile.Size = New System.Drawing.Size(36, 36)
        Me.cmdOpenBackupFile.Text = "Open backup"
        Me.cmdOpenBackupFile.ToolTipText = "Open a backup settings file"
        '
        'cmdMoveSettings
        '
        Me.cmdMoveSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdMoveSettings.Image = CType(resources.GetObject("cmdMoveSettings.Image"), System.Drawing.Image)
        Me.cmdMoveSettings.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cmdMoveSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdMoveSettings.Name = "cmdMoveSettings"
        Me.cmdMoveSettings.Size = New System.Drawing.Size(36, 36)
        Me.cmdMoveSettings.Text = "Copy Settings"
        Me.cmdMoveSettings.ToolTipText = "Copy Settings to another location"
        '
        'cmdEditSettings
        '
        Me.cmdEditSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdEditSettings.Image = CType(resources.GetObject("cmdEditSettings.Image"), System.Drawing.Image)
        Me.cmdEditSettings.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cmdEditSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdEditSettings.Name = "cmdEditSettings"
        Me.cmdEditSettings.Size = New System.Drawing.Size(36, 36)
        Me.cmdEditSettings.Text = "Enable direct editing of displayed settings"
        Me.cmdEditSettings.Visible = False
        '
        'cmdSaveSettings
        '
        Me.cmdSaveSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdSaveSettings.Image = CType(resources.GetObject("cmdSaveSettings.Image"), System.Drawing.Image)
        Me.cmdSaveSettings.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cmdSaveSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdSaveSettings.Name = "cmdSaveSettings"
        Me.cmdSaveSettings.Size = New System.Drawing.Size(52, 36)
        Me.cmdSaveSettings.Text = "Save edited settings"
        '
        'cmdBackupToFile
        '
        Me.cmdBackupToFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdBackupToFile.Image = CType(resources.GetObject("cmdBackupToFile.Image"), System.Drawing.Image)
        Me.cmdBackupToFile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cmdBackupToFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdBackupToFile.Name = "cmdBackupToFile"
        Me.cmdBackupToFile.Size = New System.Drawing.Size(36, 36)
        Me.cmdBackupToFile.Text = "Backup To File"
        Me.cmdBackupToFile.ToolTipText = "Backup tabs to folder"
        '
        'cmdHelp
        '
        Me.cmdHelp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.cmdHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdHelp.Image = CType(resources.GetObject("cmdHelp.Image"), System.Drawing.Image)
        Me.cmdHelp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cmdHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(36, 36)
        Me.cmdHelp.Text = "Online Help"
        Me.cmdHelp.ToolTipText = "Online Help"
        '
        'cmdBrowseFiles
        '
        Me.cmdBrowseFiles.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cmdBrowseFiles.Image = CType(resources.GetObject("cmdBrowseFiles.Image"), System.Drawing.Image)
        Me.cmdBrowseFiles.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cmdBrowseFiles.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdBrowseFiles.Name = "cmdBrowseFiles"
        Me.cmdBrowseFiles.Size = New System.Drawing.Size(36, 36)
        Me.cmdBrowseFiles.Text = "Backup To File"
        Me.cmdBrowseFiles.ToolTipText = "Browse for backup files to import"
        '
        'tv1
        '
        Me.tv1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tv1.Location = New System.Drawing.Point(0, 63)
        Me.tv1.Name = "tv1"
        Me.tv1.Size = New System.Drawing.Size(946, 512)
        Me.tv1.TabIndex = 1
        '
        'tb1
        '
        Me.tb1.Location = New System.Drawing.Point(0, 66)
        Me.tb1.Name = "tb1"
        Me.tb1.SelectedIndex = 0
        Me.tb1.Size = New System.Drawing.Size(434, 484)
        Me.tb1.TabIndex = 2
        '
        'fd1
        '
        Me.fd1.FileName = "Null"
        Me.fd1.Title = "Select a file"
        '
        'stat1
        '
        Me.stat1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sl1})
        Me.stat1.Location = New System.Drawing.Point(0, 553)
        Me.stat1.Name = "stat1"
        Me.stat1.Size = New System.Drawing.Size(946, 22)
        Me.stat1.TabIndex = 3
        '
        'sl1
        '
        Me.sl1.Name = "sl1"
        Me.sl1.Size = New System.Drawing.Size(0, 17)
        '
        'cmdLvEdit
        '
        Me.cmdLvEdit.Location = New System.Drawing.Point(6, 12)
        Me.cmdLvEdit.Name = "cmdLvEdit"
        Me.cmdLvEdit.Size = New System.Drawing.Size(56, 29)
        Me.cmdLvEdit.TabIndex = 4
        Me.cmdLvEdit.Text = "cmdLvEdit"
        Me.cmdLvEdit.UseVisualStyleBackColor = True
        Me.cmdLvEdit.Visible = False
        '
        'cmdLvCopy
        '
        Me.cmdLvCopy.Location = New System.Drawing.Point(68, 12)
        Me.cmdLvCopy.Name = "cmdLvCopy"
        Me.cmdLvCopy.Size = New System.Drawing.Size(56, 29)
        Me.cmdLvCopy.TabIndex = 5
        Me.cmdLvCopy.Text = "cmdLvCopy"
        Me.cmdLvCopy.UseVisualStyleBackColor = True
        Me.cmdLvCopy.Visible = False
        '
        'gbLv
        '
        Me.gbLv.Controls.Add(Me.ListBox1)
        Me.gbLv.Controls.Add(Me.cmdBackup)
        Me.gbLv.Controls.Add(Me.cmdLVCancel)
        Me.gbLv.Controls.Add(Me.cmdLvApply)
        Me.gbLv.Controls.Add(Me.clbCopyKey)
        Me.gbLv.Controls.Add(Me.lblCopyKey)
        Me.gbLv.Controls.Add(Me.cmdLvCopy)
        Me.gbLv.Controls.Add(Me.cmdLvEdit)
        Me.gbLv.Location = New System.Drawing.Point(440, 46)
        Me.gbLv.Name = "gbLv"
        Me.gbLv.Size = New System.Drawing.Size(494, 166)
        Me.gbLv.TabIndex = 6
        Me.gbLv.TabStop = False
        Me.gbLv.Visible = False
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(68, 84)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(120, 95)
        Me.ListBox1.TabIndex = 11
        Me.ListBox1.Visible = False
        '
        'cmdBackup
        '
        Me.cmdBackup.Location = New System.Drawing.Point(6, 84)
        Me.cmdBackup.Name = "cmdBackup"
        Me.cmdBackup.Size = New System.Drawing.Size(56, 29)
        Me.cmdBackup.TabIndex = 10
        Me.cmdBackup.Text = "Backup"
        Me.cmdBackup.UseVisualStyleBackColor = True
        Me.cmdBackup.Visible = False
        '
        'cmdLVCancel
        '
        Me.cmdLVCancel.Location = New System.Drawing.Point(155, 84)
        Me.cmdLVCancel.Name = "cmdLVCancel"
        Me.cmdLVCancel.Size = New System.Drawing.Size(56, 29)
        Me.cmdLVCancel.TabIndex = 9
        Me.cmdLVCancel.Text = "Cancel"
        Me.cmdLVCancel.UseVisualStyleBackColor = True
        Me.cmdLVCancel.Visible = False
        '
        'cmdLvApply
        '
        Me.cmdLvApply.Location = New System.Drawing.Point(155, 119)
        Me.cmdLvApply.Name = "cmdLvApply"
        Me.cmdLvApply.Size = New System.Drawing.Size(56, 29)
        Me.cmdLvApply.TabIndex = 8
        Me.cmdLvApply.Text = "Apply"
        Me.cmdLvApply.UseVisualStyleBackColor = True
        Me.cmdLvApply.Visible = False
        '
        'clbCopyKey
        '
        Me.clbCopyKey.FormattingEnabled = True
        Me.clbCopyKey.Location = New System.Drawing.Point(217, 39)
        Me.clbCopyKey.Name = "clbCopyKey"
        Me.clbCopyKey.Size = New System.Drawing.Size(218, 109)
        Me.clbCopyKey.TabIndex = 7
        Me.clbCopyKey.Visible = False
        '
        'lblCopyKey
        '
        Me.lblCopyKey.AutoSize = True
        Me.lblCopyKey.Location = New System.Drawing.Point(130, 41)
        Me.lblCopyKey.MinimumSize = New System.Drawing.Size(0, 26)
        Me.lblCopyKey.Name = "lblCopyKey"
        Me.lblCopyKey.Size = New System.Drawing.Size(66, 26)
        Me.lblCopyKey.TabIndex = 6
        Me.lblCopyKey.Text = "Copy key to:"
        Me.lblCopyKey.Visible = False
        '
        'mnu1
        '
        Me.mnu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem})
        Me.mnu1.Location = New System.Drawing.Point(0, 0)
        Me.mnu1.Name = "mnu1"
        Me.mnu1.Size = New System.Drawing.Size(946, 24)
        Me.mnu1.TabIndex = 7
        Me.mnu1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenToolStripMenuItem, Me.mnuSaveAllChanges, Me.SaveAllOpenTabsToBackupFolderToolStripMenuItem1, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.Size = New System.Drawing.Size(258, 22)
        Me.OpenToolStripMenuItem.Text = "&Open"
        '
        'mnuSaveAllChanges
        '
        Me.mnuSaveAllChanges.Name = "mnuSaveAllChanges"
        Me.mnuSaveAllChanges.Size = New System.Drawing.Size(258, 22)
        Me.mnuSaveAllChanges.Text = "&Save all changes"
        '
        'SaveAllOpenTabsToBackupFolderToolStripMenuItem1
        '
        Me.SaveAllOpenTabsToBackupFolderToolStripMenuItem1.Name = "SaveAllOpenTabsToBackupFolderToolStripMenuItem1"
        Me.SaveAllOpenTabsToBackupFolderToolStripMenuItem1.Size = New System.Drawing.Size(258, 22)
        Me.SaveAllOpenTabsToBackupFolderToolStripMenuItem1.Text = "Save all open tabs to &backup folder"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(258, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'CheckedListBox1
        '
        Me.CheckedListBox1.FormattingEnabled = True
        Me.CheckedListBox1.Location = New System.Drawing.Point(508, 218)
        Me.CheckedListBox1.Name = "CheckedListBox1"
        Me.CheckedListBox1.Size = New System.Drawing.Size(120, 94)
        Me.CheckedListBox1.TabIndex = 8
        '
        'OlMonitorSettingsManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(946, 575)
        Me.Controls.Add(Me.tb1)
        Me.Controls.Add(Me.gbLv)
        Me.Controls.Add(Me.stat1)
        Me.Controls.Add(Me.tv1)
        Me.Controls.Add(Me.ts1)
        Me.Controls.Add(Me.mnu1)
        Me.Controls.Add(Me.CheckedListBox1)
        Me.MainMenuStrip = Me.mnu1
        Me.Name = "OlMonitorSettingsManager"
        Me.Text = "Ol Monitor Settings Manager"
        Me.ts1.ResumeLayout(False)
        Me.ts1.PerformLayout()
        Me.stat1.ResumeLayout(False)
        Me.stat1.PerformLayout()
        Me.gbLv.ResumeLayout(False)
        Me.gbLv.PerformLayout()
        Me.mnu1.ResumeLayout(False)
        Me.mnu1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ts1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tv1 As System.Windows.Forms.TreeView
    Friend WithEvents cmdLoadSettings As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdOpenBackupFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdMoveSettings As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdEditSettings As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdSaveSettings As System.Windows.Forms.ToolStripButton
    Friend WithEvents tb1 As System.Windows.Forms.TabControl
    Friend WithEvents fd1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents stat1 As System.Windows.Forms.StatusStrip
    Friend WithEvents cmdLvEdit As System.Windows.Forms.Button
    Friend WithEvents cmdLvCopy As System.Windows.Forms.Button
    Friend WithEvents gbLv As System.Windows.Forms.GroupBox
    Friend WithEvents lblCopyKey As System.Windows.Forms.Label
    Friend WithEvents clbCopyKey As System.Windows.Forms.CheckedListBox
    Friend WithEvents cmdLvApply As System.Windows.Forms.Button
    Friend WithEvents cmdLVCancel As System.Windows.Forms.Button
    Friend WithEvents cmdBackupToFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdBackup As System.Windows.Forms.Button
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Public WithEvents sl1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnu1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveAllChanges As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAllOpenTabsToBackupFolderToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents CheckedListBox1 As System.Windows.Forms.CheckedListBox
    Friend WithEvents cmdBrowseFiles As System.Windows.Forms.ToolStripButton

End Class

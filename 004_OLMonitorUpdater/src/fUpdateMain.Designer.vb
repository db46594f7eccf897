<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fUpdateMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fUpdateMain))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ssStatus = New System.Windows.Forms.StatusStrip()
        Me.sbLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tpPause = New System.Windows.Forms.TabPage()
        Me.tpAvailableVersions = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.tlpVersions = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdInstallVersion = New System.Windows.Forms.Button()
        Me.cmdVersionHistory = New System.Windows.Forms.Button()
        Me.pnChangeView = New System.Windows.Forms.Panel()
        Me.rtbChangeView = New System.Windows.Forms.RichTextBox()
        Me.cmdHideChangeView = New System.Windows.Forms.Button()
        Me.lvVersions = New System.Windows.Forms.ListView()
        Me.tpControls = New System.Windows.Forms.TabPage()
        Me.tlpControls = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdCheckForUpdate = New System.Windows.Forms.Button()
        Me.tbDownloadLocation = New System.Windows.Forms.TextBox()
        Me.lDownloadLocation = New System.Windows.Forms.Label()
        Me.cmdBrowseDownload = New System.Windows.Forms.Button()
        Me.tpStatus = New System.Windows.Forms.TabPage()
        Me.rtbStatus = New System.Windows.Forms.RichTextBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.ssStatus.SuspendLayout()
        Me.tpAvailableVersions.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.tlpVersions.SuspendLayout()
        Me.pnChangeView.SuspendLayout()
        Me.tpControls.SuspendLayout()
        Me.tlpControls.SuspendLayout()
        Me.tpStatus.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'ssStatus
        '
        Me.ssStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbLabel1})
        Me.ssStatus.Location = New System.Drawing.Point(0, 273)
        Me.ssStatus.Name = "ssStatus"
        Me.ssStatus.Padding = New System.Windows.Forms.Padding(1, 0, 16, 0)
        Me.ssStatus.Size = New System.Drawing.Size(644, 22)
        Me.ssStatus.TabIndex = 4
        Me.ssStatus.Text = "StatusStrip1"
        '
        'sbLabel1
        '
        Me.sbLabel1.Name = "sbLabel1"
        Me.sbLabel1.Size = New System.Drawing.Size(0, 17)
        '
        'tpPause
        '
        Me.tpPause.Location = New System.Drawing.Point(4, 26)
        Me.tpPause.Name = "tpPause"
        Me.tpPause.Padding = New System.Windows.Forms.Padding(3)
        Me.tpPause.Size = New System.Drawing.Size(613, 243)
        Me.tpPause.TabIndex = 3
        Me.tpPause.Text = "Pause Autoupdate"
        Me.tpPause.UseVisualStyleBackColor = True
        '
        'tpAvailableVersions
        '
        Me.tpAvailableVersions.Controls.Add(Me.SplitContainer1)
        Me.tpAvailableVersions.Location = New System.Drawing.Point(4, 26)
        Me.tpAvailableVersions.Name = "tpAvailableVersions"
        Me.tpAvailableVersions.Padding = New System.Windows.Forms.Padding(3)
        Me.tpAvailableVersions.Size = New System.Drawing.Size(613, 243)
        Me.tpAvailableVersions.TabIndex = 2
        Me.tpAvailableVersions.Text = "Available Versions"
        Me.tpAvailableVersions.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.tlpVersions)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.pnChangeView)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lvVersions)
        Me.SplitContainer1.Size = New System.Drawing.Size(607, 237)
        Me.SplitContainer1.SplitterDistance = 113
        Me.SplitContainer1.TabIndex = 0
        '
        'tlpVersions
        '
        Me.tlpVersions.ColumnCount = 1
        Me.tlpVersions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpVersions.Controls.Add(Me.cmdInstallVersion, 0, 1)
        Me.tlpVersions.Controls.Add(Me.cmdVersionHistory, 0, 2)
        Me.tlpVersions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpVersions.Location = New System.Drawing.Point(0, 0)
        Me.tlpVersions.Name = "tlpVersions"
        Me.tlpVersions.RowCount = 5
        Me.tlpVersions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpVersions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.tlpVersions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.tlpVersions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.tlpVersions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpVersions.Size = New System.Drawing.Size(113, 237)
        Me.tlpVersions.TabIndex = 0
        '
        'cmdInstallVersion
        '
        Me.cmdInstallVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdInstallVersion.Location = New System.Drawing.Point(3, 23)
        Me.cmdInstallVersion.Name = "cmdInstallVersion"
        Me.cmdInstallVersion.Size = New System.Drawing.Size(107, 44)
        Me.cmdInstallVersion.TabIndex = 0
        Me.cmdInstallVersion.Text = "Install selected version"
        Me.cmdInstallVersion.UseVisualStyleBackColor = True
        '
        'cmdVersionHistory
        '
        Me.cmdVersionHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdVersionHistory.Location = New System.Drawing.Point(3, 73)
        Me.cmdVersionHistory.Name = "cmdVersionHistory"
        Me.cmdVersionHistory.Size = New System.Drawing.Size(107, 44)
        Me.cmdVersionHistory.TabIndex = 1
        Me.cmdVersionHistory.Text = "Whats new in this Version"
        Me.cmdVersionHistory.UseVisualStyleBackColor = True
        '
        'pnChangeView
        '
        Me.pnChangeView.Controls.Add(Me.rtbChangeView)
        Me.pnChangeView.Controls.Add(Me.cmdHideChangeView)
        Me.pnChangeView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnChangeView.Location = New System.Drawing.Point(0, 0)
        Me.pnChangeView.Name = "pnChangeView"
        Me.pnChangeView.Size = New System.Drawing.Size(490, 237)
        Me.pnChangeView.TabIndex = 1
        '
        'rtbChangeView
        '
        Me.rtbChangeView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtbChangeView.Location = New System.Drawing.Point(3, 39)
        Me.rtbChangeView.Name = "rtbChangeView"
        Me.rtbChangeView.Size = New System.Drawing.Size(484, 195)
        Me.rtbChangeView.TabIndex = 1
        Me.rtbChangeView.Text = ""
        '
        'cmdHideChangeView
        '
        Me.cmdHideChangeView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdHideChangeView.Location = New System.Drawing.Point(374, 3)
        Me.cmdHideChangeView.Name = "cmdHideChangeView"
        Me.cmdHideChangeView.Size = New System.Drawing.Size(111, 37)
        Me.cmdHideChangeView.TabIndex = 0
        Me.cmdHideChangeView.Text = "Return to list"
        Me.cmdHideChangeView.UseVisualStyleBackColor = True
        '
        'lvVersions
        '
        Me.lvVersions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvVersions.Location = New System.Drawing.Point(0, 0)
        Me.lvVersions.Name = "lvVersions"
        Me.lvVersions.Size = New System.Drawing.Size(490, 237)
        Me.lvVersions.TabIndex = 0
        Me.lvVersions.UseCompatibleStateImageBehavior = False
        Me.lvVersions.View = System.Windows.Forms.View.Details
        '
        'tpControls
        '
        Me.tpControls.Controls.Add(Me.tlpControls)
        Me.tpControls.Location = New System.Drawing.Point(4, 26)
        Me.tpControls.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.tpControls.Name = "tpControls"
        Me.tpControls.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.tpControls.Size = New System.Drawing.Size(636, 243)
        Me.tpControls.TabIndex = 1
        Me.tpControls.Text = "Controls"
        Me.tpControls.UseVisualStyleBackColor = True
        '
        'tlpControls
        '
        Me.tlpControls.ColumnCount = 6
        Me.tlpControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 130.0!))
        Me.tlpControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 300.0!))
        Me.tlpControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 130.0!))
        Me.tlpControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 33.0!))
        Me.tlpControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpControls.Controls.Add(Me.cmdCheckForUpdate, 1, 2)
        Me.tlpControls.Controls.Add(Me.tbDownloadLocation, 2, 2)
        Me.tlpControls.Controls.Add(Me.lDownloadLocation, 2, 1)
        Me.tlpControls.Controls.Add(Me.cmdBrowseDownload, 3, 2)
        Me.tlpControls.Controls.Add(Me.cmdHelp, 4, 0)
        Me.tlpControls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpControls.Location = New System.Drawing.Point(3, 4)
        Me.tlpControls.Name = "tlpControls"
        Me.tlpControls.RowCount = 5
        Me.tlpControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 33.0!))
        Me.tlpControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.tlpControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpControls.Size = New System.Drawing.Size(630, 235)
        Me.tlpControls.TabIndex = 0
        '
        'cmdCheckForUpdate
        '
        Me.cmdCheckForUpdate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdCheckForUpdate.Location = New System.Drawing.Point(23, 56)
        Me.cmdCheckForUpdate.Name = "cmdCheckForUpdate"
        Me.cmdCheckForUpdate.Size = New System.Drawing.Size(124, 44)
        Me.cmdCheckForUpdate.TabIndex = 0
        Me.cmdCheckForUpdate.Text = "Check for update"
        Me.cmdCheckForUpdate.UseVisualStyleBackColor = True
        '
        'tbDownloadLocation
        '
        Me.tbDownloadLocation.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tbDownloadLocation.Location = New System.Drawing.Point(153, 75)
        Me.tbDownloadLocation.Name = "tbDownloadLocation"
        Me.tbDownloadLocation.Size = New System.Drawing.Size(294, 25)
        Me.tbDownloadLocation.TabIndex = 1
        '
        'lDownloadLocation
        '
        Me.lDownloadLocation.AutoSize = True
        Me.lDownloadLocation.Location = New System.Drawing.Point(153, 33)
        Me.lDownloadLocation.Name = "lDownloadLocation"
        Me.lDownloadLocation.Size = New System.Drawing.Size(123, 17)
        Me.lDownloadLocation.TabIndex = 2
        Me.lDownloadLocation.Text = "Download Location:"
        '
        'cmdBrowseDownload
        '
        Me.cmdBrowseDownload.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdBrowseDownload.Location = New System.Drawing.Point(453, 56)
        Me.cmdBrowseDownload.Name = "cmdBrowseDownload"
        Me.cmdBrowseDownload.Size = New System.Drawing.Size(124, 44)
        Me.cmdBrowseDownload.TabIndex = 3
        Me.cmdBrowseDownload.Text = "Browse"
        Me.cmdBrowseDownload.UseVisualStyleBackColor = True
        '
        'tpStatus
        '
        Me.tpStatus.Controls.Add(Me.rtbStatus)
        Me.tpStatus.Location = New System.Drawing.Point(4, 26)
        Me.tpStatus.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.tpStatus.Name = "tpStatus"
        Me.tpStatus.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.tpStatus.Size = New System.Drawing.Size(613, 243)
        Me.tpStatus.TabIndex = 0
        Me.tpStatus.Text = "Status"
        Me.tpStatus.UseVisualStyleBackColor = True
        '
        'rtbStatus
        '
        Me.rtbStatus.BackColor = System.Drawing.Color.Black
        Me.rtbStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbStatus.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbStatus.ForeColor = System.Drawing.Color.White
        Me.rtbStatus.Location = New System.Drawing.Point(3, 4)
        Me.rtbStatus.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.rtbStatus.Name = "rtbStatus"
        Me.rtbStatus.Size = New System.Drawing.Size(607, 235)
        Me.rtbStatus.TabIndex = 1
        Me.rtbStatus.Text = "Status" & Global.Microsoft.VisualBasic.ChrW(10) & "Connecting" & Global.Microsoft.VisualBasic.ChrW(10) & "Checking for update" & Global.Microsoft.VisualBasic.ChrW(10)
        Me.rtbStatus.WordWrap = False
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tpStatus)
        Me.TabControl1.Controls.Add(Me.tpControls)
        Me.TabControl1.Controls.Add(Me.tpAvailableVersions)
        Me.TabControl1.Controls.Add(Me.tpPause)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(644, 273)
        Me.TabControl1.TabIndex = 5
        '
        'cmdHelp
        '
        Me.cmdHelp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdHelp.FlatAppearance.BorderSize = 0
        Me.cmdHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdHelp.Image = My.Resources.Resources.Help
        Me.cmdHelp.Location = New System.Drawing.Point(580, 0)
        Me.cmdHelp.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(33, 33)
        Me.cmdHelp.TabIndex = 4
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'fUpdateMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(644, 295)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.ssStatus)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "fUpdateMain"
        Me.Text = "Updater"
        Me.ssStatus.ResumeLayout(False)
        Me.ssStatus.PerformLayout()
        Me.tpAvailableVersions.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.tlpVersions.ResumeLayout(False)
        Me.pnChangeView.ResumeLayout(False)
        Me.tpControls.ResumeLayout(False)
        Me.tlpControls.ResumeLayout(False)
        Me.tlpControls.PerformLayout()
        Me.tpStatus.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents ssStatus As StatusStrip
    Friend WithEvents sbLabel1 As ToolStripStatusLabel
    Friend WithEvents tpPause As TabPage
    Friend WithEvents tpAvailableVersions As TabPage
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents tlpVersions As TableLayoutPanel
    Friend WithEvents cmdInstallVersion As Button
    Friend WithEvents cmdVersionHistory As Button
    Friend WithEvents pnChangeView As Panel
    Friend WithEvents rtbChangeView As RichTextBox
    Friend WithEvents cmdHideChangeView As Button
    Friend WithEvents lvVersions As ListView
    Friend WithEvents tpControls As TabPage
    Friend WithEvents tlpControls As TableLayoutPanel
    Friend WithEvents cmdCheckForUpdate As Button
    Friend WithEvents tbDownloadLocation As TextBox
    Friend WithEvents lDownloadLocation As Label
    Friend WithEvents cmdBrowseDownload As Button
    Friend WithEvents tpStatus As TabPage
    Friend WithEvents rtbStatus As RichTextBox
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents cmdHelp As Button
End Class

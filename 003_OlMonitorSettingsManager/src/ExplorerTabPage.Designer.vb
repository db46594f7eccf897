<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExplorerTabPage
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExplorerTabPage))
        Me.scMain = New System.Windows.Forms.SplitContainer
        Me.ssTreeView = New System.Windows.Forms.StatusStrip
        Me.ssTVLab1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.eTView = New OlMonitor_Settings_Manager.ETreeView
        Me.EListView1 = New OlMonitor_Settings_Manager.EListView
        Me.tsEListView = New System.Windows.Forms.ToolStrip
        Me.cReg = New System.Windows.Forms.ToolStripButton
        Me.cIni = New System.Windows.Forms.ToolStripButton
        Me.cTxt = New System.Windows.Forms.ToolStripButton
        Me.cWild = New System.Windows.Forms.ToolStripButton
        Me.cButton1 = New System.Windows.Forms.ToolStripButton
        Me.cButton2 = New System.Windows.Forms.ToolStripButton
        Me.lLabel1 = New System.Windows.Forms.ToolStripLabel
        Me.ssListView = New System.Windows.Forms.StatusStrip
        Me.ssLVLab1 = New System.Windows.Forms.ToolStripStatusLabel
        CType(Me.scMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scMain.Panel1.SuspendLayout()
        Me.scMain.Panel2.SuspendLayout()
        Me.scMain.SuspendLayout()
        Me.ssTreeView.SuspendLayout()
        Me.tsEListView.SuspendLayout()
        Me.ssListView.SuspendLayout()
        Me.SuspendLayout()
        '
        'scMain
        '
        Me.scMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scMain.Location = New System.Drawing.Point(0, 0)
        Me.scMain.Name = "scMain"
        '
        'scMain.Panel1
        '
        Me.scMain.Panel1.Controls.Add(Me.ssTreeView)
        Me.scMain.Panel1.Controls.Add(Me.eTView)
        '
        'scMain.Panel2
        '
        Me.scMain.Panel2.Controls.Add(Me.EListView1)
        Me.scMain.Panel2.Controls.Add(Me.tsEListView)
        Me.scMain.Panel2.Controls.Add(Me.ssListView)
        Me.scMain.Size = New System.Drawing.Size(759, 627)
        Me.scMain.SplitterDistance = 253
        Me.scMain.TabIndex = 0
        '
        'ssTreeView
        '
        Me.ssTreeView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ssTVLab1})
        Me.ssTreeView.Location = New System.Drawing.Point(0, 605)
        Me.ssTreeView.Name = "ssTreeView"
        Me.ssTreeView.Size = New System.Drawing.Size(253, 22)
        Me.ssTreeView.TabIndex = 1
        Me.ssTreeView.Text = "StatusStrip1"
        '
        'ssTVLab1
        '
        Me.ssTVLab1.Name = "ssTVLab1"
        Me.ssTVLab1.Size = New System.Drawing.Size(56, 17)
        Me.ssTVLab1.Text = "ssTVLab1"
        '
        'eTView
        '
        Me.eTView.CurrentFolder = Nothing
        Me.eTView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.eTView.Location = New System.Drawing.Point(0, 0)
        Me.eTView.Name = "eTView"
        Me.eTView.Size = New System.Drawing.Size(253, 627)
        Me.eTView.TabIndex = 0
        Me.eTView.TType = Nothing
        '
        'EListView1
        '
        Me.EListView1.CurrentFolder = Nothing
        Me.EListView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EListView1.Location = New System.Drawing.Point(0, 25)
        Me.EListView1.Masks = Nothing
        Me.EListView1.Name = "EListView1"
        Me.EListView1.Size = New System.Drawing.Size(502, 580)
        Me.EListView1.TabIndex = 1
        '
        'tsEListView
        '
        Me.tsEListView.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsEListView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cReg, Me.cIni, Me.cTxt, Me.cWild, Me.cButton1, Me.cButton2, Me.lLabel1})
        Me.tsEListView.Location = New System.Drawing.Point(0, 0)
        Me.tsEListView.Name = "tsEListView"
        Me.tsEListView.Size = New System.Drawing.Size(502, 25)
        Me.tsEListView.TabIndex = 2
        Me.tsEListView.Text = "ToolStrip1"
        '
        'cReg
        '
        Me.cReg.Checked = True
        Me.cReg.CheckOnClick = True
        Me.cReg.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cReg.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cReg.Image = CType(resources.GetObject("cReg.Image"), System.Drawing.Image)
        Me.cReg.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cReg.Name = "cReg"
        Me.cReg.Size = New System.Drawing.Size(36, 22)
        Me.cReg.Text = "*.reg"
        Me.cReg.ToolTipText = ".reg files"
        '
        'cIni
        '
        Me.cIni.Checked = True
        Me.cIni.CheckOnClick = True
        Me.cIni.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cIni.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cIni.Image = CType(resources.GetObject("cIni.Image"), System.Drawing.Image)
        Me.cIni.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cIni.Name = "cIni"
        Me.cIni.Size = New System.Drawing.Size(32, 22)
        Me.cIni.Text = "*.ini"
        Me.cIni.ToolTipText = ".ini files"
        '
        'cTxt
        '
        Me.cTxt.Checked = True
        Me.cTxt.CheckOnClick = True
        Me.cTxt.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cTxt.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cTxt.Image = CType(resources.GetObject("cTxt.Image"), System.Drawing.Image)
        Me.cTxt.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cTxt.Name = "cTxt"
        Me.cTxt.Size = New System.Drawing.Size(33, 22)
        Me.cTxt.Text = "*.tx*"
        Me.cTxt.ToolTipText = ".tx files"
        '
        'cWild
        '
        Me.cWild.Checked = True
        Me.cWild.CheckOnClick = True
        Me.cWild.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cWild.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cWild.Image = CType(resources.GetObject("cWild.Image"), System.Drawing.Image)
        Me.cWild.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cWild.Name = "cWild"
        Me.cWild.Size = New System.Drawing.Size(24, 22)
        Me.cWild.Text = "*.*"
        Me.cWild.ToolTipText = "all files"
        '
        'cButton1
        '
        Me.cButton1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.cButton1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cButton1.Image = CType(resources.GetObject("cButton1.Image"), System.Drawing.Image)
        Me.cButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cButton1.Name = "cButton1"
        Me.cButton1.Size = New System.Drawing.Size(23, 22)
        Me.cButton1.Text = "|"
        Me.cButton1.Visible = False
        '
        'cButton2
        '
        Me.cButton2.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.cButton2.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cButton2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cButton2.Image = CType(resources.GetObject("cButton2.Image"), System.Drawing.Image)
        Me.cButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cButton2.Name = "cButton2"
        Me.cButton2.Size = New System.Drawing.Size(23, 22)
        Me.cButton2.Text = "|"
        Me.cButton2.Visible = False
        '
        'lLabel1
        '
        Me.lLabel1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.lLabel1.Name = "lLabel1"
        Me.lLabel1.Size = New System.Drawing.Size(12, 22)
        Me.lLabel1.Text = "-"
        Me.lLabel1.Visible = False
        '
        'ssListView
        '
        Me.ssListView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ssLVLab1})
        Me.ssListView.Location = New System.Drawing.Point(0, 605)
        Me.ssListView.Name = "ssListView"
        Me.ssListView.Size = New System.Drawing.Size(502, 22)
        Me.ssListView.TabIndex = 0
        Me.ssListView.Text = "StatusStrip1"
        '
        'ssLVLab1
        '
        Me.ssLVLab1.Name = "ssLVLab1"
        Me.ssLVLab1.Size = New System.Drawing.Size(54, 17)
        Me.ssLVLab1.Text = "ssLVLab1"
        '
        'ExplorerTabPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.scMain)
        Me.Name = "ExplorerTabPage"
        Me.Size = New System.Drawing.Size(759, 627)
        Me.scMain.Panel1.ResumeLayout(False)
        Me.scMain.Panel1.PerformLayout()
        Me.scMain.Panel2.ResumeLayout(False)
        Me.scMain.Panel2.PerformLayout()
        CType(Me.scMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scMain.ResumeLayout(False)
        Me.ssTreeView.ResumeLayout(False)
        Me.ssTreeView.PerformLayout()
        Me.tsEListView.ResumeLayout(False)
        Me.tsEListView.PerformLayout()
        Me.ssListView.ResumeLayout(False)
        Me.ssListView.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents scMain As System.Windows.Forms.SplitContainer
    Friend WithEvents eTView As OlMonitor_Settings_Manager.ETreeView
    Friend WithEvents ssTreeView As System.Windows.Forms.StatusStrip
    Friend WithEvents ssTVLab1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ssListView As System.Windows.Forms.StatusStrip
    Friend WithEvents ssLVLab1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents EListView1 As OlMonitor_Settings_Manager.EListView
    Friend WithEvents tsEListView As System.Windows.Forms.ToolStrip
    Friend WithEvents cReg As System.Windows.Forms.ToolStripButton
    Friend WithEvents cIni As System.Windows.Forms.ToolStripButton
    Friend WithEvents cTxt As System.Windows.Forms.ToolStripButton
    Friend WithEvents cWild As System.Windows.Forms.ToolStripButton
    Friend WithEvents lLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents cButton2 As System.Windows.Forms.ToolStripButton
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ETreeView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.treeV = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'treeV
        '
        Me.treeV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.treeV.Location = New System.Drawing.Point(0, 0)
        Me.treeV.Name = "treeV"
        Me.treeV.Size = New System.Drawing.Size(340, 516)
        Me.treeV.TabIndex = 0
        '
        'ETreeView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.treeV)
        Me.Name = "ETreeView"
        Me.Size = New System.Drawing.Size(340, 516)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents treeV As System.Windows.Forms.TreeView

End Class

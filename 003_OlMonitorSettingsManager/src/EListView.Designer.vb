<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EListView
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
        Me.listV = New System.Windows.Forms.ListView()
        Me.SuspendLayout()
        '
        'listV
        '
        Me.listV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.listV.Location = New System.Drawing.Point(0, 0)
        Me.listV.Name = "listV"
        Me.listV.Size = New System.Drawing.Size(528, 481)
        Me.listV.TabIndex = 0
        Me.listV.UseCompatibleStateImageBehavior = False
        '
        'EListView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.listV)
        Me.Name = "EListView"
        Me.Size = New System.Drawing.Size(528, 481)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents listV As System.Windows.Forms.ListView

End Class

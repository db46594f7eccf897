Imports OlMonitor_Settings_Manager.OlMonitorSettingsManager

Public Class PanelFactory

    Public Shared Event PFError(ByVal sMsg As String, ByRef ex As Exception)

    ''' <summary>
    ''' Being Shared, it is subscribed without any PanelFactory instance, so errors raised by the
    ''' shared MakeSettingsPanel reach this dialog. Only the message is shown; the exception is not
    ''' passed on.
    ''' </summary>
    Public Shared Sub PFErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.PFError
        Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub



    ''' <summary>
    ''' Builds a SettingsPanel's buttons, label and checklist inside a group box docked to the top
    ''' of SP, wires their handlers to that panel, and records the selected item, list view and tree
    ''' node on MEForm. Precondition: lv.Tag must be a TreeNode whose own Tag is a SettingsBase;
    ''' otherwise the cast throws and PFError is raised. No return value is ever assigned, so the
    ''' result is always Nothing.
    ''' </summary>
    Public Shared Function MakeSettingsPanel(ByRef SP As System.Windows.Forms.SplitterPanel, ByVal Name As String, ByRef lv As System.Windows.Forms.ListView, ByRef item As System.Windows.Forms.ListViewItem, ByVal ComboListTask As SettingsPanel.ComboListTask, ByRef MEForm As OlMonitorSettingsManager)
        Try
            Debug.Print(SP.ToString)

            Dim SettingsPanel As New SettingsPanel
            With SettingsPanel

                .cmdLvEdit = New Button
                Dim LvNewPoint As Point
                LvNewPoint = New Point
                ' Every button copies the size of the form's own cmdLvEdit.
                .cmdLvEdit.Size = MEForm.cmdLvEdit.Size
                .cmdLvCopy = New System.Windows.Forms.Button
                .cmdLvCopy.Size = .cmdLvEdit.Size
                .cmdBackup = New System.Windows.Forms.Button
                .cmdBackup.Size = .cmdLvEdit.Size
                .cmdLvApply = New System.Windows.Forms.Button
                .cmdLvApply.Visible = False
                .cmdLvApply.Size = .cmdLvEdit.Size
                .cmdLvCancel = New System.Windows.Forms.Button
                .cmdLvCancel.Size = .cmdLvEdit.Size
                .clbCopyKey = New System.Windows.Forms.CheckedListBox
                AddHandler .clbCopyKey.MouseUp, AddressOf .clbCopyKey_MouseUp
                .clbCopyKey.Visible = False
                .lblCopyKey = New System.Windows.Forms.Label
                .lblCopyKey.Visible = False
                .gbLv = New GroupBox
                .gbLv.MinimumSize = New Size(494, 166)
                .gbLv.Controls.Add(.cmdLvEdit)
                .gbLv.Controls.Add(.cmdLvCopy)
                .gbLv.Controls.Add(.cmdLvCancel)
                .gbLv.Controls.Add(.cmdLvApply)
                .gbLv.Controls.Add(.cmdBackup)
                .gbLv.Controls.Add(.lblCopyKey)

                .cmdLvEdit.Visible = True
                .cmdLvEdit.Text = "Edit"
                ' The new group box is still at (0,0), so Edit lands at (5,10).
                .cmdLvEdit.Location = New Drawing.Point(.gbLv.Location.X + 5, .gbLv.Location.Y + 10)
                AddHandler .cmdLvEdit.Click, AddressOf .cmdLvEdit_Click

                ' Copy sits 5 pixels right of Edit; with a 75-pixel-wide Edit, its X is 5 + 5 + 75
                ' = 85.
                .cmdLvCopy.Location = New Drawing.Point(.cmdLvEdit.Location.X + 5 + .cmdLvEdit.Width, .cmdLvEdit.Location.Y)
                AddHandler .cmdLvCopy.Click, AddressOf .cmdLvCopy_Click

                .lblCopyKey.Text = "Copy key to: "
                .lblCopyKey.AutoSize = True
                .lblCopyKey.MinimumSize = New Size(66, 26)
                ' The label starts 5 pixels right of Copy and one button height lower.
                .lblCopyKey.Location = New Drawing.Point(.cmdLvCopy.Location.X + .cmdLvCopy.Width + 5, .cmdLvCopy.Location.Y + .cmdLvCopy.Height)
                .cmdLvCopy.Visible = True
                .cmdLvCopy.Text = "Copy"
                .gbLv.Controls.Add(.clbCopyKey)
                .clbCopyKey.Location = New Drawing.Point(.lblCopyKey.Location.X + .lblCopyKey.Width, .lblCopyKey.Location.Y)

                .cmdLvCancel.Text = "Cancel"
                ' Cancel's right edge meets the checklist's left edge, and their bottoms are
                ' aligned; Apply is then stacked directly above Cancel.
                .cmdLvCancel.Location = New Drawing.Point(.clbCopyKey.Location.X - .cmdLvCancel.Width, .clbCopyKey.Location.Y + .clbCopyKey.Height - .cmdLvCancel.Height)
                AddHandler .cmdLvCancel.Click, AddressOf .cmdLVCancel_Click

                .cmdLvApply.Text = "Apply"
                .cmdLvApply.Location = New Drawing.Point(.cmdLvCancel.Location.X, .cmdLvCancel.Location.Y - .cmdLvCancel.Height)
                AddHandler .cmdLvApply.Click, AddressOf .cmdLvApply_Click

                SP.Controls.Add(.gbLv)
                ' MinimumSize keeps the height at least 166, so this setting only takes effect
                ' when the buttons are taller than 146.
                .gbLv.Height = .cmdLvEdit.Height + 20

                .gbLv.Visible = True
                .gbLv.Dock = DockStyle.Top
                .mForm = MEForm
                MEForm.selectedLvItem = item
                MEForm.selectedListView = lv
                MEForm.selectedListView.Visible = True
                MEForm.selectedTvNode = lv.Tag
                Dim t As TreeNode = lv.Tag
                ' The tree node rides on Apply's Tag, so the Apply click handler can reach it.
                .cmdLvApply.Tag = t
                .mLVItem = Name
                Dim sb As SettingsBase = t.Tag
                Debug.Print("CU is: " & sb.Name)

                ' Backup is hidden only for the CopySettings task and shown for every other task.
                If ComboListTask = SettingsPanel.ComboListTask.CopySettings Then
                    .cmdBackup.Visible = False
                Else
                    .cmdBackup.Visible = True
                End If
            End With
        Catch ex As Exception
            RaiseEvent PFError("Error in: MakeSettingsPanel: " & ex.Message, ex)
        End Try
    End Function

    Public Sub test()

    End Sub
End Class

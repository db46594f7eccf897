Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Win32
Imports System.IO
''' <summary>
''' Holds the controls of one settings tab and handles their events. Selecting a tree node fills
''' that node's list view, and choosing an editable list row opens a settings panel. Editing that
''' row's label writes the value back to the node and marks it changed; the path label opens the
''' file's folder, and the close button removes the tab. Each instance adds itself to the shared
''' sColl when constructed. Every handler reads and writes fields and controls of mForm, so mForm
''' must be set before any event fires, and each handler catches its own errors and raises STPError.
''' </summary>
Public Class SettingsTabPage
    Public mTabPage As TabPage
    Public mSplitter As SplitContainer
    Public mTree As TreeView
    Public mListview As ListView
    Public mToolStrip As ToolStrip
    Public mForm As OlMonitorSettingsManager
    ''' <summary>
    ''' Instances are added by the constructor and removed when their tab is closed.
    ''' </summary>
    Public Shared sColl As New List(Of SettingsTabPage)

    Event STPError(ByVal sMsg As String, ByRef ex As Exception)
    Public Sub New()
        MyBase.New()
        sColl.Add(Me)
    End Sub

    ''' <summary>
    ''' Handles this instance's own STPError and passes the message to a dialog with fixed title and
    ''' category text.
    ''' </summary>
    Sub STPErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.STPError
        Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub

    Public Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Try
            ' Late-bound call on sender: a sender without a SelectedNode member fails at run time
            ' and ends in the catch block.
            Dim tnX As TreeNode = sender.selectednode
            If tnX.SelectedImageKey Is Nothing Then
                Debug.Print("No SelectedImageKey this node!")
            Else
                Debug.Print("SelImgKy is: " & tnX.SelectedImageKey)
            End If
            ' A node without a Tag has no settings source, so the currently shown list view is
            ' hidden and the form's selection is cleared.
            If tnX.Tag Is Nothing Then
                If mForm.selectedListView Is Nothing Then

                Else
                    mForm.selectedListView.Visible = False
                End If
                mForm.selectedListView = Nothing
            Else
                Debug.Print("Tag of node is: " & tnX.Tag.ToString & " Text: " & tnX.Text & " Value: " & tnX.ToolTipText)
                Dim sX As SettingsBase
                ' A Tag that is not a SettingsBase throws an InvalidCastException here, which the
                ' catch block reports.
                sX = tnX.Tag
                With sX
                    Dim J As Integer
                    ' Builds three rows: row 0 is the value (held in the node's ToolTipText) and
                    ' takes the node's colour; rows 1 and 2 are the node name and the source,
                    ' painted grey so the selection handler treats them as read-only.
                    .LV.Items.Clear()
                    .LV.Items.Add(tnX.ToolTipText)
                    .LV.Items(0).BackColor = tnX.BackColor

                    .LV.ShowItemToolTips = True
                    Select Case tnX.BackColor
                        Case Color.Red
                            .LV.Items(0).ToolTipText = "This item has been edited."
                        Case Color.Yellow
                            .LV.Items(0).ToolTipText = "(Copied over from other location.)"
                        Case Color.Orange
                            .LV.Items(0).ToolTipText = "(Has been copied to other location.)"
                        Case Else

                    End Select

                    .LV.Items.Add(tnX.Name).ForeColor = Color.Gray
                    .LV.Items.Add(tnX.Tag.ToString).ForeColor = Color.Gray


                    For J = 0 To .LV.Columns.Count - 1
                        .LV.Columns(J).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                    Next
                    ' The list view's Tag points back to the node, so ListView_AfterLabelEdit can
                    ' find which node an edited label belongs to.
                    .LV.Tag = tnX
                    mForm.selectedListView = .LV
                    .LV.Visible = True
                    mForm.cmdLvApply.Tag = tnX
                    ' The node text becomes the list view's Name, which
                    ' ListView_SelectedIndexChanged passes on to the new settings panel.
                    .LV.Name = tnX.Text
                End With
                Dim I As Integer
                ' Walks backwards, cancelling every panel and removing all but index 0. For
                ' example, with three panels, indices 2 and 1 are cancelled and removed, and index
                ' 0 is cancelled but kept.
                For I = SettingsPanel.sColl.Count - 1 To 0 Step -1
                    SettingsPanel.sColl.Item(I).cmdLVCancel_Click(SettingsPanel.sColl.Item(I).cmdLvCancel, Nothing)
                    If I > 0 Then
                        SettingsPanel.sColl.RemoveAt(I)
                    End If
                Next

            End If
            mForm.gbLv.Visible = False
            mForm.selectedLvItem = Nothing
            mForm.selectedTvNode = Nothing
            ' Shows the selected tab's tooltip text in the status label; if no tab is selected,
            ' SelectedIndex is -1 and this line throws.
            mForm.sl1.Text = mForm.tb1.TabPages.Item(mForm.tb1.SelectedIndex).ToolTipText
            mForm.cmdLvCopy.Visible = False
            mForm.cmdLvEdit.Visible = False
            mForm.gbLv.Visible = False
            mForm.lblCopyKey.Visible = False
            mForm.clbCopyKey.Visible = False
        Catch ex As Exception
            RaiseEvent STPError("Error in: TreeView1_AfterSelect: " & ex.Message, ex)
        End Try

    End Sub

    Friend Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim lvX As ListView
            lvX = sender
            If lvX Is mListview Then
                Debug.Print("Hey same listview")
            End If
            Dim lvSi As ListView.SelectedListViewItemCollection
            lvSi = lvX.SelectedItems
            For Each lviX As ListViewItem In lvSi
                Debug.Print(lviX.SubItems(0).Text)
                ' Grey rows are the name and source rows, so only the value row opens a panel.
                If lviX.ForeColor <> Color.Gray Then
                    Debug.Print("Item selected: " & lviX.Text & " is editable.")
                    Dim s As SplitterPanel
                    ' The list view must sit directly in a SplitterPanel, or this cast throws.
                    s = lvX.Parent
                    Debug.Print(s.ToString)
                    Dim spX As SettingsPanel

                    If SettingsPanel.sColl.Count = 0 Then

                    Else
                        Debug.Print(SettingsPanel.sColl.Count & " settings panel exist.")
                        spX = SettingsPanel.sColl(SettingsPanel.sColl.Count - 1)
                    End If
                    Dim spNew As SettingsPanel = PanelFactory.MakeSettingsPanel(s, lvX.Name, lvX, lviX, SettingsPanel.ComboListTask.CopySettings, mForm)
                End If
            Next
        Catch ex As Exception
            RaiseEvent STPError("Error in: ListView_SelectedIndexChanged: " & ex.Message, ex)
        End Try

    End Sub

    Friend Sub ListView_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs)
        Try
            Dim lvX As ListView
            Dim tnX As TreeNode
            ' e.Label is Nothing when the edit is cancelled; a value cleared to empty is a change.
            If e.Label Is Nothing Then
                Debug.Print("Nothing changed.")
                Exit Sub
            End If

            lvX = sender
            tnX = lvX.Tag
            tnX.ToolTipText = e.Label
            lvX.Items.Item(0).BackColor = Color.Red
            tnX.BackColor = Color.Red
            Dim bAdd As Boolean = True
            ' Keeps one entry per node Name: if a node with the same Name is already listed,
            ' nothing is added and the existing entry stays.
            For Each tnBase As TreeNode In mForm.changeNodes

                If tnBase.Name = tnX.Name Then
                    tnBase = tnX
                    bAdd = False
                    Exit For
                End If
            Next
            If bAdd Then mForm.changeNodes.Add(tnX)

        Catch ex As Exception
            RaiseEvent STPError("Error in: ListView_AfterLabelEdit: " & ex.Message, ex)
        End Try

    End Sub

    Friend Sub lblLinkClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            Dim oLbl As ToolStripLabel
            oLbl = sender

            ' The label text is a file path; only an existing file opens its folder in Explorer,
            ' otherwise the click does nothing.
            If File.Exists(oLbl.Text) Then
                Process.Start("explorer.exe", Path.GetDirectoryName(oLbl.Text))
            Else
                Exit Sub
            End If


        Catch ex As Exception
            RaiseEvent STPError("Error in: lblLinkClick: " & ex.Message, ex)
        End Try
    End Sub

    Sub cmdCloseTab_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim oBtn As ToolStripButton
            oBtn = sender
            Dim mTbp As TabPage
            ' The close button's Tag holds its tab page, and the page's Tag holds its
            ' SettingsBase; a page with no Tag or another kind of Tag is just disposed.
            mTbp = oBtn.Tag
            If TypeOf (mTbp.Tag) Is SettingsBase Then
                Debug.Print("Is settingsbase")
            ElseIf mTbp.Tag Is Nothing Then
                Debug.Print("nothing")
                mTbp.Dispose()
                Exit Sub
            Else
                Debug.Print("Not settingsbase")
                mTbp.Dispose()
                Exit Sub
            End If
            Dim sb As SettingsBase
            sb = mTbp.Tag
            ' The search starts at index 1 and removes only the first entry whose Name matches.
            For I As Integer = 1 To SettingsBase.SetCol.Count
                Dim sB2 As SettingsBase
                sB2 = SettingsBase.SetCol(I)
                If sB2.Name = sb.Name Then
                    SettingsBase.SetCol.Remove(I)
                    Exit For
                End If
            Next
            mForm.Settings.Remove(sb)
            mForm.SplitContainers.Remove(mSplitter)
            sColl.Remove(Me)
            sb = Nothing
            ' Disposing the page removes it from its TabControl.
            mTbp.Dispose()

        Catch ex As Exception
            RaiseEvent STPError("Error in: cmdCloseTab_Click: " & ex.Message, ex)
        End Try
    End Sub

    Public Sub test()

    End Sub

End Class

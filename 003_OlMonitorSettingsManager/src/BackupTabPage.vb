Imports System.Windows.Forms
Imports System.Collections.Generic
Imports Talrovan
''' <summary>
''' Holds the controls of one backup tab along with the handlers wired to them. Each instance
''' registers itself in sColl, and every handler sends its failures through BTPError, which ends in
''' a dialog.
''' </summary>
Public Class BackupTabPage
    ''' <summary>
    ''' Singleton global to access tabpage collection
    ''' </summary>
    Public Shared sColl As List(Of BackupTabPage) = New List(Of BackupTabPage)

    ''' <summary>
    ''' These public control references are filled in by the code that builds the tab. Most handlers
    ''' below find their controls through sender, Tag or Parent instead, but clbCopyKey and mTree
    ''' must be set before clbCopyKey_MouseUp or DrillDownToNode run.
    ''' </summary>
    Public mTabPage As TabPage
    Public mSplitter As SplitContainer
    Public mTree As TreeView
    Public mListview As ListView
    Public mToolStrip As ToolStrip
    Public mForm As OlMonitorSettingsManager
    Public gbLv As GroupBox
    Public cmdLvEdit As Button
    Public cmdLvCopy As Button
    Public cmdBackup As Button
    Public cmdLvCancel As Button
    Public cmdLvApply As Button
    Public clbCopyKey As CheckedListBox
    Public lblCopyKey As Label
    Public mLVItem As String
    Public lbPath As Label
    Public lbPrev As Label
    Public cbPaths As ListBox
    Public cLab As Label
    Public txtSubFolder As TextBox
    Public Sub New()
        ' Instances are added to the shared list and taken out again when their tab is closed.
        sColl.Add(Me)
    End Sub
    ''' <summary>
    ''' Handles this class's own event, so every RaiseEvent below ends in this dialog; only the
    ''' message text is shown, and the exception object is not passed on.
    ''' </summary>
    Public Sub BTPErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.BTPError
        Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub
    Public Event BTPError(ByVal sMsg As String, ByRef ex As Exception)
    Public Sub fTree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Try
            'AfterSelect Event
            Dim nNode As TreeNode = sender.selectednode
            Debug.Print("Selected: " + nNode.Text)
            Dim fFileName As String = nNode.Text
            ' Saving right away keeps the last chosen folder even if a later step fails.
            My.Settings.LastPath = nNode.Tag.ToString
            My.Settings.Save()

            Dim oNode As TreeNode = New TreeNode
            oNode = nNode.Parent
            If oNode Is Nothing Then
            Else
                ' A root such as "C:\" (or "/") already ends in the folder separator, so no
                ' separator is added. For example, for node "Bob" under "Users" under "C:\", this
                ' step gives "Users\Bob" and the loop then gives "C:\Users\Bob".
                If oNode.Text.EndsWith(IO.Path.DirectorySeparatorChar) Then
                    fFileName = oNode.Text + fFileName
                Else
                    fFileName = oNode.Text + "\" + fFileName
                End If

                ' Continues from the grandparent up to the root, prepending each ancestor by the
                ' same separator rule.
                While Not oNode Is Nothing
                    oNode = oNode.Parent
                    If oNode Is Nothing Then Exit While
                    If oNode.Text.EndsWith(IO.Path.DirectorySeparatorChar) Then
                        fFileName = oNode.Text + fFileName
                    Else
                        fFileName = oNode.Text + "\" + fFileName
                    End If
                End While
            End If
            Debug.Print("The derived path was: " + fFileName + " should also be in tag: " + nNode.Tag.ToString)
            Debug.Print(nNode.TreeView.Parent.ToString)
            ' Relies on the tree sitting directly in a SplitterPanel of a SplitContainer; the path
            ' label is searched for in the container's second panel.
            Dim sp As SplitterPanel = nNode.TreeView.Parent
            Dim sCont As SplitContainer = sp.Parent
            If sCont Is Nothing Then

                Exit Sub
            End If


            Dim lbPath As Label
            Dim txtSubFolder As TextBox
            Dim cPath As ListBox
            Dim ctl As Control

            ' Controls are matched by their Name, and the list box is looked for under "cbPath".
            For Each ctl In sCont.Panel2.Controls
                If ctl.Name = "lbPath" Then
                    lbPath = ctl
                End If
                If ctl.Name = "txtSubFolder" Then
                    txtSubFolder = ctl
                End If
                If ctl.Name = "cbPath" Then
                    cPath = ctl
                End If

            Next
            ' Only a missing label ends the method quietly; if the text box is missing, the next
            ' lines throw and the Catch reports it.
            If lbPath Is Nothing Then Exit Sub
            ' The trailing backslash lets the sub folder text be appended directly. If
            ' lbPath_TextChanged is attached to this label, the change also pushes the new path to
            ' every setting.
            lbPath.Text = fFileName + "\"
            lbPath.Update()
            ' Places the text box at the label's right edge, 3 pixels higher, so it reads as the
            ' rest of the path.
            txtSubFolder.Left = lbPath.Left + lbPath.Width
            txtSubFolder.Top = lbPath.Top - 3
            txtSubFolder.BringToFront()

        Catch ex As Exception
            RaiseEvent BTPError("Error in: fTree_AfterSelect: " + ex.Message, ex)

        End Try
    End Sub
    ''' <summary>
    ''' Loads folders lazily: a node's children are rebuilt from the directory in its Tag each time
    ''' it expands.
    ''' </summary>
    Public Sub fTree_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        Try
            'This will populate the children of every subtree when
            'its parent is expanded
            Dim parent As TreeNode = e.Node
            ' Clearing first removes the placeholder and any earlier listing, so re-expanding does
            ' not duplicate folders.
            parent.Nodes.Clear()
            Dim dir As System.IO.DirectoryInfo
            dir = New System.IO.DirectoryInfo(e.Node.Tag.ToString)

            ' If listing fails partway, for example on a folder that cannot be read, the nodes
            ' added so far remain and the error goes to the dialog.
            For Each d As System.IO.DirectoryInfo In dir.GetDirectories
                Dim branch As New TreeNode
                branch.Tag = d.FullName
                branch.Name = d.FullName
                branch.Text = d.Name

                ' The placeholder gives each folder an expand sign without reading its contents;
                ' it is replaced when that folder expands.
                branch.Nodes.Add("*DUMMY*")
                'Just add a dummy child, it's expensive
                parent.Nodes.Add(branch)
            Next
        Catch ex As Exception
            RaiseEvent BTPError("Error in: fTree_BeforeExpand: " + ex.Message, ex)

        End Try
    End Sub
    ''' <summary>
    ''' Searches depth first for the first node whose Tag string equals strText. It returns Nothing
    ''' when nothing matches, when strText is Nothing or empty, or after an error. Nodes without a
    ''' Tag, such as the placeholders, are skipped along with their children, so only folders
    ''' already loaded can be found.
    ''' </summary>
    Public Function FindFileNode(ByVal strText As String, ByVal pCollection As TreeNodeCollection) As TreeNode
        Try

            Dim node As TreeNode
            Dim ret As TreeNode
            For Each node In pCollection
                If node.Tag Is Nothing Or strText Is Nothing Then
                ElseIf strText = "" Then
                Else
                    If node.Tag.ToString = strText.ToString Then
                        ret = node

                    ElseIf node.GetNodeCount(False) > 0 Then
                        ret = FindFileNode(strText, node.Nodes)
                    End If
                End If
                ' Stops at the first match, whether it was found at this level or in a subtree.
                If ret Is Nothing Then
                Else
                    Exit For

                End If
            Next
            Return ret
        Catch ex As Exception
            RaiseEvent BTPError("Error in: FindFileNode: " + ex.Message, ex)

        End Try
    End Function
    ''' <summary>
    ''' Expands every node whose folder (Tag) lies on the path strSearch and recurses into it, so
    ''' BeforeExpand loads each level in turn. For "C:\Data\Logs", root "C:\" and then "Data" are
    ''' expanded, and "Logs", whose folder is the path, ends the search and is selected.
    ''' </summary>
    Public Function DrillDownToNode(ByVal Root As TreeNode, ByVal strSearch As String)
        Try

            Dim bFound As Boolean
            bFound = False
            ' InStr gives the match position, and any position other than zero counts as True.
            If InStr(strSearch, Root.Text) And bFound = False Then Root.Expand()
            Dim nNode As TreeNode

            For Each nNode In Root.Nodes
                If nNode.Tag IsNot Nothing AndAlso (strSearch & IO.Path.DirectorySeparatorChar).StartsWith(nNode.Tag & IO.Path.DirectorySeparatorChar) Then
                    If bFound = False Then nNode.Expand()
                    If nNode.Tag = strSearch Then
                        bFound = True
                        ' Find looks nodes up by their Name key, the folder path that BeforeExpand
                        ' gives each node, across the whole tree and returns an array.
                        Dim fil() As TreeNode = mTree.Nodes.Find(nNode.Tag, True)

                        If fil Is Nothing Then Exit For
                        ' Selecting a node raises AfterSelect, which saves LastPath and updates
                        ' the path label.
                        If fil.Count > 0 Then mTree.SelectedNode = fil(0)
                        Exit For
                    Else
                        DrillDownToNode(nNode, strSearch)
                    End If


                End If

            Next
            If bFound = True Then
                Return Nothing
            End If
        Catch ex As Exception
            RaiseEvent BTPError("Error in: DrillDownToNode: " + ex.Message, ex)

        End Try
    End Function
    ''' <summary>
    ''' Builds the backup path from the label text, which ends in a backslash, plus the text box
    ''' stored in the label's Tag, then writes it to every registered setting. For example,
    ''' "C:\Backup\" and "Daily" give "C:\Backup\Daily".
    ''' </summary>
    Public Sub lbPath_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Update all of the collection when this path text box changes

            Dim lCont As Label = sender
            If lCont Is Nothing Then Exit Sub
            ' The tab builder must store the sub folder text box in the label's Tag; without it,
            ' no path is set.
            Dim tCont As TextBox = lCont.Tag
            If tCont Is Nothing Then Exit Sub
            Dim spath As String = lCont.Text + tCont.Text
            For Each setter As SettingsBase In SettingsBase.SetCol
                setter.BackupPath = spath
            Next
        Catch ex As Exception
            RaiseEvent BTPError("Error in: lbPath_TextChanged: " + ex.Message, ex)
        End Try
    End Sub
    Public Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim lb As ListBox = sender
            ' The list box's Tag holds the tree view to search.
            Dim root As TreeView = lb.Tag
            If lb.SelectedItem Is Nothing Then
                Exit Sub
            End If
            Dim sSearchFor As String = lb.SelectedItem.ToString
            Dim n As TreeNode
            ' Drilling down first loads the folders on the chosen path, so FindFileNode can reach
            ' the node.
            For Each n In root.Nodes
                DrillDownToNode(n, sSearchFor)
            Next

            ' If no node's Tag matches, this sets the selection to Nothing.
            root.SelectedNode = FindFileNode(sSearchFor, root.Nodes)

            root.Select()
        Catch ex As Exception
            RaiseEvent BTPError("Error in: ListBox1_SelectedIndexChanged: " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Matches each checked-list item to settings by exact Name: IsSelected follows the check
    ''' state, and Backup also follows it when AccessibleName equals 1. Indeterminate items count as
    ''' unchecked, and every setting with a duplicate name is updated.
    ''' </summary>
    Public Function clbCopyKey_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) As MouseEventHandler
        Try
            Dim i As Integer
            Dim bHasChecked As Boolean = False
            For i = 0 To clbCopyKey.Items.Count - 1
                Debug.Print(clbCopyKey.GetItemCheckState(i))
                If clbCopyKey.GetItemCheckState(i) = CheckState.Checked Then
                    bHasChecked = True

                    For Each setter As SettingsBase In SettingsBase.SetCol
                        Debug.Print(setter.Name)
                        If setter.Name = clbCopyKey.Items(i).ToString Then
                            setter.IsSelected = True
                            If clbCopyKey.AccessibleName = OlMonitorSettingsManager.ComboListTask.BackupSettings Then setter.Backup = True
                        End If
                    Next
                Else
                    For Each setter As SettingsBase In SettingsBase.SetCol
                        Debug.Print(setter.Name)
                        If setter.Name = clbCopyKey.Items(i).ToString Then
                            setter.IsSelected = False
                            If clbCopyKey.AccessibleName = OlMonitorSettingsManager.ComboListTask.BackupSettings Then setter.Backup = False
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            RaiseEvent BTPError("Error in: clbCopyKey_MouseUp: " + ex.Message, ex)
        End Try

    End Function
    ''' <summary>
    ''' The button's Tag holds its TabPage, and the page's Tag may hold its SettingsBase. A page
    ''' without a setting is just disposed; otherwise the first entry with the same Name, searched
    ''' from index 1, is removed from SetCol before the page is disposed.
    ''' </summary>
    Friend Sub cmdCloseTab_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            sColl.Remove(Me)
            Dim ss As ToolStripButton = sender
            Dim tt As TabPage = ss.Tag
            If TypeOf tt.Tag Is SettingsBase Then
                Debug.Print("Is settingsbase")
            Else
                If tt.Tag Is Nothing Then
                    Debug.Print("nothing")
                    tt.Dispose()
                    Exit Sub
                Else
                    Debug.Print("Not settingsbase")
                    tt.Dispose()
                    Exit Sub
                End If

            End If
            Dim sBase As SettingsBase = tt.Tag
            Dim i As Integer
            For i = 1 To SettingsBase.SetCol.Count
                Dim xBase As SettingsBase = SettingsBase.SetCol.Item(i)
                If xBase.Name = sBase.Name Then
                    SettingsBase.SetCol.Remove(i)
                    Exit For
                End If
            Next
            sBase = Nothing
            ' Disposing the TabPage also removes it from its TabControl.
            tt.Dispose()

        Catch ex As Exception
            RaiseEvent BTPError("Error in: cmdCloseTab_Click: " + ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes every setting flagged Backup to its BackupPath: INI sources go to an INI file and
    ''' every other source to a registry file. The Try wraps the whole loop, so one failure stops
    ''' the backup of all the settings after it.
    ''' </summary>
    Public Sub cmdBackup_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            For Each setter As SettingsBase In SettingsBase.SetCol
                If setter.Backup = True Then
                    Debug.Print("Backup " + setter.Name + " to: " + setter.BackupPath)
                    Select Case setter.Source
                        Case SettingsBase.Locs.INI
                            setter.BackupToFile(setter.BackupPath, SettingsBase.FileType.Ini)
                        Case Else
                            setter.BackupToFile(setter.BackupPath, SettingsBase.FileType.Reg)
                    End Select
                End If
            Next
        Catch ex As Exception
            RaiseEvent BTPError("Error in: cmdBackup_Click: " + ex.Message, ex)
        End Try

    End Sub
End Class

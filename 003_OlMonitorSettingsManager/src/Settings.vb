''' <summary>
''' A settings location whose Source defaults to Locs.HKCU and whose Name is HKCU;
''' constructing one also registers it in the shared SetCol.
''' </summary>
Public Class SettingsFromCU
    Inherits SettingsBase
    Public Sub New()
        Source = Locs.HKCU 'default
        Name = HKCU
        ' If SetCol.Contains reports Name, the object is left out and only a debug line is
        ' printed. Otherwise Me is appended with no key or position, and clbCopyKey_MouseUp later
        ' finds it in SetCol by Name.
        If SetCol.Contains(Name) Then
            Debug.Print("Duplicate")
        Else
            SetCol.Add(Me, , , )

        End If
    End Sub


End Class

Public Class SettingsFromLM : Inherits SettingsBase
    'Settings from the local machine's registry branch

    Public Sub New()
        MyBase.New()
        Source = SettingsBase.Locs.HKLM
        Name = HKLM
        MyBase.SetCol.Add(Me)
    End Sub
End Class

''' <summary>
''' Contains the elements from the settings panel 
''' </summary>
''' <remarks>Creates the different pages and treeview for that page</remarks>
Public Class SettingsPanel

#Region "Declarations"
    Public mTabPage As TabPage
    Public mSplitter As SplitContainer
    Public mTree As TreeView
    Public mListview As ListView
    Public mToolStrip As ToolStrip
    ''' <summary>
    ''' The owning form. The handlers below rely on it for the Settings list, node lookups
    ''' (FindNode, FindNodeByText), the status label sl1 and the tab control tb1, so most of them
    ''' fail once cmdLVCancel_Click sets it to Nothing.
    ''' </summary>
    Public mForm As OlMonitorSettingsManager
    Public gbLv As GroupBox
    Public cmdLvEdit As Button
    Public cmdLvCopy As Button
    Public cmdBackup As Button
    Public cmdLvCancel As Button
    Public cmdLvApply As Button
    ''' <summary>
    ''' Lists the names of the target locations. Its AccessibleName records which ComboListTask the
    ''' checks belong to.
    ''' </summary>
    Public clbCopyKey As CheckedListBox
    Public lblCopyKey As Label
    Public mLVItem As String

    ''' <summary>
    ''' Assigned to clbCopyKey.AccessibleName, which turns it into its numeric text;
    ''' clbCopyKey_MouseUp reads it back with CDbl to compare against BackupSettings.
    ''' </summary>
    Public Enum ComboListTask
        CopySettings
        BackupSettings
    End Enum

    ''' <summary>
    ''' Every constructed panel adds itself here, and cmdLVCancel_Click removes it again, so an
    ''' entry stays in the list until that panel is cancelled.
    ''' </summary>
    Public Shared sColl As New List(Of SettingsPanel)
#End Region

#Region "Error Handler"
    ''' <summary>
    ''' Each method's Catch block raises this event with a prefixed message instead of letting the
    ''' exception escape.
    ''' </summary>
    Public Event SPError(ByVal sMsg As String, ByRef ex As Exception)

    ''' <summary>
    ''' The panel handles its own event, so every caught error ends in a modal dialog showing sMsg.
    ''' </summary>
    Public Sub SPErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.SPError
        Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub
#End Region
    Public Sub New()

        sColl.Add(Me)
    End Sub

    ''' <summary>
    ''' Copies the source node tn into location sb's tree when the matching parent is missing there.
    ''' It finds the deepest existing ancestor in sb's tree and either adds tn directly under it or
    ''' lets RecurCreate build the missing levels first. The function sets no return value; the
    ''' caller relies only on its changes to the tree.
    ''' </summary>
    Public Function MakeNode(ByVal sb As SettingsBase, ByVal strHKStripped As String, ByVal tn As TreeNode) As TreeNode
        Try

            Debug.Print("Stripped: " & strHKStripped & " sb: " & sb.Name & " node: " & tn.Text & " - " & tn.ToolTipText & " - " & tn.Name)

            ' Deepest node in sb's tree that matches a parent path of strHKStripped; if none
            ' matches, the Debug.Print below throws and the error goes to SPError.
            Dim fnTn As TreeNode = FindCommonNode(sb, strHKStripped, tn)
            Debug.Print(fnTn.Name & " - " & fnTn.Text & " - " & fnTn.ToolTipText)
            Debug.Print("hey")
            Dim sourcepBase = tn.Parent
            Debug.Print("found")
            ' The part from the first backslash onward is the path without its root. If the target
            ' node matches tn's own parent, one new child is enough; otherwise whole levels are
            ' missing.
            If String.Equals(sourcepBase.Text.Substring(sourcepBase.Text.IndexOf("\")), fnTn.Text.Substring(fnTn.Text.IndexOf("\")), StringComparison.OrdinalIgnoreCase) Then
                Dim newNode As TreeNode
                Dim newtext As String
                'Less than 0 means we are at a base node, reuse the \ character for the new base tree 
                If tn.Text.IndexOf("\") > 0 Then
                    ' Only an index above 0 triggers the rewrite. A backslash at position 0, or no
                    ' backslash at all, falls to the Else branch and keeps the source text
                    ' unchanged.
                    newtext = tn.Text.Substring(tn.Text.IndexOf("\"))
                    newtext = fnTn.Text.Substring(0, fnTn.Text.IndexOf("\")) & newtext

                Else
                    newtext = tn.Text
                End If
                Dim newname As String
                If tn.Name.IndexOf("\") > 0 Then
                    newname = tn.Name.Substring(tn.Name.IndexOf("\"))
                    ' The root prefix comes from the target node. Example: fnTn.Text "R2\Soft\App"
                    ' and tn.Name "R1\Soft\App\Key" give newname "R2" & "\Soft\App\Key" =
                    ' "R2\Soft\App\Key".
                    newname = fnTn.Text.Substring(0, fnTn.Text.IndexOf("\")) & newname

                Else
                    newname = tn.Name
                End If
                Dim newImageKey As String
                If tn.SelectedImageKey.IndexOf("\") > 0 Then
                    newImageKey = tn.SelectedImageKey.Substring(tn.SelectedImageKey.IndexOf("\"))
                    ' The image key takes its prefix from the target node's text too, as a file
                    ' location's Name is a file name with no backslash.
                    newImageKey = fnTn.Text.Substring(0, fnTn.Text.IndexOf("\")) & newImageKey

                Else
                    newImageKey = tn.SelectedImageKey
                End If
                newNode = fnTn.Nodes.Add(newtext)
                newNode.Name = newname


                newNode.ToolTipText = tn.ToolTipText
                newNode.SelectedImageKey = newImageKey
                ' The copy gets the target location sb as its Tag, never the source's Tag object.
                ' Untagged source nodes stay untagged.
                If tn.Tag Is Nothing Then
                Else
                    newNode.Tag = sb
                End If
            Else
                ' The returned node is discarded; RecurCreate adds the nodes into fnTn's subtree
                ' itself.
                Dim newTn As TreeNode = RecurCreate(fnTn, sourcepBase, tn, sb)
            End If



        Catch ex As Exception
            RaiseEvent SPError("Error in: MakeNode: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds missing levels one at a time. It climbs from pBase up the source tree until it
    ''' reaches the node whose parent matches baseNode, copies that node under baseNode, then
    ''' restarts the climb from tn with the new copy as the base.
    ''' </summary>
    Public Function RecurCreate(ByRef baseNode As TreeNode, ByVal pBase As TreeNode, _
                                ByRef tn As TreeNode, ByRef sb As SettingsBase) As TreeNode
        Try


            ' Recursion ends when there is nothing left to climb, or when the base node's text has
            ' no backslash and its root prefix cannot be swapped.
            If pBase Is Nothing Then
                Return Nothing
            ElseIf baseNode.Text.IndexOf("\") < 0 Then
                Return Nothing

            Else
                ' Source parent that is tested against the current target base.
                Dim fnTn As TreeNode = pBase.Parent


                ' A match means pBase is the next level that is missing under baseNode.
                If String.Equals(fnTn.Text.Substring(fnTn.Text.IndexOf("\")), baseNode.Text.Substring(baseNode.Text.IndexOf("\")), StringComparison.OrdinalIgnoreCase) Then

                    Dim newNode As TreeNode
                    Dim newtext As String
                    'Less than 0 means we are at a base node, reuse the \ character for the new base tree 
                    If pBase.Text.IndexOf("\") > 0 Then
                        newtext = pBase.Text.Substring(pBase.Text.IndexOf("\"))
                        newtext = baseNode.Text.Substring(0, baseNode.Text.IndexOf("\")) & newtext

                    Else
                        newtext = pBase.Text
                    End If
                    Dim newname As String
                    If pBase.Name.IndexOf("\") > 0 Then
                        newname = pBase.Name.Substring(pBase.Name.IndexOf("\"))
                        newname = baseNode.Text.Substring(0, baseNode.Text.IndexOf("\")) & newname

                    Else
                        newname = pBase.Name
                    End If
                    Dim newImageKey As String
                    If pBase.SelectedImageKey.IndexOf("\") > 0 Then
                        newImageKey = pBase.SelectedImageKey.Substring(pBase.SelectedImageKey.IndexOf("\"))
                        newImageKey = baseNode.Text.Substring(0, baseNode.Text.IndexOf("\")) & newImageKey

                    Else
                        newImageKey = pBase.SelectedImageKey
                    End If
                    ' The name, text and image key are rewritten exactly as in MakeNode, but from
                    ' pBase.
                    newNode = baseNode.Nodes.Add(newtext)
                    newNode.Name = newname


                    newNode.ToolTipText = pBase.ToolTipText
                    newNode.SelectedImageKey = newImageKey

                    ' As in MakeNode, a tagged source node yields a copy tagged with sb.
                    If pBase.Tag Is Nothing Then
                    Else
                        newNode.Tag = sb
                    End If
                    ' Restarting at tn, not at pBase, makes the next pass climb from the leaf
                    ' again and find the next missing level below newNode; once the copy is tn's
                    ' own, Nothing ends the recursion.
                    Dim recpBase = RecurCreate(newNode, If(pBase Is tn, Nothing, tn), tn, sb)
                    Return recpBase


                Else
                    ' No match yet, so the climb moves one level up the source tree while keeping
                    ' the same target base.
                    Dim recpBase = RecurCreate(baseNode, fnTn, tn, sb)
                    Return recpBase
                End If
            End If
        Catch ex As Exception
            RaiseEvent SPError("Error in: RecurCreate: " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Searches sb's tree for the longest parent path of strHKstripped, dropping one trailing
    ''' segment per try.
    ''' </summary>
    Public Function FindCommonNode(ByVal sb As SettingsBase, ByVal strHKstripped As String, ByVal tn As TreeNode) As TreeNode
        Try
            ' A new node has empty Text, so the loop runs at least once.
            Dim fnTn As New TreeNode
            ' Drops the last segment, because that is tn itself. A key with no backslash makes
            ' LastIndexOf return -1, Substring throws, and the error goes to SPError with Nothing
            ' returned.
            Dim buildpath As String = strHKstripped.Substring(0, strHKstripped.LastIndexOf("\"))

            Do While fnTn Is Nothing OrElse fnTn.Text = ""
                If buildpath = "" Then Exit Do
                fnTn = mForm.FindNodeByText(buildpath, sb.Tree.Nodes, "")
                ' Example: "\Soft\App\Key" is searched as "\Soft\App\Key", then "\Soft\App", then
                ' "\Soft". When LastIndexOf is 0, buildpath becomes "" and the loop ends after
                ' that last search.
                If buildpath.LastIndexOf("\") > 0 Then
                    buildpath = buildpath.Substring(0, buildpath.LastIndexOf("\"))
                Else
                    buildpath = ""

                End If
            Loop
            Debug.Print("end")
            ' Returns Nothing when the last search found nothing.
            Return fnTn



        Catch ex As Exception
            RaiseEvent SPError("Error in: FindCommonNode: " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Writes the source node's value into each checked location's tree. Targets that lack the
    ''' node's parent get the missing nodes built instead of a value this pass. Only tree nodes
    ''' change here.
    ''' </summary>
    Public Sub cmdLvApply_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim i As Integer
            Dim ls As New List(Of String)
            ' Collects the names of the checked target locations.
            For i = 0 To clbCopyKey.Items.Count - 1
                If clbCopyKey.GetItemCheckState(i) = CheckState.Checked Then
                    Debug.Print("Would apply the change to: " & clbCopyKey.Items.Item(i).ToString)
                    ls.Add(clbCopyKey.Items.Item(i).ToString)
                End If

            Next
            'Determine node that will be getting replaced:
            If cmdLvApply.Tag Is Nothing Then
                ' Reached when Apply carries no source node in its Tag; the names gathered above
                ' are then dropped.
                Exit Sub
            End If
            Dim tn As TreeNode = cmdLvApply.Tag
            Dim sb As SettingsBase
            Dim ln As List(Of TreeNode)
            Dim baseNode As TreeNode
            ln = New List(Of TreeNode)
            ' Root-free key. Example: "R1\Soft\Key" gives "\Soft\Key". A name without a backslash
            ' makes Substring throw.
            Dim tnKey As String = tn.Name.Substring(tn.Name.IndexOf("\"))

            For Each sb In mForm.Settings
                If ls.IndexOf(sb.Name) >= 0 Then
                    baseNode = mForm.FindNode(tnKey, sb.Tree.Nodes, "")
                    ' A missing parent is only created through MakeNode; this location is not
                    ' added to ln, so it receives no value until Apply runs again.
                    If baseNode Is Nothing Then
                        'The parent node is missing.. must add... 
                        MakeNode(sb, tnKey, tn)
                    Else
                        ln.Add(baseNode)
                        ' The second lookup passes the found node's Name as the third argument.
                        ' Both the first match and this one become targets, so ln may hold two
                        ' nodes per location.
                        baseNode = mForm.FindNode(tnKey, sb.Tree.Nodes, baseNode.Name)
                        If baseNode Is Nothing Then
                            'The key was missing...

                        Else
                            ln.Add(baseNode)
                        End If

                    End If
                Else
                End If

            Next
            Debug.Print("The node in question is: " & tn.Name)
            Debug.Print("The setting name is: " & tn.Text)
            Debug.Print("The key value is: " & tn.ToolTipText.ToString)
            If ln.Count > 0 Then
                For Each baseNode In ln
                    Debug.Print("The target key value is: " & baseNode.ToolTipText.ToString & " Write to node: " & baseNode.Name)
                    ' ToolTipText carries the key value. Yellow marks a target that was
                    ' overwritten, and orange marks the source it came from.
                    baseNode.ToolTipText = tn.ToolTipText
                    baseNode.BackColor = Color.Yellow
                    tn.BackColor = Color.Orange
                Next
            Else
                Debug.Print("No target nodes?... add:?")
            End If

            ' Hides the group box but keeps its controls for the next Copy.
            gbLv.Visible = False

        Catch ex As Exception
            RaiseEvent SPError("Error in: cmdLvApply_Click: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the Copy mode of the group box. All locations except the current tab's are offered
    ''' as targets, and Apply stays disabled until clbCopyKey_MouseUp sees a checked item.
    ''' </summary>
    Public Sub cmdLvCopy_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            mForm.sl1.Text = "Select a location to copy to"
            gbLv.Controls.Add(clbCopyKey)
            ' 20 pixels of padding above the height of the button row and the list.
            gbLv.Height = cmdLvEdit.Height + clbCopyKey.Height + 20
            gbLv.PerformLayout()
            clbCopyKey.Items.Clear()
            ' The selected tab's Tag holds that page's settings location.
            Dim sb As SettingsBase = mForm.tb1.SelectedTab.Tag
            Dim setBase As SettingsBase
            For Each setBase In mForm.Settings
                ' Skipping the current location by Name prevents copying a setting onto itself.
                If setBase.Name = sb.Name Then
                Else
                    clbCopyKey.Items.Add(setBase.Name)
                End If
            Next
            clbCopyKey.Left = lblCopyKey.Left + lblCopyKey.Width + 5
            clbCopyKey.Width = gbLv.Width - lblCopyKey.Left - lblCopyKey.Width - 10
            ' Marks the checks as copy targets, so clbCopyKey_MouseUp changes IsSelected but not
            ' Backup.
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

            cmdLvCancel.Left = cmdLvApply.Left
            ' Cancel sits directly above Apply, 5 pixels apart.
            cmdLvCancel.Top = cmdLvApply.Top - cmdLvCancel.Height - 5
            cmdLvCancel.Visible = True
            ' Repeated show, layout and repaint calls, ending with focus on the list.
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


        Catch ex As Exception
            RaiseEvent SPError("Error in: cmdLvCopy_Click: " & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Syncs each SettingsBase in SetCol with the list. Checked names get IsSelected (and Backup in
    ''' backup mode) set, unchecked names get them cleared, and Apply is enabled when at least one
    ''' item is checked.
    ''' </summary>
    Friend Sub clbCopyKey_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            Dim i As Integer
            Dim apply As Boolean
            apply = False
            For i = 0 To clbCopyKey.Items.Count - 1
                Debug.Print(CInt(clbCopyKey.GetItemCheckState(i)))
                If clbCopyKey.GetItemCheckState(i) = CheckState.Checked Then
                    apply = True
                    'It is checked.. update our settingsbase
                    Dim sb As SettingsBase
                    ' SetCol is scanned by Name, so every registered location with that name is
                    ' updated.
                    For Each sb In SettingsBase.SetCol
                        Debug.Print(sb.Name)
                        If sb.Name = clbCopyKey.Items.Item(i).ToString Then
                            sb.IsSelected = True
                            ' Backup follows the check only when AccessibleName holds
                            ' BackupSettings; in copy mode it is left as it was.
                            If CDbl(clbCopyKey.AccessibleName) = ComboListTask.BackupSettings Then
                                sb.Backup = True
                            End If
                        End If
                    Next
                Else
                    'not checked free up the backup flag and selected flag from our selected group
                    Dim sb As SettingsBase
                    For Each sb In SettingsBase.SetCol
                        Debug.Print(sb.Name)
                        If sb.Name = clbCopyKey.Items.Item(i).ToString Then
                            sb.IsSelected = False
                            If CDbl(clbCopyKey.AccessibleName) = ComboListTask.BackupSettings Then
                                sb.Backup = False
                            End If
                        End If
                    Next

                End If

            Next
            ' With no checks, Apply stays disabled, so cmdLvApply_Click does not run without a
            ' target.
            If apply Then
                cmdLvApply.Enabled = True
            Else
                cmdLvApply.Enabled = False
            End If


        Catch ex As Exception
            RaiseEvent SPError("Error in: clbCopyKey_MouseUp: " & ex.Message, ex)

        End Try
    End Sub
    ''' <summary>
    ''' Starts in-place label editing of the form's selected list item and shows which node it
    ''' belongs to in the status label.
    ''' </summary>
    Public Sub cmdLvEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            mForm.sl1.Text = "Edit " & mForm.selectedLvItem.Text & " of node: " & mForm.selectedTvNode.Name
            mForm.selectedLvItem.BeginEdit()


        Catch ex As Exception
            RaiseEvent SPError("Error in: cmdLvEdit_Click: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends this panel. It disposes the group box and removes the panel from sColl, so the panel
    ''' cannot be reused after this.
    ''' </summary>
    Public Sub cmdLVCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim ctl As Control
            gbLv.Visible = False
            ' Only controls whose text contains the copy warning are disposed here. The group box
            ' disposal below takes the rest.
            For Each ctl In gbLv.Controls
                If ctl.Text.IndexOf("*This will copy") >= 0 Then
                    ctl.Dispose()
                End If
            Next
            gbLv.Dispose()
            Dim sp As SettingsPanel
            ' Exit For right after Remove is needed, because continuing a For Each over sColl
            ' after removing from it would throw.
            For Each sp In sColl
                If sp Is Me Then
                    Debug.Print("dispose")
                    sp.mForm = Nothing
                    Debug.Print(sColl.Count)
                    sColl.Remove(sp)
                    Debug.Print(sColl.Count)
                    sp = Nothing
                    Exit For
                End If
            Next

        Catch ex As Exception
            RaiseEvent SPError("Error in: cmdLVCancel_Click: " & ex.Message, ex)
        End Try
    End Sub

    Public Sub test()

    End Sub

End Class

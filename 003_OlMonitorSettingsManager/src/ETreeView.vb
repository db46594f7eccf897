Imports System.IO

Public Class ETreeView

#Region " Constructor"
    ''' <summary>
    ''' By Default: treeV will only be interested in main files and folders, no specific docs
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
#End Region

#Region "Variables"
    ''' <summary>
    ''' The catch blocks raise this with the failing method's name prefixed, and the control handles
    ''' it itself, so errors reach a dialog even with no outside subscriber.
    ''' </summary>
    Public Event ETreeError(ByVal sMsg As String, ByRef ex As System.Exception)
    Public Sub ETreeErrorHandler(ByVal sMsg As String, ByRef ex As System.Exception) Handles Me.ETreeError
        ' Only the message text reaches the dialog; the exception argument is not passed on.
        Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub

    Public Event ETreeMessage(ByVal sMsg As String)
    ''' <summary>
    ''' Raised from AfterSelect with the path rebuilt from node texts, together with the selected
    ''' node.
    ''' </summary>
    Public Event FolderNavigated(ByVal sFolder As String, ByRef nNode As TreeNode)
    ''' <summary>
    ''' The control listens to its own event, so CurrentFolder tracks the last selected folder path.
    ''' </summary>
    Public Sub FolderNavHandler(ByVal sFolder As String, ByRef nNode As TreeNode) Handles Me.FolderNavigated

        ' VB treats Nothing as an empty string here, so a blank or whitespace-only path leaves
        ' CurrentFolder unchanged.
        If Not sFolder.Trim = Nothing Then
            Me.CurrentFolder = sFolder
        End If

    End Sub
    Private sTType As String
    Public Property TType() As String
        Get
            Return sTType
        End Get
        Set(value As String)
            sTType = value
        End Set
    End Property

    ''' <summary>
    ''' Set only through FolderNavHandler, after a folder node is selected.
    ''' </summary>
    Private mCurrentFolder As String
    Public Property CurrentFolder() As String
        Get
            Return mCurrentFolder
        End Get
        Set(value As String)
            mCurrentFolder = value
        End Set
    End Property

    Public Enum TVType
        Undefined
        Explorer
    End Enum
#End Region

#Region "CreateFolderTree"
    ''' <summary>
    ''' Adds one root node per drive, with the drive name, for example "C:\", as both text and Tag.
    ''' BeforeExpand and FindFileNode read the Tag as the folder path.
    ''' </summary>
    Public Function CreateFolderTree(Optional ByVal sRoot As String = "") As ETreeView
        Try
            Talrovan.ExceptionHandler.AddHandler(False)
            Dim emptyNode As New TreeNode

            For Each dInfo As System.IO.DriveInfo In My.Computer.FileSystem.Drives
                treeV.Nodes.Add(dInfo.Name)
                treeV.Nodes(treeV.Nodes.Count - 1).Tag = dInfo.Name
                ' The placeholder child makes the drive show an expand box before any folder is
                ' read; BeforeExpand clears it and loads the real subfolders.
                treeV.Nodes(treeV.Nodes.Count - 1).Nodes.Add("*DUMMY*")
            Next

            ' Lazy loading starts only after this call, because the BeforeExpand loader is
            ' attached here rather than by Handles.
            AddHandler treeV.BeforeExpand, AddressOf treeVDrives_BeforeExpand
            AddHandler treeV.AfterSelect, AddressOf treeVDrives_AfterSelect

        Catch ex As Exception
            RaiseEvent ETreeError("Error in: CreateFolderTree: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Expands the tree along the path first and then selects the node whose Tag equals the full
    ''' path. If no loaded node matches, SelectedNode becomes Nothing.
    ''' </summary>
    Public Function SelectFolder(ByVal sSelectFolder As String)
        Try
            If Not sSelectFolder = Nothing Then

                Dim nNode As TreeNode
                ' Each drive root is tried; DrillDownToNode expands only a root whose text appears
                ' in the path.
                For Each nNode In treeV.Nodes
                    DrillDownToNode(nNode, sSelectFolder)
                Next

                ' FindFileNode sees only nodes that are already loaded, so the expansion above has
                ' to run first.
                treeV.SelectedNode = FindFileNode(sSelectFolder, treeV.Nodes)
                treeV.Select()
            End If

        Catch ex As Exception
            RaiseEvent ETreeError("Error in: SelectFolder: " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Walks the loaded tree toward strSearch. Each child whose folder (Tag) lies on the path is
    ''' expanded and selected, and the walk recurses into it until a child's folder is the path. For
    ''' example, "C:\Data\Logs" from root "C:\" expands "Data", recurses into it, and then stops at
    ''' "Logs"; a folder "C:\Logs" is not on that path.
    ''' </summary>
    Public Function DrillDownToNode(ByRef Root As TreeNode, ByVal strSearch As String)
        Dim ColLength As Integer
        Dim rNode As TreeNode
        Dim nNode As TreeNode
        Dim bFound As Boolean

        ' InStr returns 0 when the root's text is absent, so a root that does not appear in the
        ' path is not expanded.
        If InStr(strSearch, Root.Text) And Not bFound Then
            ColLength = Root.Nodes.Count
            Root.Expand()
        End If
        rNode = Root

        Do

            Debug.Print("Looping throught: " & rNode.Nodes.Count & " nodes.")

            ' Expanding a child fires BeforeExpand, which puts its real subfolders in place before
            ' the recursion below reads them.
            For Each nNode In rNode.Nodes
                If nNode.Tag IsNot Nothing AndAlso (strSearch & IO.Path.DirectorySeparatorChar).StartsWith(nNode.Tag & IO.Path.DirectorySeparatorChar) Then
                    If (Not bFound = True) Then
                        nNode.Expand()
                        treeV.Select()
                        treeV.SelectedNode = nNode
                    End If

                    If nNode.Tag = strSearch Then
                        bFound = True
                        Dim fil() As TreeNode
                        fil = treeV.Nodes.Find(nNode.Text, True)

                        If (fil Is Nothing) Then

                        Else
                            If fil.Count > 0 Then
                                treeV.SelectedNode = fil(0)
                            End If
                        End If

                        Exit For
                    Else
                        DrillDownToNode(nNode, strSearch)
                    End If
                Else
                    Debug.Print("Searched for : " & nNode.Text & " in " & strSearch)
                End If

            Next nNode
            ' After rNode's children, the walk moves on to rNode's next sibling and ends when none
            ' is left.
            If Not rNode.NextNode Is Nothing Then
                rNode = rNode.NextNode
            Else
                Exit Do
            End If

        Loop While (rNode.NextNode IsNot Nothing)

        If bFound Then
            Return Nothing
        Else
        End If
    End Function

    ''' <summary>
    ''' Depth-first search of loaded nodes for a Tag equal to strText, returning the first match or
    ''' Nothing. A null or empty strText never matches. The text must have the form BeforeExpand
    ''' stores, the drive name or DirectoryInfo.FullName.
    ''' </summary>
    Public Function FindFileNode( _
           ByVal strText As String, _
           ByVal pCollection As TreeNodeCollection) As TreeNode

        Dim nFound As TreeNode = Nothing
        Dim nCurrent As TreeNode

        For Each nCurrent In pCollection
            If (Not nCurrent.Tag Is Nothing) AndAlso ( _
               Not strText Is Nothing) AndAlso ( _
               Not strText = "") Then
                If nCurrent.Tag.ToString() = strText.ToString() Then
                    nFound = nCurrent
                ElseIf nCurrent.GetNodeCount(False) > 0 Then
                    nFound = FindFileNode(strText, nCurrent.Nodes)
                End If
            End If
            ' Stops at the first hit, whether it was found at this level or deeper.
            If Not nFound Is Nothing Then Exit For
        Next

        Return nFound
    End Function

#End Region

#Region "tvEvents"

    Private Sub treeV_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles treeV.BeforeExpand
    End Sub

    ''' <summary>
    ''' Replaces the placeholder with one node per subfolder of the Tag path. Each new node gets its
    ''' own placeholder so it can expand in turn, and a reopened branch is read from disk again.
    ''' </summary>
    Private Sub treeVDrives_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        Try
            ' Clearing first drops the placeholder and any earlier load, so children are not
            ' duplicated.
            e.Node.Nodes.Clear()
            Dim lFolder As DirectoryInfo = New DirectoryInfo(e.Node.Tag.ToString())

            For Each iFolders As DirectoryInfo In lFolder.GetDirectories
                Dim emptyFolderNode As TreeNode = New TreeNode
                emptyFolderNode.Tag = iFolders.FullName
                emptyFolderNode.Text = iFolders.Name
                emptyFolderNode.Nodes.Add("*DUMMY*")
                e.Node.Nodes.Add(emptyFolderNode)
            Next
        Catch ex As Exception
            ' Errors whose message contains "Access" are ignored, so an unreadable folder is left
            ' with no children because they were already cleared.
            If ex.Message.Contains("Access") Then

            Else
                RaiseEvent ETreeError("Error in: treeVDrives_BeforeExpand: " & ex.Message, ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the full path by prepending parent texts up to the root, then raises
    ''' FolderNavigated, which also updates CurrentFolder.
    ''' </summary>
    Private Sub treeVDrives_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Try
            If sender Is Nothing Then
                RaiseEvent ETreeMessage("Sender was nothing")
                Exit Sub
            End If

            Dim nNode As TreeNode = e.Node
            RaiseEvent ETreeMessage("Selected: " & nNode.Text)
            Dim sPathAgg As String = nNode.Text
            Dim pNode As New TreeNode

            ' A drive root has no parent, so selecting it exits here without raising
            ' FolderNavigated.
            If nNode.Parent Is Nothing Then
                RaiseEvent ETreeMessage("Parent was nothing")
                Exit Sub
            End If

            pNode = nNode.Parent

            If pNode Is Nothing Then
                RaiseEvent ETreeMessage("pNode was nothing")
            Else
                If pNode.Text Is Nothing Then
                    RaiseEvent ETreeMessage("text was nothing")
                    Exit Sub
                End If

                'collect the drive and path
                If pNode.Text.EndsWith(IO.Path.DirectorySeparatorChar) Then
                    sPathAgg = pNode.Text & sPathAgg
                Else
                    sPathAgg = pNode.Text & "\" & sPathAgg
                End If

                ' Climbs to the top root, prepending each ancestor's text with the same separator
                ' rule.
                While Not pNode Is Nothing
                    pNode = pNode.Parent
                    If pNode Is Nothing Then
                    Else
                        If pNode.Text.EndsWith(IO.Path.DirectorySeparatorChar) Then
                            sPathAgg = pNode.Text & sPathAgg
                        Else
                            sPathAgg = pNode.Text & "\" & sPathAgg
                        End If
                    End If

                End While
            End If


            ' The Tag holds the same path from DirectoryInfo.FullName, so this message shows both
            ' side by side.
            RaiseEvent ETreeMessage("The derived path was: " & sPathAgg & " should also be in tag: " & nNode.Tag.ToString)
            RaiseEvent ETreeMessage(nNode.TreeView.Parent.ToString)
            RaiseEvent FolderNavigated(sPathAgg, nNode)
        Catch ex As Exception
            ' Uses the same "Access" filter as BeforeExpand.
            If ex.Message.Contains("Access") Then

            Else
                RaiseEvent ETreeError("Error in: treeV_AfterSelect: " & ex.Message, ex)
            End If

        End Try
    End Sub


#End Region

End Class

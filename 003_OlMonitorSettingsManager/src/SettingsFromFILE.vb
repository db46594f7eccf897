''' <summary>
''' Main settings class for REG FILes
''' </summary>
''' <remarks></remarks>
Public Class SettingsFromFILE
    Inherits SettingsBase

    ''' <summary>
    ''' Event raised when this class encounters an Error
    ''' </summary>
    ''' <param name="sMsg">Sending error message</param>
    ''' <param name="ex">Values or objects related to the error, whatever was there. May be useless.</param>
    ''' <remarks></remarks>
    Public Event SFFError(ByVal sMsg As String, ByRef ex As Exception)

    ''' <summary>
    ''' Sub to handle the error event in this class. Automatically adds itself to described event.
    ''' </summary>
    ''' <param name="sMsg">senting error message</param>
    ''' <param name="ex">objects or reasons passed along by the sending class related to the erorr</param>
    ''' <remarks></remarks>
    Sub SFFErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles MyClass.SFFError
        ' Because of the Handles clause, every SFFError raised in this class is shown to the user
        ' in a dialog carrying only the message text, so raising the event is all a method needs
        ' to do to report a failure.
        Talrovan.HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub

    ''' <summary>
    ''' Public filelocation variable. 
    ''' </summary>
    ''' <remarks></remarks>
    Public FileLocation As String

    ''' <summary>
    ''' New Settings from File, load file from file location
    ''' </summary>
    ''' <param name="strFileLoc">Optional REG file location</param>
    ''' <remarks>Automatically adds its self to the file overloaded Setcol</remarks>
    Public Sub New(Optional ByVal strFileLoc As String = "")
        ' Set Source 
        Me.Source = Locs.FILE
        'if nothing then do not do any file processing,keep this here in case they want to open up a blank
        ' one
        If strFileLoc = "" Then
            ' A blank object has no FileLocation and is not added to SetCol, so LoadSettings later
            ' returns Nothing for it.
            Exit Sub
        End If
        'if the file exists then do some processing
        If IO.File.Exists(strFileLoc) Then
            ' set relative FileLocation variable
            FileLocation = strFileLoc
            ' Set the name, chop off the path, keep just the file name
            Me.Name = IO.Path.GetFileName(Me.FileLocation)
        Else
            ' A missing file leaves FileLocation and Name unset, but the object still goes through
            ' the naming loop below and is added to SetCol. LoadSettings will then return Nothing
            ' for it.
            Debug.Print("Could not find reg file")
        End If
        'check if the name exists already. This is ONLY for the initial name, as names 
        ' pop up randomly, this is for the first name only. After this it doesnt matter what
        ' what the name is.
        Dim strNewName As String = ""
        'initiate a bool var so we can loop until we find a good name
        Dim bFound As Boolean = True
        ' iCount is the numeric suffix for the next candidate name. Each candidate is built from
        ' Me.Name rather than from the previous candidate, so suffixes replace each other instead
        ' of piling up.
        Dim iCount As Integer = 1
        strNewName = Me.Name
        ' Each pass scans SetCol for the current candidate. A match builds a new candidate and
        ' starts a new pass. The loop ends only when a pass reaches the item at index SetCol.Count
        ' without a match. Example: with "a.reg" and "a1.reg" already present, the candidates run
        ' "a.reg", "a1.reg", "a2.reg", and "a2.reg" is kept.
        Do
            'if the count is greater then 0 then 
            If SetCol.Count > 0 Then
                For Each SB As SettingsBase In SetCol
                    Debug.Print("Setttings base " & SB.Name)
                    'compare SB's name to bits name
                    If SB.Name = strNewName Then
                        'if they are they same then rename it depending on if its with extension 
                        If strNewName.IndexOf(".") > 0 Then
                            ' The suffix goes before the extension ("a.reg" with iCount 2 gives
                            ' "a2.reg"). A name whose only dot is its first character takes the
                            ' other branch, so ".reg" gives ".reg1".
                            strNewName = IO.Path.GetFileNameWithoutExtension(Me.Name) & iCount.ToString & IO.Path.GetExtension(Me.Name)
                        Else
                            strNewName = Me.Name & iCount.ToString
                        End If
                        'exit
                        Exit For
                    Else
                        ' This is the only place that ends the search when SetCol is not empty. It
                        ' depends on Item(SetCol.Count) being the last element the For Each
                        ' visits.
                        If SB Is SetCol.Item(SetCol.Count) Then
                            bFound = False
                        End If
                    End If
                Next
            Else
                ' With no other settings objects there is nothing to clash with, so the original
                ' name is kept.
                bFound = False
            End If
            iCount += 1
        Loop While bFound = True
        'set the new name we found to this objects name
        Me.Name = strNewName
        'Add this to the SettingBase's col
        SetCol.Add(Me)
    End Sub

    ''' <summary>
    ''' Override to load the settings Tree and lisview
    ''' </summary>
    ''' <returns>treeview of file settings</returns>
    ''' <remarks>This then goes on to set the locally available treeview and listview controls in their base.</remarks>
    Public Overrides Function LoadSettings() As System.Windows.Forms.TreeView

        ' Any exception while reading or parsing is reported through SFFError. The function then
        ' ends without a Return and gives back Nothing.
        Try
            ' If the filelocation is empty ("") then exit this function
            If FileLocation = "" Then
                ' Nothing is returned before Tree or LV are touched, so an object built without a
                ' file keeps whatever tree it already had.
                Return Nothing
            End If
            ' If the filelocation doesnt exists then exit this function
            If IO.File.Exists(FileLocation) = False Then
                Return Nothing
            End If
            'Set the tempoarary list to nothing
            Dim vFileList As List(Of String)
            ' Non-blank lines are kept untrimmed, so the section headers matched below must match
            ' the file's lines exactly, apart from case, including any surrounding spaces.
            vFileList = New List(Of String)
            ' Read the file into the internal list
            Dim vReg As New System.IO.StreamReader(Me.FileLocation)
            'set the temp var to nothing
            Dim tmpVar As String = Nothing
            'Puke into private list
            Do While vReg.Peek <> -1
                tmpVar = vReg.ReadLine()
                If tmpVar.Trim = "" Then
                    'dont add a blank line (slows things down)
                Else
                    vFileList.Add(tmpVar)
                End If
            Loop
            vReg.Close()

            'create the new roots
            Dim ndFromLocMachine As New TreeNode(HKLM)
            ' These two nodes are the only top-level nodes placed in the returned tree, one per
            ' hive. Their text comes from the HKLM and HKCU values.
            Dim ndFromCurrentUser As New TreeNode(HKCU)
            'Create the main tree
            'local machine
            Dim ndRootLM As New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor")
            'current user
            Dim ndRootCU As New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor")
            'create the subsections
            'Local Machine subroot nodes
            Dim ndRoot As New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\FileLocations")
            ' The section nodes are built up front and filled while parsing, and they are attached
            ' only afterwards. This lets the display order differ from the order of sections in
            ' the file.
            Dim ndRoot1 As New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Options")
            Dim ndRoot2 As New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Settings")
            Dim ndRoot3 As New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Status")
            Dim ndRoot4 As New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\TATS")
            Dim ndRoot5 As New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\User")
            'Current User subroot nodes
            Dim ndRootC As New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\FileLocations")
            Dim ndRootC1 As New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Options")
            Dim ndRootC2 As New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Settings")
            Dim ndRootC3 As New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Status")
            Dim ndRootC4 As New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\TATS")
            Dim ndRootC5 As New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\User")
            'create the current root node
            Dim ndCurrentRoot As TreeNode
            ' A line-by-line state machine. A known header switches ndCurrentRoot, the version
            ' header is ignored, and every other line becomes a value under the last matched
            ' section. Lines before the first known header are dropped, and so are lines under an
            ' unlisted header.
            For i As Integer = 0 To vFileList.Count - 1
                Dim str As String = vFileList(i)
                ' is the begining the static reg beginning ?
                Dim strTmp As String = str
                ' Key names ignore case (Mono writes them in lower case): a header in another case
                ' is read as the section's own.
                For Each ndSection As TreeNode In {ndRootCU, ndRootC, ndRootC1, ndRootC2, ndRootC3, ndRootC4, ndRootC5, ndRootLM, ndRoot, ndRoot1, ndRoot2, ndRoot3, ndRoot4, ndRoot5}
                    If String.Equals(strTmp, "[" & ndSection.Text & "]", StringComparison.OrdinalIgnoreCase) Then strTmp = "[" & ndSection.Text & "]"
                Next
                Select Case strTmp
                    Case "Windows Registry Editor Version 5.00"
                    Case "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor]"
                        ndCurrentRoot = ndRootCU
                    Case "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Options]"
                        ndCurrentRoot = ndRootC1
                    Case "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Settings]"
                        ndCurrentRoot = ndRootC2
                    Case "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Status]"
                        ndCurrentRoot = ndRootC3
                    Case "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\User]"
                        ndCurrentRoot = ndRootC5
                    Case "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\FileLocations]"
                        ndCurrentRoot = ndRootC
                    Case "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\TATS]"
                        ndCurrentRoot = ndRootC4
                    Case "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor]"
                        ndCurrentRoot = ndRootLM
                    Case "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Options]"
                        ndCurrentRoot = ndRoot1
                    Case "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Settings]"
                        ndCurrentRoot = ndRoot2
                    Case "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Status]"
                        ndCurrentRoot = ndRoot3
                    Case "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\User]"
                        ndCurrentRoot = ndRoot5
                    Case "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\FileLocations]"
                        ndCurrentRoot = ndRoot
                    Case "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\TATS]"
                        ndCurrentRoot = ndRoot4
                    ' A line with no "=" (a wrapped hex continuation) is skipped. Example:
                    ' "Path"="C:\\x" gives the text Path and the tooltip C:\x, as quoted data loses
                    ' its quotes and escapes, and dword:0000000a gives 10. The node's Name becomes
                    ' the section path, a backslash, then Path.
                    Case Else
                        If str.StartsWith("[") Then ndCurrentRoot = Nothing
                        'else add a node into the ndCurrentRoot
                        If ndCurrentRoot Is Nothing OrElse str.IndexOf("=") < 0 Then
                        Else
                            ' add a settings object as the NodeTag that references to this settings file
                            ndCurrentRoot.Tag = Me
                            'Create a node from the first "name" up to the begining of the equals sign ( replacing quotes with nothing)
                            Dim ndTmp As New TreeNode(str.Substring(0, str.IndexOf("=")).Replace("""", ""))
                            'for the nodetag
                            ndTmp.Tag = Me
                            'The value of the item is the tooltip (after the equals sign)
                            Dim strData As String = str.Substring(str.IndexOf("=") + 1)
                            If strData.Length > 1 AndAlso strData.StartsWith("""") AndAlso strData.EndsWith("""") Then
                                ndTmp.ToolTipText = Text.RegularExpressions.Regex.Replace(strData.Substring(1, strData.Length - 2), "\\([\\""])", "$1")
                            ElseIf strData.StartsWith("dword:") Then
                                ndTmp.ToolTipText = Convert.ToInt32(strData.Substring(6), 16).ToString
                            Else
                                ndTmp.ToolTipText = strData
                            End If
                            ' the name of the node (used to reference it when we reload ) is the current node with the PREVIOUS node
                            ' this should be a simple way to indicate which node we want to update (if you change a child and the parent, you can at least know what parent & child its part of)
                            ndTmp.Name = ndCurrentRoot.Text & "\" & ndTmp.Text
                            'the selected image key is the current root's key path, its text (used to reference it via its root key)
                            ndTmp.SelectedImageKey = ndCurrentRoot.Text
                            'add the node to the current root
                            ndCurrentRoot.Nodes.Add(ndTmp)
                        End If
                End Select
                str = Nothing
            Next
            ' add the file locations (was left out due to treview display reasons )
            If ndRoot.Nodes.Count > 0 Then ndRootLM.Nodes.Add(ndRoot)
            If ndRoot1.Nodes.Count > 0 Then ndRootLM.Nodes.Add(ndRoot1)
            If ndRoot2.Nodes.Count > 0 Then ndRootLM.Nodes.Add(ndRoot2)
            If ndRoot3.Nodes.Count > 0 Then ndRootLM.Nodes.Add(ndRoot3)
            If ndRoot4.Nodes.Count > 0 Then ndRootLM.Nodes.Add(ndRoot4)
            If ndRoot5.Nodes.Count > 0 Then ndRootLM.Nodes.Add(ndRoot5)

            If ndRootC.Nodes.Count > 0 Then ndRootCU.Nodes.Add(ndRootC)
            If ndRootC1.Nodes.Count > 0 Then ndRootCU.Nodes.Add(ndRootC1)
            If ndRootC2.Nodes.Count > 0 Then ndRootCU.Nodes.Add(ndRootC2)
            If ndRootC3.Nodes.Count > 0 Then ndRootCU.Nodes.Add(ndRootC3)
            If ndRootC4.Nodes.Count > 0 Then ndRootCU.Nodes.Add(ndRootC4)
            If ndRootC5.Nodes.Count > 0 Then ndRootCU.Nodes.Add(ndRootC5)
            ' And for whatever node that has SD words
            If ndRootLM.Nodes.Count > 0 Then ndFromLocMachine.Nodes.Add(ndRootLM)
            If ndRootCU.Nodes.Count > 0 Then ndFromCurrentUser.Nodes.Add(ndRootCU)

            'Attach the treeNode to the (overloaded) treeview in the setbase
            Me.Tree = New TreeView

            If ndFromLocMachine.Nodes.Count > 0 Then Me.Tree.Nodes.Add(ndFromLocMachine)
            If ndFromCurrentUser.Nodes.Count > 0 Then Me.Tree.Nodes.Add(ndFromCurrentUser)
            Me.LV = New ListView
            Return Me.Tree
        Catch ex As Exception
            ' The failure is reported through the class's own handler, and the caller receives
            ' Nothing instead of a tree.
            RaiseEvent SFFError("Error in: LoadSettings: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Write the settings back to the registry
    ''' </summary>
    ''' <remarks>
    ''' Using settings.source it is determined where to write the settings to
    ''' </remarks>
    Public Overrides Sub WriteNode(ByRef nColl As TreeNodeCollection)
        ' WriteNode walks the collection depth-first. It writes each node that has a Tag and
        ' non-blank Name and SelectedImageKey, then recurses into the node's children whether or
        ' not the node itself was written.
        Try
            'loop through the nodes
            For Each nd As TreeNode In nColl
                Debug.Print(" ")
                Debug.Print("ND Name: " & nd.Name)
                Debug.Print("ND Tooltip: " & nd.ToolTipText)
                Debug.Print("ND Text: " & nd.Text)
                Debug.Print("ND SelectedImageKey: " & nd.SelectedImageKey)
                If nd.Tag Is Nothing Then
                Else
                    Debug.Print("ND Tag: " & nd.Tag.ToString)
                    'cast the tag to a settings base
                    Dim tmpSB As SettingsBase = nd.Tag
                    If tmpSB.Source = Locs.FILE Or tmpSB.Source = Locs.INI Then
                        ' Do nothing in this instance
                    End If

                    ' if the nodename is good, and the key is good
                    If nd.Name.Trim <> Nothing AndAlso nd.SelectedImageKey.Trim <> Nothing Then

                        ' If the namespace name comes from my machine then key it from my machine
                        Dim vReg As Microsoft.Win32.RegistryKey
                        ' The hive is chosen only by whether the text of HKLM appears anywhere in
                        ' the node's Name. Every other node goes to the current user hive.
                        If nd.Name.IndexOf(HKLM, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            'open everything below the software hive (local machine)
                            vReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(nd.SelectedImageKey.Substring(nd.SelectedImageKey.IndexOf("Software", StringComparison.OrdinalIgnoreCase)), True)
                        Else
                            'open everything below the software hive (current user)
                            vReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(nd.SelectedImageKey.Substring(nd.SelectedImageKey.IndexOf("Software", StringComparison.OrdinalIgnoreCase)), True)
                        End If

                        ' OpenSubKey returns Nothing for a key that does not exist. In that case
                        ' nothing is written, and no key is created for the value.
                        If vReg Is Nothing Then
                            Debug.Print("vReg nothing")
                        Else
                            ' Now! Before I write, I want to check the key's value compared to what I have in the relative treeview.
                            ' If it is the same value then do NOT write the value!
                            If vReg.GetValue(nd.Text) Is Nothing OrElse vReg.GetValue(nd.Text).ToString <> nd.ToolTipText.ToString Then
                                If vReg.GetValue(nd.Text) Is Nothing Then
                                Else
                                    Debug.Print("Overwriting: " & vReg.GetValue(nd.Text).ToString & " with: " & nd.ToolTipText.ToString)
                                End If
                                vReg.SetValue(nd.Text, nd.ToolTipText)
                            Else
                                Debug.Print("Setting same " & nd.ToolTipText.ToString & " no write.")
                            End If
                            vReg.Close()
                        End If
                    Else
                        'name was blank
                        Debug.Print("nd.name was blank?")
                    End If
                End If
                ' If this node has children then create them
                If nd.Nodes.Count > 0 Then
                    ' The recursive call has its own Try. An exception among the children is
                    ' reported there, and this loop then continues with the remaining siblings.
                    WriteNode(nd.Nodes)
                End If
            Next
        Catch ex As Exception
            ' An exception at this level stops the remaining nodes of this collection. Callers
            ' higher in the recursion continue with their own siblings.
            RaiseEvent SFFError("Error in: WriteNode: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get the file root
    ''' </summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetSubRoot(ByVal strText As String) As String
        'We need to find out what "Root" section this is.If we know what root
        ' All we have to do is find out what we are looking for, the value given in [ ]'s
        ' Every sub of the root node is in the format: [ROOT\subroot ] 
        Dim str As String = strText.Substring(strText.IndexOf("OlMonitor") + Len("OlMonitor"))
        'So replace the ] with nothing
        str = str.Replace("]", "")
        ' The result is the text after "OlMonitor" with every "]" removed. For example,
        ' "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Options]" gives
        ' "\Options", and the bare OlMonitor header gives "". Text without "OlMonitor" is cut from
        ' index 8, because -1 plus the 9 letters of "OlMonitor" is 8.
        Return str
    End Function

End Class

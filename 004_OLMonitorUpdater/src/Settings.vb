Imports System.Text
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Use for loading settings using an ini file
''' </summary>
Public Class SettingsFromINI : Inherits SettingsBase

    ''' <summary>
    ''' Reads an entry from an ini file
    ''' </summary>
    Public Declare Auto Function GetPrivateProfileString Lib "kernel32" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpAppName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpKeyName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

    Public Event SFIError(ByVal sMsg As String, ByRef ex As Exception)
    Public Shared Event SSFIError(ByVal sMsg As String, ByRef ex As Exception)
    Public Sub CLASSEVENTHANDLER(ByVal sMsg As String, ByRef ex As Exception) Handles Me.SFIError, Me.SSFIError
    End Sub
    Public Event SFILog(ByVal sMsg As String)

    Private Const HKCU As String = "HKEY_CURRENT_USER\Software\BasicScript Program Settings"
    Private Const HKLM As String = "HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings"

    Public FileLocation As String
    Public Shared DefaultFileLocation As String

    ''' <summary>
    ''' Creates a new instance from an ini file
    ''' </summary>
    Public Sub New(Optional ByVal strFileLoc As String = "")
        ' Source is set before the file check, so an instance whose file is missing keeps the
        ' INI source but is never added to SetCol, and its FileLocation stays Nothing.
        Try
            Source = SettingsBase.Locs.INI

            ' An empty argument makes the instance read the default INI path from
            ' SIGetINIFileLoc.
            If strFileLoc = "" Then
                strFileLoc = SIGetINIFileLoc()
            Else
                'This class is only meant to be started with no args so the default file is used
            End If

            If File.Exists(strFileLoc) Then
                FileLocation = strFileLoc
                ' Only the first instance that finds an existing file sets the shared
                ' DefaultFileLocation; later instances leave it as it is.
                If DefaultFileLocation Is Nothing OrElse DefaultFileLocation.Trim() = Nothing Then DefaultFileLocation = FileLocation
                ' Name is the file name after the last backslash, for example
                ' "C:\Data\app.ini" gives "app.ini".
                Name = FileLocation.Substring(FileLocation.LastIndexOf("\") + 1)
            Else
                Debug.Print("Could not find ini file.")
                Exit Sub
            End If


            ' Picks a name that no entry already in SetCol uses. Each pass builds the
            ' candidate from the original Name plus the counter, so suffixes replace each
            ' other rather than pile up: if "app.ini" is taken, the first pass tries
            ' "app1.ini"; if that is also taken, the next pass tries "app2.ini".
            Dim Dup As Boolean = True
            Dim ct As Integer = 1
            Dim sNm As String = Name
            Do
                If SetCol.Count > 0 Then
                    For Each obj As SettingsBase In SetCol
                        Debug.Print("Setttings base " & obj.Name)
                        If obj.Name = sNm Then
                            ' A dot after the first character places the counter before the
                            ' extension. A name with no dot, or with only a leading dot, gets
                            ' the counter appended at the end.
                            If sNm.IndexOf(".") > 0 Then
                                sNm = Path.GetFileNameWithoutExtension(Name) & ct.ToString & Path.GetExtension(Name)
                            Else
                                sNm = Name & ct.ToString
                            End If
                            Exit For
                        Else
                            ' Reaching the last item of SetCol without a match proves the
                            ' candidate is unused, which ends the Do loop. Any match exits the
                            ' For early and forces another pass.
                            If obj Is SetCol.Item(SetCol.Count) Then
                                Dup = False
                            End If
                        End If
                    Next
                Else
                    Dup = False
                End If
                ct += 1
            Loop While Dup = True
            Name = sNm
            SetCol.Add(Me)
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: New: " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads one key from one section through GetPrivateProfileString. A blank file path
    ''' returns an empty string without calling the API, and an exception raises SSFIError and
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function ProfileGetItem( _
                        ByVal sSection As String, _
                        ByVal sKeyName As String, _
                        ByVal sDefValue As String, _
                        ByVal sIniFile As String _
                        ) As String
        'Uses an ini file to get a setting
        Try
            If Trim(sIniFile) = "" Then Return ""
            Dim res As Long
            Dim strData As New StringBuilder(4096)
            Dim lSize As Long
            ' The buffer is presized to 4096 characters and that size is passed as nSize, so
            ' longer values come back truncated.
            strData.Length = 4096
            lSize = strData.Length
            res = GetPrivateProfileString(sSection, sKeyName, sDefValue, strData, lSize, sIniFile)
            ' The API returns the number of characters copied. Zero means an empty result,
            ' which happens when the key is missing and sDefValue is empty, or when the value
            ' is empty. A non-empty default is copied when the key is missing, so it comes
            ' back here.
            If res > 0 Then
                Return strData.ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: ProfileGetItem: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a fresh TreeView from the file in one pass. Header lines create or extend root
    ''' nodes, and every following value line is attached to the branch node of the most recent
    ''' header. It returns Nothing when the file is unset, missing or unreadable, or when an
    ''' exception occurs.
    ''' </summary>
    Public Overrides Function LoadSettings() As TreeView
        Try
            Dim currNode As ETreeNode
            If FileLocation = "" Then Return Nothing
            If Not File.Exists(FileLocation) Then Return Nothing
            Dim fileA As List(Of String) = GetINIFileText(FileLocation)
            If fileA Is Nothing Then Return Nothing
            Dim nColl As New List(Of ETreeNode)
            Dim index As Integer
            For index = 0 To fileA.Count - 1
                ' This branch takes any line that contains both "[" and "HK"; everything else
                ' is treated as a value line.
                If fileA.Item(index).IndexOf("[") >= 0 AndAlso Not fileA.Item(index).IndexOf("HK") < 0 Then
                    Dim vNode As ETreeNode
                    Dim nKey As String = fileA.Item(index)
                    vNode = CreateNodeFromIniHeader(nKey.Trim(), nColl)
                    ' A line that names no HKLM or HKCU branch gets no node and is skipped.
                    If vNode Is Nothing Then Continue For
                    ' CreateNodeFromIniHeader hands back an existing root when the header's
                    ' hive is already present, so this check keeps each root in nColl only
                    ' once.
                    If Not nColl.Contains(vNode) Then
                        nColl.Add(vNode)
                    End If
                    ' The returned root always has the program node as its last child, and the
                    ' branch just created as that node's last child. Two LastNode steps
                    ' therefore reach the branch for this header.
                    currNode = vNode.LastNode.LastNode
                    nKey = Nothing
                Else
                    ' Value lines that come before any header, and "[" lines without "HK", are
                    ' only logged.
                    If fileA.Item(index).IndexOf("[") = 0 OrElse currNode Is Nothing Then
                        RaiseEvent SFILog("Unexpected header encountered or currNode was Nothing:" & fileA.Item(index))
                    Else
                        Dim vNode As ETreeNode
                        vNode = CreateNodeFromIniValue(fileA.Item(index), currNode)
                        If vNode IsNot Nothing Then
                            currNode.Nodes.Add(vNode)
                        End If
                    End If
                End If
            Next
            ' Tree and LV are replaced on every call, so nodes from an earlier load are
            ' dropped.
            Tree = New TreeView
            Dim n As ETreeNode
            For Each n In nColl
                Tree.Nodes.Add(n)
            Next
            LV = New ListView
            Return Tree
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: LoadSettings: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Turns one "name=value" line into a leaf under currNode. The split is at the first "=",
    ''' so "Path=a=b" gives Text "Path" and value "a=b". Tag holds this instance so that
    ''' WriteNode can tell the node came from an INI file.
    ''' </summary>
    Public Function CreateNodeFromIniValue(ByVal sLine As String, ByRef currNode As ETreeNode) As ETreeNode
        'Creates a tree node from an ini file line
        'First is the name second is value
        Try
            If currNode Is Nothing Then Return Nothing
            ' Only branch nodes made by CreateNodeFromIniHeader have a SubRoot ending in the
            ' program title, so values are accepted only under a branch.
            If Not currNode.SubRoot.EndsWith(OlMonitorWindowTitle) Then Return Nothing
            If sLine.Contains("=") = False Then
                'An ini setting cannot be a name without an =
                RaiseEvent SFILog("Ini line: " & sLine & " did not contain =. Discarding.")
                Return Nothing
            End If
            Dim N As New ETreeNode
            With sLine
                N.Text = .Substring(0, .IndexOf("="))
                N.Tag = Me
                N.ToolTipText = .Substring(.IndexOf("=") + 1)
            End With
            N.Value = N.ToolTipText
            ' Name and FullKey are the branch key plus "\" and the setting name.
            ' SelectedImageKey keeps the parent branch key, and WriteNode later takes the
            ' section suffix from it.
            N.Name = currNode.FullKey & "\" & N.Text
            N.FullKey = N.Name
            N.SelectedImageKey = currNode.FullKey
            N.SubRoot = currNode.FullKey

            Return N

        Catch ex As Exception
            RaiseEvent SSFIError("Error in: CreateNodeFromIniValue: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps a header such as "[HKCU&lt;title&gt;Mail]" to a three-level chain: hive root,
    ''' program node, then branch "Mail". When a root with the same FullKey already exists in
    ''' vParentNodes, only the branch is appended to that root's first child, and the existing
    ''' root is returned.
    ''' </summary>
    Public Function CreateNodeFromIniHeader(ByVal sLine As String, ByRef vParentNodes As List(Of ETreeNode)) As ETreeNode
        'Uses ini file data to create a node from the nodes that make up this program
        'Replaces the ini header's root with a standard reg key
        '[HKLM becomes HKEY_LOCAL_MACHINE
        '[HKCU becomes HKEY_CURRENT_USER
        'and anything else creates no node

        Try
            'Only do this if found in a branch
            'In the INI file, it will have the HK root key with it as in [HKLM]

            If sLine.Trim() <> Nothing AndAlso sLine.IndexOf("[HK") >= 0 AndAlso sLine.EndsWith("]") Then
                Dim newRoot As String
                'Yes its a branch
                'Need to get the remainder of the string and then the branch name
                'Based on the branch type, come up with a new root
                Select Case sLine.Substring(0, 5)
                    Case "[HKLM"
                        newRoot = HKLM
                    Case "[HKCU"
                        newRoot = HKCU
                    Case Else
                        Return Nothing
                End Select
                'Declare the header node
                Dim N As New ETreeNode
                N.Text = newRoot
                ' For the HKCU root, SubRoot becomes "HKEY_CURRENT_USER\Software" (up to the
                ' last backslash) and Root becomes "HKEY_CURRENT_USER" (up to the first).
                N.SubRoot = newRoot.Substring(0, newRoot.LastIndexOf("\"))
                N.Root = newRoot.Substring(0, newRoot.IndexOf("\"))
                N.NodeType = ETreeNode.NodeTypeS.Key
                N.FullKey = N.Text

                'Declare an OlMonitor subheader node
                Dim OlNode As New ETreeNode
                OlNode.Text = N.Text & "\" & OlMonitorWindowTitle
                OlNode.SubRoot = N.FullKey
                OlNode.Root = N.Root
                OlNode.NodeType = ETreeNode.NodeTypeS.Key
                OlNode.FullKey = OlNode.Text

                'Declare the true branch name
                Dim iStart As Integer = Len("[HKLMOlMonitor")
                Dim sTrueBranch As String = sLine.Substring(iStart)
                sTrueBranch = sTrueBranch.Replace("]", Nothing)
                Dim trueBranch As New ETreeNode
                trueBranch.Text = OlNode.Text & "\" & sTrueBranch
                trueBranch.SubRoot = OlNode.FullKey
                trueBranch.Root = OlNode.Root
                trueBranch.NodeType = ETreeNode.NodeTypeS.Key
                trueBranch.FullKey = trueBranch.Text

                ' Matching is on the hive root key only. Because of that, a section header
                ' that appears twice in the file produces two separate branch nodes with the
                ' same key.
                For Each Branch As ETreeNode In vParentNodes
                    If Branch.FullKey = N.FullKey Then
                        'Add the truebranch node as a subnode of the OlMonitor node
                        Branch.FirstNode.Nodes.Add(trueBranch)
                        Return Branch
                    End If
                Next

                'If not found
                'link the 3 nodes together, ie. add truebranch to the OlMonitor node, and that node to newRoot

                'truebranch will be lowest node
                'so that the reading form can add subfiles to it


                N.Nodes.Add(OlNode)
                OlNode.Nodes.Add(trueBranch)
                Return N
            Else
                'If we reach this point, then it is not a branch
                'Do not create a node
                Return Nothing
            End If

        Catch ex As Exception
            RaiseEvent SFIError("Error in: CreateNodeFromIniHeader: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks the tree depth first and writes each INI-tagged leaf back to its section with
    ''' INIAccess.INIWrite. Nodes without a Tag, Name or SelectedImageKey, such as header nodes,
    ''' are not written, but their children are still visited.
    ''' </summary>
    Public Overrides Sub WriteNode(ByRef nColl As TreeNodeCollection)
        'This is called recursively
        'The node collection is a node and all its subnodes
        Try
            For Each N As TreeNode In nColl
                Debug.Print(" ")
                Debug.Print("ND Name: " & N.Name)
                Debug.Print("ND Tooltip: " & N.ToolTipText)
                Debug.Print("ND Text: " & N.Text)
                Debug.Print("ND SelectedImageKey: " & N.SelectedImageKey)

                If N.Tag Is Nothing Or N.Name = "" Or N.SelectedImageKey = "" Then
                Else

                    Debug.Print("ND Tag: " & N.Tag.ToString)
                    'Get type of setting
                    Dim st As SettingsBase = DirectCast(N.Tag, SettingsBase)

                    ' Exit Sub leaves the whole loop, so meeting a registry-tagged node also
                    ' stops the remaining siblings in this collection and their subtrees from
                    ' being written.
                    If st.Source = SettingsBase.Locs.HKCU _
                            Or st.Source = SettingsBase.Locs.HKLM Then
                        'This sub does not write to the registry
                        Exit Sub
                    End If


                    If N.Name = "" Or N.SelectedImageKey = "" Then
                        'If there is no name and no selected image key then it is not a setting
                        'This is never written
                        Debug.Print("No values in key.")
                        Exit Sub
                    End If

                    Dim sProg As String   'Name of this branch
                    ' The hive code is chosen by finding the full HKLM constant in the node
                    ' key. Any other key is written to an "HKCU" section.
                    If N.Name.IndexOf(HKLM) >= 0 Then
                        sProg = "HKLM"
                    Else
                        sProg = "HKCU"
                    End If

                    Dim sOlMonitor As String = Nothing
                    If N.Name.IndexOf(OlMonitorWindowTitle) >= 0 Then
                        sOlMonitor = OlMonitorWindowTitle
                    Else
                        Debug.Print("OlMonitor not found in keyname?")
                        'Either way we do not write anything else
                        Exit Sub
                    End If


                    ' The section suffix is the last segment of the parent branch key that
                    ' CreateNodeFromIniValue stored in SelectedImageKey.
                    Dim sBranch As String = N.SelectedImageKey.Substring(N.SelectedImageKey.LastIndexOf("\") + 1)
                    If sBranch = "" Then
                        Debug.Print("No branch found")
                        'If there is no branch then it is not a setting
                        'This is never written
                        Exit Sub
                    End If
                    Debug.Print("Branch: " & sBranch)

                    Dim sSection, sKeyName, sKeyValue As String
                    ' The section is built without brackets, for example "HKLM" & title &
                    ' "Mail", which mirrors the header text that LoadSettings read.
                    sSection = sProg & sOlMonitor & sBranch
                    sKeyName = N.Text
                    sKeyValue = N.ToolTipText

                    Debug.Print("Write to section: " & sSection)
                    Debug.Print(sKeyName & "=" & sKeyValue)
                    INIAccess.INIWrite(FileLocation, sSection, sKeyName, sKeyValue)
                End If

                If N.Nodes.Count > 0 Then
                    'Recursively call this sub until there are no subnodes
                    WriteNode(N.Nodes)
                End If

            Next
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: WriteNode: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text after the first "OlMonitor" with every "]" removed, for example
    ''' "[HKLMOlMonitorMail]" gives "Mail". When "OlMonitor" is absent, IndexOf returns -1, so
    ''' the result is the text from index 8 on.
    ''' </summary>
    Public Function GetSubRoot(ByVal strText As String) As String
        Dim strSubRoot As String = strText.Substring(strText.IndexOf("OlMonitor") + Len("OlMonitor"))
        strSubRoot = strSubRoot.Replace("]", "")
        Return strSubRoot
    End Function

    Public Shared Function SIGetINIFileLoc() As String
        Return EPath.GetINIFileLoc()
    End Function
    ''' <summary>
    ''' Returns every non-blank line untrimmed and in file order. It returns Nothing for an
    ''' empty or missing path, and also after raising SSFIError on a read failure.
    ''' </summary>
    Private Function GetINIFileText(ByVal strFileLocation As String) As List(Of String)
        Try
            If strFileLocation = "" Then
                Return Nothing
            End If
            If Not File.Exists(strFileLocation) Then
                Return Nothing
            End If

            Dim strArray As New List(Of String)
            Dim reader As New System.IO.StreamReader(strFileLocation)
            Dim s As String

            While reader.Peek <> -1
                s = reader.ReadLine()
                If s.Trim() <> "" Then
                    strArray.Add(s)
                End If
            End While

            reader.Close()
            Return strArray
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: GetINIFileText: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the HKCU key for level 3 down in the REGISTRY
    ''' </summary>
    Public Overloads Shared Function GetRegKeyFromIni(ByVal sRegKeyName As String) As RegistryKey
        ' Copies the INI section that matches a single-level registry branch into a writable
        ' HKCU Temp key and returns that open key. It returns Nothing when the section is not
        ' found or the branch part contains a backslash.
        Try
            Debug.Print("mplemnt this")
            Dim rKey As RegistryKey = Nothing
            ' Constructing the temporary instance adds it to SetCol, possibly under a numbered
            ' name, which is why the loop below removes it again.
            Dim sFile As New SettingsFromINI(EPath.GetINIFileLoc())
            Dim fileA As List(Of String) = sFile.GetINIFileText(EPath.GetINIFileLoc())
            Dim theBranch As String = GetBranchName(sRegKeyName, fileA)
            ' theBranch includes the brackets, so a backslash can only come from a multi-level
            ' branch path after the program title.
            If Not theBranch Is Nothing AndAlso theBranch <> Nothing AndAlso Not theBranch.Contains("\") Then
                'Branch isn't nothing and is only 2 keys deep
                rKey = GetRegBranchFromINI(theBranch, fileA)
            Else
                'Not a branch, therefore a setting
            End If

            'Remove the ini class from the settings class
            For i As Integer = SettingsBase.SetCol.Count To 1 Step -1
                ' The scan runs from Count down to 1 and removes the first entry, counting
                ' from the end, whose Name equals the temporary instance's possibly numbered
                ' name.
                Dim S As SettingsBase = TryCast(SettingsBase.SetCol(i), SettingsBase)
                If S IsNot Nothing Then
                    Debug.Print(S.Name)
                    If S.Name = sFile.Name Then
                        SettingsBase.SetCol.Remove(i)
                        Exit For
                    End If
                End If
            Next
            sFile = Nothing
            Return rKey
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: GetRegKeyFromIni: " & ex.Message, ex)
        End Try
    End Function
    Private Overloads Shared Function GetRegBranchFromINI(ByVal sBranchName As String, ByVal lIniFile As List(Of String)) As RegistryKey
        Try
            Dim lBranch As List(Of String) = GetBranchList(sBranchName, lIniFile)
            Return GetRegKeyFromIniBranch(sBranchName, lBranch)
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: GetRegBranchFromINI: " & ex.Message, ex)
        End Try
    End Function
    Private Shared Function GetRegKeyFromIniBranch(ByVal sBranchName As String, ByVal lBranch As List(Of String)) As RegistryKey
        Dim RegSource As RegistryKey = Nothing
        Try
            'This handles creating a branch then writing to it the key data

            '**
            '**INSTEAD OF CREATING BRANCH, CREATE A TEMP KEY
            'THEN WHEN CLOSING FORM DEL OR OVERWRITE ANY TEMP BRANCHES
            '***

            Dim newBranch As String = "HKEY_CURRENT_USER\Software\BasicScript Program Settings".Substring("HKEY_CURRENT_USER".Length + 1) & "\" & OlMonitorWindowTitle + "\Temp"
            ' The key is opened writable, or created if absent, and the values of earlier calls
            ' are removed from it. The caller receives the open key and is responsible for
            ' closing it.
            RegSource = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(newBranch, True)
            If RegSource Is Nothing Then
                RegSource = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(newBranch)
            End If
            For Each sOld As String In RegSource.GetValueNames
                RegSource.DeleteValue(sOld)
            Next
            For Each s As String In lBranch
                ' A line without "=", such as a comment, is skipped. The name is the text before
                ' the first "=", and the rest is stored as a REG_SZ value.
                If s.IndexOf("=") < 0 Then Continue For
                RegSource.SetValue(s.Substring(0, s.IndexOf("=")), s.Substring(s.IndexOf("=") + 1), RegistryValueKind.String)
            Next
            Return RegSource
        Catch ex As Exception
            If RegSource IsNot Nothing Then RegSource.Close()
            RaiseEvent SSFIError("Error in: GetRegKeyFromIniBranch: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Collects the non-blank, non-header lines that follow a header equal to sBranchName, up
    ''' to the next header. The comparison is exact, case and brackets included. If the same
    ''' header occurs twice, the lines of both sections are returned in file order.
    ''' </summary>
    Private Shared Function GetBranchList(ByVal sBranchName As String, ByVal lIniFile As List(Of String)) As List(Of String)
        Try
            'Uses the sBranchName to find the approriate text within
            'lIniFile and return it as a List

            Dim bGetBranch As Boolean = False
            Dim rList As New List(Of String)
            For Each s As String In lIniFile
                If s.StartsWith("[") Then
                    'if this line is a branch name
                    'Check to see if it is the correct branch
                    If s = sBranchName Then
                        'Yes it is
                        bGetBranch = True
                    Else
                        'no it isn't
                        bGetBranch = False
                    End If
                End If

                'Don't use the elseif statement as we don't want to skip anything
                If bGetBranch Then
                    If s.Trim() <> Nothing AndAlso Not s.StartsWith("[") Then
                        rList.Add(s)
                    End If
                End If
            Next

            Return rList
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: GetBranchList: " & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds the header from the text after the first occurrence of the title in sRegKeyName,
    ''' with a leading backslash dropped. For example, a key ending in title &amp; "\Mail" gives
    ''' "[HKLM" &amp; title &amp; "Mail]". The hive is always HKLM.
    ''' </summary>
    Private Shared Function GetBranchName(ByVal sRegKeyName As String, ByVal lIniFile As List(Of String)) As String
        Try
            'Takes everything after the OlMonitor key of the reg name
            'and turns it into an ini section header under HKLM

            Dim sLocation As String = "HKLM"
            Dim sBranchName As String

            'Everything after the OlMonitor key
            sBranchName = sRegKeyName.Substring(sRegKeyName.IndexOf(OlMonitorWindowTitle) + OlMonitorWindowTitle.Length)
            If sBranchName.StartsWith("\") Then sBranchName = sBranchName.Substring(1)

            'Add to the beginning
            sBranchName = "[" & sLocation & OlMonitorWindowTitle & sBranchName & "]"

            'check to see if the branch exists
            For Each s As String In lIniFile
                ' The header is returned only if a line in the file equals it exactly;
                ' otherwise the result is Nothing.
                If s = sBranchName Then
                    Return sBranchName
                End If
            Next

            'branch wasn't found so return Nothing
            Return Nothing
        Catch ex As Exception
            RaiseEvent SSFIError("Error in: IsBranch: " & ex.Message, ex)
        End Try
    End Function

    Public Sub test()

    End Sub
End Class


''' <summary>
''' Registers a settings source for the current user's registry branch, named with the HKCU
''' path.
''' </summary>
Public Class SettingsFromCU : Inherits SettingsBase
    'Settings from the current user's registry branch

    Public Sub New()
        MyBase.New()
        Source = SettingsBase.Locs.HKCU
        Name = HKCU
        ' The instance is added only when SetCol.Contains reports the name as absent.
        If SetCol.Contains(Name) Then
            Debug.Print("Duplicate")
        Else
            MyBase.SetCol.Add(Me)
        End If

    End Sub

End Class
''' <summary>
''' Registers a settings source for the machine registry branch. Unlike SettingsFromCU, it is
''' added to SetCol without any duplicate check.
''' </summary>
Public Class SettingsFromLM : Inherits SettingsBase
    'Settings from the local machine's registry branch

    Public Sub New()
        MyBase.New()
        Source = SettingsBase.Locs.HKLM
        Name = HKLM
        MyBase.SetCol.Add(Me)
    End Sub
End Class

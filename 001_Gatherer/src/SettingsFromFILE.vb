Imports System.IO
Imports Microsoft.Win32

Public Class SettingsFromCU
    Inherits SettingsBase


    ''' <summary>
    ''' Sets this object up for the current user's live settings. It adds itself to the shared
    ''' SetCol only when SetCol.Contains finds no entry for the HKCU name, so a second instance is
    ''' still created but never listed.
    ''' </summary>
    Sub New()
        MyBase.New()
        Me.Source = Locs.HKCU
        Me.Name = HKCU
        If SetCol.Contains(Me.Name) = True Then
            Debug.Print("Duplicate")
        Else
            SetCol.Add(Me)
        End If
    End Sub

End Class
''' <summary>
''' Holds settings loaded from an exported registry file; each instance gets a display name from the
''' file name, made unique against every SettingsBase already in SetCol.
''' </summary>
Public Class SettingsFromFILE
    Inherits SettingsBase

    ''' <summary>
    ''' Set only when the constructor finds the file on disk; LoadSettings treats an empty value as
    ''' nothing to load.
    ''' </summary>
    Public FileLocation As String
    Sub New(Optional ByVal strFileLoc As String = "")
        MyBase.New()
        Me.Source = Locs.FILE
        ' With no path, the object keeps only its source, gets no name and is never added to
        ' SetCol.
        If strFileLoc = "" Then
            Exit Sub
        Else
            If File.Exists(strFileLoc) = True Then
                Me.FileLocation = strFileLoc
                ' Takes the file name, so "C:\Exports\Settings.reg" gives "Settings.reg".
                Me.Name = IO.Path.GetFileName(Me.FileLocation)

            Else
                ' When the file is missing, FileLocation stays unset and Name keeps whatever the
                ' base constructor gave it, yet the naming loop and the SetCol registration below
                ' still run.
                Debug.Print("Could not find reg file")
            End If
            Dim blnGo As Boolean = True
            Dim intCounter As Integer = 1
            Dim strMyName As String = Me.Name
            ' Each pass scans SetCol from the start. A match renames strMyName and starts a new
            ' pass, and a pass that reaches the item at index SetCol.Count with no match ends the
            ' loop. The candidate is always built from the original Me.Name plus the counter: with
            ' "Settings.reg" and "Settings1.reg" already listed, pass one yields "Settings1.reg",
            ' pass two "Settings2.reg", and pass three finds no match.
            Do
                If SetCol.Count > 0 Then
                    For Each tmpSetBase As SettingsBase In SetCol
                        Debug.Print("Setttings base " & tmpSetBase.Name)
                        If tmpSetBase.Name = strMyName Then
                            ' When the name has a dot past its first character, the counter goes
                            ' between the base name and the extension; otherwise it is appended,
                            ' so "README" becomes "README1".
                            If strMyName.IndexOf(".") > 0 Then
                                strMyName = System.IO.Path.GetFileNameWithoutExtension(Me.Name) & intCounter.ToString & System.IO.Path.GetExtension(Me.Name)
                            Else
                                strMyName = Me.Name & intCounter.ToString
                            End If
                            Exit For
                        Else
                            If tmpSetBase Is SetCol.Item(SetCol.Count) Then blnGo = False
                        End If
                    Next
                Else
                    ' An empty SetCol means the name is already unique, so one pass is enough.
                    blnGo = False
                End If
                intCounter += 1

            Loop While blnGo = True
            ' The object is registered only after its name is final, so the loop never compares
            ' the object with itself.
            Me.Name = strMyName
            Me.SetCol.Add(Me)
        End If
    End Sub
    ''' <summary>
    ''' Parses the file into a new TreeView with HKLM and HKCU roots, each holding the OlMonitor key
    ''' and its known subkeys, with every value as a leaf; the tree is also kept in Tree.
    ''' </summary>
    Public Overrides Function LoadSettings() As System.Windows.Forms.TreeView
        ' Both guards return Nothing rather than an empty tree, so callers must handle a missing
        ' result.
        If Me.FileLocation = "" Then Return Nothing
        If Not File.Exists(Me.FileLocation) Then Return Nothing

        Dim vFromCU As TreeNode
        Dim vFromCUMain As TreeNode
        Dim vFromCUOptions As TreeNode
        Dim vFromCUSettings As TreeNode
        Dim vFromCUStatus As TreeNode
        Dim vFromCUTATS As TreeNode
        Dim vFromCUUser As TreeNode
        Dim vFromCUFileLocs As TreeNode
        Dim vFromLM As TreeNode
        Dim vFromLMSettings As TreeNode
        Dim vFromLMMain As TreeNode
        Dim vFromLMOptions As TreeNode
        Dim vFromLMFileLocs As TreeNode
        Dim vFromLMStatus As TreeNode
        Dim vFromLMTATS As TreeNode
        Dim vFromLMUser As TreeNode

        Dim strReg As New List(Of String)
            Dim sr As New StreamReader(Me.FileLocation)
            ' Peek returns -1 at the end of the stream; blank and whitespace-only lines are
            ' dropped here, so they never reach the parser as values.
            Do While sr.Peek <> -1
                Dim line As String = sr.ReadLine()
                If line.Trim <> "" Then
                    strReg.Add(line)
                End If
            Loop
            sr.Close()

            ' Section nodes carry the full key path without brackets as their text, which later
            ' prefixes each value node's Name.
            vFromLM = New TreeNode(HKLM)
            vFromCU = New TreeNode(HKCU)
            vFromLMMain = New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor")
            vFromCUMain = New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor")
            vFromLMFileLocs = New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\FileLocations")
            vFromLMOptions = New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Options")
            vFromLMSettings = New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Settings")
            vFromLMStatus = New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Status")
            vFromLMTATS = New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\TATS")
            vFromLMUser = New TreeNode("HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\User")
            vFromCUFileLocs = New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\FileLocations")
            vFromCUOptions = New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Options")
            vFromCUSettings = New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Settings")
            vFromCUStatus = New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Status")
            vFromCUTATS = New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\TATS")
            vFromCUUser = New TreeNode("HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\User")

            ' A header line selects the current section; any other line with an "=" is taken as a
            ' value of the last selected section, and lines before the first known header or after
            ' another key's header are skipped.
            For intCounter As Integer = 0 To strReg.Count - 1
                Dim temRegLine As String = strReg.Item(intCounter)
                Dim strTemReadLine As String = temRegLine
                ' Key names ignore case (Mono writes them in lower case): a header in another case
                ' is read as the section's own.
                For Each vSection As TreeNode In {vFromCUMain, vFromCUOptions, vFromCUSettings, vFromCUStatus, vFromCUUser, vFromCUFileLocs, vFromCUTATS, vFromLMMain, vFromLMOptions, vFromLMSettings, vFromLMStatus, vFromLMUser, vFromLMFileLocs, vFromLMTATS}
                    If String.Equals(strTemReadLine, "[" & vSection.Text & "]", StringComparison.OrdinalIgnoreCase) Then strTemReadLine = "[" & vSection.Text & "]"
                Next
                ' Declared without an initializer inside the loop, this variable keeps its value
                ' from the previous pass in VB, which carries the current section from a header
                ' line to the value lines after it.
                Dim vCurrentVar As TreeNode
                If strTemReadLine = "Windows Registry Editor Version 5.00" Then
                    'Ignore this line
                ElseIf strTemReadLine = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor]" Then
                    vCurrentVar = vFromCUMain
                ElseIf strTemReadLine = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Options]" Then
                    vCurrentVar = vFromCUOptions
                ElseIf strTemReadLine = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Settings]" Then
                    vCurrentVar = vFromCUSettings
                ElseIf strTemReadLine = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Status]" Then
                    vCurrentVar = vFromCUStatus
                ElseIf strTemReadLine = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\User]" Then
                    vCurrentVar = vFromCUUser
                ElseIf strTemReadLine = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\FileLocations]" Then
                    vCurrentVar = vFromCUFileLocs
                ElseIf strTemReadLine = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\TATS]" Then
                    vCurrentVar = vFromCUTATS
                ElseIf strTemReadLine = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor]" Then
                    vCurrentVar = vFromLMMain
                ElseIf strTemReadLine = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Options]" Then
                    vCurrentVar = vFromLMOptions
                ElseIf strTemReadLine = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Settings]" Then
                    vCurrentVar = vFromLMSettings
                ElseIf strTemReadLine = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Status]" Then
                    vCurrentVar = vFromLMStatus
                ElseIf strTemReadLine = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\User]" Then
                    vCurrentVar = vFromLMUser
                ElseIf strTemReadLine = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\FileLocations]" Then
                    vCurrentVar = vFromLMFileLocs
                ElseIf strTemReadLine = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\TATS]" Then
                    vCurrentVar = vFromLMTATS
                ElseIf strTemReadLine.StartsWith("[") Then
                    vCurrentVar = Nothing
                ElseIf vCurrentVar Is Nothing OrElse temRegLine.IndexOf("=") < 0 Then
                    'Do nothing
                Else
                    ' Only sections that receive at least one value are tagged with this object.
                    vCurrentVar.Tag = Me
                    ' The text before the first "=" becomes the node text with quotes removed and the
                    ' rest becomes its tooltip: quoted data loses its outer quotes and its escapes, and
                    ' a dword reads as its decimal number. For "Interval"="30" the leaf reads
                    ' Interval, has tooltip 30, and its Name ends in "\Interval".
                    Dim tnTemp As New TreeNode(temRegLine.Substring(0, temRegLine.IndexOf("=")).Replace("""", ""))
                    tnTemp.Tag = Me
                    Dim strData As String = temRegLine.Substring(temRegLine.IndexOf("=") + 1)
                    If strData.Length > 1 AndAlso strData.StartsWith("""") AndAlso strData.EndsWith("""") Then
                        strData = Text.RegularExpressions.Regex.Replace(strData.Substring(1, strData.Length - 2), "\\([\\""])", "$1")
                    ElseIf strData.StartsWith("dword:") Then
                        strData = Convert.ToInt32(strData.Substring(6), 16).ToString
                    End If
                    tnTemp.ToolTipText = strData
                    tnTemp.Name = vCurrentVar.Text & "\" & tnTemp.Text
                    vCurrentVar.Nodes.Add(tnTemp)
                End If
                temRegLine = Nothing
            Next

            ' Subsections are attached only when they hold values, and always in this fixed order
            ' whatever their order in the file.
            If vFromLMFileLocs.Nodes.Count > 0 Then vFromLMMain.Nodes.Add(vFromLMFileLocs)
            If vFromLMOptions.Nodes.Count > 0 Then vFromLMMain.Nodes.Add(vFromLMOptions)
            If vFromLMSettings.Nodes.Count > 0 Then vFromLMMain.Nodes.Add(vFromLMSettings)
            If vFromLMStatus.Nodes.Count > 0 Then vFromLMMain.Nodes.Add(vFromLMStatus)
            If vFromLMTATS.Nodes.Count > 0 Then vFromLMMain.Nodes.Add(vFromLMTATS)
            If vFromLMUser.Nodes.Count > 0 Then vFromLMMain.Nodes.Add(vFromLMUser)

            If vFromCUFileLocs.Nodes.Count > 0 Then vFromCUMain.Nodes.Add(vFromCUFileLocs)
            If vFromCUOptions.Nodes.Count > 0 Then vFromCUMain.Nodes.Add(vFromCUOptions)
            If vFromCUSettings.Nodes.Count > 0 Then vFromCUMain.Nodes.Add(vFromCUSettings)
            If vFromCUStatus.Nodes.Count > 0 Then vFromCUMain.Nodes.Add(vFromCUStatus)
            If vFromCUTATS.Nodes.Count > 0 Then vFromCUMain.Nodes.Add(vFromCUTATS)
            If vFromCUUser.Nodes.Count > 0 Then vFromCUMain.Nodes.Add(vFromCUUser)

            ' The main key is kept when it holds a value or a subsection.
            If vFromLMMain.Nodes.Count > 0 Then vFromLM.Nodes.Add(vFromLMMain)
            If vFromCUMain.Nodes.Count > 0 Then vFromCU.Nodes.Add(vFromCUMain)

            Me.Tree = New TreeView
            ' A hive root with nothing under it is not added, so a file with no recognised values
            ' gives an empty TreeView rather than Nothing.
            If vFromLM.Nodes.Count > 0 Then Me.Tree.Nodes.Add(vFromLM)
            If vFromCU.Nodes.Count > 0 Then Me.Tree.Nodes.Add(vFromCU)
        ' Each load also replaces LV with a new, empty ListView.
        Me.LV = New ListView
        Return Me.Tree
    End Function


    ''' <summary>
    ''' Walks a tree depth-first and writes each tagged node's tooltip into the live registry, under
    ''' the value name given by its text, unless the stored value already matches.
    ''' </summary>
    Public Overrides Sub WriteNode(ByRef nColl As System.Windows.Forms.TreeNodeCollection)
        For Each nd As TreeNode In nColl
            Debug.Print(" ")
            Debug.Print("ND Name: " & nd.Name)
            Debug.Print("ND Tooltip: " & nd.ToolTipText)
            Debug.Print("ND Text: " & nd.Text)
            Debug.Print("ND SelectedImageKey: " & nd.SelectedImageKey)
            ' Untagged nodes are not written, but their children are still visited below.
            If nd.Tag Is Nothing Then
            Else
                Debug.Print("ND Tag: " & nd.Tag.ToString)
                Dim vMeTemp As SettingsBase = CType(nd.Tag, SettingsBase)
            ' Return leaves the whole call, so once a file- or database-sourced node is met, the
            ' remaining nodes of nColl and this node's children are not visited.
            If vMeTemp.Source = Locs.FILE Or vMeTemp.Source = Locs.FromDB Then
                Return
            Else
                Dim vReg As RegistryKey
                ' The hive depends on whether Name contains the HKLM text. The subkey path is
                ' taken from SelectedImageKey starting at "Software", so that key must contain
                ' "Software".
                If nd.Name.IndexOf(HKLM, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' OpenSubKey with True asks for write access and returns Nothing when the key
                    ' does not exist, in which case nothing is written.
                    vReg = Registry.LocalMachine.OpenSubKey(nd.SelectedImageKey.Substring(nd.SelectedImageKey.IndexOf("Software", StringComparison.OrdinalIgnoreCase)), True)
                Else
                    vReg = Registry.CurrentUser.OpenSubKey(nd.SelectedImageKey.Substring(nd.SelectedImageKey.IndexOf("Software", StringComparison.OrdinalIgnoreCase)), True)
                End If

                If vReg Is Nothing Then
                    Debug.Print("vReg nothing")
                Else
                    Dim intAlreadyMatches As Integer  'This code comes close to testing but when diff paths to root, not good.
                    ' A value of 1 means the value is missing or its string form differs from the
                    ' tooltip; 0 means it matches and the write is skipped.
                    If Not vReg.GetValue(nd.Text) Is Nothing Then
                        If vReg.GetValue(nd.Text).ToString = nd.ToolTipText.ToString Then
                            intAlreadyMatches = 0
                        Else
                            intAlreadyMatches = 1
                        End If
                    Else
                        intAlreadyMatches = 1
                    End If

                    If intAlreadyMatches = 1 Then
                        If vReg.GetValue(nd.Text) Is Nothing Then
                        Else
                            Debug.Print("Overwriting: " & vReg.GetValue(nd.Text).ToString & " with: " & nd.ToolTipText.ToString)
                        End If
                        ' SetValue with a string stores the tooltip as a string value, creating
                        ' the name if it is absent.
                        vReg.SetValue(nd.Text, nd.ToolTipText)
                    Else
                        Debug.Print("Setting same " & nd.ToolTipText.ToString & " no write.")
                    End If
                    vReg.Close()

                End If
            End If
            End If


            ' The recursion applies the same rules to every level below this node.
            If nd.Nodes.Count > 0 Then WriteNode(nd.Nodes)
        Next
    End Sub
    ''' <summary>
    ''' Returns the part of a key path after "OlMonitor" with closing brackets removed. For
    ''' "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor\Options]" it gives
    ''' "\Options", and for the main key itself an empty string.
    ''' </summary>
    Public Function GetSubRoot(ByVal strText As String) As String
        Dim strTree As String
        strTree = strText.Substring(strText.IndexOf("OlMonitor") + Len("OlMonitor"))
        strTree = strTree.Replace("]", "")
        Return strTree
    End Function


End Class

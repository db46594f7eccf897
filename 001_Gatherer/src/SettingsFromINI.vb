Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Public Class SettingsFromINI
  Inherits SettingsBase

  ''' <summary>
  ''' Root paths used as the text of the two top-level tree nodes; WriteNode looks for the machine
  ''' path in a node's Name to choose the HKLM section prefix, and treats anything else as HKCU.
  ''' </summary>
  Private Const HKCU As String = "HKEY_CURRENT_USER\Software\BasicScript Program Settings"
  Private Const HKLM As String = "HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings"

  Public FileLocation As String

  Public Declare Auto Function GetPrivateProfileString Lib "kernel32" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpAppName As String, _
      <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, _
      ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer

  ''' <summary>
  ''' Reads one key from one section; returns empty when the path is blank or the API copies zero
  ''' characters, so a missing key with an empty default also yields empty.
  ''' </summary>
  Public Shared Function ProfileGetItem(ByVal sSection As String, _
          ByVal sKeyName As String, ByVal sDefValue As String, _
          ByVal sIniFile As String) As String

    Dim sRet As New System.Text.StringBuilder(4096)
    Dim lRet As Long
    Dim lSize As Long
    If Trim(sIniFile) = "" Then Return ""
    ' The buffer holds 4096 characters and that size is passed as nSize, so the API truncates
    ' longer values to fit.
    sRet.Length = 4096
    lSize = sRet.Length
    lRet = GetPrivateProfileString(sSection, sKeyName, sDefValue, sRet, CInt(lSize), _
                                          sIniFile)
    If lRet > 0 Then
      ProfileGetItem = sRet.ToString
    Else
      ProfileGetItem = ""
    End If
  End Function

  Public Sub New(Optional strFileLoc As String = "")

    ' Marks this base as INI-backed; WriteNode stops on bases whose Source is 0 or 1.
    Source = Locs.INI

    If strFileLoc = "" Then
      strFileLoc = GetINIFileLoc()
    End If

    ' A missing file leaves FileLocation empty and skips registration in SetCol, so LoadSettings
    ' on this object returns Nothing.
    If File.Exists(strFileLoc) Then
      FileLocation = strFileLoc
      Name = IO.Path.GetFileName(FileLocation)
    Else
      Debug.Print("Could not find ini file.")
      Exit Sub
    End If

    ' Loops until the name is unique among registered bases; each clash rebuilds the candidate
    ' from the original name and the counter, so with app.ini and app1.ini already registered the
    ' tries are app.ini, app1.ini, app2.ini; a name without a dot gets the number at the end.
    Dim blnGo As Boolean = True

    Dim intCounter As Integer = 1
    Dim strName As String = Name
    Do
      'check to see if there are any existing setbases
      If SetCol.Count > 0 Then
        For Each MySBase As SettingsBase In SetCol
          Debug.Print("Setttings base " & MySBase.Name)
          If MySBase.Name = strName Then
            If strName.IndexOf(".") > 0 Then
              strName = IO.Path.GetFileNameWithoutExtension(Name) & intCounter.ToString & IO.Path.GetExtension(Name)
            Else
              strName = Name & intCounter.ToString
            End If

            Exit For
          ElseIf MySBase Is SetCol(SetCol.Count) Then
            blnGo = False
          End If
        Next
      Else
        blnGo = False
      End If

      intCounter += 1
    Loop While blnGo

    Name = strName
    SetCol.Add(Me)

  End Sub

  ''' <summary>
  ''' Builds the tree in one pass: a header selects or creates the HKCU or HKLM root, then its
  ''' single OlMonitor child, whose ToolTipText is reset to the current section path and acts as the
  ''' cursor for the key lines that follow.
  ''' </summary>
  Public Overrides Function LoadSettings() As System.Windows.Forms.TreeView
    If FileLocation = "" Then Return Nothing
    If IO.File.Exists(FileLocation) = False Then Return Nothing

    Dim strList As List(Of String) = GetINIFileText(FileLocation)
    If strList Is Nothing Then Return Nothing
    Dim aNode As TreeNode
    Dim trList As New List(Of TreeNode)
    'Need to cycle through the strings for HKCU lines, build treenode
    '2 line for hklm, append hklm to currentuser
    For x As Integer = 0 To strList.Count - 1
      ' Lines with a bracket but no HK fall to the last branch and are skipped; key lines seen
      ' before any header find aNode empty and are ignored.
      If strList(x).IndexOf("[") >= 0 AndAlso strList(x).IndexOf("HK") >= 0 Then
        'is a header line
        Dim strText As String = strList(x)
        Dim strRoot As String

        ' HKCU must appear after the first character, normally after the bracket; every other
        ' header maps to the machine root.
        If strText.IndexOf("HKCU") > 0 Then
          strRoot = HKCU
        Else
          strRoot = HKLM
        End If

        If trList.Count < 1 Then
          'start treenode tree
          Dim NewNode As New TreeNode
          NewNode.Text = strRoot
          NewNode.Tag = Me
          aNode = NewNode
          trList.Add(NewNode)
        Else
          'look for root
          Dim bAdded As Boolean = False
          For Each ND As TreeNode In trList
            If ND.Text = strRoot Then
              bAdded = True
              aNode = ND
              Exit For
            End If
          Next
          If Not bAdded Then
            Dim NewNode As New TreeNode
            NewNode.Text = strRoot
            NewNode.Tag = Me
            aNode = NewNode
            trList.Add(NewNode)
          End If
        End If

        If aNode.Nodes.Count > 0 Then
          'look for next node
          For Each tNode As TreeNode In aNode.Nodes
            If tNode.Text = strRoot & "\OlMonitor" Then
              aNode = tNode
              Exit For
            End If
          Next
        Else
          'add OLMonitor
          Dim bNode As New TreeNode(strRoot & "\OlMonitor")
          bNode.Tag = Me
          aNode.Nodes.Add(bNode)
          aNode = bNode
        End If

        ' Example: header [HKCUOlMonitorRules] gives GetSubRoot Rules, so the cursor becomes the
        ' user root path plus \OlMonitor\Rules.
        aNode.ToolTipText = aNode.Text & "\" & GetSubRoot(strList(x))
        strText = Nothing
      ElseIf strList(x).IndexOf("[") = -1 Then
        'not a header line so child maybe
        Dim bFound As Boolean = False
        Dim trNode As TreeNode
        If aNode Is Nothing Then
          Debug.Print("No nodes to search on this")
        Else
          ' Sections are matched by Text against the cursor, so a section named in several headers
          ' keeps collecting its keys in one node.
          For Each tNode As TreeNode In aNode.Nodes
            If tNode.Text = aNode.ToolTipText Then
              bFound = True
              trNode = tNode    'set the treenode to add attributes to
              Exit For
            End If
          Next
          If strList(x).IndexOf("ColumnW") >= 0 Then Debug.Print("Found")
          If bFound = False Then
            'add new node to aNode
            Dim subNode As New TreeNode(aNode.ToolTipText)
            Dim strAttr As String = strList(x)
            If strAttr.IndexOf("=") >= 0 Then
              ' Each key node carries what WriteNode needs: Text is the key, ToolTipText the value
              ' after the first equals sign, Name the section path plus key, and SelectedImageKey
              ' the section path.
              Dim attrNode As New TreeNode(strAttr.Substring(0, strAttr.IndexOf("=")))
              attrNode.Tag = Me
              attrNode.ToolTipText = strAttr.Substring(strAttr.IndexOf("=") + 1)
              attrNode.Name = aNode.ToolTipText & "\" & attrNode.Text
              attrNode.SelectedImageKey = aNode.ToolTipText
              subNode.Nodes.Add(attrNode)
            Else
              Debug.Print("Invalid ini file entry: " & strList(x))
            End If
            strAttr = Nothing

            aNode.Nodes.Add(subNode)
          Else
            'node found for subroot
            Dim strVal As String = strList(x)
            If strList(x).IndexOf("=") > 0 Then
              Dim attrNode As New TreeNode(strVal.Substring(0, strVal.IndexOf("=")))
              attrNode.Tag = Me
              attrNode.ToolTipText = strVal.Substring(strVal.IndexOf("=") + 1)
              attrNode.Name = aNode.ToolTipText & "\" & attrNode.Text
              attrNode.SelectedImageKey = aNode.ToolTipText
              trNode.Nodes.Add(attrNode)
            Else
              Debug.Print("Invalid ini file entry: " & strList(x))
            End If

            strVal = Nothing
          End If
        End If
      Else
        'unknown node
        Debug.Print("Weird header encountered.")
        Continue For

      End If
    Next

    'add each node to treeview
    Tree = New TreeView
    For Each ND As TreeNode In trList
      Tree.Nodes.Add(ND)
    Next
    LV = New ListView
    Return Tree
  End Function

  ''' <summary>
  ''' Walks the collection recursively and writes every key node back through INIWrite; root,
  ''' OlMonitor and section nodes lack Tag, Name or SelectedImageKey and are only descended into.
  ''' </summary>
  Public Overrides Sub WriteNode(ByRef nColl As System.Windows.Forms.TreeNodeCollection)
    'currently this writes all node values to appropriate ini file or section
    'each node(i.e. subroot) should contain the attribute nodes
    For Each aNode As TreeNode In nColl
      Debug.Print(" ")
      Debug.Print("ND Name: " & aNode.Name)
      Debug.Print("ND Tooltip: " & aNode.ToolTipText)
      Debug.Print("ND Text: " & aNode.Text)
      Debug.Print("ND SelectedImageKey: " & aNode.SelectedImageKey)

      If aNode.Tag Is Nothing Or aNode.Name = "" Or aNode.SelectedImageKey = "" Then
        GoTo nextNode
      End If
      Debug.Print("ND Tag: " & aNode.Tag.ToString)
      Dim sBase As SettingsBase = aNode.Tag
      ' Exit Sub here and below ends the loop at this level only; a recursive caller continues
      ' with its next sibling.
      If sBase.Source = Locs.HKCU Or sBase.Source = Locs.HKLM Then
        Exit Sub
      End If

      'key(i.e. section/subroot) is aNode.SelectedImageKey
      If aNode.Name = "" Or aNode.SelectedImageKey = "" Then
        Debug.Print("No values in key.")
        Exit Sub
      End If

      Dim strBranch As String
      Dim strKey As String
      Dim strName As String

      'check if current user or local machine
      If aNode.Name.IndexOf(HKLM) >= 0 Then
        strKey = "HKLM"
      Else
        strKey = "HKCU"
      End If

      If aNode.Name.IndexOf("OlMonitor") >= 0 Then
        strBranch = "OlMonitor"
      Else
        Debug.Print("OlMonitor not found in keyname?")
        Exit Sub
      End If
      ' Example: SelectedImageKey ending in \OlMonitor\Rules, Text Enabled and ToolTipText 1 under
      ' the machine root writes Enabled=1 to section HKLMOlMonitorRules, the form the loader's
      ' headers parse.
      strName = aNode.SelectedImageKey.Substring(aNode.SelectedImageKey.LastIndexOf("\") + 1)  'last node


      If strName = "" Then
        Debug.Print("No branch found")
        Exit Sub
      End If

      Debug.Print("Branch: " & strName)
      strKey = strKey & strBranch & strName
      strBranch = aNode.Text        'rule/attribute
      strName = aNode.ToolTipText   'value

      Debug.Print("Write to section: " & strKey)
      Debug.Print(strBranch & "=" & strName)

      INIAccess.INIWrite(FileLocation, strKey, strBranch, strName)

nextNode:

      ' Children are visited even when this node was skipped, which is how key nodes below the
      ' structural nodes are reached.
      If aNode.Nodes.Count > 0 Then WriteNode(aNode.Nodes)

    Next
  End Sub


  'used to retrieve the treename from the ini containing the extras
  '  after subroot in treview text
  Public Function GetSubRoot(strText As String) As String
    ' Takes everything after the first OlMonitor and drops closing brackets.
    Dim s As String = strText.Substring(strText.IndexOf("OlMonitor") + Len("OlMonitor"))
    s = s.Replace("]", "")
    Return s

  End Function

  'used to retrieve the inifileloc
  Public Shared Function GetINIFileLoc() As String
    Return Path.GetINIFileLoc()
  End Function

  'reads every non-blank line of the ini
  Private Function GetINIFileText(ByVal strFileLocation As String) As List(Of String)
    If strFileLocation = "" Then Return Nothing
    If Not IO.File.Exists(strFileLocation) Then Return Nothing

    Dim strData As New List(Of String)
    Dim sr As New IO.StreamReader(strFileLocation)
    Do Until sr.Peek = -1
      Dim strRead As String = sr.ReadLine
      If Not strRead.Trim = "" Then strData.Add(strRead)
    Loop
    sr.Close()
    Return strData
  End Function

End Class

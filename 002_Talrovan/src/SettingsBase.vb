Imports Microsoft.Win32
Imports System.Windows.Forms
Imports Talrovan.SettingsBase

''' <summary>
''' Base class for one settings source: it keeps that source's registry root, location and name,
''' mirrors the registry keys into a TreeView, writes edited values back from that tree, and exports
''' the tree as .reg or .ini lines. The Shared helpers resolve keys, values and folders without an
''' instance.
''' </summary>
Public Class SettingsBase
    'Parent class for settings collections.

    Public Shared Event SBError(ByVal sMsg As String, ByRef ex As Exception)
    ''' <summary>
    ''' Instance methods raise SBInsError and Shared methods raise SBError, because a Shared method
    ''' has no instance to raise an instance event on; SBErrorHandler handles both, and every method
    ''' that raises one then falls out of its Try, so a Function returns its type's default (Nothing
    ''' or False).
    ''' </summary>
    Public Event SBInsError(ByVal sMsg As String, ByRef ex As Exception)

    ''' <summary>
    ''' These full paths, hive name included, are never opened directly; they are matched with
    ''' IndexOf against node Name or Text, which hold RegistryKey.Name values starting with the
    ''' hive, to tell machine entries from user entries.
    ''' </summary>
    Public Const HKCU As String = "HKEY_CURRENT_USER\Software\BasicScript Program Settings"
    Public Const HKLM As String = "HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings"
    Public Const HKCUCERNER As String = "HKEY_CURRENT_USER\Software\VB and VBA Program Settings"
    Public Const HKLMCERNER As String = "HKEY_LOCAL_MACHINE\Software\VB and VBA Program Settings"

    ''' <summary>
    ''' Values for the LabSystem parameters; only CERNER switches to the other settings path, and
    ''' any other string, including SUNQUEST, HMS and CPL, takes the default path.
    ''' </summary>
    Public Const SUNQUEST As String = "Sunquest"
    Public Const CERNER As String = "Cerner"
    Public Const HMS As String = "HMS"
    Public Const CPL As String = "CPL"

    Private Const CSIDL_COMMON_DOCUMENTS As Int64 = 46
    Public Const CSIDL_COMMON_DESKTOPDIRECTORY As Int32 = &H19

    ''' <summary>
    ''' The caller ignores the returned code and judges success only by whether the StringBuilder
    ''' buffer came back empty.
    ''' </summary>
    <Runtime.InteropServices.DllImport("shell32.dll")> Private Shared Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Int32, ByVal hToken As IntPtr, ByVal dwFlags As UInt32, ByVal pszPath As System.Text.StringBuilder) As Int32
    End Function

    ''' <summary>
    ''' Only Reg and Ini have branches in TreeViewToRegFile, RecurWalk and the extension step of
    ''' BackupToFile, where a missing extension with Xml makes it return False.
    ''' </summary>
    Public Enum FileType
        Reg = 0
        Ini = 1
        Xml = 3
    End Enum

    ''' <summary>
    ''' Get and Set helpers act only on HKCU and HKLM; WriteNode treats FILE and INI as sources with
    ''' no registry behind them and writes nothing for them.
    ''' </summary>
    Public Enum Locs
        HKCU
        HKLM
        INI
        [FILE]
        UNKNOWN
        USERCONFIG
        HKCUCERNER
        HKLMCERNER
        FromDB
    End Enum

    Public KeyRoot As RegistryKey
    Public Source As String
    ''' <summary>
    ''' Read back by WriteNode through each leaf node's Tag, so it must be set before WriteSettings
    ''' runs.
    ''' </summary>
    Public Location As Locs
    Public Name As String
    Public IsSelected As Boolean = False
    Public Backup As Boolean = True
    ''' <summary>
    ''' Used by BackupToFile when it is given an empty path; if both are empty the backup returns
    ''' False.
    ''' </summary>
    Public BackupPath As String
    Public Found As Boolean = False
    ''' <summary>
    ''' Set by LoadSettings and required by BackupToFile, which returns False while it is Nothing.
    ''' </summary>
    Public Tree As TreeView
    Public LV As ListView

    ''' <summary>
    ''' Shared, so every instance in the process sees the same collection.
    ''' </summary>
    Public Shared SetCol As New Collection

    ''' <summary>
    ''' Routes both events to HandledExceptionManager.ShowDialog with the message only; the
    ''' exception argument is not passed on.
    ''' </summary>
    Public Sub SBErrorHandler(ByVal sMsg As String, ByRef ex As Exception) Handles Me.SBError, Me.SBInsError
        HandledExceptionManager.ShowDialog(sMsg, "Unknown", "Notifiy")
    End Sub

    ''' <summary>
    ''' Opens a read-only key under the settings path for the lab system, and if that is missing,
    ''' under its OlMonitor subfolder. sKeyName is appended with no separator, so it must start with
    ''' a backslash: "\Lab" gives "Software\...Settings\Lab". Returns Nothing when neither key
    ''' exists or Root is not HKCU or HKLM.
    ''' </summary>
    Public Shared Function GetOlMonitorRegKey(ByVal sKeyName As String, ByVal Root As Locs, Optional ByVal LabSystem As String = SUNQUEST) As RegistryKey
        Dim vPath As String
        Dim vReg As RegistryKey
        Try
            Select Case LabSystem
                Case CERNER
                    vPath = "Software\VB and VBA Program Settings"
                Case Else
                    vPath = "Software\BasicScript Program Settings"
            End Select
            'Try the new folder for DO1/2 funcs location
            Select Case Root
                Case Locs.HKCU
                    vReg = Registry.CurrentUser.OpenSubKey(vPath & sKeyName)
                Case Locs.HKLM
                    vReg = Registry.LocalMachine.OpenSubKey(vPath & sKeyName)
                ' Unsupported roots return at once, without trying the OlMonitor fallback.
                Case Else
                    Debug.Print("Needed overload here")
                    Return Nothing
            End Select
            ' Second try: the same key name one level down, under the OlMonitor subfolder.
            If vReg Is Nothing Then
                Select Case LabSystem
                    Case CERNER
                        vPath = "Software\VB and VBA Program Settings\OlMonitor"
                    Case Else
                        vPath = "Software\BasicScript Program Settings\OlMonitor"
                End Select
                Select Case Root
                    Case Locs.HKCU
                        vReg = Registry.CurrentUser.OpenSubKey(vPath & sKeyName)
                        Return vReg
                    Case Locs.HKLM
                        vReg = Registry.LocalMachine.OpenSubKey(vPath & sKeyName)
                        Return vReg
                    Case Else
                        Debug.Print("Needed overload here")
                        Return Nothing
                End Select
            End If
            Return vReg
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetOlMonitorRegKey: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads one value from sOlMonBranch, trying the settings path and then its OlMonitor
    ''' subfolder; here the branch is joined with "\", unlike in GetOlMonitorRegKey. Returns "" when
    ''' the root is unsupported or neither key exists, Nothing when the value name is absent, and
    ''' Nothing after SBError on any exception.
    ''' </summary>
    Public Shared Function GetOlMonitorRegValue(ByVal sOlMonBranch As String, ByVal sKeyName As String, ByVal Root As Locs, Optional ByVal LabSystem As String = SUNQUEST) As String
        Dim sVal As String
        Dim sPath As String
        Dim Reg As RegistryKey
        Try
            Select Case LabSystem
                Case CERNER
                    sPath = "Software\VB and VBA Program Settings"
                Case Else
                    sPath = "Software\BasicScript Program Settings"
            End Select
            'Try the new folder for DO1/2 funcs location
            Select Case Root
                Case Locs.HKCU
                    Reg = Registry.CurrentUser.OpenSubKey(sPath & "\" & sOlMonBranch)
                Case Locs.HKLM
                    Reg = Registry.LocalMachine.OpenSubKey(sPath & "\" & sOlMonBranch)
                Case Else
                    Debug.Print("Needed overload here")
                    Return ""
            End Select
            If Reg Is Nothing Then
                Select Case LabSystem
                    Case CERNER
                        sPath = "Software\VB and VBA Program Settings\OlMonitor"
                    Case Else
                        sPath = "Software\BasicScript Program Settings\OlMonitor"
                End Select
                Select Case Root
                    Case Locs.HKCU
                        Reg = Registry.CurrentUser.OpenSubKey(sPath & "\" & sOlMonBranch)
                    Case Locs.HKLM
                        Reg = Registry.LocalMachine.OpenSubKey(sPath & "\" & sOlMonBranch)
                    Case Else
                        Debug.Print("Needed overload here")
                        Return ""
                End Select
                If Reg Is Nothing Then
                    Return ""
                End If
            End If
            ' GetValue returns Object and is converted to String on assignment, so a DWORD comes
            ' back as its decimal text, while a value that cannot convert to String ends in the
            ' Catch.
            sVal = Reg.GetValue(sKeyName)
            Return sVal
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetOlMonitorRegValue: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes sVal as a string value into an existing branch key, found by the same two-path search
    ''' but opened writable. It never creates keys, so a missing branch returns False. After
    ''' writing, it reads the value back and compares it before reporting success.
    ''' </summary>
    Public Shared Function SetOlMonitorRegValue(ByVal sOlMonBranch As String, ByVal sKeyName As String, ByVal Root As Locs, ByVal sVal As String, Optional ByVal LabSystem As String = SUNQUEST) As Boolean
        Dim vCurrVal As String
        Dim sPath As String
        Dim Reg As RegistryKey
        Try
            ' In VB, comparing a String with Nothing is also True for "", so empty branch names,
            ' value names or values are rejected as well.
            If (sOlMonBranch = Nothing) Or (sKeyName = Nothing) Or (sVal = Nothing) Then
                Return False
            End If
            Select Case LabSystem
                Case CERNER
                    sPath = "Software\VB and VBA Program Settings"
                Case Else
                    sPath = "Software\BasicScript Program Settings"
            End Select
            'Try the new folder for DO1/2 funcs location
            Select Case Root
                Case Locs.HKCU
                    Reg = Registry.CurrentUser.OpenSubKey(sPath & "\" & sOlMonBranch, True)
                Case Locs.HKLM
                    Reg = Registry.LocalMachine.OpenSubKey(sPath & "\" & sOlMonBranch, True)
                Case Else
                    Return False
            End Select
            If Reg Is Nothing Then
                Select Case LabSystem
                    Case CERNER
                        sPath = "Software\VB and VBA Program Settings\OlMonitor"
                    Case Else
                        sPath = "Software\BasicScript Program Settings\OlMonitor"
                End Select
                Select Case Root
                    Case Locs.HKCU
                        Reg = Registry.CurrentUser.OpenSubKey(sPath & "\" & sOlMonBranch, True)
                    Case Locs.HKLM
                        Reg = Registry.LocalMachine.OpenSubKey(sPath & "\" & sOlMonBranch, True)
                    Case Else
                        Return False
                End Select
                If Reg Is Nothing Then
                    Return False
                End If
            End If

            'access vs require admin to set  HKLM URGH on why,
            Select Case Root
                Case Locs.HKCU

                Case Locs.HKLM
                    ' The returned security descriptor is discarded; any exception from reading it
                    ' goes to the Catch, and the function returns False.
                    Reg.GetAccessControl(System.Security.AccessControl.AccessControlSections.All)
            End Select

            ' The old value is read only for the debug trace and does not affect what is written.
            vCurrVal = Reg.GetValue(sKeyName) 'for start, just to see what we are overwriting
            Debug.Print("SetOlMonitorRegValue: " & "prev val for " & sKeyName & "-" & vCurrVal & ". New: " & sVal)
            Reg.SetValue(sKeyName, sVal)
            ' The read-back check turns a silent mismatch into an SBError event and a False
            ' result.
            vCurrVal = Reg.GetValue(sKeyName) ' just to check
            If vCurrVal = sVal Then
                Return True
            Else
                RaiseEvent SBError("SetOlMonitorRegValue setting did not stick.", New Exception)
                Debug.Print("SetOlMonitorRegValue: possible fail to set key: " & sKeyName)
                Return False
            End If
        Catch ex As Exception
            RaiseEvent SBError("Error in: SetOlMonitorRegValue: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Opens the default settings path under one hive and replaces Tree and LV with new controls
    ''' holding a single root node. The root's Text is the full key name, e.g.
    ''' "HKEY_CURRENT_USER\Software\BasicScript Program Settings", and its Name is left empty.
    ''' Returns Nothing when the key does not exist.
    ''' </summary>
    Public Overridable Function LoadSettings() As TreeView
        Dim sPath As String
        Dim baseNode As TreeNode
        Dim vReg As RegistryKey

        Try
            sPath = "Software\BasicScript Program Settings"
            Select Case Source
                Case Locs.HKCU
                    vReg = Registry.CurrentUser.OpenSubKey(sPath)
                Case Locs.HKLM
                    vReg = Registry.LocalMachine.OpenSubKey(sPath)
                Case Else
                    Debug.Print("Needed overload here")
                    Return Nothing
            End Select
            If vReg Is Nothing Then Return Nothing
            baseNode = New TreeNode(vReg.Name)
            ' CreateNodes fills the root in place and returns the same node, so reassigning keeps
            ' the reference unchanged.
            baseNode = CreateNodes(baseNode, vReg)
            vReg.Close()
            Me.Tree = New TreeView
            Me.Tree.Nodes.Add(baseNode)
            Me.LV = New ListView
            Return Me.Tree
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: LoadSettings: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Depth first: each subkey becomes a branch node whose Text is the full key name and whose
    ''' Name stays empty, and its own values are added before its subkeys, as a .reg file lists
    ''' them. Each value becomes a leaf with Text as the value name, Tag as this instance,
    ''' ToolTipText as the data, Name as key path plus "\" plus value name, and SelectedImageKey as
    ''' the key path. WriteNode and RecurWalk rely on exactly these fields.
    ''' </summary>
    Public Overridable Function CreateNodes(ByVal vParentNode As TreeNode, ByVal vRegKey As RegistryKey) As TreeNode

        Dim sKeyName As String
        Dim vBranchNode As TreeNode
        Dim vNextReg As RegistryKey
        Dim sValueName As String

        Try
            For Each sKeyName In vRegKey.GetSubKeyNames()
                Try
                    ' ExecuteKey gives read-only access, so building the tree never needs write
                    ' rights.
                    vNextReg = vRegKey.OpenSubKey(sKeyName, RegistryKeyPermissionCheck.Default, Security.AccessControl.RegistryRights.ExecuteKey)
                    vBranchNode = New TreeNode(vNextReg.Name)

                    For Each sValueName In vNextReg.GetValueNames
                        ' Binary and multi-string data have no text form here, so such a value is
                        ' left out rather than its whole key.
                        If TypeOf vNextReg.GetValue(sValueName) Is Array Then Continue For
                        vBranchNode.Nodes.Add(sValueName)
                        vBranchNode.Nodes(vBranchNode.Nodes.Count - 1).Tag = Me 'could be empty by default
                        ' The data is stored as text, so a DWORD 5 becomes "5"; this tooltip is
                        ' what WriteNode writes back and what the exports print.
                        vBranchNode.Nodes(vBranchNode.Nodes.Count - 1).ToolTipText = vNextReg.GetValue(sValueName)
                        vBranchNode.Nodes(vBranchNode.Nodes.Count - 1).Name = vNextReg.ToString & "\" & sValueName
                        ' SelectedImageKey holds the owning key path, not an image; WriteNode cuts
                        ' the subkey path from it.
                        vBranchNode.Nodes(vBranchNode.Nodes.Count - 1).SelectedImageKey = vNextReg.ToString
                    Next
                    vBranchNode = CreateNodes(vBranchNode, vNextReg)
                    vNextReg.Close()
                    vParentNode.Nodes.Add(vBranchNode)
                Catch secEx As Security.SecurityException
                    'cant get to something, just go on
                Catch innerEx As Exception
                End Try
            Next
            Return vParentNode
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: CreateNodes: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search for the first node whose Name contains strText at a position after the
    ''' first character. A node whose Name is exactly strSkip is not returned, but its children are
    ''' searched instead. Children of a returned node are never searched. Returns Nothing when
    ''' nothing matches.
    ''' </summary>
    Public Function FindNode(ByVal strText As String, ByVal pCollection As TreeNodeCollection, Optional ByVal strSkip As String = "") As TreeNode
        Dim vNode As TreeNode
        Dim rNode As TreeNode
        Try
            For Each vNode In pCollection
                If vNode.Name Is Nothing Then
                ElseIf vNode.Name.IndexOf(strText, StringComparison.OrdinalIgnoreCase) > 0 Then  'find matches for name 
                    If strSkip <> "" Then
                        Debug.Print("check" & strSkip)
                        If strSkip = vNode.Name Then
                            rNode = FindNode(strText, vNode.Nodes, strSkip)
                        Else
                            rNode = vNode
                        End If
                    Else
                        rNode = vNode
                    End If
                ElseIf vNode.GetNodeCount(False) > 0 Then
                    rNode = FindNode(strText, vNode.Nodes, strSkip)
                End If
                ' rNode is not cleared between siblings, so the loop stops at the first match
                ' found at any depth.
                If rNode Is Nothing Then
                Else
                    Exit For
                End If
            Next
            Return rNode
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: FindNode: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Starts at the children of each top node, because the root node made by LoadSettings is a
    ''' branch with no Tag. WriteNode reports its own failures through SBInsError, so True here only
    ''' means the walk ended.
    ''' </summary>
    Public Overridable Function WriteSettings(ByRef TV As TreeView) As Boolean
        Dim vNode As TreeNode
        Try
            For Each vNode In TV.Nodes
                WriteNode(vNode.Nodes)
            Next
            Return True
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: WriteSettings: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the export lines: a .reg header and blank line for Reg, no header for Ini, then
    ''' RecurWalk's lines. Roots made by LoadSettings have an empty Name, so no line is written for
    ''' them and output starts with their children. Returns Nothing after an error, which
    ''' BackupToFile checks for.
    ''' </summary>
    Public Overridable Function TreeViewToRegFile(ByVal tv As TreeView, ByVal FileType As FileType) As List(Of String)
        Dim outLines As List(Of String)
        Dim vNode As TreeNode
        Try
            outLines = New List(Of String)
            Select Case FileType
                Case Talrovan.SettingsBase.FileType.Ini
                Case Talrovan.SettingsBase.FileType.Reg
                    outLines.Add("Windows Registry Editor Version 5.00")
                    outLines.Add("")
            End Select
            For Each vNode In tv.Nodes
                Debug.Print(vNode.Name)
                If vNode.Name <> "" Then
                    outLines.Add(vNode.Name)
                Else
                End If
                If vNode.Nodes.Count > 0 Then
                    RecurWalk(vNode.Nodes, outLines, FileType)
                End If
            Next
            Return outLines
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: TreeViewToRegFile: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Branch nodes are told from leaves by an empty Name. A branch emits a section header and a
    ''' leaf emits a name=data line. Blank lines go after a header whose first child is another
    ''' branch, and after the last node of a collection when that node has no children.
    ''' </summary>
    Private Function RecurWalk(ByVal tColl As TreeNodeCollection, ByRef ls As List(Of String), ByVal FileType As FileType) As TreeNode
        Dim n As TreeNode
        Dim s As String
        Dim tn As TreeNode
        Try
            For Each n In tColl
                If n.Name Is Nothing Then
                    Debug.Print("what is?  Text: " & n.Text & " TT: " & n.ToolTipText)
                Else
                    Debug.Print("Add Name:" & n.Name & " Text: " & n.Text & " TT: " & n.ToolTipText)
                    If n.Name = "" Then
                        Select Case FileType
                            Case SettingsBase.FileType.Ini
                                ' Ini header example: Text
                                ' "HKEY_LOCAL_MACHINE\Software\BasicScript Program
                                ' Settings\OlMonitor\Lab\Main" is cut from the last "\OlMonitor"
                                ' plus one to "OlMonitor\Lab\Main", loses its backslashes and
                                ' becomes "[HKLMOlMonitorLabMain]". Without "\OlMonitor",
                                ' LastIndexOf gives -1, so the whole Text is kept.
                                If n.Text.IndexOf(HKLM) >= 0 Then
                                    s = n.Text.Substring(n.Text.LastIndexOf("\OlMonitor") + 1)
                                    s = s.Replace("\", "")
                                    s = "HKLM" & s
                                    s = "[" & s & "]"
                                ElseIf n.Text.IndexOf(HKCU) >= 0 Then
                                    s = n.Text.Substring(n.Text.LastIndexOf("\OlMonitor") + 1)
                                    s = s.Replace("\", "")
                                    s = "HKCU" & s
                                    s = "[" & s & "]"
                                Else
                                    Debug.Print("Neither?")
                                End If
                                ls.Add(s)
                            Case SettingsBase.FileType.Reg
                                ' Reg headers use the full key name as stored in Text, so the hive
                                ' prefix is already present.
                                ls.Add("[" & n.Text & "]")
                        End Select

                    Else
                        Select Case FileType
                            Case SettingsBase.FileType.Ini
                                ls.Add(n.Text & "=" & n.ToolTipText)
                            Case SettingsBase.FileType.Reg
                                ' Reg value lines quote the name and data; for the value Port with
                                ' data 80 this gives "Port"="80", so every value is exported as a
                                ' string.
                                ls.Add("""" & n.Text & """" & "=" & """" & n.ToolTipText.Replace("\", "\\").Replace("""", "\""") & """")
                        End Select
                    End If
                    If n.GetNodeCount(False) > 0 Then
                        If n.Nodes(0).Name = "" Then
                            Debug.Print("add space")
                            ls.Add("")
                        End If
                        tn = RecurWalk(n.Nodes, ls, FileType)
                    Else
                        If n.NextNode Is Nothing Then
                            Debug.Print("add a space")
                            ls.Add("")
                        End If
                    End If
                End If
                If tn Is Nothing Then
                Else
                    Exit For
                End If
            Next
            Return tn
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: RecurWalk: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes each leaf's tooltip back to the key named in its SelectedImageKey, but only when the
    ''' stored value is missing or its text differs. Branch nodes carry no Tag and are only walked
    ''' through. The hive is HKLM when the node Name contains the HKLM path and HKCU otherwise.
    ''' </summary>
    Public Overridable Sub WriteNode(ByRef nColl As TreeNodeCollection)
        Dim vNode As TreeNode
        Dim vSB As SettingsBase
        Dim vReg As RegistryKey

        Try
            For Each vNode In nColl
                Debug.Print(" ")
                Debug.Print("ND Name: " & vNode.Name)
                Debug.Print("ND Tooltip: " & vNode.ToolTipText)
                Debug.Print("ND Text: " & vNode.Text)
                Debug.Print("ND SelectedImageKey: " & vNode.SelectedImageKey)
                If vNode.Tag Is Nothing Then
                Else
                    Debug.Print("ND Tag: " & vNode.Tag.ToString)
                    vSB = vNode.Tag
                    ' Exit Sub leaves the whole current collection, so the remaining siblings of a
                    ' FILE or INI leaf are neither written nor descended into.
                    If vSB.Location = Locs.FILE Or vSB.Location = Locs.INI Then Exit Sub
                    If vNode.Name.IndexOf(HKLM, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' The key path is cut from "Software" onward;
                        ' "HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor\Lab"
                        ' becomes "Software\BasicScript Program Settings\OlMonitor\Lab", opened
                        ' writable.
                        vReg = Registry.LocalMachine.OpenSubKey(vNode.SelectedImageKey.Substring(vNode.SelectedImageKey.IndexOf("Software", StringComparison.OrdinalIgnoreCase)), True)
                    Else
                        vReg = Registry.CurrentUser.OpenSubKey(vNode.SelectedImageKey.Substring(vNode.SelectedImageKey.IndexOf("Software", StringComparison.OrdinalIgnoreCase)), True)
                    End If
                    If vReg Is Nothing Then
                        Debug.Print("WriteNode: vReg nothing")
                    Else
                        ' Comparing ToString text means a DWORD 5 and the tooltip "5" count as
                        ' equal, so unchanged values cause no write.
                        If vReg.GetValue(vNode.Text) Is Nothing OrElse vReg.GetValue(vNode.Text).ToString <> vNode.ToolTipText.ToString Then
                            If vReg.GetValue(vNode.Text) Is Nothing Then
                            Else
                                Debug.Print("Overwriting: " & vReg.GetValue(vNode.Text).ToString & " with: " & vNode.ToolTipText.ToString)
                            End If
                            vReg.SetValue(vNode.Text, vNode.ToolTipText)
                        Else
                            Debug.Print("Setting same " & vNode.ToolTipText.ToString & " no write.")
                        End If
                        vReg.Close()
                    End If

                End If

                ' Recursion follows the tree's shape, so nested keys are written depth first in
                ' tree order.
                If vNode.Nodes.Count > 0 Then
                    WriteNode(vNode.Nodes)
                End If
            Next
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: WriteNode: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tries PROGRAMFILES(X86) first, which exists only on 64-bit Windows, then PROGRAMFILES. A
    ''' missing variable returns Nothing, and Nothing &lt;&gt; "" is False in VB, so the next step
    ''' runs.
    ''' </summary>
    Public Shared Function SGetProgFilesDir() As String
        'Vbg doesn't have a constant for PF (x86) :(
        Dim sDir As String

        Try
            ''If you want to be really safe, replace w the win.i PInvoke getfolder;
            sDir = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)")
            If sDir <> "" Then
                Return sDir
            End If

            sDir = Environment.GetEnvironmentVariable("PROGRAMFILES")
            If sDir <> "" Then
                Return sDir
            End If

            sDir = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            If sDir <> "" Then
                Return sDir
            End If

        Catch ex As Exception
            RaiseEvent SBError("Error in: GetProgFilesDir: " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Asks the shell for the common documents folder through a 300-character buffer. If that comes
    ''' back blank, it reads "Common Documents" from Explorer's User Shell Folders key; GetValue
    ''' expands environment variables in such values by default. A missing key leads to the Catch,
    ''' SBError and a Nothing result.
    ''' </summary>
    Public Shared Function SGetCommonDocumentsFolder() As String
        '-COMMON_DOCUMENTS in VBG under win XP seems to return common settings doc folder, which is wrong
        Try
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(300)
            Dim intReturn As Int32 = SHGetFolderPath(Nothing, CSIDL_COMMON_DOCUMENTS, Nothing, 0, sb)
            Dim sFolder As String = sb.ToString
            Dim reg As RegistryKey
            If sFolder Is Nothing OrElse sFolder.Trim = "" Then
                reg = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders")
                sFolder = reg.GetValue("Common Documents")
            End If
            Debug.Print(sFolder)
            Return sFolder
        Catch ex As Exception
            RaiseEvent SBError("Error in: GetCommonDocumentsFolder: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' When the OS name contains "XP" past its first character, the ini sits under Program Files in
    ''' "OlMonitor VIM"; otherwise it sits under the common documents folder in "OlMonitor".
    ''' BackupToFile compares a target path with this result to decide whether to copy the existing
    ''' file aside first.
    ''' </summary>
    Private Shared Function SBGetINIFileLoc() As String
        Dim sPath As String
        Dim sOS As String
        Try
            sOS = My.Computer.Info.OSFullName
            If sOS.IndexOf("XP") > 0 Then
                sPath = SGetProgFilesDir()
                sPath = sPath & "\OlMonitor VIM\OlMon.ini"
            Else
                sPath = SGetCommonDocumentsFolder()
                sPath = sPath & "\OlMonitor\OlMon.ini"
            End If
            Return sPath

        Catch ex As Exception
            RaiseEvent SBError("Error in: GetINIFileLoc: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Resolves the target path, prompts before overwriting, copies the live ini aside when it is
    ''' the target, builds the lines with TreeViewToRegFile and writes them out. Returns False when
    ''' no path is available, Tree is not loaded, the user declines to overwrite or line building
    ''' fails.
    ''' </summary>
    Public Overridable Function BackupToFile(ByVal sFullPath As String, ByVal FileType As FileType) As Boolean
        Dim sOut As IO.StreamWriter
        Dim sPath As String
        Dim sFile As String
        Dim lsReg As List(Of String)
        Dim s As String
        Try
            'verify/validate path
            If sFullPath = "" Then
                If BackupPath = "" Then
                    Return False
                Else
                    sFullPath = BackupPath
                End If
            End If
            If Me.Tree Is Nothing Then
                Return False
            End If
            If IO.Path.GetExtension(sFullPath) <> "" Then
                Debug.Print("Got a path with file specified")
                sFile = IO.Path.GetFileName(sFullPath)
                sPath = IO.Path.GetDirectoryName(sFullPath)
            Else
                Debug.Print("Got a folder or something else")
                sPath = sFullPath
            End If
            ' sFile starts as Nothing and stays so on the folder branch, and Nothing = "" is True
            ' in VB, so Name becomes the file name.
            If sFile = "" Then
                sFile = Me.Name
            End If
            ' A Name such as "Lab\Main" is cut to "Lab" so that it is a single file name.
            If sFile.IndexOf("\") > 0 Then
                sFile = sFile.Substring(0, sFile.IndexOf("\"))
            End If
            If IO.Path.GetExtension(sFile) = "" Then
                'add extension
                Select Case FileType
                    Case Talrovan.SettingsBase.FileType.Ini
                        sFile = sFile & ".ini"
                    Case Talrovan.SettingsBase.FileType.Reg
                        sFile = sFile & ".reg"
                    Case Else
                        Return False
                End Select
            End If
            sFullPath = IO.Path.Combine(sPath, sFile)
            Debug.Print("Filename: " & sFile)
            Debug.Print("Folder path: " & sPath)
            If IO.Directory.Exists(sPath) Then
                If IO.File.Exists(sFullPath) Then
                    Debug.Print("file already exists")
                    If Windows.Forms.MessageBox.Show("File " & sFile & " already exists. Overwrite?", "File exists", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                        Return False
                    Else
                        ' Only the live ini path gets rotating backups: up to 11 copies named with
                        ' "_OSMBk" plus 0 to 10.
                        If SBGetINIFileLoc() = sFullPath Then 'the !overwrite ever case
                            MakeFileCopy(sFullPath, "OSMBk", True, 10)
                        End If
                    End If
                End If
            Else
                ' A missing folder is created, and writing goes ahead without the existence check
                ' or prompt.
                IO.Directory.CreateDirectory(sPath)
            End If
            lsReg = New List(Of String)
            Select Case FileType
                Case Talrovan.SettingsBase.FileType.Ini
                    lsReg = TreeViewToRegFile(Me.Tree, FileType)
                Case Talrovan.SettingsBase.FileType.Reg
                    lsReg = TreeViewToRegFile(Me.Tree, FileType)
            End Select
            ' TreeViewToRegFile returns Nothing only from its Catch, so this stops a partial
            ' export from being written.
            If lsReg Is Nothing Then
                Return False
            End If

            ' This StreamWriter constructor replaces any existing file; the prompt above is the
            ' only guard.
            sOut = New IO.StreamWriter(sFullPath)
            For Each s In lsReg
                sOut.WriteLine(s)
            Next
            sOut.Close()
            Return True
        Catch ex As Exception
            RaiseEvent SBInsError("Error in: BackupToFile: " & ex.Message, ex)
        Finally
            If sOut IsNot Nothing Then sOut.Close()
        End Try
    End Function


    ''' <summary>
    ''' With bNumCopies it looks for the first free name from "name_" plus sApString plus 0 up to
    ''' iCopyLimit, keeping the extension. If all are taken, it reuses the one with the oldest
    ''' timestamp. Any existing file at the chosen name is deleted before the copy.
    ''' </summary>
    Function MakeFileCopy(ByVal sFullPath As String, ByVal sApString As String, ByVal bNumCopies As Boolean, ByVal iCopyLimit As Integer) As Boolean
        'There is a vb.net util called that preserves dates, but I got it too late:
        'http://msdn.microsoft.com/en-us/library/microsoft.visualbasic.devices.computer.filesystem.copyfile.aspx
        'so just used old vb function
        'presupposes: all date on files will be new, perfect ever same time case
        Dim sCopyName As String
        Dim sRoot As String
        Dim sFile As String
        Dim sExt As String
        Dim sNewName As String
        Dim sOldName As String
        Dim i As Integer
        sRoot = IO.Path.GetDirectoryName(sFullPath)
        Debug.Print("root: " & sRoot)
        sFile = IO.Path.GetFileName(sFullPath)
        sExt = IO.Path.GetExtension(sFile)
        sFile = IO.Path.GetFileNameWithoutExtension(sFile)
        sNewName = sFile & "_" & sApString
        If Not bNumCopies Then
        Else
            ' The limit is inclusive, so iCopyLimit 10 gives slots 0 to 10; for OlMon.ini with
            ' "OSMBk" the first free one of OlMon_OSMBk0.ini to OlMon_OSMBk10.ini wins.
            For i = 0 To iCopyLimit
                sCopyName = sNewName & CStr(i) & sExt
                If Not IO.File.Exists(sRoot & "\" & sCopyName) Then
                    sOldName = sCopyName
                    Exit For
                Else
                    If sOldName = "" Then
                        sOldName = sCopyName
                    ElseIf FileDateTime(sRoot & "\" & sCopyName) < FileDateTime(sRoot & "\" & sOldName) Then
                        sOldName = sCopyName
                    Else

                    End If
                End If
            Next
            sNewName = sOldName
        End If
        sOldName = sRoot & "\" & sNewName
        If IO.File.Exists(sOldName) Then
            ' The old copy is removed first so that the copy lands on a free name.
            Kill(sOldName)
        End If
        FileCopy(sFullPath, sOldName)

    End Function

End Class

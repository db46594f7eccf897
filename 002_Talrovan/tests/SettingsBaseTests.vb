''' <summary>
''' Each test creates its own keys, lower-case named because Mono folds key names to lower case:
''' Port under the OlMonitor sub-branch of both hives and under the Cerner path of HKCU. Dispose
''' deletes them, and the settings paths too when nothing else is left in them.
''' </summary>
Public Class SettingsBaseTests
    Implements IDisposable

    ''' <summary>
    ''' Every path used in setup, assertions and Dispose is built from these three constants, so
    ''' changing one moves all of them together.
    ''' </summary>
    Private Const Lab As String = "talrovantestlab"
    Private Const BasicPath As String = "Software\BasicScript Program Settings"
    Private Const CernerPath As String = "Software\VB and VBA Program Settings"
    ''' <summary>
    ''' A fresh GUID in the folder name gives each test instance its own temp folder, which Dispose
    ''' deletes with everything in it.
    ''' </summary>
    Private ReadOnly sFolder As String = Path.Combine(Path.GetTempPath(), "talrovan-settings-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Seeds three different Port values, 80 under HKCU's OlMonitor branch, 81 under HKCU's VB and
    ''' VBA Program Settings path and 82 under HKLM, so each assertion can tell which key a lookup
    ''' read.
    ''' </summary>
    Public Sub New()
        Registry.CurrentUser.CreateSubKey(BasicPath & "\OlMonitor\" & Lab).SetValue("Port", "80")
        Registry.CurrentUser.CreateSubKey(CernerPath & "\" & Lab).SetValue("Port", "81")
        Registry.LocalMachine.CreateSubKey(BasicPath & "\OlMonitor\" & Lab).SetValue("Port", "82")
        Directory.CreateDirectory(sFolder)
    End Sub

    ''' <summary>
    ''' Builds a tree as LoadSettings and CreateNodes do, with key names from the code's constants:
    ''' a branch's Text is its full key name and its Name is empty; a leaf's Text is the value name,
    ''' ToolTipText the data, Name the key name plus "\" plus value name, SelectedImageKey the key name
    ''' and Tag the settings object.
    ''' </summary>
    Private Shared Function SampleTree(ByVal sb As SettingsBase, ByVal sCuPort As String, ByVal sLmPort As String) As TreeView
        ' Each branch's Text extends its parent's with a backslash and a name, so the HKCU lab
        ' branch reads HKCU & "\OlMonitor\" & Lab and its Port leaf gets that text plus "\Port" as
        ' Name.
        Dim tv As New TreeView
        ' HKCU gets two leaves, Port then Extra, and HKLM one; this order of calls fixes the order
        ' of the expected output lines and which Port leaf FindNode meets first.
        Dim cuLab As TreeNode = tv.Nodes.Add(HKCU).Nodes.Add(HKCU & "\OlMonitor").Nodes.Add(HKCU & "\OlMonitor\" & Lab)
        AddLeaf(cuLab, "Port", sCuPort, sb)
        AddLeaf(cuLab, "Extra", "x", sb)
        AddLeaf(tv.Nodes.Add(HKLM).Nodes.Add(HKLM & "\OlMonitor").Nodes.Add(HKLM & "\OlMonitor\" & Lab), "Port", sLmPort, sb)
        Return tv
    End Function

    Private Shared Sub AddLeaf(ByVal branch As TreeNode, ByVal sName As String, ByVal sData As String, ByVal sb As SettingsBase)
        Dim leaf As TreeNode = branch.Nodes.Add(sName)
        leaf.ToolTipText = sData
        leaf.Name = branch.Text & "\" & sName
        leaf.SelectedImageKey = branch.Text
        leaf.Tag = sb
    End Sub

    ''' <summary>
    ''' Reads the registry directly, not through SettingsBase, so the write tests see what actually
    ''' landed; OpenSubKey gives Nothing for a missing key, and GetValue on it then throws.
    ''' </summary>
    Private Shared Function RegValue(ByVal root As RegistryKey, ByVal sKey As String, ByVal sName As String) As Object
        Using key As RegistryKey = root.OpenSubKey(sKey)
            Return key.GetValue(sName)
        End Using
    End Function

    <Fact>
    Public Sub GetAndSetFindTheBranchOnBothHivesThroughOlMonitorAndCernerPaths()
        ' GetOlMonitorRegKey takes the branch with a leading backslash, GetOlMonitorRegValue the
        ' bare name; both resolve under OlMonitor, giving 80 from HKCU and 82 from HKLM.
        Assert.Equal("80", SettingsBase.GetOlMonitorRegKey("\" & Lab, Locs.HKCU).GetValue("Port"))
        Assert.Equal("82", SettingsBase.GetOlMonitorRegKey("\" & Lab, Locs.HKLM).GetValue("Port"))
        Assert.Equal("80", SettingsBase.GetOlMonitorRegValue(Lab, "Port", Locs.HKCU))
        Assert.Equal("82", SettingsBase.GetOlMonitorRegValue(Lab, "Port", Locs.HKLM))
        ' Passing CERNER switches to the VB and VBA Program Settings path, which holds 81, instead
        ' of the OlMonitor branch.
        Assert.Equal("81", SettingsBase.GetOlMonitorRegValue(Lab, "Port", Locs.HKCU, CERNER))
        ' Both sets return True, and the direct reads that follow prove each went to its own path:
        ' 90 under OlMonitor, 91 under the other path.
        Assert.True(SettingsBase.SetOlMonitorRegValue(Lab, "Port", Locs.HKCU, "90"))
        Assert.True(SettingsBase.SetOlMonitorRegValue(Lab, "Port", Locs.HKCU, "91", CERNER))
        Assert.Equal("90", RegValue(Registry.CurrentUser, BasicPath & "\OlMonitor\" & Lab, "Port"))
        Assert.Equal("91", RegValue(Registry.CurrentUser, CernerPath & "\" & Lab, "Port"))
    End Sub

    <Fact>
    Public Sub MissingBranchesValuesAndOtherRootsGiveNothing()
        ' A missing key or a non-registry location gives Nothing from GetOlMonitorRegKey and an
        ' empty string from GetOlMonitorRegValue, while an existing key without the named value
        ' gives Nothing.
        Assert.Null(SettingsBase.GetOlMonitorRegKey("\nosuchlab", Locs.HKCU))
        Assert.Null(SettingsBase.GetOlMonitorRegKey("\" & Lab, Locs.INI))
        Assert.Equal("", SettingsBase.GetOlMonitorRegValue("nosuchlab", "Port", Locs.HKCU))
        Assert.Equal("", SettingsBase.GetOlMonitorRegValue(Lab, "Port", Locs.INI))
        Assert.Null(SettingsBase.GetOlMonitorRegValue(Lab, "NoSuchValue", Locs.HKCU))
        ' Set refuses a missing key, an empty new value and a non-registry location; the final
        ' read shows that none of these refusals touched the stored 80.
        Assert.False(SettingsBase.SetOlMonitorRegValue("nosuchlab", "Port", Locs.HKCU, "1"))
        Assert.False(SettingsBase.SetOlMonitorRegValue(Lab, "Port", Locs.HKCU, ""))
        Assert.False(SettingsBase.SetOlMonitorRegValue(Lab, "Port", Locs.INI, "1"))
        Assert.Equal("80", RegValue(Registry.CurrentUser, BasicPath & "\OlMonitor\" & Lab, "Port"))
    End Sub

    <Fact>
    Public Sub SetOnHklmReportsAndFailsWhereAccessControlIsMissing()
        ' Mono's RegistryKey.GetAccessControl throws PlatformNotSupportedException.
        Using closer As New DialogCloser()
            ' sb is created before the call so that the SBError raised inside it has a handler to
            ' show the dialog the last assertion looks for.
            Dim sb As New SettingsBase ' each settings object shows SBError through its SBErrorHandler
            ' The call must return False and leave 82 in place, and the dialog text names
            ' SetOlMonitorRegValue as the method that failed.
            Assert.False(SettingsBase.SetOlMonitorRegValue(Lab, "Port", Locs.HKLM, "92"))
            Assert.Equal("82", RegValue(Registry.LocalMachine, BasicPath & "\OlMonitor\" & Lab, "Port"))
            Assert.Contains(closer.Texts, Function(s) s.Contains("Error in: SetOlMonitorRegValue: "))
        End Using
    End Sub

    <Fact>
    Public Sub LoadSettingsMirrorsTheHiveIntoATree()
        ' An extra subkey gives the lab branch both a value and a child key, so the order check
        ' below has something to compare.
        Registry.CurrentUser.CreateSubKey(BasicPath & "\OlMonitor\" & Lab & "\inner").SetValue("Depth", "1")
        Dim sb As New SettingsBase With {.Source = Locs.HKCU}
        ' LoadSettings both returns the tree and stores it in Tree; the hive root is compared
        ' without case because Mono folds key names.
        Dim tv As TreeView = sb.LoadSettings()
        Assert.Same(tv, sb.Tree)
        Assert.Equal(HKCU, tv.Nodes(0).Text, ignoreCase:=True)
        ' FindNode is given only the tail of a leaf's Name, key path plus value name, so Lab &
        ' "\Port" reaches the HKCU Port leaf.
        Dim leaf As TreeNode = sb.FindNode(Lab & "\Port", tv.Nodes)
        ' A key's own values come before its subkeys, as in a .reg file.
        Assert.Same(leaf, leaf.Parent.Nodes(0))
        Assert.EndsWith(Lab & "\inner", leaf.Parent.Nodes(1).Text)
        Assert.Equal("80", leaf.ToolTipText)
        Assert.EndsWith(Lab, leaf.SelectedImageKey)
        Assert.Same(sb, leaf.Tag)
        ' For Locs.INI, LoadSettings builds no tree and returns Nothing.
        Assert.Null(New SettingsBase With {.Source = Locs.INI}.LoadSettings())
    End Sub

    <Fact>
    Public Sub LoadSettingsLeavesOutOnlyAValueItCannotShow()
        Dim raw As RegistryKey = Registry.CurrentUser.CreateSubKey(BasicPath & "\OlMonitor\" & Lab & "\raw")
        raw.SetValue("Blob", New Byte() {1, 2}) : raw.SetValue("Width", "5")
        Dim sb As New SettingsBase With {.Source = Locs.HKCU}
        Dim tv As TreeView = sb.LoadSettings()
        ' Nodes.Find searches Names through the whole tree; joining both lookups means a Blob
        ' leaf, if one were made, would add a second element and fail the single-item check.
        Dim leaves = tv.Nodes.Find(raw.Name & "\Width", True).Concat(tv.Nodes.Find(raw.Name & "\Blob", True))
        Assert.Equal({"5"}, leaves.Select(Function(n) n.ToolTipText))
    End Sub

    <Fact>
    Public Sub TreeViewToRegFileWritesRegAndIniLines()
        Dim sb As New SettingsBase
        ' With ports 95 and 96, each key gets a header line, the value-less OlMonitor branches
        ' included, and a blank line closes each section.
        Dim tv As TreeView = SampleTree(sb, "95", "96")
        Assert.Equal({"Windows Registry Editor Version 5.00", "",
            "[" & HKCU & "\OlMonitor]", "", "[" & HKCU & "\OlMonitor\" & Lab & "]", """Port""=""95""", """Extra""=""x""", "",
            "[" & HKLM & "\OlMonitor]", "", "[" & HKLM & "\OlMonitor\" & Lab & "]", """Port""=""96""", ""},
            sb.TreeViewToRegFile(tv, FileType.Reg))
        ' In Ini form the section name drops the backslashes, and values are written as name=data
        ' without quotes.
        Assert.Equal({"[HKCUOlMonitor]", "", "[HKCUOlMonitor" & Lab & "]", "Port=95", "Extra=x", "",
            "[HKLMOlMonitor]", "", "[HKLMOlMonitor" & Lab & "]", "Port=96", ""},
            sb.TreeViewToRegFile(tv, FileType.Ini))
        ' Reg data is escaped as regedit writes it; ini data stays as it is.
        AddLeaf(tv.Nodes(0).Nodes(0).Nodes(0), "Folder", "C:\Lab ""A""", sb)
        Assert.Contains("""Folder""=""C:\\Lab \""A\""""", sb.TreeViewToRegFile(tv, FileType.Reg))
        Assert.Contains("Folder=C:\Lab ""A""", sb.TreeViewToRegFile(tv, FileType.Ini))
    End Sub

    <Fact>
    Public Sub BackupToFileWritesRegAndIniFiles()
        ' Name holds a backslash so the folder case below can show that only the part before it,
        ' Lab, names the file.
        Dim sb As New SettingsBase With {.Name = Lab & "\Main"}
        sb.Tree = SampleTree(sb, "95", "96")
        ' a file in a folder that does not exist yet
        Dim sFile As String = Path.Combine(sFolder, "new", "lab.reg")
        Assert.True(sb.BackupToFile(sFile, FileType.Reg))
        ' The written lines must match TreeViewToRegFile line for line, so BackupToFile adds
        ' nothing of its own.
        Assert.Equal(sb.TreeViewToRegFile(sb.Tree, FileType.Reg), File.ReadAllLines(sFile))
        ' a folder: the file takes Name up to its backslash and the type's extension
        Assert.True(sb.BackupToFile(Path.Combine(sFolder, "backup"), FileType.Ini))
        Assert.Equal(sb.TreeViewToRegFile(sb.Tree, FileType.Ini), File.ReadAllLines(Path.Combine(sFolder, "backup", Lab & ".ini")))
        ' no path: BackupPath
        sb.BackupPath = Path.Combine(sFolder, "daily")
        ' An empty path falls back to BackupPath, and the folder rule then names the file Lab.reg.
        Assert.True(sb.BackupToFile("", FileType.Reg))
        Assert.True(File.Exists(Path.Combine(sFolder, "daily", Lab & ".reg")))
    End Sub

    <Fact>
    Public Sub BackupToFileGivesFalseWithoutTreePathOrKnownTypeOrWhenOverwriteIsDeclined()
        ' The closer is built with "No", so the overwrite prompt is declined.
        Using closer As New DialogCloser("No")
            Dim sb As New SettingsBase With {.Name = Lab}
            Dim sFile As String = Path.Combine(sFolder, "lab.reg")
            ' Each False has its own cause: no Tree yet, then no path and no BackupPath, then Xml,
            ' which BackupToFile refuses, then a declined overwrite that must leave "keep" intact.
            Assert.False(sb.BackupToFile(sFile, FileType.Reg))
            sb.Tree = SampleTree(sb, "95", "96")
            Assert.False(sb.BackupToFile("", FileType.Reg))
            Assert.False(sb.BackupToFile(sFolder, FileType.Xml))
            File.WriteAllText(sFile, "keep")
            Assert.False(sb.BackupToFile(sFile, FileType.Reg))
            Assert.Equal("keep", File.ReadAllText(sFile))
            ' Only the overwrite case asks anything, and the prompt names the file without its
            ' folder; the three earlier failures return without a dialog.
            Assert.Equal({"File lab.reg already exists. Overwrite?"}, closer.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub MakeFileCopyNumbersCopiesThenReusesTheOldest()
        Dim sb As New SettingsBase
        Dim sFile As String = Path.Combine(sFolder, "OlMon.ini")
        File.WriteAllText(sFile, "first")
        ' Three calls with 2 as the last argument make copies numbered 0, 1 and 2 beside the file,
        ' named OlMon_OSMBk plus the number, each holding "first".
        For i As Integer = 0 To 2
            sb.MakeFileCopy(sFile, "OSMBk", True, 2)
        Next
        Dim sCopies() As String = Enumerable.Range(0, 3).Select(Function(i) Path.Combine(sFolder, "OlMon_OSMBk" & i & ".ini")).ToArray()
        Assert.All(sCopies, Sub(s) Assert.Equal("first", File.ReadAllText(s)))
        ' Backdating copy 0 by one day and copy 1 by two makes copy 1 the oldest, so the next call
        ' with "second" overwrites it: the contents become first, second, first.
        File.SetLastWriteTime(sCopies(0), Now.AddDays(-1))
        File.SetLastWriteTime(sCopies(1), Now.AddDays(-2))
        File.WriteAllText(sFile, "second")
        sb.MakeFileCopy(sFile, "OSMBk", True, 2)
        Assert.Equal({"first", "second", "first"}, sCopies.Select(Function(s) File.ReadAllText(s)))
    End Sub

    <Fact>
    Public Sub WriteSettingsWritesTheTreeBackToBothHivesButNotForFiles()
        ' Trees loaded from the registry as Mono gives it, key names in lower case, go back to their own hive.
        For Each sb As SettingsBase In {New SettingsBase With {.Source = Locs.HKCU}, New SettingsBase With {.Source = Locs.HKLM}}
            sb.LoadSettings()
            sb.FindNode(Lab & "\Port", sb.Tree.Nodes).ToolTipText = If(sb.Source = Locs.HKCU, "95", "96")
            Assert.True(sb.WriteSettings(sb.Tree))
        Next
        Assert.Equal("95", RegValue(Registry.CurrentUser, BasicPath & "\OlMonitor\" & Lab, "Port"))
        Assert.Equal("96", RegValue(Registry.LocalMachine, BasicPath & "\OlMonitor\" & Lab, "Port"))
        ' With Location set to FILE, WriteSettings returns True, yet the registry still holds 95
        ' and 96, so the sample tree's 97 and 98 went to neither hive.
        Dim sbFile As New SettingsBase With {.Location = Locs.FILE}
        Assert.True(sbFile.WriteSettings(SampleTree(sbFile, "97", "98")))
        Assert.Equal("95", RegValue(Registry.CurrentUser, BasicPath & "\OlMonitor\" & Lab, "Port"))
        Assert.Equal("96", RegValue(Registry.LocalMachine, BasicPath & "\OlMonitor\" & Lab, "Port"))
    End Sub

    <Fact>
    Public Sub SGetProgFilesDirTakesX86ThenProgramFilesThenTheSystemFolder()
        ' Both variables are saved so Finally restores them even if an assertion fails; the rest
        ' of the run reads the same process environment.
        Dim x86 As String = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)")
        Dim pf As String = Environment.GetEnvironmentVariable("PROGRAMFILES")
        Try
            ' With both variables cleared only the system folder is left; setting PROGRAMFILES
            ' makes it the answer, and PROGRAMFILES(X86) then takes priority over it.
            Environment.SetEnvironmentVariable("PROGRAMFILES(X86)", Nothing)
            Environment.SetEnvironmentVariable("PROGRAMFILES", Nothing)
            ' The system's own folder comes last, and Mono has none: no number stands in for it.
            Assert.Null(SettingsBase.SGetProgFilesDir)
            Environment.SetEnvironmentVariable("PROGRAMFILES", "/opt/pf")
            Assert.Equal("/opt/pf", SettingsBase.SGetProgFilesDir)
            Environment.SetEnvironmentVariable("PROGRAMFILES(X86)", "/opt/pf86")
            Assert.Equal("/opt/pf86", SettingsBase.SGetProgFilesDir)
        Finally
            Environment.SetEnvironmentVariable("PROGRAMFILES(X86)", x86)
            Environment.SetEnvironmentVariable("PROGRAMFILES", pf)
        End Try
    End Sub

    <Fact>
    Public Sub FindNodeReturnsTheFirstMatchNotSkipped()
        Dim sb As New SettingsBase
        Dim tv As TreeView = SampleTree(sb, "95", "96")
        ' Two leaves end in \Port, and the first found is HKCU's 95 because its branch was added
        ' first; passing that leaf's Name as the skip argument moves the search on to HKLM's 96.
        Dim first As TreeNode = sb.FindNode("\Port", tv.Nodes)
        Assert.Equal("95", first.ToolTipText)
        Assert.Equal("96", sb.FindNode("\Port", tv.Nodes, first.Name).ToolTipText)
        Assert.Null(sb.FindNode("\NoSuchValue", tv.Nodes))
    End Sub

    ''' <summary>
    ''' Removes the three lab keys, then each parent path only when DeleteIfEmpty finds it has no
    ''' subkeys and no values, so anything else already stored there stays.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(BasicPath & "\OlMonitor\" & Lab)
        Registry.CurrentUser.DeleteSubKeyTree(CernerPath & "\" & Lab)
        Registry.LocalMachine.DeleteSubKeyTree(BasicPath & "\OlMonitor\" & Lab)
        ' OlMonitor is checked before BasicPath, since BasicPath can only be empty once its
        ' OlMonitor child is gone.
        For Each sKey In {BasicPath & "\OlMonitor", BasicPath, CernerPath}
            DeleteIfEmpty(Registry.CurrentUser, sKey)
        Next
        DeleteIfEmpty(Registry.LocalMachine, BasicPath & "\OlMonitor")
        DeleteIfEmpty(Registry.LocalMachine, BasicPath)
        Directory.Delete(sFolder, True)
    End Sub

    Private Shared Sub DeleteIfEmpty(ByVal root As RegistryKey, ByVal sKey As String)
        Dim bEmpty As Boolean
        Using key As RegistryKey = root.OpenSubKey(sKey)
            ' OpenSubKey gives Nothing for a missing key, so a key that is already gone counts as
            ' not empty and is left alone.
            bEmpty = key IsNot Nothing AndAlso key.SubKeyCount = 0 AndAlso key.ValueCount = 0
        End Using
        If bEmpty Then root.DeleteSubKey(sKey)
    End Sub

End Class

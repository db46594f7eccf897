' Drives the Settings Manager window end to end through its own buttons, menus, trees and list
' views, against settings seeded fresh for each test. The constructor points
' OLMON_COMMON_DOCUMENTS at a temp folder, empties the shared SetCol and sColl collections and
' writes distinct values per location (Blue in HKCU, Red in HKLM, White and Black in the INI,
' Green in backup.reg), so every assertion can tell which source a value came from. The helpers
' select a tree value, pick its list row to open a SettingsPanel, and edit or copy through that
' panel; RunProgram starts the real entry point on a thread of its own. One DialogCloser records
' every message box, and most tests end by asserting its text is empty.
Imports System.IO
Imports System.Reflection
Imports Talrovan

''' <summary>
''' One test per feature of the Settings Manager, each driving the main window's own controls on settings
''' set up here in both registry hives, in an OlMon.ini under a temporary common documents folder and
''' in .reg/.ini backup files; everything made is removed again in Dispose.
''' </summary>
Public Class SettingsManagerTests
    Implements IDisposable

    Private Const KeyPath As String = "Software\BasicScript Program Settings"
    ''' <summary>
    ''' Eight hex characters of a GUID keep each instance's root folder apart from the others.
    ''' </summary>
    Private ReadOnly sRoot As String = Path.Combine(Path.GetTempPath(), "osm" & Guid.NewGuid.ToString("N").Substring(0, 8))
    Private ReadOnly sIni As String = sRoot & "/docs/OlMonitor/OlMon.ini"
    ''' <summary>
    ''' Records for each hive (0 for HKCU, 1 for HKLM) whether KeyPath existed before the test, so
    ''' Dispose can decide how much to remove.
    ''' </summary>
    Private ReadOnly bHadKey(1) As Boolean
    ''' <summary>
    ''' Built as a field, so it watches for dialogs from the moment the test object exists until
    ''' Dispose.
    ''' </summary>
    Private ReadOnly dlg As New DialogCloser
    ''' <summary>
    ''' Set only by Open; Dispose closes it if a test opened it.
    ''' </summary>
    Private F As OlMonitorSettingsManager

    Public Sub New()
        Directory.CreateDirectory(sRoot & "/docs/OlMonitor")
        ' The program looks for OlMon.ini under this folder, so sIni is the file it finds; moving
        ' sIni away makes the INI location missing.
        Environment.SetEnvironmentVariable("OLMON_COMMON_DOCUMENTS", sRoot & "/docs")
        ' SetCol and sColl are shared, so clearing them keeps tabs and panels from an earlier test
        ' out of this one's counts and Last lookups.
        SettingsBase.SetCol.Clear()
        SettingsPanel.sColl.Clear()
        Dim hives() As RegistryKey = {Registry.CurrentUser, Registry.LocalMachine}
        For i As Integer = 0 To 1
            ' Checked before CreateSubKey, which would otherwise make KeyPath exist in every case.
            bHadKey(i) = hives(i).OpenSubKey(KeyPath) IsNot Nothing
            ' HKCU gets Color Blue and Version 1.5.0, HKLM gets Red and 1.4.9; only HKCU gets
            ' User\Size below, so copy tests can create that branch in HKLM.
            hives(i).CreateSubKey(KeyPath & "\OlMonitor\Options").SetValue("Color", If(i = 0, "Blue", "Red"))
            hives(i).OpenSubKey(KeyPath & "\OlMonitor", True).SetValue("Version", If(i = 0, "1.5.0", "1.4.9"))
        Next
        Registry.CurrentUser.CreateSubKey(KeyPath & "\OlMonitor\User").SetValue("Size", "10")
        ' INI section names run hive and key together without separators: White under HKCU's
        ' Options, Black under HKLM's.
        WriteFile(sIni, "[HKCUOlMonitorOptions]", "Color=White", "[HKLMOlMonitorOptions]", "Color=Black")
        ' The backup's key paths are in lower case; it sets Root on OlMonitor and Color Green on
        ' Options.
        WriteFile(sRoot & "/backup.reg", "Windows Registry Editor Version 5.00", "",
                  "[HKEY_CURRENT_USER\software\basicscript program settings\olmonitor]", """Root""=""C:\\OlMon""", "",
                  "[HKEY_CURRENT_USER\software\basicscript program settings\olmonitor\options]", """Color""=""Green""")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' F stays Nothing in tests that only run the program, and the Exit test may already have
        ' disposed it.
        If F IsNot Nothing AndAlso Not F.IsDisposed Then F.Close() : F.Dispose()
        dlg.Dispose()
        Dim hives() As RegistryKey = {Registry.CurrentUser, Registry.LocalMachine}
        For i As Integer = 0 To 1
            ' Removes just the OlMonitor branch when KeyPath already existed and the whole KeyPath
            ' otherwise; the False argument keeps a missing key from throwing.
            hives(i).DeleteSubKeyTree(If(bHadKey(i), KeyPath & "\OlMonitor", KeyPath), False)
        Next
        ' LastPath and PathHistory are persisted by Save, so they are cleared to keep one test's
        ' folders out of the next.
        Settings.LastPath = "" : Settings.PathHistory = "" : Settings.Save()
        Directory.Delete(sRoot, True)
    End Sub

#Region "Helpers"
    Private ReadOnly Property Settings As OlMonitor_Settings_Manager.My.MySettings
        Get
            Return OlMonitor_Settings_Manager.My.MySettings.Default
        End Get
    End Property

    Private Shared Sub WriteFile(ByVal sFile As String, ByVal ParamArray lines() As String)
        File.WriteAllLines(sFile, lines)
    End Sub

    Private Sub Open()
        ' The My.Forms default instance is made anew on access once the earlier one is disposed,
        ' so each test gets a fresh window.
        F = OlMonitor_Settings_Manager.My.MyProject.Forms.OlMonitorSettingsManager
        ' The open-file dialog that DialogCloser fills starts in the temp root.
        F.fd1.InitialDirectory = sRoot
        F.Show()
        ' Lets the messages queued by Show, such as Load, run before the test reads the form.
        Application.DoEvents()
    End Sub

    Private Function TabTexts() As String
        ' Tab captions joined by commas, for example "HKCU,HKLM,INI".
        Return String.Join(",", F.tb1.TabPages.Cast(Of TabPage).Select(Function(t) t.Text))
    End Function

    Private Function GetTab(ByVal sText As String) As TabPage
        Return F.tb1.TabPages.Cast(Of TabPage).First(Function(t) t.Text = sText)
    End Function

    Private Shared Function FindLeaf(ByVal nodes As TreeNodeCollection, ByVal sText As String, ByVal sParentEnd As String) As TreeNode
        For Each n As TreeNode In nodes
            ' A node matches by its own Text and by the end of its parent's Text in lower case,
            ' because Mono gives key names in lower case; the search is depth-first and returns
            ' the first match.
            If n.Text = sText AndAlso n.Parent.Text.ToLower.EndsWith(sParentEnd) Then Return n
            Dim found As TreeNode = FindLeaf(n.Nodes, sText, sParentEnd)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>Selects the tab and, in its tree, the value node sText below a key ending in sParentEnd.</summary>
    Private Function SelectValue(ByVal sTab As String, ByVal sText As String, Optional ByVal sParentEnd As String = "options") As TreeNode
        Dim tp As TabPage = GetTab(sTab)
        F.tb1.SelectedTab = tp
        ' Each tab's Tag holds its SettingsBase, which owns the tab's tree and list view.
        Dim tree As TreeView = CType(tp.Tag, SettingsBase).Tree
        ' Selecting the node fills the tab's list view with that value's rows, which PickValueRow
        ' then reads.
        tree.SelectedNode = FindLeaf(tree.Nodes, sText, sParentEnd)
        Application.DoEvents()
        Return tree.SelectedNode
    End Function

    ''' <summary>Picks the value row of the selected setting, which opens the Edit/Copy panel.</summary>
    Private Function PickValueRow(ByVal sTab As String) As SettingsPanel
        Dim lv As ListView = CType(GetTab(sTab).Tag, SettingsBase).LV
        ' Row 0 is the value itself; selecting it opens a SettingsPanel, found as the last one
        ' added to sColl.
        lv.Items(0).Selected = True
        Application.DoEvents()
        Return SettingsPanel.sColl.Last
    End Function

    Private Function Leaf(ByVal sTab As String, ByVal sText As String, ByVal sParentEnd As String) As TreeNode
        Return FindLeaf(CType(GetTab(sTab).Tag, SettingsBase).Tree.Nodes, sText, sParentEnd)
    End Function

    ''' <summary>Copies the value sText below a key ending in sParentEnd on tab sTab to the named locations.</summary>
    Private Function CopyValue(ByVal sTab As String, ByVal sText As String, ByVal sParentEnd As String, ByVal ParamArray targets() As String) As TreeNode
        Dim src As TreeNode = SelectValue(sTab, sText, sParentEnd)
        Dim panel As SettingsPanel = PickValueRow(sTab)
        panel.cmdLvCopy.PerformClick()
        For Each sTarget As String In targets
            ' Targets are found by their listed name; a name not in the list gives index -1, and
            ' SetItemChecked throws.
            panel.clbCopyKey.SetItemChecked(panel.clbCopyKey.Items.IndexOf(sTarget), True)
        Next
        ' Checking items in code raises no mouse event, so the MouseUp handler is called directly;
        ' in the whole-tab test it is this event that enables Apply.
        panel.clbCopyKey_MouseUp(panel.clbCopyKey, Nothing)
        panel.cmdLvApply.PerformClick()
        Return src
    End Function

    Private Sub EditValue(ByVal sTab As String, ByVal sText As String, ByVal sNew As String, Optional ByVal sParentEnd As String = "options")
        SelectValue(sTab, sText, sParentEnd)
        PickValueRow(sTab).cmdLvEdit.PerformClick()
        ' Edit starts an in-place label edit on the selected row, which the form keeps in
        ' selectedLvItem.
        Dim item As ListViewItem = F.selectedLvItem
        ' Mono's ListView keeps its label editor in the private item_control field; filling its
        ' edit_text_box and calling EndEdit does what typing and pressing Enter would.
        Dim ic As Object = GetType(ListView).GetField("item_control", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(item.ListView)
        CType(ic.GetType.GetField("edit_text_box", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ic), TextBox).Text = sNew
        ic.GetType.GetMethod("EndEdit", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ic, {item})
        Application.DoEvents()
    End Sub

    Private Shared Sub RaiseMouseUp(ByVal c As Control)
        ' OnMouseUp is protected, so it is invoked by reflection to raise MouseUp as after a left
        ' click at (1,1).
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)})
    End Sub

    ''' <summary>Runs the program's own start (Main through My.Application) with these arguments.</summary>
    Private Sub RunProgram(ByVal ParamArray args() As String)
        ' The entry point takes args as its one String() parameter, so the array is wrapped in an
        ' Object array for Invoke; the thread is STA because the program shows Windows Forms
        ' windows.
        Dim t As New Threading.Thread(Sub() GetType(OlMonitorSettingsManager).Assembly.EntryPoint.Invoke(Nothing, New Object() {args}))
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        ' Waits up to 60 seconds for the program to exit on its own, so a program that hangs fails
        ' the test instead of the run.
        Assert.True(t.Join(60000), "program did not close")
        ' Mono posts the closing program's quit message to the thread that opened the first window,
        ' this one; taken here, it cannot end the next test's dialogs at once.
        Application.DoEvents()
    End Sub

    Private Shared Function RegValue(ByVal hive As RegistryKey, ByVal sKey As String, ByVal sName As String) As String
        ' A missing key makes OpenSubKey return Nothing, and GetValue on it throws.
        Return CStr(hive.OpenSubKey(KeyPath & "\OlMonitor\" & sKey).GetValue(sName))
    End Function
#End Region

    <Fact>
    Public Sub WindowOpensAndFirstStartUpgradesSettingsOnce()
        ' NeedUpgrade is saved as True so opening the window has an upgrade to do; Reload reads
        ' back the saved value, which must now be False.
        Settings.NeedUpgrade = True
        Settings.Save()
        Open()
        Assert.True(F.Visible)
        Assert.Equal("Ol Monitor Settings Manager", F.Text)
        Settings.Reload()
        Assert.False(Settings.NeedUpgrade)
    End Sub

    <Fact>
    Public Sub LoadSettingsOpensEachLocationOnceAndNamesAMissingOne()
        ' With the INI moved away, Load makes only the registry tabs and names INI in the status
        ' text of sl1.
        File.Move(sIni, sIni & ".off")
        Open()
        F.cmdLoadSettings.PerformClick()
        Assert.Equal("HKCU,HKLM", TabTexts)
        Assert.Contains("No settings found for location: INI", F.sl1.Text)
        File.Move(sIni & ".off", sIni)
        ' After restoring the file, Load adds only INI; a third Load adds nothing and reports the
        ' tab that already exists.
        F.cmdLoadSettings.PerformClick()
        Assert.Equal("HKCU,HKLM,INI", TabTexts)
        F.cmdLoadSettings.PerformClick()
        Assert.Equal("HKCU,HKLM,INI", TabTexts)
        Assert.Contains("Already have a tab named: INI", F.sl1.Text)
        ' Copying the whole INI tab opens its panel on that tab, not in the missing INI's container.
        F.tb1.SelectedTab = GetTab("INI")
        F.cmdMoveSettings.PerformClick()
        Assert.Same(GetTab("INI"), F.gbLv.Parent.Parent.Parent)
        ' An empty dlg.All means no message box opened during the whole test.
        Assert.Equal("", dlg.All)
    End Sub
    <Fact>
    Public Sub OpenBackupFileOpensIniAndRegAndRefusesOtherTypes()
        WriteFile(sRoot & "/notes.txt", "x")
        Open()
        ' The closer clears FileToOpen once it uses it, so it is set before each open; one file
        ' goes through the button, the other through the File menu.
        dlg.FileToOpen = sRoot & "/backup.reg"
        F.cmdOpenBackupFile.PerformClick()
        dlg.FileToOpen = sIni
        F.OpenToolStripMenuItem.PerformClick()
        Assert.Equal("backup.reg,OlMon.ini", TabTexts)
        ' The .reg file's headers are in lower case, as Mono writes key names.
        Assert.Equal("Green", Leaf("backup.reg", "Color", "options").ToolTipText)
        dlg.FileToOpen = sRoot & "/notes.txt"
        F.cmdOpenBackupFile.PerformClick()
        ' A .txt file is refused with a status message and adds no tab.
        Assert.Equal("Invalid filetype", F.sl1.Text)
        Assert.Equal(2, F.tb1.TabCount)

        ' A file with one section, a wrapped hex value, escaped text, a dword and another key's value.
        WriteFile(sRoot & "/one.reg", "Windows Registry Editor Version 5.00", "",
                  "[HKEY_CURRENT_USER\software\basicscript program settings\olmonitor\options]",
                  """Bin""=hex:01,02,\", "  03,04", """Path""=""C:\\Data \""new\""""", """Count""=dword:0000000a", "",
                  "[HKEY_CURRENT_USER\software\basicscript program settings\olmonitor\lab]", """Extra""=""x""")
        dlg.FileToOpen = sRoot & "/one.reg"
        F.cmdOpenBackupFile.PerformClick()
        ' The doubled backslash becomes one and each backslash-quote a plain quote; dword 0000000a
        ' shows as decimal 10.
        Assert.Equal("C:\Data ""new""", Leaf("one.reg", "Path", "options").ToolTipText)
        Assert.Equal("10", Leaf("one.reg", "Count", "options").ToolTipText)
        ' Extra belongs to the lab section, so no Options leaf holds it: values stay under their
        ' own key.
        Assert.Null(Leaf("one.reg", "Extra", "options"))
        Assert.Equal("", dlg.All)
    End Sub

    <Fact>
    Public Sub SelectingShowsValueAndPlaceAndEditMarksItRed()
        Open()
        F.cmdLoadSettings.PerformClick()
        Dim n As TreeNode = SelectValue("HKCU", "Color")
        Dim lv As ListView = CType(GetTab("HKCU").Tag, SettingsBase).LV
        ' Row 0 shows the value, row 1 its full key path plus value name, and row 2 the location.
        Assert.Equal("Blue", lv.Items(0).Text)
        ' The path is lower-cased and Color put back, because Mono gives key names in lower case.
        Assert.EndsWith("\olmonitor\options\Color", lv.Items(1).Text.ToLower.Replace("color", "Color"))
        Assert.Contains("SettingsFromCU", lv.Items(2).Text)
        ' The edit writes the new text to the node's ToolTipText and turns both the node and row 0
        ' red.
        EditValue("HKCU", "Color", "Purple")
        Assert.Equal("Purple", n.ToolTipText)
        Assert.Equal(Color.Red, n.BackColor)
        Assert.Equal(Color.Red, lv.Items(0).BackColor)
        ' An empty value is stored as it is, not refused or reverted.
        EditValue("HKCU", "Color", "")
        Assert.Equal("", n.ToolTipText)
        Assert.Equal("", dlg.All)
    End Sub

    <Fact>
    Public Sub CopyValueMarksTargetsAndCreatesAMissingBranch()
        ' Value names that hold a backslash, used by the last two copies.
        Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor\Options", True).SetValue("Sub\Val", "s")
        Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor\User", True).SetValue("Sub\Size", "t")
        Open()
        F.cmdLoadSettings.PerformClick()
        dlg.FileToOpen = sRoot & "/backup.reg"
        F.cmdOpenBackupFile.PerformClick()
        ' clbCopyKey lists targets by these names, so they are read from the tabs instead of
        ' written out.
        Dim sHKCU As String = CType(GetTab("HKCU").Tag, SettingsBase).Name
        Dim sHKLM As String = CType(GetTab("HKLM").Tag, SettingsBase).Name
        Dim src As TreeNode = CopyValue("backup.reg", "Color", "options", sHKCU)
        Assert.Equal("Green", Leaf("HKCU", "Color", "options").ToolTipText)
        ' The source node turns orange and each target yellow; HKCU, the source of the next copy,
        ' stays orange.
        Assert.Equal(Color.Orange, src.BackColor)

        CopyValue("HKCU", "Color", "options", sHKLM, "OlMon.ini")
        For Each sTab As String In {"HKCU", "HKLM", "INI"}
            Assert.Equal("Green", Leaf(sTab, "Color", "options").ToolTipText)
            Assert.Equal(If(sTab = "HKCU", Color.Orange, Color.Yellow), Leaf(sTab, "Color", "options").BackColor)
        Next

        ' Missing values and branches are made in the target.
        CopyValue("HKCU", "Version", "olmonitor", "backup.reg")
        Assert.Equal("1.5.0", Leaf("backup.reg", "Version", "olmonitor").ToolTipText)
        ' HKLM has no User key, so the copy makes the branch, and its Text starts with the target
        ' hive's name.
        CopyValue("HKCU", "Size", "user", sHKLM)
        Dim made As TreeNode = Leaf("HKLM", "Size", "user")
        Assert.Equal("10", made.ToolTipText)
        Assert.StartsWith("HKEY_LOCAL_MACHINE", made.Parent.Text)
        ' A value name may hold a backslash, beside a present key or below a made one.
        CopyValue("HKCU", "Sub\Val", "options", sHKLM)
        CopyValue("HKCU", "Sub\Size", "user", "backup.reg")
        Dim lm As SettingsBase = CType(GetTab("HKLM").Tag, SettingsBase)
        Dim bk As SettingsBase = CType(GetTab("backup.reg").Tag, SettingsBase)
        Assert.Equal("s", lm.FindNode("\options\Sub\Val", lm.Tree.Nodes).ToolTipText)
        Assert.Equal("t", bk.FindNode("\user\Sub\Size", bk.Tree.Nodes).ToolTipText)
        Assert.Equal("", dlg.All)
    End Sub

    <Fact>
    Public Sub CopyWholeTabSaysNotImplementedForEachTarget()
        Open()
        F.cmdLoadSettings.PerformClick()
        ' Even after a value was selected, Apply takes the whole tab.
        SelectValue("HKCU", "Color")
        F.cmdMoveSettings.PerformClick()
        ' Only the two tabs other than HKCU are offered as targets.
        Assert.Equal(2, F.clbCopyKey.Items.Count)
        F.clbCopyKey.SetItemChecked(0, True)
        F.clbCopyKey.SetItemChecked(1, True)
        RaiseMouseUp(F.clbCopyKey)
        Assert.True(F.cmdLvApply.Enabled)
        F.cmdLvApply.PerformClick()
        ' The feature only reports each target; HKLM's Color staying Red shows nothing was copied.
        Assert.Contains("would have been copied over to: ", dlg.All)
        Assert.Contains(vbNewLine & "Unfortunately this feature has not been implemented yet.", dlg.All)
        Assert.Equal("Red", Leaf("HKLM", "Color", "options").ToolTipText)
    End Sub

    <Fact>
    Public Sub SaveAllWritesEachTabToItsOwnPlace()
        Open()
        F.cmdLoadSettings.PerformClick()
        dlg.FileToOpen = sRoot & "/backup.reg"
        F.cmdOpenBackupFile.PerformClick()
        ' One change per location: Version at HKCU's OlMonitor level, Color in HKLM and in the
        ' INI, while backup.reg stays open unchanged.
        EditValue("HKCU", "Version", "1.6.0", "olmonitor")
        EditValue("HKLM", "Color", "Pink")
        EditValue("INI", "Color", "Silver")
        F.mnuSaveAllChanges.PerformClick()
        ' Save All asks once for confirmation, which the closer accepts, and no other dialog
        ' follows.
        Assert.StartsWith("Confirm write: This will save any changes", dlg.All)
        Assert.Equal(1, dlg.Seen.Count)
        Assert.Equal("1.6.0", CStr(Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor").GetValue("Version")))
        Assert.Equal("Pink", RegValue(Registry.LocalMachine, "Options", "Color"))
        ' HKCU's Color was not edited but reads Green: backup.reg's sections name HKCU keys, and
        ' Save All writes that tab there.
        Assert.Equal("Green", RegValue(Registry.CurrentUser, "Options", "Color"))
        Assert.Contains("Color=Silver", File.ReadAllText(sIni))
        ' A Nini write of names with spaces around them is checked under the same trimmed names.
        Assert.True(INIAccess.NiniWrite(sIni, " HKCUOlMonitorOptions ", " Color ", "Gray"))
        ' The line written through INIAccess puts spaces around the equals sign.
        Assert.Contains("Color = Gray", File.ReadAllText(sIni))
    End Sub
    <Fact>
    Public Sub BackupToFolderWritesEachCheckedLocation()
        ' PathHistory is a comma list; sRoot with two empty entries gives a path combo with three
        ' items.
        Settings.PathHistory = sRoot & ",," : Settings.Save()
        ' data/logs and logs/old share the name logs, which the drill-down check at the end relies
        ' on.
        Directory.CreateDirectory(sRoot & "/data/logs") : Directory.CreateDirectory(sRoot & "/logs/old")
        Open()
        F.cmdLoadSettings.PerformClick()
        dlg.FileToOpen = sRoot & "/backup.reg"
        F.cmdOpenBackupFile.PerformClick()
        F.cmdBackupToFile.PerformClick()
        ' The backup tab comes fifth, after HKCU, HKLM, INI and backup.reg.
        Assert.Equal("Backup to folder", F.tb1.TabPages(4).Text)
        Dim btp As BackupTabPage = BackupTabPage.sColl.Last
        F.tb1.SelectedTab = btp.mTabPage
        Assert.Equal(3, btp.cbPaths.Items.Count)
        ' Choosing a path selects its folder node, saves it as LastPath and shows it with a
        ' trailing separator.
        btp.cbPaths.SelectedItem = sRoot
        Assert.Equal(sRoot, btp.mTree.SelectedNode.Tag)
        Assert.Equal(sRoot, Settings.LastPath)
        Assert.Equal(sRoot & "/", btp.lbPath.Text.Replace("\", "/"))
        ' All four locations start checked; unchecking row 1, HKLM, and raising MouseUp leaves it
        ' out of the backup.
        Assert.Equal(4, btp.clbCopyKey.CheckedItems.Count)
        btp.clbCopyKey.SetItemChecked(1, False)
        btp.clbCopyKey_MouseUp(btp.clbCopyKey, Nothing)
        btp.cmdBackup.PerformClick()
        ' The backup goes into the subfolder named in txtSubFolder, one file per location: each
        ' hive as its full name plus .reg, the files under their own names.
        Dim sDir As String = sRoot & "/" & btp.txtSubFolder.Text
        Assert.Contains("[hkey_current_user\software\basicscript program settings\olmonitor\options]", File.ReadAllText(sDir & "/HKEY_CURRENT_USER.reg").ToLower)
        Assert.Contains("Color=White", File.ReadAllText(sDir & "/OlMon.ini"))
        Assert.False(File.Exists(sDir & "/HKEY_LOCAL_MACHINE.reg"))
        Assert.Contains("Green", File.ReadAllText(sDir & "/backup.reg"))
        ' Drilling down selects the folder of the path itself, not a sibling that shares its name.
        For Each n As TreeNode In btp.mTree.Nodes
            btp.DrillDownToNode(n, sRoot & "/data/logs")
        Next
        Assert.Equal(sRoot & "/data/logs", btp.mTree.SelectedNode.Tag)
        Assert.Equal("", dlg.All)
    End Sub

    <Fact>
    Public Sub BrowseFilesListsByMaskAndRestoresTheChosenBackup()
        WriteFile(sRoot & "/notes.txt", "x")
        WriteFile(sRoot & "/data.dat", "x")
        WriteFile(sRoot & "/old.ini", "[HKCUOlMonitorOptions]", "Color=Gold")
        Directory.CreateDirectory(sRoot & "/data/logs") : Directory.CreateDirectory(sRoot & "/logs/old")
        Settings.LastPath = sRoot : Settings.Save()
        Open()
        F.cmdBrowseFiles.PerformClick()
        Dim etp As ExplorerTabPage = ExplorerTabPage.sColl.Last
        Dim lv As ListView = etp.EListView1.listV
        ' File names are sorted, so the order on screen does not matter.
        Dim names = Function() String.Join(",", lv.Items.Cast(Of ListViewItem).Select(Function(i) Path.GetFileName(i.Text)).OrderBy(Function(x) x))
        ' The first view leaves out data.dat but shows notes.txt; the *.tx* button then drops
        ' notes.txt, and *.* shows all four.
        Assert.Equal("backup.reg,notes.txt,old.ini", names())
        etp.cMaskButtons.First(Function(b) b.Text = "*.tx*").PerformClick()
        Assert.Equal("backup.reg,old.ini", names())
        etp.cMaskButtons.First(Function(b) b.Text = "*.*").PerformClick()
        Assert.Equal("backup.reg,data.dat,notes.txt,old.ini", names())
        Assert.Equal(Color.FromKnownColor(KnownColor.Control), etp.cMaskButtons.First(Function(b) b.Text = "*.*").BackColor)

        lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text.EndsWith("backup.reg")).Selected = True
        ' OnDoubleClick is protected and invoked by reflection; double-clicking backup.reg
        ' restores it, putting Green back into HKCU.
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lv, {EventArgs.Empty})
        Assert.Equal("Green", RegValue(Registry.CurrentUser, "Options", "Color"))
        lv.SelectedItems.Clear()
        lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text.EndsWith("old.ini")).Selected = True
        ' cButton1 restores the selected old.ini into the live OlMon.ini.
        etp.cButton1.PerformClick()
        Assert.Contains("Color=Gold", File.ReadAllText(sIni))
        ' A single mask of the caller's own, and a file given by its bare name, shown by name.
        etp.EListView1.ListFolder(sRoot, "*.ini")
        Assert.Equal("old.ini", names())
        ' A bare file name given with its folder is listed by that name alone.
        etp.EListView1.PopListViewWithFiles({"notes.txt"}, sRoot)
        Assert.Equal("notes.txt", lv.Items(0).Text)

        ' A new browse tab opens at the saved folder, not at a sibling that shares its name; a
        ' folder picked there is reported once, and closing the tab lets go of it.
        Settings.LastPath = sRoot & "/data/logs" : Settings.Save()
        F.cmdBrowseFiles.PerformClick()
        Dim etp2 As ExplorerTabPage = ExplorerTabPage.sColl.Last
        ' Folder nodes carry their path in Tag.
        Assert.Equal(sRoot & "/data/logs", etp2.eTView.treeV.SelectedNode.Tag)
        Dim nNavigated As Integer = 0
        AddHandler etp2.eTView.FolderNavigated, Sub() nNavigated += 1
        ' Moving the selection to the parent must raise FolderNavigated exactly once.
        etp2.eTView.treeV.SelectedNode = etp2.eTView.treeV.SelectedNode.Parent
        Assert.Equal(1, nNavigated)
        ' cButton2 closes the tab and takes it out of sColl.
        etp2.cButton2.PerformClick()
        Assert.DoesNotContain(etp2, ExplorerTabPage.sColl)
        ' With no saved folder nothing is selected, and the tab still gets its buttons' handlers.
        Settings.LastPath = "" : Settings.Save()
        F.cmdBrowseFiles.PerformClick()
        Dim etp3 As ExplorerTabPage = ExplorerTabPage.sColl.Last
        etp3.cButton2.PerformClick()
        Assert.DoesNotContain(etp3, ExplorerTabPage.sColl)
        ' No dialog text may name cmdBrowseFiles when the tab opens with no saved folder.
        Assert.DoesNotContain("cmdBrowseFiles", dlg.All)
    End Sub

    <Fact>
    Public Sub CloseTabDropsItsLocationFromCopyAndBackupLists()
        Open()
        F.cmdLoadSettings.PerformClick()
        Dim tp As TabPage = GetTab("INI")
        ' Each location tab has its own ToolStrip with a Close tab item.
        tp.Controls.OfType(Of ToolStrip).First.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "Close tab").PerformClick()
        Assert.Equal("HKCU,HKLM", TabTexts)
        ' With INI dropped from SetCol, a copy from HKCU can only target HKLM, and the backup list
        ' holds HKCU and HKLM.
        Assert.DoesNotContain("OlMon.ini", SettingsBase.SetCol.Cast(Of SettingsBase).Select(Function(x) x.Name))
        SelectValue("HKCU", "Color")
        Dim panel As SettingsPanel = PickValueRow("HKCU")
        panel.cmdLvCopy.PerformClick()
        Assert.Equal(1, panel.clbCopyKey.Items.Count)
        F.cmdBackupToFile.PerformClick()
        Assert.Equal(2, BackupTabPage.sColl.Last.clbCopyKey.Items.Count)
        ' Closing the backup tab lets go of it; INI opened again takes the copy-whole-tab panel.
        Dim btp As BackupTabPage = BackupTabPage.sColl.Last
        ' Item 0 of the backup tab's ToolStrip closes it.
        btp.mToolStrip.Items(0).PerformClick()
        Assert.DoesNotContain(btp, BackupTabPage.sColl)
        ' Load again makes only the missing INI tab.
        F.cmdLoadSettings.PerformClick()
        F.tb1.SelectedTab = GetTab("INI")
        F.cmdMoveSettings.PerformClick()
        Assert.Same(GetTab("INI"), F.gbLv.Parent.Parent.Parent)
        Assert.Equal("", dlg.All)
    End Sub

    <Fact>
    Public Sub BackallStartBacksUpAllThreeLocationsAndCloses()
        Settings.LastPath = sRoot : Settings.Save()
        ' A Path value with a backslash and quotes checks that escaping survives the backup and
        ' the restore.
        Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor\Options", True).SetValue("Path", "C:\OlMon ""x""")
        RunProgram("backall")
        ' The backup folder under LastPath is named month_day_year without zero padding; the
        ' message joins it with a backslash.
        Dim sDir As String = sRoot & "/" & Now.Month & "_" & Now.Day & "_" & Now.Year
        Assert.StartsWith("Backed up: Settings backup to: " & sRoot & "\" & Now.Month, dlg.All)
        ' One Success line each for HKCU, HKLM and INI.
        Assert.Equal(3, System.Text.RegularExpressions.Regex.Matches(dlg.All, "- Success.").Count)
        Assert.True(File.Exists(sDir & "/HKEY_CURRENT_USER.reg"))
        Assert.True(File.Exists(sDir & "/HKEY_LOCAL_MACHINE.reg"))
        Assert.Contains("Color=Black", File.ReadAllText(sDir & "/OlMon.ini"))

        ' Changed values come back from that backup, each to its own key.
        Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor", True).SetValue("Version", "9.9.9")
        Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor\Options", True).SetValue("Color", "Changed")
        Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor\Options", True).SetValue("Path", "Changed")
        ' /r takes the backup file and a target; for a .reg file the target here is x, and each
        ' value returns to the key named in the file.
        RunProgram("/r", sDir & "/HKEY_CURRENT_USER.reg", "x")
        Assert.Equal("1.5.0", CStr(Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor").GetValue("Version")))
        Assert.Equal("Blue", RegValue(Registry.CurrentUser, "Options", "Color"))
        Assert.Equal("C:\OlMon ""x""", RegValue(Registry.CurrentUser, "Options", "Path"))
        ' Version goes back to OlMonitor itself and is not also written into Options.
        Assert.Null(Registry.CurrentUser.OpenSubKey(KeyPath & "\OlMonitor\Options").GetValue("Version"))
    End Sub

    <Fact>
    Public Sub RestoreStartWritesTheBackupAndWarnsOfAMissingOne()
        WriteFile(sRoot & "/old.ini", "[HKCUOlMonitorOptions]", "Color=Gold")
        Directory.CreateDirectory(sRoot & "/live")
        ' For an ini backup the second argument is the file to write.
        RunProgram("/r", sRoot & "/old.ini", sRoot & "/live/OlMon.ini")
        Assert.Contains("Color=Gold", File.ReadAllText(sRoot & "/live/OlMon.ini"))
        RunProgram("/r", sRoot & "/backup.reg", "x")
        Assert.Equal("Green", RegValue(Registry.CurrentUser, "Options", "Color"))
        Assert.Equal("", dlg.All)
        ' A missing source shows one dialog naming the path, and the program still exits, since
        ' RunProgram requires it.
        RunProgram("/r", sRoot & "/gone.ini", "x")
        Assert.Equal("Source file not found: The file: " & sRoot & "/gone.ini does not exist or was not accessible.", dlg.All)
    End Sub

    <Fact>
    Public Sub HelpGoesToTheSystemTheFileLinkToExplorerAndExitCloses()
        ' This host has no handler for addresses, so Mono's shell start refuses Help.
        Open()
        ' Help's Win32Exception comes straight through PerformClick.
        Assert.Throws(Of ComponentModel.Win32Exception)(Sub() F.cmdHelp.PerformClick())
        dlg.FileToOpen = sIni
        F.cmdOpenBackupFile.PerformClick()
        ' The Explorer stand-in, as start.sh puts it on the PATH.
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/explorer")) & ":" & sPath)
        Try
            ' The tab's link label opens the file's folder.
            GetTab("OlMon.ini").Controls.OfType(Of ToolStrip).First.Items.OfType(Of ToolStripLabel).First(Function(l) l.IsLink).PerformClick()
        Finally
            Environment.SetEnvironmentVariable("PATH", sPath)
        End Try
        ' /proc/<id>/cmdline separates arguments with NUL, so this matches a process started as
        ' Explorer.exe with the INI's folder as its argument.
        Dim sWanted As String = "/Explorer.exe" & vbNullChar & Path.GetDirectoryName(sIni) & vbNullChar
        Dim explorer As Process = Nothing
        For i As Integer = 1 To 100
            explorer = Process.GetProcesses.FirstOrDefault(Function(p) File.Exists("/proc/" & p.Id & "/cmdline") AndAlso File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(sWanted))
            If explorer IsNot Nothing Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' It keeps its window open until it is closed.
        Assert.False(explorer.WaitForExit(2000))
        ' Killed so the process does not outlive the test.
        explorer.Kill()
        ' The hidden edit-settings button only writes diagnostics.
        F.cmdEditSettings.PerformClick()
        Assert.Equal("", dlg.All)
        F.ExitToolStripMenuItem.PerformClick()
        ' Exit closes the window; either disposed or hidden counts as closed.
        Assert.True(F.IsDisposed OrElse Not F.Visible)
    End Sub
End Class

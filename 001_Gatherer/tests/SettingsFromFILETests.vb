' Pins how SettingsFromFILE reads a regedit export into a TreeView, and how WriteNode puts tree
' nodes into the registry. Only OlMonitor keys under the settings key are loaded. They are placed
' in a fixed order whatever their order in the file, and each value node carries its source in
' Tag. Instances on the same file get unique names, with a number before the extension.
Imports Microsoft.Win32

Public Class SettingsFromFILETests

    ''' <summary>
    ''' Header prefixes for the user and machine OlMonitor keys; Substring(1) drops the bracket,
    ''' giving the key path used in node text and names.
    ''' </summary>
    Private Const CU As String = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor"
    Private Const LM As String = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor"

    <Fact>
    Public Sub RegExportLoadsKnownSectionsInFixedOrder()
        Using s As New Scratch
            ' The sections appear out of tree order, and the Elsewhere key lies outside OlMonitor.
            Dim reg As String = s.WriteFile("Export.reg", String.Join(vbCrLf, {
                "Windows Registry Editor Version 5.00", "",
                "[HKEY_CURRENT_USER\Software\Elsewhere]", """Skipped""=""1""", "",
                CU.ToLower & "\options]", """Interval""=""30""", "",
                CU & "]", """Version""=""3.9""", "",
                CU & "\FileLocations]", """SessionFile""=""C:\\s.ses""", "",
                LM & "\TATS]", """Limit""=dword:0000001e", ""}))
            Dim sb As New SettingsFromFILE(reg)
            Dim tv As TreeView = sb.LoadSettings
            ' Headers match in any case. The machine main key holds only TATS and is kept; a dword reads as its number.
            Assert.Equal(2, tv.Nodes.Count)
            ' Path: machine branch, OlMonitor key, TATS key, Limit value.
            Dim limit As TreeNode = tv.Nodes(0).Nodes(0).Nodes(0).Nodes(0)
            Assert.Equal({LM.Substring(1) & "\TATS\Limit", "30"}, {limit.Name, limit.ToolTipText})
            Dim main As TreeNode = tv.Nodes(1).Nodes(0)
            Assert.Equal(CU.Substring(1), main.Text)
            ' The main key's own value comes first, then FileLocations, then Options, though
            ' Options came first in the file.
            Assert.Equal({"Version", CU.Substring(1) & "\FileLocations", CU.Substring(1) & "\Options"},
                         {main.Nodes(0).Text, main.Nodes(1).Text, main.Nodes(2).Text})
            ' The doubled backslash of the export reads as one.
            Assert.Equal("C:\s.ses", main.Nodes(1).Nodes(0).ToolTipText)
            Dim interval As TreeNode = main.Nodes(2).Nodes(0)
            ' The name has Options with a capital O although the header was lower case.
            Assert.Equal({"Interval", "30", CU.Substring(1) & "\Options\Interval"}, {interval.Text, interval.ToolTipText, interval.Name})
            ' Tag refers back to the instance that loaded the value.
            Assert.Same(sb, interval.Tag)
        End Using
    End Sub

    <Fact>
    Public Sub RegExportSkipsLinesWithoutAValueAndOtherKeys()
        Using s As New Scratch
            ' As regedit writes them: escaped string data, wrapped hex data, and a key below a known one.
            Dim reg As String = s.WriteFile("Export.reg", String.Join(vbCrLf, {
                "Windows Registry Editor Version 5.00", "",
                CU & "\Options]", """Path""=""C:\\Lab \""A\""""", """Blob""=hex:01,02,\", "  03,04", "",
                CU & "\Options\Lab]", """Other""=""1""", ""}))
            ' The user main key holds only Options and is kept.
            Dim options As TreeNode = New SettingsFromFILE(reg).LoadSettings.Nodes(0).Nodes(0).Nodes(0)
            ' The wrapped hex line is not taken as a value, and Other is dropped because
            ' Options\Lab is not a loaded key.
            Assert.Equal({"Path", "Blob"}, options.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            ' Escaped backslashes and quotes in string data are unescaped.
            Assert.Equal("C:\Lab ""A""", options.Nodes(0).ToolTipText)
        End Using
    End Sub

    <Fact>
    Public Sub NamesAreMadeUnique()
        Using s As New Scratch
            Dim reg As String = s.WriteFile("Export.reg", "Windows Registry Editor Version 5.00")
            ' The first instance keeps the file name; the next two get 1 and 2 before the
            ' extension.
            Dim names = {New SettingsFromFILE(reg).Name, New SettingsFromFILE(reg).Name, New SettingsFromFILE(reg).Name}
            Assert.Equal({"Export.reg", "Export1.reg", "Export2.reg"}, names)
        End Using
    End Sub

    <Fact>
    Public Sub WriteNodeWritesRegistryNodesAndStopsAtFileNodes()
        Using s As New Scratch
            s.SetRegValue(Registry.CurrentUser, "OlMonitor\Options", "Interval", "30")
            s.SetRegValue(Registry.LocalMachine, "OlMonitor\TATS", "Limit", "5")
            Dim cu As New SettingsFromCU
            Dim file As New SettingsFromFILE(s.WriteFile("Export.reg", ""))
            ' Nodes named as the registry loader names them, with the names this code uses.
            Dim leaf = Function(key As String, text As String, value As String, tag As SettingsBase)
                           Return New TreeNode(text) With {.ToolTipText = value, .Name = key & "\" & text, .SelectedImageKey = key, .Tag = tag}
                       End Function
            Dim branch As New TreeNode("branch")
            ' Children of a branch are written too, and these two go to different hives.
            branch.Nodes.Add(leaf(SettingsBase.HKLM & "\OlMonitor\TATS", "Limit", "20", cu))
            branch.Nodes.Add(leaf(SettingsBase.HKCU & "\OlMonitor\Options", "Interval", "45", cu))
            Dim tv As New TreeView
            tv.Nodes.Add(branch)
            ' The first node tagged with a file source ends the walk, so neither it nor the later
            ' After node reaches the registry.
            tv.Nodes.Add(leaf(SettingsBase.HKCU & "\OlMonitor\Options", "Fromfile", "1", file))
            tv.Nodes.Add(leaf(SettingsBase.HKCU & "\OlMonitor\Options", "After", "1", cu))
            file.WriteNode(tv.Nodes)

            Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(Scratch.SettingsKey & "\OlMonitor\TATS")
                Assert.Equal("20", k.GetValue("Limit"))
            End Using
            Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(Scratch.SettingsKey & "\OlMonitor\Options")
                ' Interval took the edited value, while Fromfile and After were never written.
                Assert.Equal({"45", Nothing, Nothing}, {k.GetValue("Interval"), k.GetValue("Fromfile"), k.GetValue("After")})
            End Using

            ' Trees loaded from the registry, with key names as Mono gives them (lower case).
            Dim loaded As TreeView = cu.LoadSettings
            ' FindNode is given only the trailing \Interval and returns the loaded Interval node.
            cu.FindNode("\Interval", loaded.Nodes).ToolTipText = "50"
            file.WriteNode(loaded.Nodes)
            Dim lm As New SettingsBase With {.Source = SettingsBase.Locs.HKLM}
            loaded = lm.LoadSettings
            ' A plain SettingsBase with Source HKLM loads the machine tree.
            lm.FindNode("\Limit", loaded.Nodes).ToolTipText = "25"
            file.WriteNode(loaded.Nodes)
            Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(Scratch.SettingsKey & "\OlMonitor\Options")
                ' The machine edit went to its own hive; the user Options key got no Limit value.
                Assert.Equal({"50", Nothing}, {k.GetValue("Interval"), k.GetValue("Limit")})
            End Using
            Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(Scratch.SettingsKey & "\OlMonitor\TATS")
                Assert.Equal("25", k.GetValue("Limit"))
            End Using
        End Using
    End Sub
End Class

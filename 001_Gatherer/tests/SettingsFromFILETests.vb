Imports Microsoft.Win32

Public Class SettingsFromFILETests

    Private Const CU As String = "[HKEY_CURRENT_USER\Software\BasicScript Program Settings\OlMonitor"
    Private Const LM As String = "[HKEY_LOCAL_MACHINE\Software\BasicScript Program Settings\OlMonitor"

    <Fact>
    Public Sub RegExportLoadsKnownSectionsInFixedOrder()
        Using s As New Scratch
            Dim reg As String = s.WriteFile("Export.reg", String.Join(vbCrLf, {
                "Windows Registry Editor Version 5.00", "",
                "[HKEY_CURRENT_USER\Software\Elsewhere]", """Skipped""=""1""", "",
                CU.ToLower & "\options]", """Interval""=""30""", "",
                CU & "]", """Version""=""3.9""", "",
                CU & "\FileLocations]", """SessionFile""=""C:\\s.ses""", "",
                LM & "\TATS]", """Limit""=dword:0000001e", ""}))
            Dim sb As New SettingsFromFILE(reg)
            Dim tv As TreeView = sb.LoadSettings
            ' Headers match in any case. The machine main key holds only TATS, so it is left out and so is the machine root.
            Assert.Equal(1, tv.Nodes.Count)
            Dim main As TreeNode = tv.Nodes(0).Nodes(0)
            Assert.Equal(CU.Substring(1), main.Text)
            Assert.Equal({"Version", CU.Substring(1) & "\FileLocations", CU.Substring(1) & "\Options"},
                         {main.Nodes(0).Text, main.Nodes(1).Text, main.Nodes(2).Text})
            Dim interval As TreeNode = main.Nodes(2).Nodes(0)
            Assert.Equal({"Interval", "30", CU.Substring(1) & "\Options\Interval"}, {interval.Text, interval.ToolTipText, interval.Name})
            Assert.Same(sb, interval.Tag)
        End Using
    End Sub

    <Fact>
    Public Sub NamesAreMadeUnique()
        Using s As New Scratch
            Dim reg As String = s.WriteFile("Export.reg", "Windows Registry Editor Version 5.00")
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
            branch.Nodes.Add(leaf(SettingsBase.HKLM & "\OlMonitor\TATS", "Limit", "20", cu))
            branch.Nodes.Add(leaf(SettingsBase.HKCU & "\OlMonitor\Options", "Interval", "45", cu))
            Dim tv As New TreeView
            tv.Nodes.Add(branch)
            tv.Nodes.Add(leaf(SettingsBase.HKCU & "\OlMonitor\Options", "Fromfile", "1", file))
            tv.Nodes.Add(leaf(SettingsBase.HKCU & "\OlMonitor\Options", "After", "1", cu))
            file.WriteNode(tv.Nodes)

            Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(Scratch.SettingsKey & "\OlMonitor\TATS")
                Assert.Equal("20", k.GetValue("Limit"))
            End Using
            Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(Scratch.SettingsKey & "\OlMonitor\Options")
                Assert.Equal({"45", Nothing, Nothing}, {k.GetValue("Interval"), k.GetValue("Fromfile"), k.GetValue("After")})
            End Using
        End Using
    End Sub
End Class

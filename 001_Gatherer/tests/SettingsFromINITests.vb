''' <summary>
''' Checks SettingsFromINI against an OlMon.ini whose section names join hive and key path, as
''' HKCUOlMonitorSettings stands for HKCU\OlMonitor\Settings. It covers reading single keys, finding
''' the file, naming new instances, building the tree and writing edits back.
''' </summary>
Public Class SettingsFromINITests

    Private Const OlMonIni As String =
        "[HKCUOlMonitorSettings]" & vbCrLf & "Root=HKCU" & vbCrLf & "Lab=Main" & vbCrLf &
        "[HKLMOlMonitorOptions]" & vbCrLf & "Interval=30" & vbCrLf &
        "[HKCUOlMonitorFileLocations]" & vbCrLf & "SessionFile=C:\s.ses" & vbCrLf

    <Fact>
    Public Sub ProfileGetItemReadsOneKey()
        Using s As New Scratch
            Dim ini As String = s.WriteFile("OlMonitor\OlMon.ini", OlMonIni)
            Assert.Equal("30", SettingsFromINI.ProfileGetItem("HKLMOlMonitorOptions", "Interval", "", ini))
            ' A missing key yields the default passed in, here the empty string.
            Assert.Equal("", SettingsFromINI.ProfileGetItem("HKLMOlMonitorOptions", "Missing", "", ini))
            Assert.Equal("dëf", SettingsFromINI.ProfileGetItem("HKLMOlMonitorOptions", "Missing", "dëf", ini))
            ' A blank path gives the empty string, not the default.
            Assert.Equal("", SettingsFromINI.ProfileGetItem("HKLMOlMonitorOptions", "Interval", "dëf", " "))
        End Using
    End Sub

    <Fact>
    Public Sub NewInstancesFindOlMonIniAndTakeUniqueNames()
        Using s As New Scratch
            ' This instance is made before OlMon.ini exists, so FileLocation is Nothing.
            Assert.Null(New SettingsFromINI().FileLocation)
            Dim ini As String = s.WriteFile("OlMonitor\OlMon.ini", OlMonIni)
            Dim first As New SettingsFromINI, second As New SettingsFromINI, third As New SettingsFromINI
            Assert.Equal(ini, first.FileLocation)
            ' Later instances on the same file get 1 and 2 before the extension.
            Assert.Equal({"OlMon.ini", "OlMon1.ini", "OlMon2.ini"}, {first.Name, second.Name, third.Name})
            ' SetCol is indexed from 1, and each new instance is added at its end.
            Assert.Same(third, SettingsBase.SetCol(SettingsBase.SetCol.Count))
        End Using
    End Sub

    <Fact>
    Public Sub LoadSettingsBuildsTheTreeAndWriteSettingsWritesAnEditBack()
        Using s As New Scratch
            Dim ini As String = s.WriteFile("OlMonitor\OlMon.ini", OlMonIni)
            Dim sb As New SettingsFromINI
            Dim tv As TreeView = sb.LoadSettings
            ' HKCU and HKLM are the top nodes, with the key path rebuilt under each.
            Assert.Equal({SettingsBase.HKCU, SettingsBase.HKLM}, {tv.Nodes(0).Text, tv.Nodes(1).Text})
            Dim cuOlMon As TreeNode = tv.Nodes(0).Nodes(0)
            Assert.Equal(SettingsBase.HKCU & "\OlMonitor", cuOlMon.Text)
            Assert.Equal({SettingsBase.HKCU & "\OlMonitor\Settings", SettingsBase.HKCU & "\OlMonitor\FileLocations"},
                         {cuOlMon.Nodes(0).Text, cuOlMon.Nodes(1).Text})
            ' Lab is the second value under Settings, after Root, as in the file.
            Dim lab As TreeNode = cuOlMon.Nodes(0).Nodes(1)
            Assert.Equal({"Lab", "Main", SettingsBase.HKCU & "\OlMonitor\Settings\Lab"}, {lab.Text, lab.ToolTipText, lab.Name})
            Dim interval As TreeNode = tv.Nodes(1).Nodes(0).Nodes(0).Nodes(0)
            Assert.Equal({"Interval", "30"}, {interval.Text, interval.ToolTipText})

            lab.ToolTipText = "Bäckup"
            interval.ToolTipText = "45"
            ' Returns True and writes each edited value to its section; the unedited Root keeps
            ' its value.
            Assert.True(sb.WriteSettings(tv))
            Assert.Equal("Bäckup", SettingsFromINI.ProfileGetItem("HKCUOlMonitorSettings", "Lab", "", ini))
            Assert.Equal("45", SettingsFromINI.ProfileGetItem("HKLMOlMonitorOptions", "Interval", "", ini))
            Assert.Equal("HKCU", SettingsFromINI.ProfileGetItem("HKCUOlMonitorSettings", "Root", "", ini))
        End Using
    End Sub
End Class

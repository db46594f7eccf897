' Exercises the settings layer without the window. An INI file is parsed into a TreeView whose
' value nodes keep the name in Text and the data in ToolTipText, and the same file is also read
' one branch at a time as a registry key. The current user's branch is loaded, backed up and
' written back, and INI writes and the Program Files lookup are checked too. Environment variables
' changed here are restored in Finally blocks, so later tests see the original values.
Imports System.IO
Imports Microsoft.Win32
Imports OLMonitor_Updater

' The settings jobs that the window does not reach: OlMon.ini read into a tree and into a registry key,
' INI writes, backups of the user's branch, the Status branch and the Program Files folder.
Public Class SettingsTests
    Inherits UpdaterTest

    <Fact>
    Sub OlMonIniLoadsAsATreeAndItsBranchesComeAsARegistryKey()
        ' The file is placed at docs\OlMonitor\OlMon.ini so that one file serves both the direct
        ' load and the lookup through OLMON_COMMON_DOCUMENTS below.
        Dim docs = Directory.CreateDirectory(Path.Combine(Downloads, "docs")).FullName
        Dim ini = Path.Combine(Directory.CreateDirectory(Path.Combine(docs, "OlMonitor")).FullName, "OlMon.ini")
        ' The padded first header and the bracket inside note's data are checked below: the header
        ' still opens its branch, and the bracket does not start a new one.
        File.WriteAllLines(ini, {"[HKCUOlMonitorStatus]   ", "state=idle", "[HKLMOlMonitorStatus]", "; kept by the monitor", "state=busy",
                                 "[HKLMOlMonitorSettings]", "note=see [HKCU]", "port=80"})
        Dim tv = New SettingsFromINI(ini).LoadSettings()
        ' Under each root node, the first child holds the branch nodes. Each value is flattened to
        ' "branch|name=data", with the SettingsBase hive prefixes swapped for HKCU/HKLM so the
        ' expected strings stay short.
        Dim leaves = tv.Nodes.Cast(Of TreeNode).SelectMany(Function(r) r.Nodes(0).Nodes.Cast(Of TreeNode)).SelectMany(
            Function(b) b.Nodes.Cast(Of TreeNode).Select(Function(v) b.Text.Replace(SettingsBase.HKCU, "HKCU").Replace(SettingsBase.HKLM, "HKLM") & "|" & v.Text & "=" & v.ToolTipText))
        For Each s In {"HKCU\OlMonitor\Status|state=idle", "HKLM\OlMonitor\Status|state=busy", "HKLM\OlMonitor\Settings|port=80"}
            Assert.Contains(s, leaves)
        Next

        ' A branch comes as the Temp key holding that branch's values only.
        Dim sDocs = Environment.GetEnvironmentVariable("OLMON_COMMON_DOCUMENTS")
        ' GetOlMonitorRegKey with Locs.INI finds OlMon.ini through this variable, so the variable
        ' points at docs only for these lookups.
        Environment.SetEnvironmentVariable("OLMON_COMMON_DOCUMENTS", docs)
        Try
            ' The file has a Status branch under both hives, yet this key returns "busy", which is
            ' the HKLM value.
            Using key = SettingsBase.GetOlMonitorRegKey("Status", SettingsBase.Locs.INI)
                Assert.Equal("busy", key.GetValue("state"))
            End Using
            Using key = SettingsBase.GetOlMonitorRegKey("Settings", SettingsBase.Locs.INI)
                ' Only note and port come back, so "[HKCU]" inside note's data did not open a
                ' section. The names are sorted because the key's own order is not asserted.
                Assert.Equal({"note", "port"}, key.GetValueNames().OrderBy(Function(n) n))
            End Using
            Assert.True(SettingsBase.MakeOlMonRegBranchIfNotExist())
        Finally
            Environment.SetEnvironmentVariable("OLMON_COMMON_DOCUMENTS", sDocs)
        End Try
    End Sub

    <Fact>
    Sub TheUserBranchBacksUpToARegFileOrFolder()
        ' The values are seeded straight into HKCU, so LoadSettings has a quoted path, a binary
        ' value and a subkey to export.
        Using key = Registry.CurrentUser.CreateSubKey(StatusKey)
            key.SetValue("SessionFile", "C:\Ol ""Mon""\Main.stw")
        End Using
        Using key = Registry.CurrentUser.CreateSubKey(StatusKey & "\Panels")
            key.SetValue("Layout", New Byte() {1, 2}, RegistryValueKind.Binary)
            key.SetValue("Width", "80")
        End Using
        Dim cu As New SettingsFromCU
        cu.LoadSettings()
        Dim reg = Path.Combine(Downloads, "cu.reg")
        Assert.True(cu.BackupToFile(reg, SettingsBase.FileType.Reg))
        ' In .reg text a backslash or quote inside a string is escaped with a backslash, so C:\Ol
        ' "Mon"\Main.stw is written as C:\\Ol \"Mon\"\\Main.stw.
        Assert.Contains("""SessionFile""=""C:\\Ol \""Mon\""\\Main.stw""", File.ReadAllLines(reg))
        Assert.Contains("""Width""=""80""", File.ReadAllLines(reg))
        ' An edited value goes back to its key.
        cu.Tree.Nodes.Find("HKEY_CURRENT_USER\" & StatusKey & "\Panels\Width", True).Single().ToolTipText = "96"
        Assert.True(cu.WriteSettings(cu.Tree))
        Assert.Equal("96", Registry.CurrentUser.OpenSubKey(StatusKey & "\Panels").GetValue("Width"))
        ' Asking for Xml on this branch fails and leaves no file behind.
        Assert.False(cu.BackupToFile(Path.Combine(Downloads, "cu.xml"), SettingsBase.FileType.Xml))
        Assert.False(File.Exists(Path.Combine(Downloads, "cu.xml")))

        ' A folder whose parent is new yet; a file in the folder's place stays unless the user agrees.
        Assert.True(cu.BackupToFile(Path.Combine(Downloads, "new", "bk"), SettingsBase.FileType.Reg))
        Assert.True(File.Exists(Path.Combine(Downloads, "new", "bk", "HKEY_CURRENT_USER.reg")))
        Dim notes = Path.Combine(Downloads, "notes")
        File.WriteAllText(notes, "keep")
        ' Using a path held by a file makes BackupToFile ask first. This timer clicks No on that
        ' modal dialog every 200 ms, so the call returns False without waiting for a user.
        Using answerNo As New Timer With {.Interval = 200}
            AddHandler answerNo.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).SelectMany(Function(f) f.Controls.OfType(Of Button)).
                FirstOrDefault(Function(b) b.Text.Replace("&", "") = "No")?.PerformClick()
            answerNo.Start()
            Assert.False(cu.BackupToFile(notes, SettingsBase.FileType.Reg))
        End Using
        Assert.Equal("keep", File.ReadAllText(notes))
    End Sub

    <Fact>
    Sub IniWriteReadsBackUnderTheTrimmedNames()
        Dim ini = Path.Combine(Downloads, "OlMon.ini")
        File.WriteAllLines(ini, {"[Options]", "Interval=10"})
        ' The section and key are passed with spaces around them; reading back under the bare
        ' names shows the write trimmed them.
        Assert.True(INIAccess.NiniWrite(ini, " Options ", " Interval ", "30"))
        Assert.Equal("30", INIAccess.INIRead(ini, "Options", "Interval"))
    End Sub

    <Fact>
    Sub ProgramFilesIsTheVariableElseTheSystemFolder()
        Dim x86 = Environment.GetEnvironmentVariable("PROGRAMFILES(X86)"), pf = Environment.GetEnvironmentVariable("PROGRAMFILES")
        Try
            ' With both variables cleared, both lookups return Nothing.
            Environment.SetEnvironmentVariable("PROGRAMFILES(X86)", Nothing)
            Environment.SetEnvironmentVariable("PROGRAMFILES", Nothing)
            ' Mono has no Program Files folder of its own: no number stands in for it.
            Assert.Null(EPath.GetProgFilesDir())
            Assert.Null(SettingsBase.SGetProgFilesDir())
            ' PROGRAMFILES alone is used once PROGRAMFILES(X86) is unset.
            Environment.SetEnvironmentVariable("PROGRAMFILES", "/opt/pf")
            Assert.Equal("/opt/pf", EPath.GetProgFilesDir())
        Finally
            Environment.SetEnvironmentVariable("PROGRAMFILES(X86)", x86)
            Environment.SetEnvironmentVariable("PROGRAMFILES", pf)
        End Try
    End Sub
End Class

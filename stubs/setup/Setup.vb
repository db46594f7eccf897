' Stand-in for the OL Monitor setup program that the Updater downloads and launches; the real
' installer cannot be had here. It records that it ran, with its path and arguments, as one line in
' OLMonitorSetupRuns.log in the temp folder, and, as an install would, sets the installed Version
' under HKCU\Software\TallaVia\OLMonitor VIM, where SettingsBase.GetOlMonitorVersion reads it.
Module Setup
    ' The version this stand-in installs: the one the stand-in feed OlMonitorVIM.xml offers.
    Const InstalledVersion As String = "1.5.2"

    Function Main(args As String()) As Integer
        Dim sLog As String = IO.Path.Combine(IO.Path.GetTempPath(), "OLMonitorSetupRuns.log")
        IO.File.AppendAllText(sLog, Now.ToString("s") & " ran " &
            Reflection.Assembly.GetExecutingAssembly().Location & " args: " & String.Join(" ", args) & vbLf)
        Using key As Microsoft.Win32.RegistryKey =
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\TallaVia\OLMonitor VIM")
            key.SetValue("Version", InstalledVersion)
        End Using
        Return 0
    End Function
End Module

''' <summary>
''' Prints what the Gatherer library finds on this machine: the folders, OlMon.ini and what it holds,
''' the session file and the settings root.
''' </summary>
Module Program
    Sub Main()
        Console.WriteLine("Common documents:  " & Path.GetCommonDocumentsFolder)
        Console.WriteLine("Common desktop:    " & Path.GetCommonDesktopFolder)
        Console.WriteLine("Program files:     " & Path.GetProgFilesDir)
        Console.WriteLine("K drive prefix:    """ & Path.GetKdrivePrefix & """")
        Dim ini As String = Path.GetINIFileLoc
        Console.WriteLine("OlMon.ini:         " & ini)
        If IO.File.Exists(ini) Then
            Console.WriteLine("  its MD5:         " & New Efile(ini, IO.Path.GetDirectoryName(ini)).Md5)
            Console.WriteLine("  SessionFile key: " & SettingsFromINI.ProfileGetItem("HKCUOlMonitorFileLocations", "SessionFile", "(none)", ini))
        Else
            Console.WriteLine("  (not there)")
        End If
        Console.WriteLine("Session file:      " & Path.GetPathToOlMonitorSessionFile)
        Console.WriteLine("Settings root:     " & Path.GetSettingsRoot.ToString)
        Dim folders As String() = Path.GetOlMonRelatedRootFolders
        Console.WriteLine("Related folders:   " & If(folders Is Nothing, "(none)", String.Join(", ", folders)))
    End Sub
End Module

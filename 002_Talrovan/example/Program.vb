' Example for the Helper library (Talrovan): calls a few of its jobs and prints what came back.
Module Program

    Sub Main()
        ' Decrypt of Encrypt gives back the input, braces included.
        Dim sSecret As String = CryptSimple.Encrypt("Lab{Main}")
        Console.WriteLine("CryptSimple.Encrypt(""Lab{Main}"") = " & sSecret)
        Console.WriteLine("CryptSimple.Decrypt of that      = " & CryptSimple.Decrypt(sSecret))

        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Console.WriteLine("EFolder.GetFilesMultipleExtensions(" & sFolder & ", *.exe, *.dll):")
        ' Lists the files in the folder that match any of the masks.
        For Each sFile As String In EFolder.GetFilesMultipleExtensions(sFolder, {"*.exe", "*.dll"})
            Console.WriteLine("  " & sFile)
        Next

        ' The log path comes from ErrorLogPath under HKCU Software\TalrovanExample if it is set.
        ' Otherwise it is a machine-named file in that name's ApplicationData folder.
        Dim oLog As New ErrorLog("TalrovanExample")
        Console.WriteLine("ErrorLog path: " & oLog.pLogPath)
        Console.WriteLine("pLog(""Example run"") = " & oLog.pLog("Example run"))
        Console.Write("Log now holds:  " & IO.File.ReadAllText(oLog.pLogPath))
        ' pWipe deletes the log and returns a message saying so.
        Console.Write("pWipe() = " & oLog.pWipe())

        Dim sVersion As String = SettingsBase.GetOlMonitorRegValue("OlMonitor", "Version", SettingsBase.Locs.HKCU)
        Console.WriteLine("SettingsBase.GetOlMonitorRegValue(""OlMonitor"", ""Version"", HKCU) = """ & sVersion & """")
    End Sub

End Module

''' <summary>
''' Checks ErrorLog's lines, its wipe on present and missing logs, and where the constructor puts
''' the log.
''' </summary>
Public Class ErrorLogTests

    Private Const AppName As String = "TalrovanTests"
    Private ReadOnly sAppFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & AppName

    <Fact>
    Public Sub LogAndWipeWriteTimeStampedLinesAndDeleteTheLog()
        Dim oLog As New ErrorLog(AppName)
        Try
            Assert.True(oLog.pLog("instance line"))
            ' The shared Log writes to the same file as the instance above.
            Assert.True(ErrorLog.Log("shared line"))
            Dim sLines() As String = File.ReadAllLines(oLog.pLogPath)
            Assert.Equal(2, sLines.Length)
            ' Each line is a bar, a stamp shaped like 00:00 00/00, a bar and the text.
            Assert.Matches("^\|\d\d:\d\d \d\d/\d\d\|instance line$", sLines(0))
            Assert.Matches("^\|\d\d:\d\d \d\d/\d\d\|shared line$", sLines(1))
            Assert.Contains(oLog.pLogPath & " deleted.", oLog.pWipe())
            Assert.False(File.Exists(oLog.pLogPath))
            ' Wiping a log that is already gone reports that instead of throwing.
            Assert.Contains("could not be found", oLog.pWipe())
            ErrorLog.Log("again")
            Assert.Contains("deleted.", ErrorLog.Wipe())
            Assert.Contains("could not be found", ErrorLog.Wipe())
        Finally
            Directory.Delete(sAppFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ConstructorTakesThePathFromTheUserRegistryElseApplicationData()
        Dim sOwnPath As String = sAppFolder & "\own.log"
        Try
            ' With no registry entry, the log is the machine name plus _errors.log in the app's
            ' ApplicationData folder, and the constructor creates that folder.
            Assert.Equal(sAppFolder & "\" & Environment.MachineName & "_errors.log", New ErrorLog(AppName).pLogPath)
            Assert.True(Directory.Exists(sAppFolder))
            ' An ErrorLogPath value under HKCU Software\AppName overrides that default.
            Registry.CurrentUser.CreateSubKey("Software\" & AppName).SetValue("ErrorLogPath", sOwnPath)
            Assert.Equal(sOwnPath, New ErrorLog(AppName).pLogPath)
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("Software\" & AppName, False)
            Directory.Delete(sAppFolder, True)
        End Try
    End Sub

End Class

Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Updater = OLMonitor_Updater.My.MySettings

''' <summary>
''' Base of the Updater's tests: a fresh download folder and settings, the Status branch and (optionally) an
''' installed version in HKCU, all removed again. Opens the window in this process with a command line (its
''' timer stopped) while a timer answers the dialogs it opens and keeps their texts, or runs the program itself.
''' </summary>
Public MustInherit Class UpdaterTest
    Implements IDisposable

    Friend Const StatusKey As String = "Software\BasicScript Program Settings\OlMonitor\Status"
    Friend Const InstallKey As String = "Software\TallaVia\OLMonitor VIM"
    Friend ReadOnly Downloads As String = Path.Combine(Path.GetTempPath(), "UpdaterTest" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly SetupLog As String = Path.Combine(Path.GetTempPath(), "OLMonitorSetupRuns.log")
    Friend Dialogs As New List(Of String)
    Friend Answer As DialogResult = DialogResult.OK
    Friend BrowseTo As String
    Friend Form As OLMonitor_Updater.fUpdateMain
    Private WithEvents Closer As New Timer With {.Interval = 200}
    Private ReadOnly hadSettings As Boolean = Registry.CurrentUser.OpenSubKey("Software\BasicScript Program Settings") IsNot Nothing
    Private ReadOnly hadStatus As Boolean = Registry.CurrentUser.OpenSubKey(StatusKey) IsNot Nothing

    Sub New()
        Directory.CreateDirectory(Downloads)
        Registry.CurrentUser.CreateSubKey(StatusKey).Close()
        File.Delete(SetupLog)
        Settings.SettingUpgradeNeeded = False
        Settings.DownloadLocation = Downloads
        Settings.SetupFiles = Nothing
        Settings.Save()
    End Sub

    Friend ReadOnly Property Settings As Updater
        Get
            Return Updater.Default
        End Get
    End Property

    ''' <summary>Sets (or with Nothing removes) the installed OL Monitor version.</summary>
    Friend Sub Installed(sVersion As String)
        If sVersion Is Nothing Then
            Registry.CurrentUser.DeleteSubKeyTree("Software\TallaVia", False)
        Else
            Using key = Registry.CurrentUser.CreateSubKey(InstallKey)
                key.SetValue("Version", sVersion)
            End Using
        End If
        FreshRegistry()
    End Sub

    ''' <summary>
    ''' Drops Mono's registry cache of this process: a key it opened once (as GetOlMonitorVersion does, with a
    ''' trailing "\" under a handle of its own) keeps its first values, whoever writes the key later.
    ''' </summary>
    Friend Shared Sub FreshRegistry()
        Dim handlers = GetType(Registry).Assembly.GetType("Microsoft.Win32.KeyHandler")
        For Each field In {"key_to_handler", "dir_to_handler"}
            DirectCast(handlers.GetField(field, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Collections.Hashtable).Clear()
        Next
    End Sub

    Friend Function Open(ParamArray args() As String) As OLMonitor_Updater.fUpdateMain
        GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", BindingFlags.NonPublic Or BindingFlags.Instance).
            SetValue(OLMonitor_Updater.My.MyProject.Application, New ObjectModel.ReadOnlyCollection(Of String)(args))
        OLMonitor_Updater.TimedNotify.LastDialogMessage = Nothing
        If Form IsNot Nothing Then Form.Dispose()
        Form = New OLMonitor_Updater.fUpdateMain
        Form.Timer1.Enabled = False
        Closer.Start()
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    Friend ReadOnly Property Log As String
        Get
            Return Form.rtbStatus.Text
        End Get
    End Property

    Friend Function SetupRuns() As String()
        If Not File.Exists(SetupLog) Then Return {}
        Return File.ReadAllLines(SetupLog)
    End Function

    Private Sub Closer_Tick(sender As Object, e As EventArgs) Handles Closer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            Dim t = TryCast(f, OLMonitor_Updater.TimedNotify)
            If t IsNot Nothing AndAlso t.Visible Then
                Dialogs.Add(t.lblMessage.Text)
                If Answer = DialogResult.OK Then t.cmdOK.PerformClick() Else t.cmdCancel.PerformClick()
            ElseIf f IsNot Form AndAlso t Is Nothing AndAlso f.Modal Then
                Dim msg = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dialogs.Add(f.Text & ": " & If(msg Is Nothing, "", CStr(msg.GetValue(f))))
                If BrowseTo IsNot Nothing Then Form.FolderBrowserDialog1.SelectedPath = BrowseTo
                f.Close()
            End If
        Next
    End Sub

    Friend Shared Sub Pump(ms As Integer)
        Dim until As Date = Now.AddMilliseconds(ms)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Runs the program itself with a command line; True when it ended by itself.</summary>
    Friend Shared Function RunProgram(ParamArray args() As String) As Boolean
        Dim psi As New ProcessStartInfo("mono", """" & GetType(OLMonitor_Updater.fUpdateMain).Assembly.Location & """ " & String.Join(" ", args))
        psi.UseShellExecute = False
        Using p = Process.Start(psi)
            If p.WaitForExit(30000) Then Return True
            p.Kill()
            Return False
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Closer.Dispose()
        If Form IsNot Nothing Then Form.Dispose()
        Installed(Nothing)
        If Not hadSettings Then
            Registry.CurrentUser.DeleteSubKeyTree("Software\BasicScript Program Settings", False)
        ElseIf Not hadStatus Then
            Registry.CurrentUser.DeleteSubKeyTree(StatusKey, False)
        End If
        Directory.Delete(Downloads, True)
        File.Delete(SetupLog)
        ' The settings saved here: <local application data>\<company>\OLMonitorUpdater.Tests_...\user.config
        For Each company In Directory.GetDirectories(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
            For Each saved In Directory.GetDirectories(company, GetType(UpdaterTest).Assembly.GetName().Name & "_*")
                Directory.Delete(saved, True)
            Next
        Next
    End Sub
End Class

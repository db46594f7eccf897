''' <summary>
''' Every member is a Public Shared Property with an initializer rather than a Const, so each value
''' exists once per application domain and is read without an instance. Any code can reassign it at
''' run time, and the change is seen everywhere until the process ends.
''' </summary>
Public Class Constants
    ' Window Titles
    Public Shared Property OlMonitorWindowTitle As String = "OlMonitor"
    Public Shared Property OlMonitorWindow_Title As String = "Ol_Monitor"
    Public Shared Property OlMonitorRegTitle As String = "OlMonitor"
    Public Shared Property PanelMakerWindowTitle As String = "Panel Maker"
    ''' <summary>
    ''' The text ends in a space and hyphen, so an equality test against a bare SmarTerm title would
    ''' not match it.
    ''' </summary>
    Public Shared Property SmartermWindowTitle As String = "SmarTerm -"
    Public Shared Property ILMBotWindowTitle As String = "ILM <--> OLM converter bot"
    Public Shared Property VNCWindowTitle As String = "WinVNC"
    Public Shared Property RefreshStartTimeRegName As String = "RefreshStartTime"
    ''' <summary>
    ''' Each of these properties stores text equal to its own name, so renaming a property does not
    ''' change the value it holds.
    ''' </summary>
    Public Shared Property OLCAPSTART As String = "OLCAPSTART"
    Public Shared Property OLCAPEND As String = "OLCAPEND"
    Public Shared Property PLCAPSTART As String = "PLCAPSTART"
    Public Shared Property PLCAPEND As String = "PLCAPEND"
    Public Shared Property HRPCAPSTART As String = "HRPCAPSTART"
    Public Shared Property HRPCAPEND As String = "HRPCAPEND"
    Public Shared Property WAITSTART As String = "WAITSTART"
    ''' <summary>
    ''' These are the usual abbreviations of the HKEY_CURRENT_USER and HKEY_LOCAL_MACHINE registry
    ''' roots, but only as plain strings, so a reader must map them to a root key itself.
    ''' </summary>
    Public Shared Property HKCU As String = "HKCU"
    Public Shared Property HKLM As String = "HKLM"
    Public Shared Property OLMONITORLIVE As String = "OlMonitorLive"
    ''' <summary>
    ''' Each threshold and count is a bare Integer whose type carries no unit, so the reading code
    ''' is what gives a number its scale.
    ''' </summary>
    Public Shared Property OlMonitorRestartWaitInterval As Integer = 60
    Public Shared Property OlMonitorLiveThreshold As Integer = 180
    Public Shared Property OlMonitorProcessThreshold As Integer = 20
    Public Shared Property SmartermProcessThreshold As Integer = 20
    Public Shared Property IlmBotProcessThreshold As Integer = 20
    Public Shared Property VNCProcessThreshold As Integer = 20
    Public Shared Property NewCapturedLogThreshold As Integer = 120
    Public Shared Property ErrorLogChangeThreshold As Integer = 160
    Public Shared Property IniFileChangeThreshold As Integer = 320
    Public Shared Property CapturedFilePathThreshold As Integer = 140
    Public Shared Property SmartermStatusUpdated As Integer = 140
    Public Shared Property MaximumOlMonitorRestartAttempts As Integer = 15
    Public Shared Property DefaultParamTimerInterval As Integer = 10000
    Public Shared Property ParamTimerStagger As Integer = 3000
    Public Shared Property EmailReportInterval As Integer = 2
    Public Shared Property EmailTimerInterval As Integer = 60000
    Public Shared Property TimeToWaitForActionBeforeReporting As Integer = 45
    Public Shared Property CheckForOverseerUpdates As Integer = 16
    Public Shared Property CheckForOlMonitorUpdates As Integer = 24
    Public Shared Property TimeToWaitForGaldafenUpdater As Integer = 40000
    ''' <summary>
    ''' The label ends in a colon and a space, so text appended to it needs no extra separator.
    ''' </summary>
    Public Shared Property LastChecked As String = "Last checked: "
    Public Shared Property TimeBetweenUpdateChecks As Integer = 4
    ''' <summary>
    ''' UpdateTimerInterval is declared Long while every other number here is Integer, so assigning
    ''' it to an Integer needs a narrowing conversion under Option Strict.
    ''' </summary>
    Public Shared Property UpdateTimerInterval As Long = 60000
    Public Shared Property TimeBetweenParameterReports As Integer = 30
    Public Shared Property TimedNotifyInterval As Integer = 10
    Public Shared Property CPL As String = "CPL"
    Public Shared Property HMS As String = "HMS"
    Public Shared Property SUNQUEST As String = "Sunquest"
    Public Shared Property CERNER As String = "Cerner"
    Public Shared Property PanelsFileName As String = "Panels.ini"
    Public Shared Property PanelListSectionName As String = "PanelListing"
    Public Shared Property PanelListKeyName As String = "PanelList"
    Public Shared Property PanelSectionName As String = "Panels"
    Public Shared Property PanelFilePathRegKeyName As String = "PanelFilePath"
    Public Shared Property SerialRegName As String = "UserSerial"
    Public Shared Property SerialRegNameBS As String = "UserS"
    ''' <summary>
    ''' These branch and key names contain no backslashes, so a full registry path can only be
    ''' formed by joining them with separators.
    ''' </summary>
    Public Shared Property SoftWareRegBranch As String = "Software"
    Public Shared Property BasicScriptRegBranch As String = "BasicScript Program Settings"
    Public Shared Property FileLocationsRegBranchName As String = "FileLocations"
    Public Shared Property OptionsRegBranchName As String = "Options"
    Public Shared Property SettingsRegBranchName As String = "Settings"
    Public Shared Property StatusRegBranchName As String = "Status"
    Public Shared Property TATSRegBranchName As String = "TATS"
    Public Shared Property PanelAppPathRegKeyName As String = "PanelMakerAppPath"
    Public Shared Property OlMonitorVIMProgFilesSubFolder As String = "OLMonitor VIM"
    Public Shared Property ProbReportFolderName As String = "ProbReport"
    Public Shared Property OlProcessLogFileName As String = "OlProcessLog.txt"
    ''' <summary>
    ''' This file name matches the last segment of OlMonitor1SetupExeUrl only, since the other
    ''' installer addresses end in different file names.
    ''' </summary>
    Public Shared Property OlMonitor1SetupFileName As String = "Ol_MonitorVIM.exe"
    Public Shared Property OlMonitor1SetupExeUrl As String = "http://downloads.example/Ol_MonitorVIM.exe"
    Public Shared Property OlMonitor2SetupExeUrl As String = "http://downloads.example/Ol_MonitorVIM20.exe"
    Public Shared Property OlMonitor1NSetupExeUrl As String = "http://downloads.example/Ol_MonitorVIM_N.exe"
    ''' <summary>
    ''' Each XML address shares its base name with an installer above, OlMonitorVIM20.xml with
    ''' Ol_MonitorVIM20.exe and OlMonitorVIM.xml with Ol_MonitorVIM.exe, while the _N installer has
    ''' no XML entry.
    ''' </summary>
    Public Shared Property OLMonitor2XMLUrl As String = "http://downloads.example/OlMonitorVIM20.xml"
    Public Shared Property OLMonitor1XMLUrl As String = "http://downloads.example/OlMonitorVIM.xml"
End Class

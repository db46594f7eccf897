''' <summary>
''' Every member is a Shared auto-implemented property rather than a Const, so each one has a
''' setter. Assigning a value anywhere changes it for every reader in the AppDomain, and the values
''' written here are only the starting defaults.
''' </summary>
Public Class Constants
#Region "Properties"
    ''Window titles/Reg names
    Public Shared Property OlMonitorWindowTitle As String = "OlMonitor"
    Public Shared Property OlMonitorRegTitle As String = "OlMonitor"
    Public Shared Property PanelMakerWindowTitle As String = "Panel Maker"
    Public Shared Property SmartermWindowTitle As String = "SmarTerm -"
    Public Shared Property ILMBotWindowTitle As String = "ILM <--> OLM converter bot"
    Public Shared Property VNCWindowTitle As String = "WinVNC"
    Public Shared Property RefreshStartTimeRegName As String = "RefreshStartTime"

    ''Capture log control strings
    Public Shared Property OLCAPSTART As String = "OLCAPSTART"
    Public Shared Property OLCAPEND As String = "OLCAPEND"
    Public Shared Property PLCAPSTART As String = "PLCAPSTART"
    Public Shared Property PLCAPEND As String = "PLCAPEND"
    Public Shared Property HRPCAPSTART As String = "HRPCAPSTART"
    Public Shared Property HRPCAPEND As String = "HRPCAPEND"
    Public Shared Property WAITSTART As String = "WAITSTART"

    ''Registry keys
    Public Shared Property HKCU As String = "HKCU"
    Public Shared Property HKLM As String = "HKLM"

    ''Timer intervals
    Public Shared Property OlMonitorRestartWaitInterval As Integer = 40
    Public Shared Property OlMonitorProcessThreshold As Integer = 15 'Used to balance CPU output restarts with OlMonitor process restarts so that the restart count isn't cleared prematurely
    Public Shared Property SmartermProcessThreshold As Integer = 20
    Public Shared Property IlmBotProcessThreshold As Integer = 20
    Public Shared Property VNCProcessThreshold As Integer = 20

    ''Log file change thresholds
    Public Shared Property NewCapturedLogThreshold As Integer = 120 'Elapsed seconds without a changed captured log will initiate a restart.
    Public Shared Property ErrorLogChangeThreshold As Integer = 160
    Public Shared Property IniFileChangeThreshold As Integer = 320
    Public Shared Property CapturedFilePathThreshold As Integer = 140
    Public Shared Property SmartermStatusUpdated As Integer = 140

    ''Maximum restart attempts
    Public Shared Property MaximumOlMonitorRestartAttempts As Integer = 15

    ''Emailing
    Public Shared Property DefaultParamTimerInterval As Integer = 10000 'Default interval at which the email timer runs
    Public Shared Property ParamTimerStagger As Integer = 3000 'This is multiplied by the length of the list of systems for situations in which mail is sent for multiple systems.
    ''' <summary>
    ''' Because EmailTimerInterval checks every 60000, a 24-hour report is due on one of those
    ''' repeated checks rather than on a timer of its own.
    ''' </summary>
    Public Shared Property EmailReportInterval As Integer = 24 'Hours between report emails.
    Public Shared Property EmailTimerInterval As Integer = 60000 'Interval at which the timer checks if an email report should be sent out.
    Public Shared Property TimeToWaitForActionBeforeReporting As Integer = 45

    ''Frequency of update checks
    Public Shared Property CheckForOverseerUpdates As Integer = 16
    Public Shared Property CheckForOlMonitorUpdates As Integer = 24

    ''Updating options
    Public Shared Property TimeToWaitForGaldafenUpdater As Integer = 40000

    ''Default update times
    Public Shared Property LastChecked As String = "Last checked: "
    Public Shared Property TimeBetweenUpdateChecks As Integer = 24
    ''' <summary>
    ''' This is the only interval here declared as Long; the others are Integer.
    ''' </summary>
    Public Shared Property UpdateTimerInterval As Long = 60000 'Interval at which the timer checks to see if it should initiate an update check.

    ''Other default timer options 
    Public Shared Property TimeBetweenParameterReports As Integer = 15
    Public Shared Property TimedNotifyInterval As Integer = 10

    ''System titles
    Public Shared Property CPL As String = "CPL"
    Public Shared Property HMS As String = "HMS"
    Public Shared Property SUNQUEST As String = "Sunquest"
    Public Shared Property CERNER As String = "Cerner"

    ''Panel Maker variables
    Public Shared Property PanelsFileName As String = "Panels.ini"
    Public Shared Property PanelListSectionName As String = "PanelListing"
    Public Shared Property PanelListKeyName As String = "PanelList"
    Public Shared Property PanelSectionName As String = "Panels"
    Public Shared Property PanelFilePathRegKeyName As String = "PanelFilePath"

    ''OlMonitor variables
    Public Shared Property FileLocationsRegBranchName As String = "FileLocations"
    Public Shared Property OptionsRegBranchName As String = "Options"
    Public Shared Property SettingsRegBranchName As String = "Settings"
    Public Shared Property StatusRegBranchName As String = "Status"
    Public Shared Property TATSRegBranchName As String = "TATS"
    Public Shared Property PanelAppPathRegKeyName As String = "PanelMakerAppPath"
    Public Shared Property OlMonitorVIMProgFilesSubFolder As String = "OLMonitor VIM"
    Public Shared Property ProbReportFolderName As String = "ProbReport"
#End Region

End Class

Imports System.Reflection
Imports System.Runtime.CompilerServices

' General information about the Updater assembly: Application.ProductName and ProductVersion
' (written to the Status branch at start) come from here.
<Assembly: AssemblyTitle("OLMonitor Updater")>
<Assembly: AssemblyProduct("OLMonitor Updater")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
<Assembly: InternalsVisibleTo("OLMonitorUpdater.Tests")>

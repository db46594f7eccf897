Imports System.Reflection
Imports System.Runtime.CompilerServices

' General information about the Settings Manager assembly.
<Assembly: AssemblyTitle("OlMonitor Settings Manager")>
<Assembly: AssemblyProduct("OlMonitor Settings Manager")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
<Assembly: InternalsVisibleTo("OlMonitorSettingsManager.Tests")>

Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

<Assembly: AssemblyTitle("Helper")>
<Assembly: AssemblyDescription("")>
<Assembly: AssemblyCompany("Talrovan, LLC")>
<Assembly: AssemblyProduct("Helper")> 
<Assembly: AssemblyCopyright("Copyright © Talrovan, LLC 2012")> 
<Assembly: AssemblyTrademark("Talrovan is registerd with the United States Patent and Trademark Office")> 
<Assembly: ComVisible(False)> 
<Assembly: AssemblyVersion("1.0.0.0")>

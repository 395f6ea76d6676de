Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following
' set of attributes. The service logs its product name and version on start.

<Assembly: AssemblyTitle("dalvaRia")>
<Assembly: AssemblyDescription("Mail-in service for versaSRS: mail to calls and updates")>
<Assembly: AssemblyCompany("AlreRen")>
<Assembly: AssemblyProduct("dalvaRia")>
<Assembly: AssemblyCopyright("Copyright © AlreRen")>
<Assembly: AssemblyTrademark("")>

<Assembly: ComVisible(False)>

<Assembly: AssemblyVersion("2.0.0.0")>
<Assembly: AssemblyFileVersion("2.0.0.0")>

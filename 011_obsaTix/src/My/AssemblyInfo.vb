Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following
' set of attributes. The service logs its product name and version on start.

<Assembly: AssemblyTitle("versaCRMMailOut")>
<Assembly: AssemblyDescription("Sends versaCRM mails for versaSRS")>
<Assembly: AssemblyCompany("AlreRen")>
<Assembly: AssemblyProduct("versaCRMMailOut")>
<Assembly: AssemblyCopyright("Copyright © AlreRen")>
<Assembly: AssemblyTrademark("")>

<Assembly: ComVisible(False)>

<Assembly: AssemblyVersion("2.0.0.0")>
<Assembly: AssemblyFileVersion("2.0.0.0")>

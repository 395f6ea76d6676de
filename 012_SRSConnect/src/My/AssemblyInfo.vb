Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

<Assembly: AssemblyTitle("SRSConnect")>
<Assembly: AssemblyDescription("Self-service portal for ixvadorSRS")>
<Assembly: AssemblyCompany("AlreRen")>
<Assembly: AssemblyProduct("SRSConnect")>
<Assembly: AssemblyCopyright("Copyright © AlreRen")>
<Assembly: AssemblyTrademark("")>

<Assembly: ComVisible(False)>

<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>

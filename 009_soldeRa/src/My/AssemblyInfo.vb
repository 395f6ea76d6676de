Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes

<Assembly: AssemblyTitle("soldeRa")>
<Assembly: AssemblyDescription("Update and patch tool for ixvadorSRS")>
<Assembly: AssemblyCompany("AlreRen")>
<Assembly: AssemblyProduct("soldeRa")>
<Assembly: AssemblyCopyright("Copyright © AlreRen")>
<Assembly: AssemblyTrademark("")>

<Assembly: ComVisible(False)>

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version
'      Build Number
'      Revision
'
<Assembly: AssemblyVersion("2.0.0.0")>
<Assembly: AssemblyFileVersion("2.0.0.0")>

Imports System.Reflection
Imports System.Runtime.InteropServices

' General information about an assembly is controlled through the following
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

<Assembly: AssemblyTitle("MineRo")>
<Assembly: AssemblyDescription("The MineRo add-in for Microsoft Visio: product selector, drawing explorer and bill of materials for Nortavel Visio template based drawings.")>
<Assembly: AssemblyCompany("Nortavel Cabling Solutions")>
<Assembly: AssemblyProduct("MineRo")>
<Assembly: AssemblyCopyright("Copyright © Nortavel Cabling Solutions 2026")>

<Assembly: ComVisible(False)>

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version
'      Build Number
'      Revision

<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>

<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("MineRo.Tests")>

Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes

<Assembly: AssemblyTitle("SelmeRo.Synergy.General")> 
<Assembly: AssemblyDescription("SelmeRo library")> 
<Assembly: AssemblyCompany("Northwind Software")> 
<Assembly: AssemblyProduct("Galbenor.ExactComp.General")> 
<Assembly: AssemblyCopyright("Copyright © Northwind Software 2022")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: ComVisible(False)>

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("a69af4ef-f5ca-4fd3-8f4e-0a57c30591b8")> 

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
' You can specify all the values or you can default the Build and Revision Numbers 
' by using the '*' as shown below:
' <Assembly: AssemblyVersion("1.0.*")> 

<Assembly: AssemblyVersion("1.0.0.0")> 
<Assembly: AssemblyFileVersion("1.0.0.0")> 

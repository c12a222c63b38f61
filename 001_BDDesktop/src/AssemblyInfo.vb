Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.
<Assembly: AssemblyTitle("BridaTor.Desktop")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("Ralvaria Inc.")> 
<Assembly: AssemblyProduct("BridaTor.Desktop")> 
<Assembly: AssemblyCopyright("Copyright © Ralvaria Inc., 2020")> 
<Assembly: AssemblyTrademark("")> 

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("f7f9bf99-d114-4b22-9dc0-255045d9a277")> 

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
' You can specify all the values or you can default the Revision and Build Numbers 
' by using the '*' as shown below:
<Assembly: AssemblyVersion("2.5.*")> 

<Assembly: InternalsVisibleTo("BD_Desktop.Test")> 
<Assembly: InternalsVisibleTo("DynamicProxyGenAssembly2")> 

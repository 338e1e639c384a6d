Imports System

Imports System.Reflection
Imports System.Runtime.InteropServices
' Information about this assembly is defined by the following
' attributes.
'
' change them to the information which is associated with the assembly
' you compile.

<Assembly: AssemblyTitle("RenleTro.CabineTRACK.TalvoniaCoreService")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("RenleTro, LLC")> 
<Assembly: AssemblyProduct("RenleTro.CabineTRACK.TalvoniaCoreService")> 
<Assembly: AssemblyCopyright("Copyright ©  2018")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: CLSCompliant(True)> 
'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("7FFC2663-72AF-4358-867A-5CDA82ED9D5F")> 
' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
<Assembly: AssemblyVersion("4.1.0")> 

Imports System.Reflection
Imports System.Runtime.InteropServices

' Allgemeine Informationen über eine Assembly werden über die folgenden 
' Attribute gesteuert. Ändern Sie diese Attributwerte, um die Informationen zu ändern,
' die einer Assembly zugeordnet sind.

' Überprüfen Sie die Werte der Assemblyattribute.

<Assembly: AssemblyTitle("GEOmapper Start")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("IXRITRA")> 
<Assembly: AssemblyProduct("GEOmapper Start")> 
<Assembly: AssemblyCopyright("Copyright © IXRITRA 2012")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: ComVisible(False)>
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("Tests")>

'Das folgende GUID bestimmt die ID der Typlibrary, wenn dieses Projekt für COM verfügbar gemacht wird
<Assembly: Guid("e0a26be5-2af1-40bc-8dfa-8f315d64f321")> 

' Versionsinformationen einer Assembly bestehen aus den folgenden vier Werten:
'
'   Hauptversion
'   Nebenversion
'   Buildnummer
'   Revision
'

<Assembly: AssemblyVersion("23.12.11.1")> 
<Assembly: AssemblyFileVersion("1.73.150.0")> 

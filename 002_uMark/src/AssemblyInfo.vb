Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

' Zur Steuerung der Sichtbarkeit von COM-Komponente

' Setzen Sie ComVisible auf "True" für dieses Assemblydokument bzw. für einen Typ,
' damit Zugriff auf das Typ bzw. Typen in diesen Assembly
' von COM-Komponenten aus gegeben wird.

' Der folgende GUID muss für die ID einer Einrichtung geändert werden, wenn
' das Projekt von COM aus sichtbar gemacht wird.
<Assembly: Guid("c11b23c4-3cba-493f-8cc9-a8c8c86589c1")> 
<Assembly: InternalsVisibleTo("uMarkServer")> 

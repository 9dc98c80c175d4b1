Imports Util
Imports System.Resources

''' <summary>
''' Indefini is zero, so an unassigned TypeElement variable reads as Indefini.
''' </summary>
Public Enum TypeElement
    Indefini = 0
    Radio = 1
    Ethernet = 2
End Enum

Imports Util
Imports System.Resources

Public Enum TypeElement
    Indefini = 0
    Radio = 1
    Ethernet = 2
End Enum

Public Module ProduitReseauGlobal

    ''' <summary>
    ''' Resources are looked up in this assembly; GetString returns Nothing for a missing key.
    ''' </summary>
    Friend LocRM As ResourceManager = New ResourceManager("Resources.LocRes",
                                       System.Reflection.Assembly.GetExecutingAssembly())

End Module

''' <summary>
''' Holds C_Voisin items as a plain generic list with no added members.
''' </summary>
Public Class C_Voisins
    Inherits List(Of C_Voisin)

End Class

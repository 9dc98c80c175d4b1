''' <summary>
''' List of associated clients with no members beyond those of List(Of C_Association).
''' </summary>
Public Class C_Associations
    Inherits List(Of C_Association)

End Class

'----------------------------------------------------------------------------------------------------
'   Copies des listes d'elements, faites comme C_dbProduits.Clone : une copie separee du graphe
'   (C_dbElementsRadio.Clone passe aussi par CopieSerialisee)
'----------------------------------------------------------------------------------------------------
<Serializable>
Partial Public Class C_dbElementsPhys
    Public Function Clone() As Object Implements ICloneable.Clone
        Return CopieSerialisee(Me)
    End Function
End Class

<Serializable>
Partial Public Class C_dbElementsReseau
    Public Function Clone() As Object Implements ICloneable.Clone
        Return CopieSerialisee(Me)
    End Function
End Class

<Serializable>
Partial Public Class C_dbElementsCellulaire
    Public Function Clone() As Object Implements ICloneable.Clone
        Return CopieSerialisee(Me)
    End Function
End Class

Friend Module C_dbElementsCopie
    ''' <summary>
    ''' Copies an object graph by serializing it to memory and reading it back, so the copy shares
    ''' no references with the source. Every type reached must be marked Serializable, or Serialize
    ''' throws.
    ''' </summary>
    Friend Function CopieSerialisee(Liste As Object) As Object
        Dim BinaryFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Using stream As New IO.MemoryStream()
            BinaryFormatter.Serialize(stream, Liste)
            ' Rewinds the stream, because Serialize leaves the position at the end of the written
            ' data.
            stream.Position = 0
            Return BinaryFormatter.Deserialize(stream)
        End Using
    End Function
End Module

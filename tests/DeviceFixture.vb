'----------------------------------------------------------------------------------------------------
'   Demarre une fois le stand-in Device (les produits de stubs/Device/data : "g" sur 127.0.0.2,
'   "n" sur 127.0.0.3, port 161) pour toutes les classes de test de la collection "Device".
'----------------------------------------------------------------------------------------------------
Public Class DeviceFixture
    Implements IDisposable
    Public ReadOnly Produits As New C_Device

    Public Sub New()
        Produits.Start(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Produits.Stop()
    End Sub
End Class

<CollectionDefinition("Device")>
Public Class DeviceCollection
    Implements ICollectionFixture(Of DeviceFixture), ICollectionFixture(Of BaseFixture)
End Class

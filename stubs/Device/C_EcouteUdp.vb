'----------------------------------------------------------------------------------------------------
'   Stand-in des produits reseau (Device) : une ecoute UDP sur son propre thread. Chaque datagramme
'   recu passe a Traite, et les reponses qu'il rend repartent vers l'emetteur ; un datagramme
'   illisible reste sans reponse. Stop ferme le socket, ce qui termine l'ecoute.
'----------------------------------------------------------------------------------------------------
Public Class C_EcouteUdp
    Private ReadOnly _traite As Func(Of Byte(), IEnumerable(Of Byte()))
    Private _socket As Socket
    Private _fil As Threading.Thread

    Public Sub New(ByVal Traite As Func(Of Byte(), IEnumerable(Of Byte())))
        _traite = Traite
    End Sub

    Public Sub Start(ByVal Point As Net.IPEndPoint)
        _socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        _socket.Bind(Point)
        _fil = New Threading.Thread(AddressOf Ecoute) With {.IsBackground = True}
        _fil.Start()
    End Sub

    Public Sub [Stop]()
        If _socket IsNot Nothing Then _socket.Close()
        If _fil IsNot Nothing Then _fil.Join(5000)
        _socket = Nothing
        _fil = Nothing
    End Sub

    Private Sub Ecoute()
        Dim Sock As Socket = _socket
        Dim Buf(65535) As Byte
        Do
            Dim De As Net.EndPoint = New Net.IPEndPoint(Net.IPAddress.Any, 0)
            Dim n As Integer
            Try
                n = Sock.ReceiveFrom(Buf, De)
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
                Continue Do
            Catch
                Exit Do ' socket ferme par Stop
            End Try
            Try
                For Each Rep In _traite(Buf.Take(n).ToArray)
                    Sock.SendTo(Rep, De)
                Next
            Catch
                ' message illisible ou socket ferme : pas de reponse
            End Try
        Loop
    End Sub
End Class

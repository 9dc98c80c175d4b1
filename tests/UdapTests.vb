''' <summary>
''' Checks C_Udap both ways: frames are built through the UdapDatagram and UcpDatagram setters and
''' compared byte by byte from getBytes, and replies are parsed with setBytes, then read back
''' through header fields and TLV arguments. Further tests cover malformed input, socket binding via
''' GetFreePort and the machine's MAC and IP lists. Tlv builds each option as code, one length byte,
''' then data.
''' </summary>
Public Class UdapTests

    ' U1 : trame SET_IP, puis sur le meme C_Udap une decouverte vers une IP (GetMAC), puis une source MAC
    <Fact>
    Public Sub BuildRequestFrames()
        Dim Frame As New C_Udap
        Frame.UdapDatagram.setDestinationAddress(1, "00:1A:2B:3C:4D:5E", 17784, False)
        Frame.UdapDatagram.setSourceAddress(2, "192.168.1.20", 11234)
        Frame.UdapDatagram.setSequenceNumber(0)
        Frame.UdapDatagram.setType(&HC001US)
        Frame.UcpDatagram.Flags = 255
        Frame.UcpDatagram.InterfaceClassNumber = &H10001UI
        Frame.UcpDatagram.MethodeNumber = 3
        ' Expected 27 bytes: destination (type 0,1 then six MAC bytes), source (type 0,2, IP, port
        ' 11234 as &H2B,&HE2), sequence 0,0, type &HC0,1, then flags, class &H10001 on four bytes
        ' and method 3 on two.
        Assert.Equal(New Byte() {0, 1, 0, &H1A, &H2B, &H3C, &H4D, &H5E, 0, 2, 192, 168, 1, 20, &H2B, &HE2, 0, 0, &HC0, 1,
                                 &HFF, 0, 1, 0, 1, 0, 3}, Frame.getBytes())

        Frame.UdapDatagram.setDestinationAddress(0, "192.168.1.50", 17784, True)
        Frame.UcpDatagram.MethodeNumber = 1
        Dim Bytes = Frame.getBytes()
        Assert.Equal(27, Bytes.Length)
        ' The IP destination rewrites the first eight bytes as 1,0, the four IP bytes and two
        ' zeros; the length stays 27 and the last two bytes carry method 1.
        Assert.Equal(New Byte() {1, 0, 192, 168, 1, 50, 0, 0}, Bytes.Take(8).ToArray())
        Assert.Equal(New Byte() {0, 1}, Bytes.Skip(25).ToArray())

        Frame.UdapDatagram.setSourceAddress(1, "00:1A:2B:3C:4D:5E", 0)
        ' Bytes 8 to 15 now hold type 0,1 and the MAC.
        Assert.Equal(New Byte() {0, 1, 0, &H1A, &H2B, &H3C, &H4D, &H5E}, Frame.getBytes().Skip(8).Take(8).ToArray())
    End Sub

    ' U2 : reponse avec plusieurs TLV, lue dans un tampon plus grand et deja sale
    <Fact>
    Public Sub ParseReplyFrame()
        ' Destination type 2 with IP and port, source type 1 with MAC, sequence 7, type &HC001,
        ' then flags, class and method 1.
        Dim Reply As New List(Of Byte) From {0, 2, 192, 168, 1, 20, &H2B, &HE2, 0, 1, 0, &H1A, &H2B, &H3C, &H4D, &H5E, 0, 7, &HC0, 1,
                                             &HFF, 0, 1, 0, 1, 0, 1}
        Reply.AddRange(Tlv(T_OptionUdap.DeviceType, Text.Encoding.UTF8.GetBytes("WLg-LINK")))
        Reply.AddRange(Tlv(T_OptionUdap.IpAddress, New Byte() {192, 168, 1, 50}))
        Reply.AddRange(Tlv(T_OptionUdap.IpMask, New Byte() {255, 255, 255, 0}))
        Reply.AddRange(Tlv(T_OptionUdap.MacAddress, Text.Encoding.UTF8.GetBytes("00:1A:2B:3C:4D:5E")))
        ' With four arguments expected, neither this zero nor the 9s after it may be read as an
        ' option.
        Reply.Add(0)
        ' 1501 bytes prefilled with 9, so stale data follows the reply.
        Dim Buffer(1500) As Byte
        For i = 0 To Buffer.Length - 1
            Buffer(i) = 9
        Next
        Reply.CopyTo(Buffer)

        Dim Frame As New C_Udap
        Frame.setBytes(Buffer)

        Assert.Equal(2, Frame.UdapDatagram.TypeDestination)
        Assert.Equal("192.168.1.20", Frame.UdapDatagram.AdresseDestination)
        Assert.Equal("00:1A:2B:3C:4D:5E", Frame.UdapDatagram.MACAdresseSource)
        Assert.Equal(1, Frame.getMethod())
        Assert.Equal("WLg-LINK", Frame.UcpDatagram.getDeviceName)
        Dim Args = Frame.UcpDatagram.Arguments
        Assert.Equal(4, Args.Count)
        ' Arguments keep wire order: IpAddress at 1, IpMask at 2, MAC text at 3.
        Assert.Equal(New Byte() {192, 168, 1, 50}, Args(1).Data)
        Assert.Equal(CByte(T_OptionUdap.IpMask), Args(2).Code)
        Assert.Equal("00:1A:2B:3C:4D:5E", Text.Encoding.UTF8.GetString(Args(3).Data))
        ' l'en-tete lu se reecrit a l'identique (numero de sequence et type big-endian)
        Assert.Equal(Reply.Take(20), Frame.UdapDatagram.GetBytes())
    End Sub

    ' Erreurs de lecture : en-tete trop court, TLV tronque
    <Fact>
    Public Sub ParseErrors()
        Dim Frame As New C_Udap
        ' Ten bytes are shorter than the 20-byte header, so setBytes must throw.
        Assert.ThrowsAny(Of Exception)(Sub() Frame.setBytes(New Byte(9) {}))

        Dim Reply As New List(Of Byte)(New Byte(19) {})
        Reply.AddRange(New Byte() {&HFF, 0, 1, 0, 1, 0, 1})
        Reply.AddRange(Tlv(T_OptionUdap.DeviceType, Text.Encoding.UTF8.GetBytes("abc")))
        ' This IpAddress option announces 4 data bytes but carries 2; only the complete DeviceType
        ' option is kept, without an exception.
        Reply.AddRange(New Byte() {T_OptionUdap.IpAddress, 4, 10, 0})
        Frame.setBytes(Reply.ToArray())
        Assert.Equal(1, Frame.UcpDatagram.Arguments.Count)
        Assert.Equal("abc", Frame.UcpDatagram.getDeviceName)

        ' At 25 bytes the method bytes at offsets 25 and 26 are cut off, yet setBytes must not
        ' throw and getMethod must still give 1.
        Frame.setBytes(Reply.Take(25).ToArray())
        Assert.Equal(1, Frame.getMethod())
    End Sub

    ' U3 : le port rendu est celui auquel le socket est lie
    <Fact>
    Public Sub BindFreePort()
        Dim Frame As New C_Udap
        Dim Ok As Boolean
        Using s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' The search starts at 11000; the returned port must lie in 11000 to 11998 and match
            ' the socket's bound endpoint.
            Dim Port = Frame.GetFreePort(s, IPAddress.Loopback, 11000, Ok)
            Assert.True(Ok)
            Assert.InRange(Port, 11000, 11998)
            Assert.Equal(Port, CType(s.LocalEndPoint, IPEndPoint).Port)
        End Using
    End Sub

    ' U4 : adresses MAC et IP de la machine
    <Fact>
    Public Sub LocalAddresses()
        Dim Frame As New C_Udap
        Dim Macs = Frame.getAllMacAddress()
        Assert.Equal(NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Length, Macs.Length)
        Assert.DoesNotContain(Nothing, Macs)
        Assert.Equal(Macs(0), Frame.getFirstMacAddress())
        Dim Ips = Frame.getIPAddress()
        Assert.NotEmpty(Ips)
        Assert.DoesNotContain(Nothing, Ips)
        Assert.Equal(Ips(0), Frame.getFirstIPAddress())
        Assert.True(IPAddress.TryParse(Ips(0), Nothing))
    End Sub

    Private Shared Function Tlv(Code As T_OptionUdap, Data As Byte()) As Byte()
        ' CByte throws OverflowException when data exceeds 255 bytes.
        Dim rs As New List(Of Byte) From {Code, CByte(Data.Length)}
        rs.AddRange(Data)
        Return rs.ToArray()
    End Function

End Class

' Builds and parses a UDAP message as one byte array: a fixed 20-byte UdapDatagram header followed
' by a UcpDatagram payload. getBytes serializes the header first and then the payload, which is
' picked by the UCP method number. setBytes splits a received buffer at byte 20 and hands each
' part to its datagram object. Both paths work on the two datagram objects created in the
' constructor, which the properties expose for filling in or reading. The remaining helpers read
' the local MAC and IP addresses and bind a socket to a random port.
Imports System.Net.NetworkInformation

Public Class C_Udap

    Public Const UDAP_DEFAULT_PORT As UInt16 = 17784
    Public Const UDAP_TYPE_HOMEPLUG As UInt16 = 34939
    Public Const UDAP_TYPE_UCP As UInt16 = 49153

    Public Const UAP_CLASS As UInt32 = 17

    Public Const UCP_METHOD_DISCOVER As UInt16 = 1
    Public Const UCP_METHOD_GET_IP As UInt16 = 2
    Public Const UCP_METHOD_SET_IP As UInt16 = 3

    Public Const UCP_METHOD_IDEN_PRODUCT As UInt16 = 10
    Public Const UCP_METHOD_SET_CAT As UInt16 = 11
    Public Const UCP_METHOD_SET_CAT_LOC As UInt16 = 12

    Public Const listenPort As UInt16 = 11000

    Private _UcpDatagram As UcpDatagram
    Private _UdapDatagram As UdapDatagram
    Public Property UcpDatagram() As UcpDatagram
        Get
            Return _UcpDatagram
        End Get
        Set(value As UcpDatagram)
            _UcpDatagram = value
        End Set
    End Property

    Public Property UdapDatagram() As UdapDatagram
        Get
            Return _UdapDatagram
        End Get
        Set(value As UdapDatagram)
            _UdapDatagram = value
        End Set
    End Property

    Public Sub New()
        _UdapDatagram = New UdapDatagram
        _UcpDatagram = New UcpDatagram
    End Sub

    Public Function getBytes() As Byte()
        Dim UdapDatagramBytes As Byte()
        Dim UcpDatagramBytes As Byte()
        Dim MergedBytes() As Byte
        UdapDatagramBytes = _UdapDatagram.GetBytes()

        ' The payload encoding depends on the UCP method number: the two CAT methods each have
        ' their own serializer, and every other method uses the plain one.
        Select Case _UcpDatagram.MethodeNumber
            Case UCP_METHOD_SET_CAT
                UcpDatagramBytes = _UcpDatagram.getBytes_CAT()
            Case UCP_METHOD_SET_CAT_LOC
                UcpDatagramBytes = _UcpDatagram.getBytes_loc_CAT()
            Case Else
                UcpDatagramBytes = _UcpDatagram.getBytes()
        End Select

        Dim UdapLength As Integer = UdapDatagramBytes.Length
        Dim UcpLength As Integer = UcpDatagramBytes.Length

        ' ReDim takes the upper bound, so the array holds exactly UdapLength + UcpLength bytes, e.g.
        ' 20 + 10 = 30.
        ReDim MergedBytes(UdapLength + UcpLength - 1)

        For i = 0 To UdapLength - 1
            MergedBytes(i) = UdapDatagramBytes(i)
        Next
        For i = 0 To UcpLength - 1
            MergedBytes(UdapLength + i) = UcpDatagramBytes(i)
        Next

        Return MergedBytes
    End Function

    ''' <summary>
    ''' The first 20 bytes are the header that UdapDatagram.GetBytes writes and the rest is the UCP
    ''' payload, e.g. a 30-byte buffer splits into 20 header bytes and 10 payload bytes. Exceptions
    ''' raised while copying or parsing are logged rather than rethrown, so the header may already
    ''' be updated when the payload fails.
    ''' </summary>
    Public Sub setBytes(Buffer As Byte())

        Dim rsUdap As Byte()
        ReDim rsUdap(19)
        Dim rsucp As Byte()
        ReDim rsucp(Buffer.Length - 21)

        Try

            Array.Copy(Buffer, 0, rsUdap, 0, rsUdap.Length)
            Array.Copy(Buffer, rsUdap.Length, rsucp, 0, rsucp.Length)

            _UdapDatagram.SetBytes(rsUdap)
            _UcpDatagram.SetBytes(rsucp)
        Catch ex As Exception
            Util.C_LogFile.Log(1, "Udap error : " + ex.Message)
        End Try
    End Sub

    Public Function getMethod() As Integer
        Return _UcpDatagram.MethodeNumber
    End Function

    ''' <summary>
    ''' Takes whichever interface comes first in the framework's list, of any kind, and returns its
    ''' physical address as hex digits without separators.
    ''' </summary>
    Public Function getFirstMacAddress() As String
        Return NetworkInterface.GetAllNetworkInterfaces()(0).GetPhysicalAddress().ToString
    End Function

    ''' <summary>
    ''' Returns one entry per network interface, in the order GetAllNetworkInterfaces reports them.
    ''' </summary>
    Public Function getAllMacAddress() As String()
        Dim i As Integer = 0
        Dim adapters As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        Dim rs() As String
        ReDim rs(adapters.Length - 1)

        For Each adapter As NetworkInterface In adapters
            rs(i) = adapter.GetPhysicalAddress().ToString
            i = i + 1
        Next

        Return rs

    End Function

    ''' <summary>
    ''' Resolves the local host name through DNS and returns the first address of the result, which
    ''' may be IPv4 or IPv6 depending on the resolver's order.
    ''' </summary>
    Public Function getFirstIPAddress() As String
        Return System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(0).ToString()
    End Function

    Public Function getIPAddress() As String()
        Dim i As Integer = 0
        Dim hostName As String = System.Net.Dns.GetHostName()
        Dim rs() As String
        ReDim rs(System.Net.Dns.GetHostEntry(hostName).AddressList.Length - 1)

        For Each ipAddress As System.Net.IPAddress In System.Net.Dns.GetHostEntry(hostName).AddressList
            rs(i) = ipAddress.ToString()
            i = i + 1
        Next

        Return rs

    End Function

    '- get free port for socket connection
    Public Function GetFreePort(ByVal UnSocket As System.Net.Sockets.Socket, IpAddress As Net.IPAddress, Port As Integer, ByRef Status As Boolean) As Integer

        Dim bound As Boolean = False
        ' Random.Next excludes its upper bound, so a base Port of 11000 yields candidates 11000 to
        ' 11998. The seed is the current second, so only 60 distinct candidate sequences exist.
        Dim myRnd As New Random(DateAndTime.Now.Second)
        Dim i = 10

        Dim myPort As Integer = myRnd.Next(Port, Port + 999)

        ' At most ten Bind calls are made, and each failure draws a new candidate and uses up one
        ' attempt. On success the socket stays bound to the returned port.
        Do
            Dim iep = New Net.IPEndPoint(IpAddress, myPort)
            Try
                UnSocket.Bind(iep)
                bound = True
            Catch ex As Exception
                myPort = myRnd.Next(Port, Port + 999)
                i = i - 1
            End Try
        Loop While bound = False And i > 0

        ' When Status is False, the returned port is the last candidate drawn, which no Bind call
        ' was made on, so callers must check Status before using it.
        Status = bound

        Return myPort

    End Function

End Class

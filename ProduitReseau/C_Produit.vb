Imports System.Net.Sockets
Imports System.Text
Imports System.Net
Imports System.Threading
Imports System.ComponentModel
Imports Udap
Imports Snmp
Imports AllanorErreur
Imports SnmpSharpNet
Imports Util

''' <summary>
''' Represents one networked device and holds what is known about it: identity, IP settings,
''' firmware fields, physical interfaces and wireless functions. Two transports fill it. UDAP/UCP
''' frames go out over UDP through the shared socket _s and the shared frame _FrameGetSetIp, and
''' _TraiteArguments copies the decoded TLV arguments into fields. SNMP goes through a C_Snmp helper
''' or directly through SnmpSharpNet UdpTarget requests. GetInfos, GetSerial and GetAllInfos store
''' the product range in _gamme from C_Catalogue, and Detecte, DetecteAsync and the OID list of
''' GetInfos use whatever range was last stored there.
''' </summary>
Public Class C_Produit
    ''' <summary>
    ''' Device identity string. GetAllInfos stores it from the unique-id or MAC text with colons and
    ''' spaces removed. Detecte and DetecteAsyncCallBack compare it with the upper-cased SNMP id,
    ''' stripped of dashes and spaces. The two-argument Ident_Product uses it as the frame's
    ''' Ethernet destination.
    ''' </summary>
    Private _uniqueID As String
    Private _serial As String
    ''' <summary>
    ''' Colon-separated MAC when it is set through MacAddress or GetAllInfos, but _TraiteArguments
    ''' stores the raw text of a MacAddress TLV. GetIP, SetIPUdap and the one-argument Ident_Product
    ''' address their frames to it. _TraiteArgumentsIP compares replies with it as plain strings, so
    ''' both sides need the same format.
    ''' </summary>
    Private _macAddress As String
    Private _ipAddress As System.Net.IPAddress
    Private _ipGateway As System.Net.IPAddress
    Private _ipMask As System.Net.IPAddress
    Private _isDhcpEnable As Boolean = False
    ''' <summary>
    ''' Local interface address used as the UDAP source address and when picking the local port.
    ''' GetIP and GetMAC replace Nothing with 0.0.0.0. _TraiteArgumentsIP accepts a reply whose
    ''' destination equals its text form.
    ''' </summary>
    Private _localIP As System.Net.IPAddress
    Private _firmwareName As String = ""
    Private _firmwareId As String = ""
    Private _firmwareVersion As String = ""
    Private _firmwareExt As String = ""
    Private _extension As String = ""
    Private _deviceName As String = ""
    Private _sysDescr As String = ""
    ''' <summary>
    ''' Starts at -1 for an unknown product. GetAllInfos and GetProductID store the SNMP product
    ''' code, _TraiteArguments stores the UDAP one, and GetInfos rewrites it to -1 or 0 when the
    ''' catalogue lacks it. The literal &amp;HFFFFFFFF used below is the Integer -1 in Visual Basic,
    ''' so both spellings give the same value.
    ''' </summary>
    Private _productCode As Integer = -1
    Private _standardNdm As Boolean
    ''' <summary>
    ''' Recomputed as _canUdap Or _canSnmp at the end of Detecte and of DetecteAsyncCallBack.
    ''' </summary>
    Private _bDetected As Boolean
    Private _canUdap As Boolean = False
    ''' <summary>
    ''' GetInfos, Detecte and DetecteAsync reset it to False before asking. GetAllInfos sets it from
    ''' whether the product-code GET succeeded. The detect paths set it True only when the returned
    ''' id matches _uniqueID. GetSerial and GetSerialAsync send nothing while it is False.
    ''' </summary>
    Private _canSnmp As Boolean = False
    ''' <summary>
    ''' Product range letter from C_Catalogue. "g" and "n" select different OID sets, and other
    ''' values skip the range-specific branches.
    ''' </summary>
    Private _gamme As String = ""
    Private _sysLocation As String = ""
    ''' <summary>
    ''' New address for SetIPUdap, where AjouteArguments writes it as the first four payload bytes,
    ''' and for SetIPSnmp, which writes it while still sending to _ipAddress. It must be set before
    ''' either call.
    ''' </summary>
    Private _ipNewAddress As System.Net.IPAddress
    Private _DeviceTypeName As String = ""
    Private _distance As Integer = 0
    Private _IpConflit As Boolean = False
    ''' <summary>
    ''' TLV list of the last UDAP reply. ReceiveWithTimeOut and TraiteArguments(Arguments) replace
    ''' it with the frame's decoded list, and each UDAP method clears it before sending.
    ''' </summary>
    Private _arguments As New C_Tlvs
    Private _bUserName As Boolean = False
    Private _UserName As String = ""
    Private _bPassword As Boolean = False
    ''' <summary>
    ''' UTF-8 bytes of the password passed to SetIPUdap. AjouteArguments uses them only as the first
    ''' part of an MD5 input.
    ''' </summary>
    Private _password() As Byte
    ''' <summary>
    ''' Outcome of the last UDAP operation. It is -1 while no reply has set it, 998 when
    ''' TraiteArguments got an empty list, 999 when SetIPUdap found no free port, and otherwise the
    ''' first byte of the device's ErrorCode TLV (0 to 255). SetIPUdap succeeds only on 0, and
    ''' Ident_Product fails on any positive value.
    ''' </summary>
    Private _errorCode As Integer = 0
    ''' <summary>
    ''' Raw bytes of the last sysHash TLV. AjouteArguments appends them to the password bytes before
    ''' hashing, and sends an empty password field while this is Nothing.
    ''' </summary>
    Private _hashCode() As Byte
    ''' <summary>
    ''' Configuration hash read by GetInfos or GetHashConfig and exposed by Hash. It is separate
    ''' from _hashLu, which only the detect paths write.
    ''' </summary>
    Private _hashConf As String = ""
    Private _hashLu As String = ""
    ''' <summary>
    ''' Set by DetecteAsyncCallBack: True when the read hash is exactly 32 characters long after
    ''' trimming.
    ''' </summary>
    Private _bHashValide As Boolean

    ''' <summary>
    ''' Receive timeout in milliseconds for the single-reply waits of GetIP and SetIPUdap. New sets
    ''' it to 200.
    ''' </summary>
    Private _TimeOutGetIP As Integer
    ''' <summary>
    ''' Reset at the start of GetIP and set only when a reply carries an IpAddress TLV. GetIP
    ''' returns it.
    ''' </summary>
    Private _bIpValide As Boolean

    Private _Elements As New C_ElementsPhy
    Private _Fonctions As New C_Fonctions
    Private _Reseaux As C_Reseaux
    Private _FrameBuilder As New C_Udap
    ''' <summary>
    ''' The single UDAP frame reused by every UDAP method. Each call overwrites its addresses,
    ''' sequence number, type and UCP fields before GetBytes. Received datagrams are decoded back
    ''' into it, so the reply's method number, addresses and arguments are read from the object that
    ''' built the request.
    ''' </summary>
    Private _FrameGetSetIp As New C_Udap
    ''' <summary>
    ''' Port chosen by GetFreePort for the current socket and written into the frame's source
    ''' address.
    ''' </summary>
    Private _localPort As UInt16
    ''' <summary>
    ''' Outgoing bytes: the output of GetBytes, extended with ReDim Preserve by Ident_Product or
    ''' AjouteArguments before SendTo.
    ''' </summary>
    Private _Buffer() As Byte
    ''' <summary>
    ''' UDP socket of the UDAP exchange in progress. Each method creates a new one and closes it in
    ''' its Finally block, and the thread started by InitReceive reads from this same field, so two
    ''' UDAP calls on one product would share it.
    ''' </summary>
    Private _s As Socket
    Private _firmwareInfo As New C_Firmware

    Private _adresseBroadcast As System.Net.IPAddress = System.Net.IPAddress.Broadcast
    Private TabSSID As String()
    Private TabCanal As Int32()
    ''' <summary>
    ''' Background reader started by InitReceive, then aborted and joined by StopReceive.
    ''' </summary>
    Private receivingThread As Thread
    ''' <summary>
    ''' UdpTarget of the latest GetSerialAsync, GetInfos or DetecteAsync request. Each of those
    ''' replaces it, and both callbacks close whichever target it holds when they run.
    ''' </summary>
    Private _target As SnmpSharpNet.UdpTarget
    ''' <summary>
    ''' VbList of the last SNMP reply handled here. Index 0 is the first OID added to the request, 1
    ''' the second, and so on.
    ''' </summary>
    Private _result As SnmpSharpNet.VbCollection
    ''' <summary>
    ''' Status True means the last SNMP step failed, and Description gives text. GetInfos, SetIPSnmp
    ''' and both callbacks write it; GetSerial and GetAllInfos leave it untouched.
    ''' </summary>
    Private _Erreur As New C_Erreur
    Private _lock As Boolean

    ''' <summary>
    ''' Number of successful SSID writes in the last SetSSID call, reset to 0 when it starts.
    ''' </summary>
    Private _CptSsid As Integer
    ''' <summary>
    ''' Number of successful channel writes in the last SetCanal call, reset to 0 when it starts.
    ''' </summary>
    Private _CptCanal As Integer
    Private _ElementPhys As Object

    ''' <summary>
    ''' Signature through which Receiver passes each received buffer to MessageReceived.
    ''' </summary>
    Public Delegate Sub MyMsg(ByVal DataReceive() As Byte)

    ' Creation des propriétés publiques
    Public Property UniqueID() As String
        Get
            Return _uniqueID
        End Get
        Set(ByVal value As String)
            _uniqueID = value
        End Set
    End Property
    Public Property Serial() As String
        Get
            Return _serial
        End Get
        Set(ByVal value As String)
            _serial = value
        End Set
    End Property
    Public Property MacAddress() As String
        Get
            Return _macAddress
        End Get
        Set(ByVal value As String)
            ' Spaces and dashes become colons, so "00-11-22-33-44-55" and "00 11 22 33 44 55" are
            ' both stored as "00:11:22:33:44:55". A Nothing value throws NullReferenceException on
            ' Replace.
            Dim nmacAddress As String
            nmacAddress = value.Replace(" ", ":")
            _macAddress = nmacAddress.Replace("-", ":")
        End Set
    End Property
    Public Property IpAddress() As System.Net.IPAddress
        Get
            Return _ipAddress
        End Get
        Set(ByVal value As System.Net.IPAddress)
            _ipAddress = value
        End Set
    End Property
    Public Property IpGateway() As System.Net.IPAddress
        Get
            Return _ipGateway
        End Get
        Set(ByVal value As System.Net.IPAddress)
            _ipGateway = value
        End Set
    End Property
    Public Property IpMask() As System.Net.IPAddress
        Get
            Return _ipMask
        End Get
        Set(ByVal value As System.Net.IPAddress)
            _ipMask = value
        End Set
    End Property
    Public Property IsDhcpEnable() As Boolean
        Get
            Return _isDhcpEnable
        End Get
        Set(ByVal value As Boolean)
            _isDhcpEnable = value
        End Set
    End Property
    Public Property FirmwareName() As String
        Get
            Return _firmwareName
        End Get
        Set(ByVal value As String)
            _firmwareName = value
        End Set
    End Property
    Public Property FirmwareId() As String
        Get
            Return _firmwareId
        End Get
        Set(ByVal value As String)
            _firmwareId = value
        End Set
    End Property
    Public Property FirmwareVersion() As String
        Get
            Return _firmwareVersion
        End Get
        Set(ByVal value As String)
            _firmwareVersion = value
        End Set
    End Property
    Public Property Extension() As String
        Get
            Return _extension
        End Get
        Set(ByVal value As String)
            _extension = value
        End Set
    End Property
    Public Property DeviceName() As String
        Get
            Return _deviceName
        End Get
        Set(ByVal value As String)
            _deviceName = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by _sysLocation, which SNMP location reads, the sysLocation TLV and the detect paths
    ''' fill.
    ''' </summary>
    Public Property Location() As String
        Get
            Return _sysLocation
        End Get
        Set(ByVal value As String)
            _sysLocation = value
        End Set
    End Property
    Public Property ProductCode() As Integer
        Get
            Return _productCode
        End Get
        Set(ByVal value As Integer)
            _productCode = value
        End Set
    End Property
    Public Property StandardNdm() As Boolean
        Get
            Return _standardNdm
        End Get
        Set(ByVal value As Boolean)
            _standardNdm = value
        End Set
    End Property
    Public Property CanUdap() As Boolean
        Get
            Return _canUdap
        End Get
        Set(ByVal value As Boolean)
            _canUdap = value
        End Set
    End Property
    Public Property CanSnmp() As Boolean
        Get
            Return _canSnmp
        End Get
        Set(ByVal value As Boolean)
            _canSnmp = value
        End Set
    End Property
    Public Property Gamme() As String
        Get
            Return _gamme
        End Get
        Set(ByVal value As String)
            _gamme = value
        End Set
    End Property
    Public Property IpConflit() As Boolean
        Get
            Return _IpConflit
        End Get
        Set(ByVal value As Boolean)
            _IpConflit = value
        End Set
    End Property

    Public Property Arguments() As C_Tlvs
        Get
            Return _arguments
        End Get
        Set(ByVal value As C_Tlvs)
            _arguments = value
        End Set
    End Property
    Public Property ErrorCode() As Integer
        Get
            Return _errorCode
        End Get
        Set(ByVal value As Integer)
            _errorCode = value
        End Set
    End Property

    Public Property bUserName() As Boolean
        Get
            Return _bUserName
        End Get
        Set(ByVal value As Boolean)
            _bUserName = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    Public Property bPassword() As Boolean
        Get
            Return _bPassword
        End Get
        Set(ByVal value As Boolean)
            _bPassword = value
        End Set
    End Property
    Public Property Password() As Byte()
        Get
            Return _password
        End Get
        Set(ByVal value As Byte())
            _password = value
        End Set
    End Property
    Public Property IpLocal() As System.Net.IPAddress
        Get
            Return _localIP
        End Get
        Set(ByVal value As System.Net.IPAddress)
            _localIP = value
        End Set
    End Property
    Public Property AdresseBroadcast() As System.Net.IPAddress
        Get
            Return _adresseBroadcast
        End Get
        Set(ByVal value As System.Net.IPAddress)
            _adresseBroadcast = value
        End Set
    End Property
    Public Property IpNewAddress() As System.Net.IPAddress
        Get
            Return _ipNewAddress
        End Get
        Set(ByVal value As System.Net.IPAddress)
            _ipNewAddress = value
        End Set
    End Property

    Public Property FirmwareInfos() As C_Firmware
        Get
            Return _firmwareInfo
        End Get

        Set(ByVal value As C_Firmware)
            _firmwareInfo = value
        End Set
    End Property
    Public Property Elements() As C_ElementsPhy
        Get
            Return _Elements
        End Get
        Set(ByVal value As C_ElementsPhy)
            _Elements = value
        End Set
    End Property
    Public Property Fonctions() As C_Fonctions
        Get
            Return _Fonctions
        End Get
        Set(ByVal value As C_Fonctions)
            _Fonctions = value
        End Set
    End Property
    Public Property Reseaux() As C_Reseaux
        Get
            Return _Reseaux
        End Get
        Set(ByVal value As C_Reseaux)
            _Reseaux = value
        End Set
    End Property
    Public Property TimeOutGetIP() As Integer
        Get
            Return _TimeOutGetIP
        End Get

        Set(ByVal value As Integer)
            _TimeOutGetIP = value
        End Set
    End Property
    Public Property bIpValide As Boolean
        Get
            Return _bIpValide
        End Get
        Set(value As Boolean)
            _bIpValide = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes _hashConf, the hash from GetInfos or GetHashConfig, not the _hashLu read during
    ''' detection.
    ''' </summary>
    Public Property Hash() As String
        Get
            Return _hashConf
        End Get
        Set(ByVal value As String)
            _hashConf = value
        End Set
    End Property

    Public Property Erreur As C_Erreur
        Get
            Return _Erreur
        End Get
        Set(value As C_Erreur)
            _Erreur = value
        End Set
    End Property

    Public ReadOnly Property CptSsid As Integer
        Get
            Return _CptSsid
        End Get
    End Property

    Public ReadOnly Property CptCanal As Integer
        Get
            Return _CptCanal
        End Get
    End Property

    Public Property ElementPhys As Object
        Get
            Return _ElementPhys
        End Get
        Set(value As Object)
            _ElementPhys = value
        End Set
    End Property

    Public Sub New()
        _serial = ""
        _ipAddress = New System.Net.IPAddress(New Byte(3) {})
        _ipGateway = New System.Net.IPAddress(New Byte(3) {})
        _ipMask = New System.Net.IPAddress(New Byte(3) {})
        _TimeOutGetIP = 200
        _bIpValide = False
        _Reseaux = New C_Reseaux
    End Sub
    ''' <summary>
    ''' Asks a device, identified by the MAC in _macAddress, for its IP settings. It builds a UCP
    ''' GET_IP frame with this host's IP and a free port as source, broadcasts it on the UDAP port
    ''' and waits up to _TimeOutGetIP ms for one datagram. _TraiteArgumentsIP accepts the reply only
    ''' if it matches this host and that MAC. The result is True only when that reply carried an
    ''' IpAddress TLV; timeouts and exceptions give False, and exceptions are logged at level 1.
    ''' </summary>
    Public Function GetIP() As Boolean

        Dim bPortAvailable As Boolean
        ' A non-Nothing endpoint makes ReceiveWithTimeOut use ReceiveFrom, which overwrites it
        ' with the sender's address.
        Dim ep As IPEndPoint = New IPEndPoint(0, 0)

        _bIpValide = False
        Try

            ' After a call with no reply, Arguments is empty instead of holding TLVs from an
            ' earlier exchange.
            _arguments.Clear()
            _s = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            ' The frame names the device by its MAC, Ethernet-encoded with port 0, while the
            ' datagram itself goes to the broadcast endpoint below.
            _FrameGetSetIp.UdapDatagram.setDestinationAddress(UdapDatagram.AdrEncoding.Ethernet, _macAddress, 0, False)

            If _localIP Is Nothing Then
                _localIP = New System.Net.IPAddress(New Byte(3) {})
            End If
            ' GetFreePort picks the local port for _s on _localIP, given C_Udap.listenPort; the
            ' availability flag is not looked at in this method.
            _localPort = _FrameGetSetIp.GetFreePort(_s, _localIP, C_Udap.listenPort, bPortAvailable)
            _FrameGetSetIp.UdapDatagram.setSourceAddress(UdapDatagram.AdrEncoding.UDP, _localIP.ToString, _localPort)

            _FrameGetSetIp.UdapDatagram.setSequenceNumber(0)
            _FrameGetSetIp.UdapDatagram.setType(C_Udap.UDAP_TYPE_UCP)

            ' Every UDAP request in this class uses sequence 0, type UCP, flags &HFF and interface
            ' class &H10001. Only the method number differs between GET_IP, SET_IP, DISCOVER and
            ' IDEN_PRODUCT.
            _FrameGetSetIp.UcpDatagram.Flags = &HFF
            _FrameGetSetIp.UcpDatagram.InterfaceClassNumber = &H10001
            _FrameGetSetIp.UcpDatagram.MethodeNumber = C_Udap.UCP_METHOD_GET_IP

            _Buffer = _FrameGetSetIp.GetBytes

            Dim RemoteEpBcast As New IPEndPoint(_adresseBroadcast, C_Udap.UDAP_DEFAULT_PORT)
            ' Broadcast is enabled only around the send and is off again before the wait for the
            ' reply.
            _s.EnableBroadcast = True
            _s.SendTo(_Buffer, RemoteEpBcast)
            _s.EnableBroadcast = False

            Dim ReceiveBytes(0 To 1500) As Byte

            ' Only one datagram is read. If another host's packet arrives first,
            ' _TraiteArgumentsIP rejects it and the call returns False without waiting any longer.
            If (Me.ReceiveWithTimeOut(_TimeOutGetIP, ep)) Then
                Me._TraiteArgumentsIP()
            End If
        Catch ex As Exception
            C_LogFile.Log(1, ex.Message)
        Finally
            ' Runs on every path, including after exceptions, so each call releases its socket.
            _s.Close()
            _s.Dispose()
        End Try
        Return _bIpValide
    End Function

    Private Sub _TraiteArgumentsIP()

        If (_FrameGetSetIp.UcpDatagram.MethodeNumber = C_Udap.UCP_METHOD_GET_IP) Then
            If (((_FrameGetSetIp.UdapDatagram.AdresseDestination = _localIP.ToString()) Or (_FrameGetSetIp.UdapDatagram.AdresseDestination = "127.0.1.1")) And _FrameGetSetIp.UdapDatagram.MACAdresseSource = _macAddress) Then
                For Each Argument As C_Tlv In _arguments

                    Select Case Argument.Code
                        Case Is = T_OptionUdap.IpAddress
                            ' IPAddress(Byte()) accepts 4 bytes for IPv4 or 16 for IPv6 and throws
                            ' on any other length, which GetIP's Catch turns into a logged False.
                            ' This is the only place where GetIP's reply sets _bIpValide.
                            _ipAddress = New System.Net.IPAddress(Argument.Data) : _bIpValide = True
                        Case Is = T_OptionUdap.IpGateway
                            _ipGateway = New System.Net.IPAddress(Argument.Data)
                        Case Is = T_OptionUdap.IpMask
                            _ipMask = New System.Net.IPAddress(Argument.Data)

                        Case Is = T_OptionUdap.Dhcp
                            ' Any nonzero first byte means DHCP is on. An empty Data array throws
                            ' IndexOutOfRangeException.
                            If Argument.Data(0) <> 0 Then
                                _isDhcpEnable = True
                            Else
                                _isDhcpEnable = False
                            End If
                        Case Is = T_OptionUdap.ErrorCode
                            ' Only the first byte is kept, so codes range from 0 to 255.
                            _errorCode = Argument.Data(0)

                    End Select

                Next
            End If

        End If
    End Sub
    ''' <summary>
    ''' Sends a UCP DISCOVER straight to AdresseIP on the UDAP port, without broadcast. It listens
    ''' on a background thread for 200 ms and then applies the TLVs of the last decoded frame
    ''' through TraiteArguments. That fills MAC, firmware, product code and the other fields
    ''' _TraiteArguments handles. Exceptions inside the Try are swallowed, so the caller sees only
    ''' the changed fields and _errorCode.
    ''' </summary>
    Public Sub GetMAC(ByVal AdresseIP As String)
        ' Parsed before the Try, so a malformed address string throws FormatException to the
        ' caller instead of being swallowed.
        Dim IpDestination As System.Net.IPAddress = System.Net.IPAddress.Parse(AdresseIP)
        Dim bPortAvailable As Boolean

        Try

            _arguments.Clear()

            _s = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            'Renseignement du Datagramme Udap
            _FrameGetSetIp.UdapDatagram.setDestinationAddress(UdapDatagram.AdrEncoding.RAW, AdresseIP, C_Udap.UDAP_DEFAULT_PORT, True)

            If _localIP Is Nothing Then
                _localIP = New System.Net.IPAddress(New Byte(3) {})
            End If
            _localPort = _FrameGetSetIp.GetFreePort(_s, _localIP, C_Udap.listenPort, bPortAvailable)

            _FrameGetSetIp.UdapDatagram.setSourceAddress(UdapDatagram.AdrEncoding.UDP, _localIP.ToString, _localPort)
            _FrameGetSetIp.UdapDatagram.setSequenceNumber(0)
            _FrameGetSetIp.UdapDatagram.setType(C_Udap.UDAP_TYPE_UCP)

            _FrameGetSetIp.UcpDatagram.Flags = &HFF
            _FrameGetSetIp.UcpDatagram.InterfaceClassNumber = &H10001
            _FrameGetSetIp.UcpDatagram.MethodeNumber = C_Udap.UCP_METHOD_DISCOVER

            _Buffer = _FrameGetSetIp.GetBytes
            Dim RemoteEP As New IPEndPoint(IpDestination, C_Udap.UDAP_DEFAULT_PORT)
            _s.EnableBroadcast = False
            _s.SendTo(_Buffer, RemoteEP)

            Me.InitReceive()
            ' This sleep is the whole listening window. Datagrams arriving later are lost, and
            ' only the last one decoded within it remains in _FrameGetSetIp.
            Thread.Sleep(200)
            Me.StopReceive()

            ' When the frame's argument list is empty, TraiteArguments sets _errorCode to 998 and
            ' changes nothing else.
            TraiteArguments(_FrameGetSetIp.UcpDatagram.Arguments)

        Catch

        Finally
            _s.Close()
            _s.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Changes a device's IP settings over UDAP. It builds a UCP SET_IP frame addressed to
    ''' _macAddress, and AjouteArguments appends _ipNewAddress, _ipMask, _ipGateway, the DHCP flag
    ''' and optional credentials. It broadcasts the frame and waits _TimeOutGetIP ms for one reply.
    ''' Those fields must be set before the call. The result is True only when a reply's ErrorCode
    ''' TLV is 0; no reply leaves -1, an empty reply gives 998 and no free port gives 999.
    ''' </summary>
    Public Function SetIPUdap(ByVal Login As String, ByVal Pwd As String) As Boolean
        Dim bPortAvailable As Boolean
        _errorCode = -1
        _arguments.Clear()
        _UserName = Login
        ' These assignments run before the Try, so a Nothing Login or Pwd throws straight to the
        ' caller.
        _password = System.Text.Encoding.UTF8.GetBytes(Pwd)
        ' Both credential flags follow the login alone. An empty login turns both off, so
        ' AjouteArguments sends an empty username field and no password field even when Pwd is not
        ' empty.
        If _UserName.Length > 0 Then _bUserName = True : _bPassword = True Else _bUserName = False : _bPassword = False

        Try
            _s = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            _localPort = _FrameGetSetIp.GetFreePort(_s, _localIP, C_Udap.listenPort, bPortAvailable)
            ' Returning inside the Try still runs Finally, so the socket is closed on this path
            ' too.
            If bPortAvailable = False Then
                _errorCode = 999
                Return False
            End If

            ' If _macAddress or _localIP is Nothing, ToString throws here and the empty Catch
            ' makes the call return False with _errorCode still -1.
            _FrameGetSetIp.UdapDatagram.setDestinationAddress(UdapDatagram.AdrEncoding.Ethernet, _macAddress.ToString, C_Udap.UDAP_DEFAULT_PORT, False)
            _FrameGetSetIp.UdapDatagram.setSourceAddress(UdapDatagram.AdrEncoding.UDP, _localIP.ToString, _localPort)
            _FrameGetSetIp.UdapDatagram.setSequenceNumber(0)
            _FrameGetSetIp.UdapDatagram.setType(C_Udap.UDAP_TYPE_UCP)

            _FrameGetSetIp.UcpDatagram.Flags = &HFF
            _FrameGetSetIp.UcpDatagram.InterfaceClassNumber = &H10001
            _FrameGetSetIp.UcpDatagram.MethodeNumber = C_Udap.UCP_METHOD_SET_IP

            _Buffer = _FrameGetSetIp.GetBytes

            ' Must follow GetBytes, because it extends the _Buffer that GetBytes has just
            ' produced.
            AjouteArguments()

            Dim RemoteEpBcast As New IPEndPoint(_adresseBroadcast, C_Udap.UDAP_DEFAULT_PORT)
            _s.EnableBroadcast = True
            _s.ReceiveTimeout = Me._TimeOutGetIP
            Try
                ' A send failure is only logged. The call still waits for a reply and, if none
                ' comes, returns False with _errorCode -1.
                _s.SendTo(_Buffer, RemoteEpBcast)
            Catch socer As SocketException

                C_LogFile.Log(1, "Erreur n° " & socer.ErrorCode.ToString & " (" & socer.Message & ")")
            End Try
            _s.EnableBroadcast = False

            ' Passing Nothing selects _s.Receive instead of ReceiveFrom. The sender is not
            ' recorded, and the reply is not filtered by address or method before TraiteArguments
            ' applies it.
            If (Me.ReceiveWithTimeOut(Me._TimeOutGetIP, Nothing)) Then
                TraiteArguments(_FrameGetSetIp.UcpDatagram.Arguments)
            End If

        Catch

        Finally
            _s.Close()
            _s.Dispose()
        End Try
        ' No reply (-1), 998, 999 and any nonzero device code all give False.
        If _errorCode <> 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Changes the LAN addressing of the device at the current IpAddress through SNMP sets. With
    ''' bMode the only write is mode value 2. Otherwise it writes mode 1 and then, as selected by
    ''' bIP, bMask and bGateway, the values of _ipNewAddress, _ipMask and _ipGateway. The result is
    ''' True if any single write succeeded, so a partial change still reports True. Only a failed
    ''' mode-1 write copies the helper's error into _Erreur.
    ''' </summary>
    Public Function SetIPSnmp(ByVal UnSnmp As Snmp.C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal Gamme As String, ByVal bMode As Boolean, ByVal bIP As Boolean, ByVal bMask As Boolean, ByVal bGateway As Boolean) As Boolean
        Dim rst As Boolean = False
        Dim unSnmpItem As SnmpSharpNet.Vb
        Dim host As String
        ' Computed once, so every set goes to the address held when the call starts, including the
        ' sets that follow a successful address write.
        host = IpAddress.ToString

        If bMode Then
            unSnmpItem = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(C_Snmp.OID_LAN_IPADDRMODE), New SnmpSharpNet.Integer32(2))
            If UnSnmp.SetSnmp(host, unSnmpItem, VersionSnmp, SnmpTimeOut, SnmpRetry) = True Then
                rst = True
            End If

        Else
            unSnmpItem = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(C_Snmp.OID_LAN_IPADDRMODE), New SnmpSharpNet.Integer32(1))
            If UnSnmp.SetSnmp(host, unSnmpItem, VersionSnmp, SnmpTimeOut, SnmpRetry) = True Then
                rst = True
            Else
                _Erreur.Description = UnSnmp.Erreur.Description
                _Erreur.Status = UnSnmp.Erreur.Status
            End If
            If bIP Then
                unSnmpItem = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(C_Snmp.OID_LAN_IPADDR), New SnmpSharpNet.IpAddress(_ipNewAddress))
                If UnSnmp.SetSnmp(host, unSnmpItem, VersionSnmp, SnmpTimeOut, SnmpRetry) = True Then
                    rst = True
                End If
            End If
            If bMask Then
                unSnmpItem = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(C_Snmp.OID_LAN_SUBNETMASK), New SnmpSharpNet.IpAddress(_ipMask))
                If UnSnmp.SetSnmp(host, unSnmpItem, VersionSnmp, SnmpTimeOut, SnmpRetry) = True Then
                    rst = True
                End If
            End If
            If bGateway Then
                unSnmpItem = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(C_Snmp.OID_LAN_GATEWAY), New SnmpSharpNet.IpAddress(_ipGateway))
                If UnSnmp.SetSnmp(host, unSnmpItem, VersionSnmp, SnmpTimeOut, SnmpRetry) = True Then
                    rst = True
                End If
            End If
        End If

        Return rst
    End Function

    ''' <summary>
    ''' Broadcasts a UCP IDEN_PRODUCT request for the device at _macAddress with a duration
    ''' appended. It listens 200 ms on a background thread and applies the last reply's TLVs. The
    ''' result is False only when _errorCode ends positive, such as a device error code or 998 for
    ''' an empty argument list; if _errorCode is still -1 it returns True.
    ''' </summary>
    Public Function Ident_Product(ByVal Duree As UInt32) As Boolean

        Dim bPortAvailable As Boolean
        Dim indexTraite As Integer
        Dim Tab(0 To 3) As Byte
        Dim RemoteEP As IPEndPoint

        _errorCode = -1
        _arguments.Clear()

        Try
            _s = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            _localPort = _FrameGetSetIp.GetFreePort(_s, _localIP, C_Udap.listenPort, bPortAvailable)

            _FrameGetSetIp.UdapDatagram.setDestinationAddress(UdapDatagram.AdrEncoding.Ethernet, _macAddress.ToString, C_Udap.UDAP_DEFAULT_PORT, False)
            _FrameGetSetIp.UdapDatagram.setSourceAddress(UdapDatagram.AdrEncoding.UDP, _localIP.ToString, _localPort)

            _FrameGetSetIp.UdapDatagram.setSequenceNumber(0)
            _FrameGetSetIp.UdapDatagram.setType(C_Udap.UDAP_TYPE_UCP)

            _FrameGetSetIp.UcpDatagram.Flags = &HFF
            _FrameGetSetIp.UcpDatagram.InterfaceClassNumber = &H10001
            _FrameGetSetIp.UcpDatagram.MethodeNumber = C_Udap.UCP_METHOD_IDEN_PRODUCT

            _Buffer = _FrameGetSetIp.GetBytes
            indexTraite = _Buffer.Length
            ' The duration is appended as six bytes: 15, then 4, then the four bytes of Duree.
            ' ReDim Preserve to indexTraite + 5 adds exactly those six slots after the GetBytes
            ' output.
            ReDim Preserve _Buffer(0 To indexTraite + 5)
            _Buffer(indexTraite) = 15 : indexTraite = indexTraite + 1
            _Buffer(indexTraite) = 4 : indexTraite = indexTraite + 1

            ' Duree goes out most significant byte first. On a little-endian host GetBytes(30)
            ' gives 1E 00 00 00, and the reversal turns it into 00 00 00 1E.
            Tab = BitConverter.GetBytes(Duree)
            If BitConverter.IsLittleEndian = True Then
                Array.Reverse(Tab)
            End If
            For i As Integer = 0 To 3
                _Buffer(indexTraite) = Tab(i)
                indexTraite = indexTraite + 1
            Next

            RemoteEP = New IPEndPoint(_adresseBroadcast, C_Udap.UDAP_DEFAULT_PORT)
            _s.EnableBroadcast = True
            Try
                _s.SendTo(_Buffer, RemoteEP)
            Catch socer As SocketException
                C_LogFile.Log(1, "Erreur n° " & socer.ErrorCode.ToString & " (" & socer.Message & ")")
            End Try
            _s.EnableBroadcast = False

            Me.InitReceive()
            Thread.Sleep(200)
            Me.StopReceive()

            TraiteArguments(_FrameGetSetIp.UcpDatagram.Arguments)

        Catch

        Finally
            _s.Close()
            _s.Dispose()
        End Try
        If _errorCode > 0 Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Same exchange as the one-argument Ident_Product, with two differences. The socket's port and
    ''' the frame's source address come from InterfaceIP instead of _localIP, and the frame is
    ''' addressed by _uniqueID rather than _macAddress. _localIP is left untouched. Both overloads
    ''' share _s, _Buffer and _FrameGetSetIp, so calls on one product must run one after another.
    ''' </summary>
    Public Function Ident_Product(ByVal Duree As UInt32, ByVal InterfaceIP As System.Net.IPAddress) As Boolean

        Dim bPortAvailable As Boolean
        Dim indexTraite As Integer
        Dim Tab(0 To 3) As Byte
        Dim RemoteEP As IPEndPoint

        _errorCode = -1
        _arguments.Clear()

        Try
            _s = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            _localPort = _FrameGetSetIp.GetFreePort(_s, InterfaceIP, C_Udap.listenPort, bPortAvailable)

            ' _uniqueID is passed as the Ethernet destination. GetAllInfos fills it with colons
            ' and spaces removed, whereas _macAddress holds colons.
            _FrameGetSetIp.UdapDatagram.setDestinationAddress(UdapDatagram.AdrEncoding.Ethernet, _uniqueID, C_Udap.UDAP_DEFAULT_PORT, False)
            _FrameGetSetIp.UdapDatagram.setSourceAddress(UdapDatagram.AdrEncoding.UDP, InterfaceIP.ToString, _localPort)

            _FrameGetSetIp.UdapDatagram.setSequenceNumber(0)
            _FrameGetSetIp.UdapDatagram.setType(C_Udap.UDAP_TYPE_UCP)

            _FrameGetSetIp.UcpDatagram.Flags = &HFF
            _FrameGetSetIp.UcpDatagram.InterfaceClassNumber = &H10001
            _FrameGetSetIp.UcpDatagram.MethodeNumber = C_Udap.UCP_METHOD_IDEN_PRODUCT

            _Buffer = _FrameGetSetIp.GetBytes
            indexTraite = _Buffer.Length
            ReDim Preserve _Buffer(0 To indexTraite + 5)
            _Buffer(indexTraite) = 15 : indexTraite = indexTraite + 1
            _Buffer(indexTraite) = 4 : indexTraite = indexTraite + 1

            Tab = BitConverter.GetBytes(Duree)
            If BitConverter.IsLittleEndian = True Then
                Array.Reverse(Tab)
            End If
            For i As Integer = 0 To 3
                _Buffer(indexTraite) = Tab(i)
                indexTraite = indexTraite + 1
            Next

            RemoteEP = New IPEndPoint(_adresseBroadcast, C_Udap.UDAP_DEFAULT_PORT)
            _s.EnableBroadcast = True
            Try
                _s.SendTo(_Buffer, RemoteEP)
            Catch socer As SocketException
                C_LogFile.Log(1, "Erreur n° " & socer.ErrorCode.ToString & " (" & socer.Message & ")")

            End Try
            _s.EnableBroadcast = False

            Me.InitReceive()
            Thread.Sleep(200)
            Me.StopReceive()

            TraiteArguments(_FrameGetSetIp.UcpDatagram.Arguments)

        Catch

        Finally
            _s.Close()
            _s.Dispose()
        End Try
        If _errorCode > 0 Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Re-applies the TLVs already held in _arguments, for example after a caller replaced them
    ''' through Arguments.
    ''' </summary>
    Public Sub TraiteArguments()

        If Not _arguments Is Nothing Then
            _TraiteArguments()
        End If

    End Sub
    ''' <summary>
    ''' A non-empty list becomes _arguments and is applied. An empty list only sets _errorCode to
    ''' 998 and leaves _arguments and every other field as they were. A Nothing list throws on
    ''' Count.
    ''' </summary>
    Public Sub TraiteArguments(ByVal Arguments As C_Tlvs)

        If Arguments.Count > 0 Then
            _arguments = Arguments
            _TraiteArguments()
        Else
            _errorCode = 998
        End If

    End Sub
    ''' <summary>
    ''' Reads the serial number by SNMP, but only for products in catalogue range "n" and only when
    ''' _canSnmp is already True. _serial is cleared first, so every other case returns False with
    ''' an empty serial. True means the GET succeeded, even when the agent answered "NotFound",
    ''' which leaves _serial empty.
    ''' </summary>
    Public Function GetSerial(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer) As Boolean
        Dim Status As Boolean = False
        Dim catalogue As New C_Catalogue
        Dim catalogueElement As New C_ElementCatalogue

        _serial = ""

        Try

            ' C_Catalogue maps _productCode to a catalogue entry; Nothing means the code is
            ' unknown and no request is sent. When an entry is found, _gamme takes its range.
            catalogueElement = catalogue.Cherche(_productCode)
            If Not catalogueElement Is Nothing Then
                _gamme = catalogueElement.Gamme
                Select Case _gamme
                    Case "n"
                        If _canSnmp Then
                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_INTERNAL_SERIAL, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                Status = True
                                If ((UnSnmp.Result(0).Value).ToString.Trim <> "NotFound") Then
                                    _serial = (UnSnmp.Result(0).Value).ToString
                                Else
                                    _serial = ""
                                End If
                            End If
                        End If
                End Select

            End If

        Catch
            Dim erreur = UnSnmp.Erreur

        End Try

        Return Status

    End Function
    ''' <summary>
    ''' Starts the serial read of GetSerial without waiting for it. It builds an SNMPv2 agent with
    ''' the helper's read community, stores a UdpTarget in _target and queues a GET for the serial
    ''' OID. It returns True as soon as the request is queued. GetSerialAsyncCallBack later sets
    ''' _serial and _Erreur. The request is always SNMPv2, whatever VersionSnmp says.
    ''' </summary>
    Public Function GetSerialAsync(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer) As Boolean
        Dim Status As Boolean = False
        Dim catalogue As New C_Catalogue
        Dim catalogueElement As New C_ElementCatalogue
        _serial = ""
        Try
            catalogueElement = catalogue.Cherche(_productCode)
            If Not catalogueElement Is Nothing Then
                _gamme = catalogueElement.Gamme
                Select Case _gamme
                    Case "n"
                        If _canSnmp Then

                            Try

                                Dim unOctStr As New OctetString(UnSnmp.Comunity_Read)
                                Dim unAgent As New AgentParameters(unOctStr) With {.Version = SnmpVersion.Ver2}
                                _target = New UdpTarget(_ipAddress) With {.Timeout = SnmpTimeOut, .Retry = SnmpRetry}

                                Dim pdu As Pdu = New Pdu(PduType.Get)
                                pdu.VbList.Add(C_Snmp.OID_INTERNAL_SERIAL)
                                _target.RequestAsync(pdu, unAgent, AddressOf GetSerialAsyncCallBack)
                                Status = True
                            Catch
                            End Try

                        End If
                End Select

            End If

        Catch
            Dim erreur = UnSnmp.Erreur

        End Try

        Return Status

    End Function
    ''' <summary>
    ''' Completion handler for GetSerialAsync. On NoError with a packet, it keeps the VbList in
    ''' _result, copies the first value into _serial unless it reads "NotFound", and clears
    ''' _Erreur.Status. A missing packet or any other result sets the status instead. It then closes
    ''' whatever target _target holds. Exceptions are swallowed.
    ''' </summary>
    Public Sub GetSerialAsyncCallBack(ByVal result As SnmpSharpNet.AsyncRequestResult, ByVal packet As SnmpSharpNet.SnmpPacket)
        Try
            Select Case result
                Case AsyncRequestResult.NoError
                    If packet IsNot Nothing Then
                        Dim pdu As Pdu = packet.Pdu
                        Select Case result
                            Case AsyncRequestResult.NoError
                                _result = pdu.VbList
                                If ((_result(0).Value).ToString <> "NotFound") Then
                                    _serial = (_result(0).Value).ToString
                                End If
                                _Erreur.Status = False

                        End Select
                    Else
                        _Erreur.Status = True
                    End If
                Case Else
                    _Erreur.Status = True
                    Select Case result
                        Case AsyncRequestResult.Timeout

                    End Select
            End Select
            If Not _target Is Nothing Then
                _target.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the location in one synchronous SNMPv2 GET to _ipAddress, and for range "n" also the
    ''' serial and config hash. The catalogue lookup first sets _gamme and StandardNdm, or marks the
    ''' code unknown (-1 without a firmware id, 0 with one). When the lookup fails, _gamme keeps its
    ''' earlier value and still decides the OID list. Success sets _canSnmp and returns True. An
    ''' SNMP error status, a No-Such-Instance location or no reply sets _Erreur and returns False.
    ''' </summary>
    Public Function GetInfos(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer) As Boolean

        Dim host As String
        Dim catalogue As New C_Catalogue
        Dim catalogueElement As New C_ElementCatalogue
        Dim Status As Boolean = False
        Dim pdu As SnmpV2Packet

        ' Reset before asking, so a failed request leaves the product marked as not reachable by
        ' SNMP.
        _canSnmp = False

        catalogueElement = catalogue.Cherche(_productCode)
        If Not catalogueElement Is Nothing Then
            _gamme = catalogueElement.Gamme
            _standardNdm = True
        Else
            If _firmwareId = "" Then
                _productCode = -1
            Else
                _productCode = &H0
            End If

        End If
        Try
            'request using the AgentParameters class
            Dim unOctStr As New OctetString(UnSnmp.Comunity_Read)
            Dim unAgent As New AgentParameters(unOctStr) With {.Version = SnmpVersion.Ver2}
            _target = New UdpTarget(_ipAddress) With {.Timeout = SnmpTimeOut, .Retry = SnmpRetry}

            Dim unPdu As Pdu = New Pdu(PduType.Get)
            unPdu.VbList.Add(C_Snmp.OID_SYSLOCATION)
            If _gamme = "n" Then
                unPdu.VbList.Add(C_Snmp.OID_INTERNAL_SERIAL)
                unPdu.VbList.Add(C_Snmp.OID_CONFIG_HASH)
            End If
            pdu = CType(_target.Request(unPdu, unAgent), SnmpV2Packet)

            If pdu IsNot Nothing Then
                If (pdu.Pdu.ErrorStatus <> 0) Then
                    _Erreur.Status = True
                    _Erreur.Description = String.Format("Error in SNMP reply. Error {0} index {1}", pdu.Pdu.ErrorStatus, pdu.Pdu.ErrorIndex)

                Else
                    _result = pdu.Pdu.VbList
                    ' A location whose text is "SNMP No-Such-Instance" counts as failure for the
                    ' whole request, whatever the other indices hold.
                    If ((_result(0).Value).ToString <> "SNMP No-Such-Instance") Then
                        _sysLocation = (_result(0).Value).ToString
                        _serial = ""
                        _hashConf = ""
                        If _gamme = "n" Then
                            ' The serial is kept only when numeric, such as "12345". The hash is
                            ' kept only at exactly 32 characters. Other texts leave both empty
                            ' after the reset above.
                            If IsNumeric((_result(1).Value).ToString) Then
                                _serial = (_result(1).Value).ToString

                            End If
                            If (_result(2).Value).ToString.Length = 32 Then
                                _hashConf = (_result(2).Value).ToString
                            End If

                        End If
                        _canSnmp = True
                        Status = True
                    Else
                        _Erreur.Status = True
                        _Erreur.Description = "SNMP No-Such-Instance"
                    End If
                End If
            Else


                _Erreur.Status = True
                _Erreur.Description = "No response received from SNMP agent"
            End If
        Catch
        End Try

        Return Status

    End Function
    ''' <summary>
    ''' Full synchronous SNMP inventory through the C_Snmp helper, one GET per value. The product
    ''' code comes first; if it cannot be read, the product is marked not SNMP-capable with code -1
    ''' and the call returns False. Otherwise it reads location and sysDescr, which C_Firmware
    ''' splits into name, id, version and extension. The catalogue range then chooses the mask,
    ''' gateway, DHCP mode, MAC and serial OIDs. The result is True once the product code was read,
    ''' even for a code the catalogue lacks.
    ''' </summary>
    Public Function GetAllInfos(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer) As Boolean

        Dim Status As Boolean = False
        Dim Valeur As String
        Dim ValeurSnmp As SnmpSharpNet.AsnType
        Dim ListeFlags As New C_Flag
        Dim catalogue As New C_Catalogue
        Dim catalogueElement As New C_ElementCatalogue
        Dim ContentOid As New Dictionary(Of String, Dictionary(Of UInt32, SnmpSharpNet.AsnType))
        Dim ListeIndex As New List(Of UInt32)
        Dim realMac As String = ""
        Dim host As String

        host = IpAddress.ToString

        Try
            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_PRODUCT_CODE, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                ' CInt converts the value text. A non-numeric answer throws, and the Catch returns
                ' False with _canSnmp False.
                _productCode = CInt((UnSnmp.Result(0).Value).ToString)
                _canSnmp = True

                If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_SYSLOCATION, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                    _sysLocation = (UnSnmp.Result(0).Value).ToString
                Else
                    _sysLocation = ""
                End If

                If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_SYSDESCR, VersionSnmp, SnmpTimeOut, SnmpRetry) Then

                    _sysDescr = (UnSnmp.Result(0).Value).ToString
                    ' Only a non-empty description replaces _firmwareInfo and the four firmware
                    ' fields; an empty one keeps the earlier values.
                    If _sysDescr <> "" Then
                        _firmwareInfo = New C_Firmware
                        _firmwareInfo.SplitInfo(_sysDescr)

                        _firmwareName = _firmwareInfo.Modele
                        _firmwareId = _firmwareInfo.FirmwareId
                        _firmwareVersion = _firmwareInfo.FirmwareVersion
                        _extension = _firmwareInfo.Extension

                    End If
                End If

                catalogueElement = catalogue.Cherche(_productCode)
                If Not catalogueElement Is Nothing Then
                    _gamme = catalogueElement.Gamme

                    Select Case _gamme
                        Case "g"
                            _standardNdm = True
                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_MAC_ADDRESS, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                _macAddress = (UnSnmp.Result(0).Value).ToString
                            End If
                            ' realMac keeps the MAC text exactly as the agent returned it, before
                            ' colon normalisation, and later becomes _uniqueID. If the MAC GET
                            ' failed, both use the previously stored _macAddress.
                            realMac = _macAddress
                            _macAddress = _macAddress.Replace(" ", ":")
                            _macAddress = _macAddress.Replace("-", ":")

                            _serial = ""

                            ' In range "g" the parses are not guarded. A malformed mask or gateway
                            ' text sends the call to the Catch, where Status stays False and
                            ' _canSnmp becomes False.
                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_G_SUBNET_MASK, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                Valeur = (UnSnmp.Result(0).Value).ToString
                                _ipMask = System.Net.IPAddress.Parse(Valeur)
                            End If

                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_G_GATEWAY, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                Valeur = (UnSnmp.Result(0).Value).ToString
                                _ipGateway = System.Net.IPAddress.Parse(Valeur)
                            End If

                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_G_ADDR_MODE, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                ' Mode value 2 sets DHCP on and any other number sets it off. A
                                ' failed GET leaves _isDhcpEnable as it was.
                                If CInt((UnSnmp.Result(0).Value).ToString) = 2 Then
                                    _isDhcpEnable = True
                                Else
                                    _isDhcpEnable = False
                                End If
                            End If

                        Case "n"
                            _standardNdm = True
                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_N_SUBNET_MASK, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                Valeur = (UnSnmp.Result(0).Value).ToString
                                ' In range "n" a parse failure is ignored and the previous mask or
                                ' gateway is kept.
                                Try
                                    _ipMask = System.Net.IPAddress.Parse(Valeur)
                                Catch

                                End Try
                            End If

                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_N_GATEWAY, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                Valeur = (UnSnmp.Result(0).Value).ToString
                                Try
                                    _ipGateway = System.Net.IPAddress.Parse(Valeur)
                                Catch

                                End Try
                            End If

                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_N_ADDR_MODE, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                If CInt((UnSnmp.Result(0).Value).ToString) = 2 Then
                                    _isDhcpEnable = True
                                Else
                                    _isDhcpEnable = False
                                End If
                            End If

                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_N_MAC_ADDRESS, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                _macAddress = (UnSnmp.Result(0).Value).ToString

                            End If
                            ' The unique-id OID takes precedence. Only when it cannot be read does
                            ' the MAC text stand in as the identity.
                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_N_UNIQUE_ID, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                realMac = (UnSnmp.Result(0).Value).ToString
                            Else
                                realMac = _macAddress
                            End If
                            _macAddress = _macAddress.Replace(" ", ":")
                            _macAddress = _macAddress.Replace("-", ":")

                            _serial = ""

                            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_INTERNAL_SERIAL, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                If ((UnSnmp.Result(0).Value).ToString <> "NotFound") Then
                                    _serial = (UnSnmp.Result(0).Value).ToString

                                End If

                            End If

                        ' Known products of another range are marked non-standard. Codes missing
                        ' from the catalogue leave StandardNdm as it was.
                        Case Else
                            _standardNdm = False
                    End Select
                End If
                Status = True
            Else
                ' &HFFFFFFFF is the Integer -1, the same unknown value the field starts with.
                _productCode = &HFFFFFFFF
                _canSnmp = False
            End If


        Catch

            Dim erreur = UnSnmp.Erreur
            _canSnmp = False

        End Try

        ' Runs after the Catch too. Only colons and spaces are removed, so "00 11 22 33 44 55" or
        ' "00:11:22:33:44:55" gives "001122334455", while dashes would stay. An empty realMac
        ' leaves _uniqueID unchanged.
        If realMac <> String.Empty Then
            realMac = realMac.Replace(":", "")
            _uniqueID = realMac.Replace(" ", "")
        End If

        Return Status
    End Function
    ''' <summary>
    ''' Reads the product code by SNMP, then both stores and returns it. When the GET fails or the
    ''' value is not numeric, it returns -1 (&amp;HFFFFFFFF) and leaves _productCode unchanged.
    ''' </summary>
    Public Function GetProductID(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer) As Integer
        Dim rst As Integer = &HFFFFFFFF
        Try
            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_PRODUCT_CODE, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                _productCode = CInt((UnSnmp.Result(0).Value).ToString)
                rst = CInt((UnSnmp.Result(0).Value).ToString)
            End If
        Catch ex As Exception

        End Try
        Return rst
    End Function

    ''' <summary>
    ''' Reads the configuration hash only for range "n" and returns it through _hashConf. Other
    ''' ranges clear _hashConf and return "". A failed GET returns the previous hash unchanged.
    ''' There is no Try here, so exceptions from the helper reach the caller.
    ''' </summary>
    Public Function GetHashConfig(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal Gamme As String) As String

        If Gamme = "n" Then

            If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_CONFIG_HASH, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                _hashConf = (UnSnmp.Result(0).Value).ToString
            End If

        Else
            _hashConf = ""
        End If
        Return _hashConf
    End Function

    ''' <summary>
    ''' Rebuilds _Elements, the list of physical interfaces, from SNMP tables chosen by the
    ''' catalogue range of ProductCode, and returns that same list object. Rows are numbered with
    ''' Index 1, 2, 3 and so on across all tables and tagged with UniqueID. An exception stops the
    ''' scan and returns what was added so far. An unknown product code gives an empty list.
    ''' </summary>
    Public Function GetElements(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer) As C_ElementsPhy
        Dim catalogue As New C_Catalogue
        Dim catalogueElement As New C_ElementCatalogue
        Dim host As String
        Try
            _Elements.Clear()

            Dim incElPhy As Integer = 0
            host = IpAddress.ToString

            ' The range comes from a fresh catalogue lookup of ProductCode, and _gamme is not
            ' updated here.
            catalogueElement = catalogue.Cherche(Me.ProductCode)
            If Not catalogueElement Is Nothing Then

                Me.StandardNdm = True

                Select Case catalogueElement.Gamme
                    Case "g"
                        Dim Tab2D As String(,) = Nothing
                        Dim Lignes As Integer
                        Dim Colonnes As Integer
                        Dim incColonne As Integer

                        ' GetQuickTable fills a grid indexed (column, row) from 1, so Tab2D(3, 2)
                        ' is column 3 of row 2, and Lignes receives the row count.
                        If UnSnmp.GetQuickTable(host, C_Snmp.OID_INTERFACE_TABLE, Tab2D, Lignes, C_Snmp.CPT_INTERFACE_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1") Then
                            For incLigne As Integer = 1 To Lignes
                                Dim tmpElementPhy As New C_ElementPhys
                                incElPhy = incElPhy + 1
                                ' Columns are visited in order, so the type handling of column 3
                                ' runs after column 1 and overrides it: an Ethernet row ends with
                                ' IfIndex 2 whatever the table said. Column 7 is not read.
                                For incColonne = 1 To C_Snmp.CPT_INTERFACE_TABLE_TAILLE
                                    Select Case incColonne
                                        Case 1
                                            tmpElementPhy.IfIndex = CInt(Tab2D(incColonne, incLigne))
                                        Case 2
                                            tmpElementPhy.Label = (Tab2D(incColonne, incLigne))
                                        Case 3
                                            ' Type 6 becomes an Ethernet element (Type 2, eth0).
                                            ' Type 188 becomes a radio (Type 1, radio0) and costs
                                            ' two more GETs for channel and band. Types 24 and 131
                                            ' keep the element's defaults, and any other type
                                            ' gives Type 0 with an empty name. Every row is added,
                                            ' whatever its type.
                                            Select Case CInt(Tab2D(incColonne, incLigne))
                                                Case 24
                                                Case 131

                                                Case 6
                                                    tmpElementPhy.Type = 2
                                                    tmpElementPhy.Name = "eth0"
                                                    tmpElementPhy.IfIndex = 2
                                                Case 188
                                                    tmpElementPhy.Type = 1
                                                    tmpElementPhy.Name = "radio0"
                                                    UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_G_WIFI_CANAL, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                                    tmpElementPhy.Canal = CInt((UnSnmp.Result(0).Value).ToString)
                                                    UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_G_WIFI_BAND, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                                    tmpElementPhy.Mode = CInt((UnSnmp.Result(0).Value).ToString)
                                                Case Else
                                                    tmpElementPhy.Type = 0
                                                    tmpElementPhy.Name = ""
                                            End Select
                                        Case 4
                                            tmpElementPhy.Mtu = CInt(Tab2D(incColonne, incLigne))
                                        Case 5
                                            tmpElementPhy.Speed = CLng(Tab2D(incColonne, incLigne))
                                        Case 6
                                            tmpElementPhy.AdresseMAC = (Tab2D(incColonne, incLigne)).ToString
                                        Case 8
                                            tmpElementPhy.Status = CInt(Tab2D(incColonne, incLigne))
                                    End Select
                                Next
                                tmpElementPhy.ProducID = Me.UniqueID
                                tmpElementPhy.Index = incElPhy
                                _Elements.Add(tmpElementPhy)
                            Next
                        End If
                    Case "n"
                        Dim Tab2D As String(,) = Nothing
                        Dim Lignes As Integer
                        Dim Colonnes As Integer
                        Dim incColonne As Integer
                        'Nous allons chercher les caratéristiques de la radio
                        If UnSnmp.GetQuickTable(host, C_Snmp.OID_STATUS_PHY_WIFI_TABLE, Tab2D, Lignes, C_Snmp.CPT_STATUS_PHY_WIFI_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1") Then
                            For incLigne As Integer = 1 To Lignes
                                Dim tmpElementPhy As New C_ElementPhys
                                incElPhy = incElPhy + 1
                                For incColonne = 1 To C_Snmp.CPT_STATUS_PHY_WIFI_TABLE_TAILLE
                                    Select Case incColonne
                                        Case 2
                                            tmpElementPhy.Label = (Tab2D(incColonne, incLigne))
                                        Case 3
                                            If (Tab2D(incColonne, incLigne) = "2") Then
                                                tmpElementPhy.Status = 1
                                            Else
                                                tmpElementPhy.Status = 0
                                            End If

                                        Case 4
                                            tmpElementPhy.Name = (Tab2D(incColonne, incLigne))
                                        Case 8
                                            If Tab2D(incColonne, incLigne) <> "Null" Then
                                                tmpElementPhy.AdresseMAC = (Tab2D(incColonne, incLigne))
                                            Else
                                                tmpElementPhy.AdresseMAC = ""
                                            End If
                                    End Select
                                Next

                                tmpElementPhy.ProducID = Me.UniqueID
                                tmpElementPhy.Type = 1
                                tmpElementPhy.Index = incElPhy
                                _Elements.Add(tmpElementPhy)
                            Next


                        End If

                        'Nous allons chercher les carcatéristiques des interfaces ethernet
                        Lignes = 0
                        Tab2D = Nothing
                        ' LAN rows continue the numbering, so with two radios, three LAN ports get
                        ' Index 3, 4 and 5. This table gives only name, label and IfIndex; the
                        ' interface table below supplies the rest.
                        If UnSnmp.GetQuickTable(host, C_Snmp.OID_STATUS_PHY_LAN_TABLE, Tab2D, Lignes, C_Snmp.CPT_STATUS_PHY_LAN_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1") Then
                            For incLigne As Integer = 1 To Lignes
                                Dim tmpElementPhy As New C_ElementPhys
                                incElPhy = incElPhy + 1
                                For incColonne = 1 To C_Snmp.CPT_STATUS_PHY_LAN_TABLE_TAILLE
                                    Select Case incColonne
                                        Case 2
                                            tmpElementPhy.Name = (Tab2D(incColonne, incLigne))
                                        Case 3
                                            tmpElementPhy.Label = (Tab2D(incColonne, incLigne))
                                        Case 4
                                            tmpElementPhy.IfIndex = CInt(Tab2D(incColonne, incLigne))
                                    End Select
                                Next

                                tmpElementPhy.ProducID = Me.UniqueID
                                tmpElementPhy.Index = incElPhy
                                tmpElementPhy.Type = 2
                                _Elements.Add(tmpElementPhy)
                            Next


                        End If

                        Lignes = 0
                        Tab2D = Nothing
                        ' Each Ethernet element is joined to the interface-table row whose column
                        ' 1 equals its IfIndex. That row supplies MAC (column 6), status (8),
                        ' speed (5) and MTU (4). Radio elements are skipped by the Type test.
                        If UnSnmp.GetQuickTable(host, C_Snmp.OID_INTERFACE_TABLE, Tab2D, Lignes, C_Snmp.CPT_INTERFACE_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1") Then
                            For Each elementsphys As C_ElementPhys In _Elements
                                Dim ligneTrouvee As Integer
                                If elementsphys.Type = 2 Then
                                    For incLigne As Integer = 1 To Lignes
                                        If elementsphys.IfIndex = CInt(Tab2D(1, incLigne)) Then
                                            ligneTrouvee = incLigne
                                            Exit For
                                        End If
                                    Next
                                    Select Case elementsphys.Type
                                        Case 1
                                        Case 2
                                            elementsphys.AdresseMAC = Tab2D(6, ligneTrouvee)
                                            elementsphys.Status = CInt(Tab2D(8, ligneTrouvee))
                                            elementsphys.Speed = CLng(Tab2D(5, ligneTrouvee))
                                            elementsphys.Mtu = CInt(Tab2D(4, ligneTrouvee))
                                    End Select

                                End If

                            Next
                        End If
                    Case Else

                End Select


            End If


        Catch

        End Try
        Return _Elements
    End Function

    ''' <summary>
    ''' Rebuilds the wireless functions for the given host and range and returns _Fonctions. Each
    ''' function holds SSID, role, band, channel, security, signal and, when bAssociation is set,
    ''' its associated clients. Range "g" yields at most one C_Fonction from scalar GETs; it is
    ''' added even when the SSID read fails and is dropped only if an exception occurs first. Range
    ''' "n" yields one function per row of the WLAN status table.
    ''' </summary>
    Public Function GetFonctions(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal host As String, ByVal Gamme As String, Optional ByVal bAssociation As Boolean = True) As C_Fonctions

        Dim i As Integer
        ' The property returns _Fonctions, so the object emptied here is the one returned at the
        ' end.
        Fonctions.Clear()

        Try
            Select Case Gamme
                Case "g"
                    Dim unElementfonction As New C_Fonction
                    Dim Lignes As Integer
                    unElementfonction.Gamme = Gamme
                    Dim Valeur As String
                    Try
                        If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_SSID, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                            unElementfonction.SSID = (UnSnmp.Result(0).Value).ToString
                            If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_MODE, VersionSnmp, SnmpTimeOut, SnmpRetry) Then

                                unElementfonction.Role = CInt((UnSnmp.Result(0).Value).ToString)
                                ' Roles are normalised. An isolated access point becomes
                                ' AccessPoint with bIsolating True, and an infrastructure client
                                ' whose wireless mode reads 2 becomes Repeater.
                                Select Case unElementfonction.Role
                                    Case TypeRole.AccessPoint
                                        unElementfonction.bIsolating = False
                                    Case TypeRole.InfraClient
                                        UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_WIRELESS_MODE, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                        Dim wirelessMode As Integer = CInt((UnSnmp.Result(0).Value).ToString)
                                        If wirelessMode = 2 Then
                                            unElementfonction.Role = TypeRole.Repeater
                                        End If
                                    Case TypeRole.AccessPointIsolated
                                        unElementfonction.Role = TypeRole.AccessPoint
                                        unElementfonction.bIsolating = True
                                End Select
                            End If

                            If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_CANAL, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                ' A channel of 0 or less is not stored, so Canal keeps the
                                ' C_Fonction default.
                                If CInt((UnSnmp.Result(0).Value).ToString) > 0 Then
                                    unElementfonction.Canal = CInt((UnSnmp.Result(0).Value).ToString)
                                End If
                            End If

                            If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_BAND, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                unElementfonction.Band = CInt((UnSnmp.Result(0).Value).ToString)
                            End If

                            If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_ENABLE, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                unElementfonction.Enable = CInt((UnSnmp.Result(0).Value).ToString)
                            End If

                            If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_SECURITY, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                unElementfonction.SecurityMode = CInt((UnSnmp.Result(0).Value).ToString)
                            End If
                            ' Access-point and mesh roles report their client count with signal
                            ' set to zero. Client roles report their own signal and BSSID, with
                            ' Association 0.
                            If unElementfonction.Role = TypeRole.AccessPoint Or unElementfonction.Role = TypeRole.AccessPointIsolated Or unElementfonction.Role = TypeRole.Mesh Then


                                If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_CLIENT_COUNT, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                    unElementfonction.Association = CInt((UnSnmp.Result(0).Value).ToString)
                                    unElementfonction.SignaldBm = 0
                                    unElementfonction.SignalPrct = 0
                                End If
                            End If
                            If unElementfonction.Role = TypeRole.InfraClient Or unElementfonction.Role = TypeRole.AdHoc Or unElementfonction.Role = TypeRole.Repeater Then

                                If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_SIGNAL_DBM, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                    unElementfonction.SignaldBm = CInt((UnSnmp.Result(0).Value).ToString)
                                End If


                                If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_SIGNAL_POURCENT, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                    unElementfonction.SignalPrct = CInt((UnSnmp.Result(0).Value).ToString)
                                End If

                                If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_BSSID, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                    Valeur = (UnSnmp.Result(0).Value).ToString.Replace(" ", ":")
                                    unElementfonction.BSSID = Valeur.Replace("-", ":")
                                End If
                                unElementfonction.Association = 0
                            End If

                            unElementfonction.EltPhy = 1
                            unElementfonction.Index = 1

                            If bAssociation Then


                                Dim Tab2D As String(,) = Nothing
                                Dim Cpt As Integer

                                Try

                                    ' Column 1 gives each client's MAC, which fills both BSSID and
                                    ' MACAddress once separators become colons. Column 4 gives a
                                    ' signal percentage, which C_Convert.Percent2dBm turns into
                                    ' dBm. This table read takes no timeout or retry arguments.
                                    If UnSnmp.GetAllTable(host, C_Snmp.OID_G_ASSOCIATION_TABLE, Tab2D, Lignes, C_Snmp.CPT_G_ASSOCIATION_TABLE_TAILLE) Then
                                        If Lignes > 0 Then
                                            Cpt = 0
                                            For i = 1 To Lignes
                                                Cpt = Cpt + 1
                                                Dim unClient As New C_Association
                                                unClient.Index = Cpt
                                                Valeur = Tab2D(1, i).Replace(" ", ":")
                                                unClient.BSSID = Valeur.Replace("-", ":")
                                                unClient.MACAddress = unClient.BSSID
                                                unClient.SSID = unElementfonction.SSID
                                                unClient.SignalPrct = CInt(Tab2D(4, i))
                                                unClient.SignaldBm = C_Convert.Percent2dBm(unClient.SignalPrct, Gamme)
                                                unElementfonction.Clients.Add(unClient)
                                            Next
                                        End If
                                    End If

                                Catch

                                End Try

                            End If
                        End If
                        Fonctions.Add(unElementfonction)
                    Catch

                    End Try

                Case "n"
                    Dim Tab2D As String(,) = Nothing
                    Dim Lignes As Integer
                    If UnSnmp.GetQuickTable(host, C_Snmp.OID_STATUS_IFWLAN_TABLE, Tab2D, Lignes, C_Snmp.CPT_STATUS_IFWLAN_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1") Then
                        Dim Valeur As String
                        For i = 1 To Lignes
                            Dim unElementfonction As New C_Fonction
                            unElementfonction.Gamme = Gamme
                            ' Columns of the WLAN status table as used here: 1 index, 2 SSID, 3
                            ' role, 4 band, 5 channel, 7 enable, 8 physical element, 9 security,
                            ' 11 client count, 13 BSSID, 14 association test, 16 signal dBm, 20
                            ' name, 21 ifIndex.
                            unElementfonction.EltPhy = CInt(Tab2D(8, i))
                            unElementfonction.Index = CInt(Tab2D(1, i))
                            unElementfonction.SSID = (Tab2D(2, i))
                            unElementfonction.Role = CInt((Tab2D(3, i)))
                            Select Case unElementfonction.Role
                                Case TypeRole.AccessPoint
                                    unElementfonction.bIsolating = False
                                Case TypeRole.AccessPointIsolated
                                    unElementfonction.Role = TypeRole.AccessPoint
                                    unElementfonction.bIsolating = True

                            End Select
                            unElementfonction.Band = CInt(Tab2D(4, i))
                            If (CInt(Tab2D(5, i))) > 0 Then
                                unElementfonction.Canal = CInt(Tab2D(5, i))
                            End If
                            unElementfonction.Enable = CInt((Tab2D(7, i)))
                            unElementfonction.SecurityMode = CInt((Tab2D(9, i)))
                            Valeur = Tab2D(13, i).Replace(" ", ":")
                            unElementfonction.BSSID = Valeur.Replace("-", ":")
                            unElementfonction.Name = Tab2D(20, i)
                            ' A "Null" text leaves ifIndex unset instead of failing CInt.
                            If Tab2D(21, i) <> "Null" Then unElementfonction.ifIndex = CInt(Tab2D(21, i))
                            unElementfonction.Association = CInt((Tab2D(11, i)))
                            'recherche le signal stations associées
                            If (CInt(Tab2D(14, i))) <> 0 Then
                                ' The percentage is derived from the dBm reading by
                                ' C_Convert.Dbm2percent for this range.
                                unElementfonction.SignaldBm = CInt((Tab2D(16, i)))
                                unElementfonction.SignalPrct = C_Convert.Dbm2percent(unElementfonction.SignaldBm, Gamme)
                            Else
                                'Not Associated
                                unElementfonction.SignaldBm = -100
                                unElementfonction.SignalPrct = 0
                            End If

                            Fonctions.Add(unElementfonction)
                        Next

                    End If
                    If bAssociation Then
                        Dim Tab2DClients As String(,) = Nothing
                        Dim LignesClients As Integer
                        Try
                            ' Clients are attached by BSSID. A row goes to every function whose
                            ' BSSID equals column 4 once dashes and spaces become colons, and each
                            ' function numbers its own clients from 1. With two rows for BSSID A
                            ' and one for B, A's clients get Index 1 and 2 and B's client gets 1.
                            If UnSnmp.GetQuickTable(host, C_Snmp.OID_ASSOCIATION_TABLE, Tab2DClients, LignesClients, C_Snmp.CPT_ASSOCIATION_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1") Then
                                If LignesClients > 0 Then

                                    For Each unElementFonction As C_Fonction In Fonctions
                                        Dim Cpt As Integer
                                        Dim Valeur As String
                                        Cpt = 0
                                        For i = 1 To LignesClients
                                            If unElementFonction.BSSID = Tab2DClients(4, i).Replace(" ", ":").Replace("-", ":") Then
                                                Cpt = Cpt + 1
                                                Dim unClient As New C_Association
                                                unClient.Index = Cpt
                                                Valeur = Tab2DClients(4, i).Replace(" ", ":")
                                                unClient.BSSID = Valeur.Replace("-", ":")
                                                Valeur = Tab2DClients(2, i).Replace(" ", ":")
                                                unClient.MACAddress = Valeur.Replace("-", ":")


                                                unClient.SSID = Tab2DClients(3, i)
                                                unClient.Libelle = Tab2DClients(5, i)
                                                unClient.SignaldBm = CInt(Tab2DClients(6, i))
                                                unClient.SignalPrct = C_Convert.Dbm2percent(unClient.SignaldBm, Gamme)
                                                unElementFonction.Clients.Add(unClient)
                                            End If
                                        Next
                                    Next

                                End If
                            End If
                        Catch

                        End Try
                    End If
                Case Else

            End Select


        Catch

        End Try


        Return _Fonctions

    End Function

    ''' <summary>
    ''' Renames every SSID currently equal to OldSSID. With bSecurity it also writes security mode,
    ''' WPA type and key for each renamed entry. It first builds Tab, a list of (OID, value) pairs
    ''' starting at index 1: the single SSID scalar for range "g", or for range "n" the SSID cells
    ''' of the AP, station and mesh config tables. When bSecurity is set, each SSID is followed by
    ''' three security slots. It then walks those groups and writes the matching ones. bStatus never
    ''' changes, so the result is True, and _CptSsid counts the successful SSID writes.
    ''' </summary>
    Public Function SetSSID(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal Gamme As String, ByVal OldSSID As String, ByVal NewSSID As String, ByVal bSecurity As Boolean, ByVal ModeSecurity As Integer, ByVal KeySecurity As String) As Boolean
        Dim i As Integer
        Dim lignesWds As Integer
        Dim lignesBssid As Integer
        Dim lignesWlan As Integer
        Dim colonnes As Integer
        Dim host As String
        Dim Cpt As Integer = 0
        Dim CptOid As Integer = 0
        Dim bStatus As Boolean = True
        Dim Tab2D As Snmp.TableSnmp(,) = Nothing
        Dim Tab As Snmp.TableSnmp() = Nothing
        Dim unVb As SnmpSharpNet.Vb
        Dim UnSecurite As Integer

        host = IpAddress.ToString
        _CptSsid = 0
        Try


            CptOid = 0
            ' A one-slot array with index 0 unused keeps Tab valid for an unknown range; with
            ' CptOid 0 nothing is written.
            ReDim Tab(0 To Cpt)


            Select Case (Gamme)
                Case "g"
                    'Array sans valeurs
                    Cpt = 1
                    ReDim Tab(0 To Cpt)
                    CptOid = 1
                    'Ajout du ssid
                    Tab(Cpt).Oid = C_Snmp.OID_G_WIFI_SSID
                    UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_SSID, VersionSnmp, SnmpTimeOut, SnmpRetry)
                    Tab(Cpt).Valeur = (UnSnmp.Result(0).Value).ToString

                    If bSecurity Then
                        Cpt = Cpt + 1
                        ReDim Preserve Tab(0 To Cpt)
                        Tab(Cpt).Oid = C_Snmp.OID_G_WIFI_SECURITY_MODE
                        ' ModeSecurity 0 maps to mode "1", 1 or 2 to "3", and 3 to "5". The WPA
                        ' slot carries ModeSecurity itself for 1 or 2 and "0" otherwise. For
                        ' ModeSecurity 2 that gives Tab(2) = "3", Tab(3) = "2" and Tab(4) = the
                        ' key.
                        Select Case (ModeSecurity)
                            Case 0
                                Tab(Cpt).Valeur = "1"
                            Case 1, 2
                                Tab(Cpt).Valeur = "3"
                            Case 3
                                Tab(Cpt).Valeur = "5"
                        End Select

                        Cpt = Cpt + 1
                        ReDim Preserve Tab(0 To Cpt)
                        Tab(Cpt).Oid = C_Snmp.OID_G_WIFI_SECURITY_TYPEWPA
                        Select Case (ModeSecurity)
                            Case 1, 2
                                Tab(Cpt).Valeur = ModeSecurity.ToString
                            Case Else
                                Tab(Cpt).Valeur = "0"
                        End Select

                        Cpt = Cpt + 1
                        ReDim Preserve Tab(0 To Cpt)
                        Tab(Cpt).Oid = C_Snmp.OID_G_WIFI_SECURITY_WPAKEY
                        Tab(Cpt).Valeur = KeySecurity.ToString
                    End If

                Case "n" 'WDS4xx - WDS3xx
                    Cpt = 0
                    'Nous recherchons les tunnels WDS
                    colonnes = C_Snmp.CPT_CONFIG_AP_TABLE_TAILLE
                    ' GetOidTable returns each cell with its full instance OID, so the writes
                    ' later go to exactly the row and column read here. Column 4 of each table
                    ' holds the SSID that is compared with OldSSID.
                    If UnSnmp.GetOidTable(host, C_Snmp.OID_CONFIG_AP_TABLE, Tab2D, lignesWds, colonnes, SnmpTimeOut, SnmpRetry, "1") Then
                        If lignesWds > 0 Then
                            For i = 1 To lignesWds
                                CptOid = CptOid + 1
                                Cpt = Cpt + 1
                                ReDim Preserve Tab(0 To Cpt)
                                Tab(Cpt).Oid = Tab2D(4, i).Oid
                                Tab(Cpt).Valeur = Tab2D(4, i).Valeur
                                If bSecurity Then
                                    Cpt = Cpt + 1
                                    ReDim Preserve Tab(0 To Cpt)
                                    Tab(Cpt).Oid = Tab2D(8, i).Oid
                                    Select Case (ModeSecurity)
                                        Case 0
                                            Tab(Cpt).Valeur = "1"
                                        Case 1, 2
                                            Tab(Cpt).Valeur = "3"
                                        Case 3
                                            Tab(Cpt).Valeur = "5"
                                    End Select

                                    Cpt = Cpt + 1
                                    ReDim Preserve Tab(0 To Cpt)
                                    Tab(Cpt).Oid = Tab2D(15, i).Oid
                                    Select Case (ModeSecurity)
                                        Case 1, 2
                                            Tab(Cpt).Valeur = ModeSecurity.ToString
                                        Case Else
                                            Tab(Cpt).Valeur = "0"
                                    End Select


                                    Cpt = Cpt + 1
                                    ReDim Preserve Tab(0 To Cpt)
                                    Tab(Cpt).Oid = Tab2D(17, i).Oid
                                    Tab(Cpt).Valeur = KeySecurity

                                End If
                            Next

                        End If
                    End If
                    'Nous recherchons les Bssid
                    colonnes = C_Snmp.CPT_CONFIG_STA_TABLE_TAILLE
                    If UnSnmp.GetOidTable(host, C_Snmp.OID_CONFIG_STA_TABLE, Tab2D, lignesBssid, colonnes, SnmpTimeOut, SnmpRetry, "1") Then
                        If lignesBssid > 0 Then
                            For i = 1 To lignesBssid

                                CptOid = CptOid + 1
                                Cpt = Cpt + 1
                                ReDim Preserve Tab(0 To Cpt)
                                Tab(Cpt).Oid = Tab2D(4, i).Oid
                                Tab(Cpt).Valeur = Tab2D(4, i).Valeur
                                If bSecurity Then
                                    Cpt = Cpt + 1
                                    ReDim Preserve Tab(0 To Cpt)
                                    Tab(Cpt).Oid = Tab2D(13, i).Oid
                                    ' Station rows use their own mapping: any ModeSecurity above 0
                                    ' gives mode "3" and 0 gives "1", while the WPA slot takes
                                    ' ModeSecurity unchanged.
                                    If ModeSecurity > 0 Then
                                        Tab(Cpt).Valeur = "3"
                                    Else
                                        Tab(Cpt).Valeur = "1"
                                    End If

                                    Cpt = Cpt + 1
                                    ReDim Preserve Tab(0 To Cpt)
                                    Tab(Cpt).Oid = Tab2D(19, i).Oid
                                    Tab(Cpt).Valeur = ModeSecurity.ToString

                                    Cpt = Cpt + 1
                                    ReDim Preserve Tab(0 To Cpt)
                                    Tab(Cpt).Oid = Tab2D(22, i).Oid
                                    Tab(Cpt).Valeur = KeySecurity

                                End If
                            Next
                        End If

                    End If
                    'Nous recherchons les Wlans
                    colonnes = C_Snmp.CPT_CONFIG_MESH_TABLE_TAILLE
                    If UnSnmp.GetOidTable(host, C_Snmp.OID_CONFIG_MESH_TABLE, Tab2D, lignesWlan, colonnes, SnmpTimeOut, SnmpRetry, "1") Then
                        If lignesWlan > 0 Then
                            For i = 1 To lignesWlan

                                CptOid = CptOid + 1
                                Cpt = Cpt + 1
                                ReDim Preserve Tab(0 To Cpt)
                                Tab(Cpt).Oid = Tab2D(4, i).Oid
                                Tab(Cpt).Valeur = Tab2D(4, i).Valeur
                                If bSecurity Then
                                    Cpt = Cpt + 1
                                    ReDim Preserve Tab(0 To Cpt)
                                    Tab(Cpt).Oid = Tab2D(5, i).Oid
                                    ' Mesh rows: ModeSecurity above 0 gives mode "5" and 0 gives
                                    ' "1".
                                    If ModeSecurity > 0 Then
                                        Tab(Cpt).Valeur = "5"
                                    Else
                                        Tab(Cpt).Valeur = "1"
                                    End If


                                    ' Cpt advances twice so that a mesh group also spans four
                                    ' slots: SSID, mode, an unfilled slot and the key. The write
                                    ' loop never touches the third slot, because it writes the WPA
                                    ' type only when the mode is neither 5 nor 1.
                                    Cpt = Cpt + 1
                                    Cpt = Cpt + 1
                                    ReDim Preserve Tab(0 To Cpt)
                                    Tab(Cpt).Oid = Tab2D(6, i).Oid
                                    Tab(Cpt).Valeur = KeySecurity

                                End If
                            Next
                        End If
                    End If
                Case Else

            End Select
            ' Walks the groups in Tab, one per SSID counted in CptOid. A match writes the new SSID
            ' as OctetString, then the mode as Integer32, then the WPA type unless the mode is 5
            ' or 1, then the key as OctetString; only the SSID write is counted. A non-match skips
            ' the group: 4 slots with security, 1 without.
            If CptOid > 0 Then
                Cpt = 1
                For i = 1 To CptOid
                    ' Exact, case-sensitive comparison with the value read before the loop.
                    If Tab(Cpt).Valeur = OldSSID Then
                        unVb = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(Tab(Cpt).Oid), New SnmpSharpNet.OctetString(NewSSID))
                        If UnSnmp.SetSnmp(host, unVb, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                            Me._CptSsid += 1
                        End If
                        Cpt = Cpt + 1

                        If bSecurity Then
                            unVb = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(Tab(Cpt).Oid), New SnmpSharpNet.Integer32(Tab(Cpt).Valeur))
                            UnSnmp.SetSnmp(host, unVb, VersionSnmp, SnmpTimeOut, SnmpRetry)
                            UnSecurite = CInt(Tab(Cpt).Valeur)
                            Cpt = Cpt + 1

                            If UnSecurite <> 5 And UnSecurite <> 1 Then
                                unVb = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(Tab(Cpt).Oid), New SnmpSharpNet.Integer32(Tab(Cpt).Valeur))
                                UnSnmp.SetSnmp(host, unVb, VersionSnmp, SnmpTimeOut, SnmpRetry)
                            End If
                            Cpt = Cpt + 1

                            unVb = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(Tab(Cpt).Oid), New SnmpSharpNet.OctetString(Tab(Cpt).Valeur))
                            UnSnmp.SetSnmp(host, unVb, VersionSnmp, SnmpTimeOut, SnmpRetry)
                            Cpt = Cpt + 1

                        End If
                    Else
                        If bSecurity Then
                            Cpt = Cpt + 4
                        Else
                            Cpt = Cpt + 1
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' An exception ends the walk. Writes already made stay on the device, and the result
            ' is still True.
            Console.WriteLine(ex.Message)
        End Try

        Return bStatus

    End Function

    ''' <summary>
    ''' Changes every radio channel currently equal to OldCanal to NewCanal. Range "g" has one
    ''' scalar channel. Range "n" takes column 8 of each row of the PHY Wi-Fi config table, with its
    ''' instance OID. Values are compared as text, so "06" does not match "6". The first failed
    ''' write stops the loop and returns False; _CptCanal counts successful writes, and no match at
    ''' all still returns True.
    ''' </summary>
    Public Function SetCanal(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal Gamme As String, ByVal OldCanal As String, ByVal NewCanal As String) As Boolean
        Dim i As Integer
        Dim colonnes As Integer
        Dim host As String
        Dim bStatus As Boolean = True

        Dim Tab2D As Snmp.TableSnmp(,) = Nothing
        Dim Tab As Snmp.TableSnmp() = Nothing
        Dim unVb As SnmpSharpNet.Vb

        host = IpAddress.ToString
        _CptCanal = 0
        Try

            Select Case (Gamme)
                Case "g"
                    'Array sans valeurs
                    i = 1
                    colonnes = 1
                    ' Tab is indexed from 0 here, unlike in SetSSID. i is both the entry count and
                    ' the bound of the write loop.
                    ReDim Tab(0 To i - 1)
                    Tab(0).Oid = C_Snmp.OID_G_WIFI_CANAL
                    UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_CANAL, VersionSnmp, SnmpTimeOut, SnmpRetry)
                    Tab(0).Valeur = (UnSnmp.Result(0).Value).ToString

                Case "n" 'WDS4xx - WDS3xx
                    colonnes = C_Snmp.CPT_CONFIG_PHY_WIFI_TABLE
                    If UnSnmp.GetOidTable(host, C_Snmp.OID_CONFIG_PHY_WIFI_TABLE, Tab2D, i, colonnes, SnmpTimeOut, SnmpRetry, "2") Then
                        If i > 0 Then
                            ReDim Tab(0 To i - 1)
                            For lignes As Integer = 1 To i

                                Tab(lignes - 1).Oid = Tab2D(8, lignes).Oid
                                Tab(lignes - 1).Valeur = Tab2D(8, lignes).Valeur

                            Next
                        End If

                    End If

                Case Else

            End Select
            If i > 0 Then

                For lignes As Integer = 1 To i
                    If Tab(lignes - 1).Valeur = OldCanal Then
                        unVb = New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(Tab(lignes - 1).Oid), New SnmpSharpNet.Integer32(NewCanal))
                        If Not UnSnmp.SetSnmp(host, unVb, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                            bStatus = False
                            Exit For
                        Else
                            Me._CptCanal += 1
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
        End Try


        Return bStatus
    End Function

    ''' <summary>
    ''' Sets OID_TRACKING to Duree for range "n" products and returns the helper's set result. Range
    ''' "g" and other ranges send nothing and return False, as does an exception.
    ''' </summary>
    Public Function SetTracking(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal Gamme As String, ByVal Duree As Integer) As Boolean
        Dim host As String
        Dim bStatus As Boolean = False

        host = IpAddress.ToString
        Try
            Select Case Gamme
                Case "g"
                Case "n"
                    Dim unVb As New SnmpSharpNet.Vb(C_Snmp.OID_TRACKING)
                    unVb.Value = New SnmpSharpNet.Integer32(Duree)
                    bStatus = UnSnmp.SetSnmp(host, unVb, VersionSnmp, SnmpTimeOut, SnmpRetry)
            End Select
        Catch ex As Exception
        End Try
        Return bStatus
    End Function

    ''' <summary>
    ''' Checks by SNMP that the device at _ipAddress is the product identified by _uniqueID, and
    ''' refreshes location and firmware fields when it is. The id OID depends on the range: "g" uses
    ''' the Ethernet id when the firmware id contains "2080", otherwise the serial one. For range
    ''' "n" it also reads the config hash into _hashLu whenever the id GET succeeded, even if the id
    ''' does not match. _bDetected ends as UDAP or SNMP reachability.
    ''' </summary>
    Public Sub Detecte(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer)
        Dim OidId As String = ""
        Dim macInterface As String = ""
        Select Case _gamme
            Case "n"
                OidId = C_Snmp.OID_N_UNIQUE_ID
            Case "g"
                If (Me.FirmwareId.Contains("2080")) Then
                    OidId = C_Snmp.OID_G_UNIQUE_ID_ETHERNET
                Else
                    OidId = C_Snmp.OID_G_UNIQUE_ID_SERIE
                End If
        End Select

        _canSnmp = False
        _lock = False
        If UnSnmp.GetSnmp(_ipAddress.ToString, OidId, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
            macInterface = (UnSnmp.Result(0).Value).ToString
            If (UnSnmp.Result(0).Value).ToString <> String.Empty Then
                ' Dashes and spaces are removed and the text is upper-cased for the comparison. So
                ' "00-1a-2b-3c-4d-5e" matches a _uniqueID of "001A2B3C4D5E", which must already be
                ' upper-case without separators.
                macInterface = (UnSnmp.Result(0).Value).ToString().Replace("-", "").Replace(" ", "")
            End If

            If _uniqueID = macInterface.ToUpper Then

                _canSnmp = True

                If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_SYSLOCATION, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                    _sysLocation = (UnSnmp.Result(0).Value).ToString
                Else
                    _sysLocation = ""
                End If

                If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_SYSDESCR, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                    _sysDescr = (UnSnmp.Result(0).Value).ToString
                    If _sysDescr <> "" Then
                        _firmwareInfo = New C_Firmware
                        _firmwareInfo.SplitInfo(_sysDescr)
                        _firmwareName = _firmwareInfo.Modele
                        _firmwareId = _firmwareInfo.FirmwareId
                        _firmwareVersion = _firmwareInfo.FirmwareVersion
                        _extension = _firmwareInfo.Extension
                    End If
                End If
            End If


            If _gamme = "n" Then
                If UnSnmp.GetSnmp(_ipAddress.ToString, C_Snmp.OID_CONFIG_HASH, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                    _hashLu = (UnSnmp.Result(0).Value).ToString
                End If

            Else
                _hashLu = ""
            End If


        End If
        _bDetected = _canUdap Or _canSnmp
    End Sub

    ''' <summary>
    ''' Asynchronous form of Detecte. It sends one SNMPv2 GET carrying id, location and sysDescr,
    ''' plus the config hash for range "n", with a fixed 2000 ms timeout in place of SnmpTimeOut.
    ''' _canSnmp stays False until DetecteAsyncCallBack decides. _lock is True from the moment the
    ''' request is queued until that callback ends.
    ''' </summary>
    Public Sub DetecteAsync(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer)
        Dim OidId As String = ""

        Select Case _gamme
            Case "n"
                OidId = C_Snmp.OID_N_UNIQUE_ID
            Case "g"
                If (Me.FirmwareId.Contains("2080")) Then
                    OidId = C_Snmp.OID_G_UNIQUE_ID_ETHERNET
                Else
                    OidId = C_Snmp.OID_G_UNIQUE_ID_SERIE
                End If
        End Select

        _canSnmp = False
        Try

            Dim unOctStr As New OctetString(UnSnmp.Comunity_Read)
            Dim unAgent As New AgentParameters(unOctStr) With {.Version = SnmpVersion.Ver2}
            _target = New UdpTarget(_ipAddress) With {.Timeout = 2000, .Retry = SnmpRetry}

            Dim pdu As Pdu = New Pdu(PduType.Get)
            ' The order of these OIDs fixes the indices the callback reads: 0 id, 1 location, 2
            ' description, 3 hash.
            pdu.VbList.Add(OidId)
            pdu.VbList.Add(C_Snmp.OID_SYSLOCATION)
            pdu.VbList.Add(C_Snmp.OID_SYSDESCR)
            If _gamme = "n" Then pdu.VbList.Add(C_Snmp.OID_CONFIG_HASH)
            _target.RequestAsync(pdu, unAgent, AddressOf DetecteAsyncCallBack)
            _lock = True
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles the reply to DetecteAsync. The location is cleared first and _Erreur.Status starts
    ''' True. With a NoError packet, an id matching _uniqueID sets _canSnmp and fills location and
    ''' firmware fields, and for range "n" also _hashLu and _bHashValide. Any NoError packet ends
    ''' with Status False whether or not the id matched, so only _canSnmp tells the two cases apart.
    ''' Other results set a short Description. The target is closed, then _bDetected and _lock are
    ''' updated outside the Try, so they change even after an exception.
    ''' </summary>
    Private Sub DetecteAsyncCallBack(ByVal result As SnmpSharpNet.AsyncRequestResult, ByVal packet As SnmpSharpNet.SnmpPacket)
        Dim idString As String = ""
        _Erreur.Status = True
        Try
            _sysLocation = ""
            Select Case result
                Case AsyncRequestResult.NoError
                    If packet IsNot Nothing Then
                        Dim pdu As Pdu = packet.Pdu
                        Select Case result
                            Case AsyncRequestResult.NoError
                                _result = pdu.VbList
                                If (_result(0).Value).ToString <> String.Empty Then
                                    idString = (_result(0).Value).ToString().Replace("-", "").Replace(" ", "")
                                    If _uniqueID = idString.ToUpper Then
                                        _canSnmp = True
                                        _Erreur.Status = False
                                        _sysLocation = (_result(1).Value).ToString()
                                        _sysDescr = (_result(2).Value).ToString()
                                        If _sysDescr <> "" Then
                                            _firmwareInfo = New C_Firmware
                                            _firmwareInfo.SplitInfo(_sysDescr)
                                            _firmwareName = _firmwareInfo.Modele
                                            _firmwareId = _firmwareInfo.FirmwareId
                                            _firmwareVersion = _firmwareInfo.FirmwareVersion
                                            _extension = _firmwareInfo.Extension
                                        End If
                                        If _gamme = "n" Then
                                            _hashLu = (_result(3).Value).ToString()
                                            If _hashLu.Trim.Length = 32 Then
                                                _bHashValide = True
                                            Else
                                                _bHashValide = False
                                            End If

                                        End If
                                    End If
                                End If
                                _Erreur.Status = False
                        End Select
                    End If

                Case Else
                    Select Case result
                        Case AsyncRequestResult.AuthenticationError
                            _Erreur.Description = "Authentication error"
                        Case AsyncRequestResult.Timeout
                            _Erreur.Description = "Timeout"
                        Case AsyncRequestResult.NoDataReceived
                            _Erreur.Description = "No data received"
                        Case AsyncRequestResult.PrivacyError
                            _Erreur.Description = "Privacy error"
                        Case AsyncRequestResult.SocketSendError, AsyncRequestResult.SocketReceiveError
                            _Erreur.Description = "Socket error"
                        Case Else
                            _Erreur.Description = ""
                    End Select

            End Select
            If Not _target Is Nothing Then
                _target.Close()
            End If
        Catch ex As Exception
        End Try
        _bDetected = _canUdap Or _canSnmp
        _lock = False
    End Sub


#Region "Fonction normales"



    Private Sub SetBytes(ByVal Buffer() As Byte)

        Dim Trame As Byte()
        Dim Data As Byte()
        Dim count As Integer
        Dim i As Integer

        ReDim Trame(0 To 19)

        ReDim Data(0 To Buffer.Length - 21)

        count = Buffer.Length

        For i = 0 To Trame.Length - 1
            Trame(i) = Buffer(i)
        Next

        For i = 0 To count - 21
            Trame(i) = Buffer(Trame.Length + i)
        Next
        _FrameGetSetIp.UdapDatagram.SetBytes(Trame)
        _FrameGetSetIp.UcpDatagram.SetBytes(Data)

    End Sub
    Private Function GetMethod() As Integer

        Return _FrameGetSetIp.UcpDatagram.MethodeNumber

    End Function

    ''' <summary>
    ''' Runs Receiver on a background thread, which does not keep the process alive. StopReceive
    ''' must follow to end it.
    ''' </summary>
    Private Sub InitReceive()

        Dim ts As New ThreadStart(AddressOf Receiver)
        receivingThread = New Thread(ts)
        receivingThread.IsBackground = True
        receivingThread.Start()


    End Sub

    ''' <summary>
    ''' Ends the listening window opened by InitReceive. The calling method's Finally then closes
    ''' and disposes _s once more.
    ''' </summary>
    Private Sub StopReceive()

        receivingThread.Abort()

        _s.Close()
        ' Le récepteur a fini d'écrire la trame avant qu'on lise ses arguments
        receivingThread.Join()

    End Sub

    ''' <summary>
    ''' Reads datagrams one after another into a single 1401-byte buffer and passes each to
    ''' MessageReceived, which decodes it into _FrameGetSetIp. The byte count from Receive is not
    ''' kept, so each decode gets the whole reused buffer. Each newer datagram replaces the previous
    ''' decode.
    ''' </summary>
    Private Sub Receiver()

        Dim unMsg As New MyMsg(AddressOf MessageReceived)
        Dim DataReceive(0 To 1400) As Byte

        ' Le socket fermé par StopReceive termine la boucle
        Try
            Do
                _s.Receive(DataReceive)
                unMsg.Invoke(DataReceive)
            Loop
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Decodes one received buffer into the shared frame, whose UcpDatagram.Arguments the caller
    ''' reads afterwards.
    ''' </summary>
    Private Sub MessageReceived(ByVal DataReceive() As Byte)
        If DataReceive.Length > 0 Then
            _FrameGetSetIp.setBytes(DataReceive)
        End If
    End Sub
    ''' <summary>
    ''' Waits up to TimeOut milliseconds for a single datagram on _s. With RemoteEP set to Nothing
    ''' it uses Receive; otherwise it uses ReceiveFrom, which also writes the sender back through
    ''' the ByRef parameter. A datagram is decoded into _FrameGetSetIp, and its argument list
    ''' becomes _arguments. A timeout or other socket error raises an exception, which is printed to
    ''' the console and gives False.
    ''' </summary>
    Private Function ReceiveWithTimeOut(ByVal TimeOut As Integer, ByRef RemoteEP As IPEndPoint) As Boolean
        Dim ReceiveBytes() As Byte
        Dim status As Boolean = False
        Dim byteR As Integer = 0
        _s.ReceiveTimeout = TimeOut
        Try
            ReceiveBytes = New Byte(0 To 1500) {}

            If IsNothing(RemoteEP) Then
                byteR = _s.Receive(ReceiveBytes)
            Else
                byteR = _s.ReceiveFrom(ReceiveBytes, RemoteEP)
            End If

            If byteR > 0 Then
                _FrameGetSetIp.setBytes(ReceiveBytes)
                _arguments = _FrameGetSetIp.UcpDatagram.Arguments
                status = True
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            status = False
        End Try

        Return status
    End Function
    ''' <summary>
    ''' Copies each UDAP TLV in _arguments into the matching field by option code. The pa* and
    ''' sysBinary codes, and codes not listed, change nothing. A later TLV with the same code
    ''' overwrites an earlier one. Unlike _TraiteArgumentsIP, it checks neither addresses nor method
    ''' number, so it applies whatever frame was last decoded.
    ''' </summary>
    Private Sub _TraiteArguments()
        For Each Argument As C_Tlv In _arguments
            Select Case Argument.Code
                Case Is = T_OptionUdap.sysLocation
                    _sysLocation = Encoding.UTF8.GetString(Argument.Data)
                Case Is = T_OptionUdap.FirmwareVersion
                    ' _firmwareInfo is replaced even when the split finds no model, but the four
                    ' firmware fields change only when a model name was found.
                    _firmwareInfo = New C_Firmware
                    _firmwareInfo.SplitInfo(Encoding.UTF8.GetString(Argument.Data))

                    If ((_firmwareInfo.Modele.Trim <> "")) Then
                        _firmwareName = _firmwareInfo.Modele
                        _firmwareId = _firmwareInfo.FirmwareId
                        _firmwareVersion = _firmwareInfo.FirmwareVersion
                        _extension = _firmwareInfo.Extension
                    End If

                Case Is = T_OptionUdap.IpAddress
                    _ipAddress = New System.Net.IPAddress(Argument.Data) : _bIpValide = True
                Case Is = T_OptionUdap.IpGateway
                    _ipGateway = New System.Net.IPAddress(Argument.Data)
                Case Is = T_OptionUdap.IpMask
                    _ipMask = New System.Net.IPAddress(Argument.Data)

                Case Is = T_OptionUdap.DeviceType
                    _DeviceTypeName = Encoding.UTF8.GetString(Argument.Data)
                Case Is = T_OptionUdap.ProductCode
                    ' The bytes are cloned so the in-place reversal leaves the TLV's own bytes
                    ' unchanged. The value is big-endian: bytes 01 2C become 2C 01 on a
                    ' little-endian host and ToInt16 gives 300, while 80 00 gives -32768 because
                    ' the result is a signed 16-bit value. Data shorter than two bytes throws.
                    Dim Code As Byte() = CType(Argument.Data.Clone, Byte())
                    If BitConverter.IsLittleEndian = True Then
                        Array.Reverse(Code)
                    End If

                    _productCode = BitConverter.ToInt16(Code, 0)

                Case Is = T_OptionUdap.Dhcp
                    If Argument.Data(0) <> 0 Then
                        _isDhcpEnable = True
                    Else
                        _isDhcpEnable = False
                    End If
                Case Is = T_OptionUdap.ErrorCode
                    _errorCode = Argument.Data(0)
                Case Is = T_OptionUdap.sysHash
                    ' Kept as raw bytes, which AjouteArguments appends to the password bytes
                    ' before hashing.
                    _hashCode = Argument.Data
                Case Is = T_OptionUdap.MacAddress
                    ' Stored directly in the field, so the colon normalisation of the MacAddress
                    ' setter is not applied to this text.
                    _macAddress = Encoding.UTF8.GetString(Argument.Data)
                Case Is = T_OptionUdap.paStart
                Case Is = T_OptionUdap.paStop
                Case Is = T_OptionUdap.paState
                Case Is = T_OptionUdap.paDemo
                Case Is = T_OptionUdap.paDeploy
                Case Is = T_OptionUdap.sysBinary
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Appends the SET_IP payload to _Buffer after GetBytes. First come 13 fixed bytes (new IP,
    ''' mask, gateway, DHCP flag), then a username field tagged 13, then, when _bPassword is set, a
    ''' password field tagged 14. Each tagged field is one tag byte, one length byte and that many
    ''' data bytes: user "admin" gives 13, 5, then its five UTF-8 bytes.
    ''' </summary>
    Private Sub AjouteArguments()
        Dim idTraite As Integer
        Dim i As Integer
        Dim idUserName As Integer
        Dim Tab() As Byte
        Dim Username() As Byte
        Dim bytes() As Byte
        Dim hashPwd() As Byte
        Dim unMd5 As System.Security.Cryptography.MD5


        idTraite = _Buffer.Length

        ' ReDim Preserve to idTraite + &HC adds 13 slots: three 4-byte addresses and 1 DHCP byte.
        ReDim Preserve _Buffer(0 To idTraite + &HC)

        'Renseignement de l'Adresse IP
        Tab = New Byte(0 To 3) {}
        ' A Nothing _ipNewAddress throws here, and SetIPUdap's empty Catch then returns False with
        ' _errorCode -1.
        Tab = _ipNewAddress.GetAddressBytes

        For i = 0 To 3
            _Buffer(idTraite) = Tab(i)
            idTraite = idTraite + 1
        Next

        'Renseignement du Mask
        Tab = _ipMask.GetAddressBytes
        For i = 0 To 3
            _Buffer(idTraite) = Tab(i)
            idTraite = idTraite + 1
        Next

        'Renseignement Gateway
        Tab = _ipGateway.GetAddressBytes
        For i = 0 To 3
            _Buffer(idTraite) = Tab(i)
            idTraite = idTraite + 1
        Next

        If (_isDhcpEnable) Then
            _Buffer(idTraite) = &H1
        Else
            _Buffer(idTraite) = &H0
        End If
        idTraite = idTraite + 1

        If (_bUserName) Then

            ReDim Preserve _Buffer(0 To idTraite + 1)
            _Buffer(idTraite) = 13 : idTraite = idTraite + 1
            ' CByte throws OverflowException for a login longer than 255 characters.
            _Buffer(idTraite) = CByte(_UserName.Length) : idTraite = idTraite + 1
            If (_UserName.Length <> 0) Then

                ReDim Preserve _Buffer(0 To idTraite + _UserName.Length - 1)
                Username = New Byte(0 To _UserName.Length - 1) {}
                Username = Encoding.UTF8.GetBytes(_UserName)
                For idUserName = 0 To _UserName.Length - 1
                    _Buffer(idTraite) = Username(idUserName) : idTraite = idTraite + 1

                Next

            End If


        Else
            ReDim Preserve _Buffer(0 To idTraite + 1)
            _Buffer(idTraite) = 13 : idTraite = idTraite + 1
            _Buffer(idTraite) = &H0 : idTraite = idTraite + 1


        End If

        If (_bPassword) Then
            If Not _password Is Nothing Then
                If Not _hashCode Is Nothing Then

                    ' The MD5 input is the password bytes followed by the sysHash bytes, so a
                    ' 3-byte password and an 8-byte hash give 11 bytes. The digest is always 16
                    ' bytes, so the length byte sent is 16.
                    bytes = New Byte(0 To _password.Length + _hashCode.Length - 1) {}
                    For i = 0 To _password.Length - 1
                        bytes(i) = _password(i)
                    Next
                    For i = 0 To _hashCode.Length - 1
                        bytes(_password.Length + i) = _hashCode(i)
                    Next
                    unMd5 = New System.Security.Cryptography.MD5CryptoServiceProvider

                    hashPwd = unMd5.ComputeHash(bytes)

                    ReDim Preserve _Buffer(0 To idTraite + 1)
                    _Buffer(idTraite) = 14 : idTraite = idTraite + 1
                    _Buffer(idTraite) = CByte(hashPwd.Length) : idTraite = idTraite + 1
                    If (hashPwd.Length <> &H0) Then


                        ReDim Preserve _Buffer(0 To idTraite + hashPwd.Length - 1)
                        For i = 0 To hashPwd.Length - 1
                            _Buffer(idTraite) = hashPwd(i) : idTraite = idTraite + 1
                        Next

                    End If
                Else
                    ' Sans sysHash reçu (découverte), le mot de passe ne part pas en clair : champ 14 vide
                    ReDim Preserve _Buffer(0 To idTraite + 1)
                    _Buffer(idTraite) = 14 : idTraite = idTraite + 1
                    _Buffer(idTraite) = &H0 : idTraite = idTraite + 1
                End If
            Else


                ' A Nothing password gives the same empty field 14 as a missing sysHash.
                ReDim Preserve _Buffer(0 To idTraite + 1)
                _Buffer(idTraite) = 14 : idTraite = idTraite + 1
                _Buffer(idTraite) = &H0 : idTraite = idTraite + 1

            End If

        End If

    End Sub
    Private Function HexToByteArray(ByVal hex As String) As Byte()
        Dim length As Integer = hex.Length
        Dim bytes((length \ 2) - 1) As Byte
        For i As Integer = 0 To length - 1 Step 2
            bytes(i \ 2) = Convert.ToByte(hex.Substring(i, 2), 16)
        Next
        Return bytes
    End Function

#End Region


End Class

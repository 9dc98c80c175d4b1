' Finds devices on the local network with a UDAP discovery broadcast, keeps one C_Produit per
' device, and looks up fixed product data by number or name. Discover builds the request in a
' reused frame builder and sends it from a new UDP socket. It then runs a background receiver
' thread for TimeOutDiscover milliseconds, and that thread turns each matching reply into a list
' entry keyed by its MAC address. GetIP then probes each listed product, so it must follow
' Discover, and LocalIP must be set before the parameterless Discover. C_Firmware and C_Flag split
' an underscore-separated device type name into model, firmware and capability fields, and
' C_Catalogue is a static table of product entries.
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Udap
Imports System.Threading
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports System.Resources

'-----------------------------------------------------------------------------
' C_Firmware 
'-----------------------------------------------------------------------------
<Serializable>
Public Class C_Firmware
    ''' <summary>
    ''' Each holds one of the four underscore-separated parts of a device type name, and each stays
    ''' empty until SplitInfo gets a name with exactly four parts.
    ''' </summary>
    Private _Modele As String = ""
    Private _FirmwareId As String = ""
    Private _FirmwareVersion As String = ""
    Private _Extension As String = ""
    ''' <summary>
    ''' Capability flags decoded from the fourth part; this class exposes no property for them, so
    ''' they are only set through SplitInfo.
    ''' </summary>
    Private _flag As New C_Flag
    Public Property Modele() As String
        Get
            Return _Modele
        End Get
        Set(value As String)
            _Modele = value
        End Set
    End Property
    Public Property FirmwareId() As String
        Get
            Return _FirmwareId
        End Get
        Set(ByVal Value As String)
            _FirmwareId = Value
        End Set
    End Property
    Public Property FirmwareVersion() As String
        Get
            Return _FirmwareVersion
        End Get
        Set(ByVal Value As String)
            _FirmwareVersion = Value
        End Set
    End Property
    Public Property Extension() As String
        Get
            Return _Extension
        End Get
        Set(ByVal Value As String)
            _Extension = Value
        End Set
    End Property
    Public Sub New()

    End Sub
    ''' <summary>
    ''' The name is split on underscores and must give exactly four parts. For example "M_7_1.0_UT2"
    ''' gives Modele "M", FirmwareId "7", FirmwareVersion "1.0" and Extension "UT2", and the flags
    ''' get UDAP and TFTP on with SNMP version 2. With three or five parts the method returns and
    ''' keeps the earlier values. A Nothing name throws, since nothing here catches it.
    ''' </summary>
    Public Sub SplitInfo(ByVal DeviceTypeName As String)
        Dim tbnom() As String = DeviceTypeName.Split("_")
        If tbnom.Length <> 4 Then Exit Sub
        _Modele = tbnom(0)
        _FirmwareId = tbnom(1)
        _FirmwareVersion = tbnom(2)
        _Extension = tbnom(3)

        ' The flags are parsed only after all four parts are stored, and only from the last part.
        _flag.SplitInfo(_Extension)

    End Sub

End Class
'-----------------------------------------------------------------------------
' C_Flag 
'-----------------------------------------------------------------------------
<Serializable>
Public Class C_Flag
    ''' <summary>
    ''' These defaults mean that a string without the matching letters or digits leaves every
    ''' capability off and the SNMP version at 0.
    ''' </summary>
    Private _bUdap As Boolean = False
    Private _bTFTP As Boolean = False
    Private _snmpVersion As Integer = 0
    Private _bLocalisation As Boolean = False
    Public Property bUdap() As Boolean
        Get
            Return _bUdap
        End Get
        Set(ByVal Value As Boolean)
            _bUdap = Value
        End Set
    End Property
    Public Property bTFTP() As Boolean
        Get
            Return _bTFTP
        End Get
        Set(ByVal Value As Boolean)
            _bTFTP = Value
        End Set
    End Property

    Public Property VersionSNMP() As Integer
        Get
            Return _snmpVersion
        End Get
        Set(ByVal Value As Integer)
            _snmpVersion = Value
        End Set
    End Property
    Public Property bLocalisation() As Boolean
        Get
            Return _bLocalisation
        End Get
        Set(ByVal Value As Boolean)
            _bLocalisation = Value
        End Set
    End Property
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Each letter is searched for anywhere in the string, and the match is case-sensitive. UDAP,
    ''' TFTP and localisation can only be switched on, so a second call can add these flags but
    ''' never clear them, while the SNMP version is overwritten on every call.
    ''' </summary>
    Public Sub SplitInfo(ByVal Flag As String)
        ' A Nothing string makes IndexOf throw, and the empty Catch swallows that. The fields set
        ' before the failure keep their values.
        Try
            If Flag.IndexOf("U") <> -1 Then _bUdap = True
            If Flag.IndexOf("T") <> -1 Then bTFTP = True
            ' The digits are tested in the order 1, 2, 3, so the lowest digit present wins. "U32"
            ' gives version 2, and a string with none of them gives 0.
            If Flag.IndexOf("1") <> -1 Then
                _snmpVersion = 1
            ElseIf Flag.IndexOf("2") <> -1 Then
                _snmpVersion = 2
            ElseIf Flag.IndexOf("3") <> -1 Then
                _snmpVersion = 3
            Else
                _snmpVersion = 0
            End If
            If Flag.IndexOf("L") <> -1 Then bLocalisation = True
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Orders two products by UniqueID with String.Compare, which is culture-sensitive and
    ''' case-sensitive. Its signature fits Comparison(Of C_Produit).
    ''' </summary>
    Public Function Compare(ByVal x As C_Produit, ByVal y As C_Produit) As Integer

        Return String.Compare(x.UniqueID, y.UniqueID)

    End Function

End Class

'----------------------------------------------------------------------------------------------------
'   Variables globales
'----------------------------------------------------------------------------------------------------
Public Module ProduitReseauGlobal
    ''' <summary>
    ''' Enable is 1 here, but in TypeEnable below Disable is 1, so the two enums cannot be swapped
    ''' by numeric value.
    ''' </summary>
    Public Enum TypeStatus
        Enable = 1
        Disable
    End Enum
    Public Enum TypeEnable
        Disable = 1
        Enable
    End Enum
    Public Enum TypeSecurity
        None = 1
        Wep
        wpa_wpa2_psk
        wpa_wpa2
        sae
    End Enum
    Public Enum TypeWpa
        Wpa = 1
        Wpa2
        Mixed
    End Enum
    ''' <summary>
    ''' b_only to a_only take the values 1 to 4. n_g and n_bg are fixed at 10 and 11, so n_a follows
    ''' as 12, and ac is fixed at 16.
    ''' </summary>
    Public Enum TypeWifiBand
        b_only = 1
        g_only
        mixed_b_g
        a_only
        n_g = 10
        n_bg = 11
        n_a
        ac = 16
    End Enum
    ''' <summary>
    ''' InfraClient, AccessPoint and AdHoc follow Aucun as 1, 2 and 3. No member has the value 4 or
    ''' 5.
    ''' </summary>
    Public Enum TypeRole
        Aucun = 0
        InfraClient
        AccessPoint
        AdHoc
        Mesh = 6       '   propre au firmwre WLg-DG Cube 11
        Repeater = 7   '  "   "
        AccessPointIsolated = 8  ' propre au Firmware WlN v1.02 
    End Enum

    ''' <summary>
    ''' Shared resource lookup for the "ProduitReseau.ResProduit" resources embedded in the assembly
    ''' that holds this module.
    ''' </summary>
    Public LocRM As New System.Resources.ResourceManager("ProduitReseau.ResProduit", GetType(ProduitReseauGlobal).Assembly)

End Module
'----------------------------------------------------------------------------------------------------
'   C_Produits
'
'   Description :
'   Classe representant une liste C_Produit 
'----------------------------------------------------------------------------------------------------
Public Class C_Produits
    Inherits List(Of C_Produit)
    ''' <summary>
    ''' One frame object is reused throughout. _Discover writes the header fields it needs before
    ''' each send, SetBytes overwrites them from a raw buffer, and GetMethod reads whatever is
    ''' loaded last.
    ''' </summary>
    Private _FrameBuilder As C_Udap
    Private _localIP As System.Net.IPAddress
    Private _localPort As UInt16
    ''' <summary>
    ''' A new socket is created on each discovery. The receiver thread reads from it, StopReceive
    ''' closes it, and _Discover disposes it at the end, so after a discovery SocketSource returns a
    ''' disposed socket.
    ''' </summary>
    Private _s As Socket
    ''' <summary>
    ''' The value is in milliseconds. It sets both the listening window of a discovery and the
    ''' TimeOutGetIP given to each product by GetIP.
    ''' </summary>
    Private _TimeOutDiscover As Integer
    Private _adresseBroadcast As IPAddress = IPAddress.Broadcast
    ''' <summary>
    ''' Set by InitReceive and ended by StopReceive, within one _Discover call.
    ''' </summary>
    Private receivingThread As Thread
    Public Property LocalIP() As IPAddress
        Get
            Return _localIP
        End Get
        Set(ByVal Value As IPAddress)
            _localIP = Value
        End Set
    End Property
    Public Property AdresseBroadcast() As IPAddress
        Get
            Return _adresseBroadcast
        End Get
        Set(ByVal Value As IPAddress)
            _adresseBroadcast = Value
        End Set
    End Property
    Public Property LocalPort() As UInt16
        Get
            Return _localPort
        End Get
        Set(ByVal Value As UInt16)
            _localPort = Value
        End Set
    End Property
    Public Property SocketSource() As Socket
        Get
            Return _s
        End Get
        Set(ByVal Value As Socket)
            _s = Value
        End Set
    End Property
    Public Property TimeOutDiscover() As Integer
        Get
            Return _TimeOutDiscover
        End Get
        Set(ByVal Value As Integer)
            _TimeOutDiscover = Value
        End Set
    End Property
    ''' <summary>
    ''' Random.Next excludes its upper bound, so the port starts between 11000 and 11998. _Discover
    ''' replaces it with the GetFreePort result before sending.
    ''' </summary>
    Public Sub New()
        Dim rnd As New Random
        _FrameBuilder = New C_Udap()
        _TimeOutDiscover = 250
        _localPort = rnd.Next(11000, 11999)
    End Sub
    ''' <summary>
    ''' Same as the parameterless constructor but also stores the local address, so Discover() can
    ''' be called without an argument.
    ''' </summary>
    Public Sub New(ByVal IPlocal As IPAddress)
        Dim rnd As New Random
        _FrameBuilder = New C_Udap()
        _localIP = IPlocal
        _TimeOutDiscover = 250
        _localPort = rnd.Next(11000, 11999)
    End Sub

    '----------------------------------------------------------------------------------------------------
    '   Discover
    '
    '   Description :
    '   Recherche des equipement sur le reseau
    '----------------------------------------------------------------------------------------------------
    Public Function Discover() As Integer
        ' Relies on LocalIP already being set. If it is Nothing, _localIP.ToString throws inside
        ' _Discover, the error is logged and the current list count is returned.
        Return _Discover()
    End Function
    ''' <summary>
    ''' Stores the address first, because both the outgoing frame and every product created from a
    ''' reply take their local IP from _localIP.
    ''' </summary>
    Public Function Discover(ByVal LocalIP As IPAddress) As Integer
        _localIP = LocalIP
        Return _Discover()
    End Function
    '----------------------------------------------------------------------------------------------------
    '   GetIP
    '
    '   Description :
    '   recupere les IP valides
    '   out nombre d'ip valide
    '----------------------------------------------------------------------------------------------------

    Public Function GetIP() As Integer
        ' Only probes products already in the list, so it returns 0 unless a discovery has added
        ' some.
        Return _GetIP()

    End Function
    ''' <summary>
    ''' Loads a raw frame into the shared frame builder, so that a following GetMethod reports its
    ''' method number.
    ''' </summary>
    Public Sub SetBytes(ByVal Buffer As Byte())
        Dim BuffUdap(19) As Byte
        ' BuffUcp gets Length - 20 elements (its upper bound is Length - 21). A 64-byte buffer
        ' splits into a 20-byte UDAP header and a 44-byte UCP part. A buffer shorter than 20
        ' bytes throws.
        Dim BuffUcp(Buffer.Length - 21) As Byte
        Dim Count As Integer = Buffer.Length

        ' The first 20 bytes feed the UDAP header and the rest feed the UCP part.
        Array.Copy(Buffer, 0, BuffUdap, 0, 20)
        _FrameBuilder.UdapDatagram.SetBytes(BuffUdap)

        Array.Copy(Buffer, 20, BuffUcp, 0, Count - 20)
        _FrameBuilder.UcpDatagram.SetBytes(BuffUcp)
    End Sub
    ''' <summary>
    ''' Reports the method number of whatever the frame builder holds last: a frame loaded by
    ''' SetBytes, or the discovery request that _Discover built.
    ''' </summary>
    Public Function GetMethod() As Integer
        Return _FrameBuilder.UcpDatagram.MethodeNumber
    End Function
#Region "Private"
    '-----------------------------------------------------------------
    '   traitement receive message udap
    '-----------------------------------------------------------------
    Private Function _Discover() As Integer
        Dim Dest As IPEndPoint
        Dim Buffer() As Byte
        Dim bPortAvailable As Boolean
        '--------------------------------------------------
        ' constitution trame udap
        '--------------------------------------------------

        Try
            _s = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' The port chosen here is written into the frame as the source port, which tells
            ' devices where to reply.
            _localPort = _FrameBuilder.GetFreePort(_s, _localIP, C_Udap.listenPort, bPortAvailable)       'Affectation automatique du premier port libre
            ' Broadcast must be enabled before SendTo to AdresseBroadcast, or the send
            ' fails with a SocketException.
            _s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, True)        'Socket en mode broadcast

            ' The destination address is raw, empty and flagged as broadcast, while the source
            ' carries the local IP and port for replies.
            _FrameBuilder.UdapDatagram.setDestinationAddress(UdapDatagram.AdrEncoding.RAW, "", 0, True)
            _FrameBuilder.UdapDatagram.setSourceAddress(UdapDatagram.AdrEncoding.UDP, _localIP.ToString, _localPort)
            _FrameBuilder.UdapDatagram.setSequenceNumber(0)
            _FrameBuilder.UdapDatagram.setType(C_Udap.UDAP_TYPE_UCP)
            ' Flags, interface class and DISCOVER method make up the request. MessageReceived
            ' keeps only replies that carry the same method number.
            _FrameBuilder.UcpDatagram.Flags = 255
            _FrameBuilder.UcpDatagram.InterfaceClassNumber = &H10001UI
            _FrameBuilder.UcpDatagram.MethodeNumber = C_Udap.UCP_METHOD_DISCOVER
            Buffer = _FrameBuilder.getBytes
            '-------------------------------------------------------------
            'Cree l'objet IPEndpoint (mode broadcast pour emission)
            '-------------------------------------------------------------
            Try
                Dest = New IPEndPoint(_adresseBroadcast, C_Udap.UDAP_DEFAULT_PORT)
                ' The request is sent once, with no retransmission.
                _s.SendTo(Buffer, Dest)   'Emission broadcast udap

                ' The listening window lasts TimeOutDiscover milliseconds after the send.
                ' StopReceive then closes the socket, so later replies are never added.
                InitReceive()
                Thread.Sleep(_TimeOutDiscover)
                StopReceive()

            Catch ex As Exception
                ' Send and receive failures are logged here and the socket is still disposed in
                ' the Finally block.
                Util.C_LogFile.Log(1, ex.Message)
            End Try

        Catch ex As Exception
            _s.Close()
            Util.C_LogFile.Log(1, ex.Message)
        Finally
            _s.Dispose()
        End Try
        Return Count
    End Function
    Private Sub InitReceive()
        ' A background thread does not keep the process alive on its own.
        Dim ts As New System.Threading.ThreadStart(AddressOf Receiver)
        receivingThread = New Thread(ts)
        receivingThread.IsBackground = True
        receivingThread.Start()
    End Sub

    ''' <summary>
    ''' The receiver loop has no exit condition, so Abort is what ends it. Closing the socket also
    ''' ends any pending Receive.
    ''' </summary>
    Private Sub StopReceive()
        receivingThread.Abort()
        _s.Close()
    End Sub
    ''' <summary>
    ''' Each datagram is read into the same 1501-byte array and parsed on this thread through the
    ''' delegate before the next Receive. Exceptions are written to the console and the loop goes
    ''' on. Ret is not used, so the whole array is parsed, and bytes past the datagram's length are
    ''' zeros or left over from an earlier, longer datagram.
    ''' </summary>
    Private Sub Receiver()
        Dim DataReceive(1500) As Byte
        Dim Ret As Integer
        Dim callback As MyMsg

        callback = AddressOf MessageReceived
        Do
            Try
                Ret = _s.Receive(DataReceive)
                callback.Invoke(DataReceive)

            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        Loop


    End Sub
    Public Delegate Sub MyMsg(ByVal DataReceive() As Byte)
    ''' <summary>
    ''' Runs on the receiver thread and appends to this list while the discovering thread sleeps.
    ''' Nothing here locks the list.
    ''' </summary>
    Private Sub MessageReceived(ByVal DataReceive() As Byte)
        Dim UniqueID As String
        Dim bStrReturn As String = ""
        Dim p As C_Produit
        Dim FrameUdap As New C_Udap

        FrameUdap.setBytes(DataReceive)

        If FrameUdap.UcpDatagram.MethodeNumber = C_Udap.UCP_METHOD_DISCOVER AndAlso _
           ((FrameUdap.UdapDatagram.AdresseDestination = _localIP.ToString Or FrameUdap.UdapDatagram.AdresseDestination = "127.0.1.1") _
           And FrameUdap.UdapDatagram.MACAdresseSource <> "") Then
            p = New C_Produit
            p.IpLocal = _localIP
            p.AdresseBroadcast = _adresseBroadcast
            p.MacAddress = FrameUdap.UdapDatagram.MACAdresseSource
            p.DeviceName = FrameUdap.UcpDatagram.getDeviceName
            ' A reply whose device name is blank after trimming is dropped without adding a
            ' product.
            If p.DeviceName.Trim <> "" Then
                p.CanUdap = True
                p.Arguments = FrameUdap.UcpDatagram.Arguments
                ' The arguments are kept raw on the product and are also handed to
                ' TraiteArguments.
                p.TraiteArguments(FrameUdap.UcpDatagram.Arguments)
                UniqueID = p.MacAddress
                If UniqueID <> String.Empty Then
                    ' The ID is the MAC address with colons and spaces removed, so
                    ' "00:1A:2B:3C:4D:5E" becomes "001A2B3C4D5E". If a product with that ID is
                    ' already listed, the first object stays and the new reply is discarded
                    ' without updating it.
                    bStrReturn = UniqueID.Replace(":", "")
                    p.UniqueID = bStrReturn.Replace(" ", "")
                    For Each prdt As C_Produit In Me
                        If prdt.UniqueID = p.UniqueID Then Exit Sub
                    Next
                    Me.Add(p)
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Each product gets up to three GetIP attempts, each with TimeOutDiscover as its timeout, and
    ''' the first success marks it valid and counts it. For example, with 5 products of which 3
    ''' answer, the result is 3. An exception marks the product invalid and moves on to the next
    ''' product without further attempts.
    ''' </summary>
    Private Function _GetIP() As Integer
        Dim Retour As Integer

        For Each p As C_Produit In Me
            Try
                ' The flag is reset first, so validity left over from an earlier run never counts.
                p.bIpValide = False
                p.TimeOutGetIP = _TimeOutDiscover
                For i As Integer = 1 To 3
                    If p.GetIP() Then
                        p.bIpValide = True
                        Retour = Retour + 1
                        Exit For
                    End If
                Next
            Catch ex As Exception
                p.bIpValide = False

            End Try

        Next
        Return Retour
    End Function

#End Region
End Class
'----------------------------------------------------------------------------------------------------
'   Catalogue 
'----------------------------------------------------------------------------------------------------
Public Class C_ElementCatalogue
    ''' <summary>
    ''' Plain record for one catalogue entry. The parameterless constructor leaves the strings as
    ''' Nothing and the counts at 0.
    ''' </summary>
    Private _nom As String
    Private _numero As Integer
    Private _cptradio As Integer
    Private _cptlan As Integer
    Private _gamme As String
    Private _photo As String
    Private _bGps As Boolean
    Public Property Nom() As String
        Get
            Return _nom
        End Get
        Set(ByVal Value As String)
            _nom = Value
        End Set
    End Property
    Public Property Numero() As Integer
        Get
            Return _numero
        End Get
        Set(ByVal Value As Integer)
            _numero = Value
        End Set
    End Property
    Public Property CptRadio() As Integer
        Get
            Return _cptradio
        End Get
        Set(ByVal Value As Integer)
            _cptradio = Value
        End Set
    End Property
    Public Property CptLan() As Integer
        Get
            Return _cptlan
        End Get
        Set(ByVal Value As Integer)
            _cptlan = Value
        End Set
    End Property
    Public Property Gamme() As String
        Get
            Return _gamme
        End Get
        Set(ByVal Value As String)
            _gamme = Value
        End Set
    End Property
    Public Property Photo() As String
        Get
            Return _photo
        End Get
        Set(ByVal Value As String)
            _photo = Value
        End Set
    End Property
    Public Property Gps() As Boolean
        Get
            Return _bGps
        End Get
        Set(ByVal Value As Boolean)
            _bGps = Value
        End Set
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Values are stored exactly as given, and Gps defaults to False.
    ''' </summary>
    Public Sub New(ByVal NomProduit As String, ByVal NumeroProduit As Integer, ByVal CptRadio As Integer, ByVal CptLan As Integer, ByVal Gamme As String, ByVal Photo As String, Optional ByVal Gps As Boolean = False)
        _nom = NomProduit
        _numero = NumeroProduit
        _cptradio = CptRadio
        _cptlan = CptLan
        _gamme = Gamme
        _photo = Photo
        _bGps = Gps
    End Sub

End Class
'----------------------------------------------------------------------------------------------------
'   catalogue 
'----------------------------------------------------------------------------------------------------
Public Class C_Catalogue
    Inherits List(Of C_ElementCatalogue)
    ''' <summary>
    ''' A fixed table, kept in insertion order. Numbers are unique but skip 20, 21 and 93 to 99.
    ''' Some names repeat (wlg-aboard-n, RailBox-22AY, RailBox-B-55A0), so a lookup by name finds
    ''' the entry added first. Only numbers 91 and 108 have Gps set to True.
    ''' </summary>
    Public Sub New()
        ' Entry 0 has zero radio and LAN counts and an empty range and photo.
        Me.Add(New C_ElementCatalogue("Emergency upgrade", 0, 0, 0, "", "", False))
        Me.Add(New C_ElementCatalogue("wlg-link", 1, 1, 1, "g", "WLg_LINK", False))
        Me.Add(New C_ElementCatalogue("wlg-aboard-n", 2, 1, 1, "g", "WLg_ABOARD", False))
        Me.Add(New C_ElementCatalogue("wlg-link-v2", 3, 1, 1, "g", "WLg_LINK", False))
        Me.Add(New C_ElementCatalogue("wlg-aboard-n", 4, 1, 1, "g", "WLg_ABOARD", False))
        Me.Add(New C_ElementCatalogue("wlg-Switch", 5, 1, 1, "g", "WLg_SWITCH", False))
        Me.Add(New C_ElementCatalogue("wlg-dongle-oem", 6, 1, 1, "g", "WLg_DONGLE_OEM", False))
        Me.Add(New C_ElementCatalogue("wlg-dongle", 7, 1, 1, "g", "WLg_DONGLE", False))
        Me.Add(New C_ElementCatalogue("msw-aboard", 8, 1, 1, "g", "", False))
        Me.Add(New C_ElementCatalogue("wlg-xroad-n", 9, 1, 1, "g", "WLg_xROAD_N", False))
        Me.Add(New C_ElementCatalogue("wlg-xroad-s", 10, 1, 1, "g", "WLg_xROAD_S", False))
        Me.Add(New C_ElementCatalogue("wlg-ida-n", 11, 1, 1, "g", "WLg_IDA_N", False))
        Me.Add(New C_ElementCatalogue("wlg-ida-s", 12, 1, 0, "g", "WLg_IDA_S", False))
        Me.Add(New C_ElementCatalogue("wlg-xroad-np", 13, 1, 1, "g", "WLg_xROAD_N", False))
        Me.Add(New C_ElementCatalogue("wlg-ida-np", 14, 1, 1, "g", "WLg_IDA_N", False))
        Me.Add(New C_ElementCatalogue("wl-xr900-n", 15, 1, 1, "g", "", False))
        Me.Add(New C_ElementCatalogue("wl-xr900-np", 16, 1, 1, "g", "", False))
        Me.Add(New C_ElementCatalogue("wl-xr900-s", 17, 1, 1, "g", "", False))
        Me.Add(New C_ElementCatalogue("m340-wc", 18, 1, 1, "g", "", False))
        Me.Add(New C_ElementCatalogue("wlg-aboard-npi-v3", 19, 1, 1, "g", "WLg_ABOARD", False))

        Me.Add(New C_ElementCatalogue("wln-aboard", 22, 1, 1, "n", "WLn_ABOARD", False))
        Me.Add(New C_ElementCatalogue("wln-aboard-n", 23, 1, 1, "n", "WLn_ABOARD", False))
        Me.Add(New C_ElementCatalogue("wln-aboard-24", 24, 1, 1, "n", "WLn_ABOARD", False))
        Me.Add(New C_ElementCatalogue("wln-aboard-48", 25, 1, 1, "n", "WLn_ABOARD", False))
        Me.Add(New C_ElementCatalogue("wln-aboard-72", 26, 1, 1, "n", "WLn_ABOARD", False))
        Me.Add(New C_ElementCatalogue("wln-aboard-110", 27, 1, 1, "n", "WLn_ABOARD", False))
        Me.Add(New C_ElementCatalogue("wln-link-oem-rj", 28, 1, 1, "n", "WLn_LINK_OEM", False))
        Me.Add(New C_ElementCatalogue("wln-link-oem-ttl", 29, 1, 1, "n", "WLn_LINK_OEM", False))
        Me.Add(New C_ElementCatalogue("wln-xroad", 30, 1, 1, "n", "WLn_xROAD", False))
        Me.Add(New C_ElementCatalogue("wln-xroad-v2", 31, 1, 1, "n", "WLn_xROAD", False))
        Me.Add(New C_ElementCatalogue("wlg-link-v3", 32, 1, 1, "g", "WLg_LINK", False))
        Me.Add(New C_ElementCatalogue("wlg-4lan", 33, 1, 1, "g", "WLg_4LAN", False))
        Me.Add(New C_ElementCatalogue("air-track-s4", 34, 1, 1, "g", "AIRTRACK_S4", False))
        Me.Add(New C_ElementCatalogue("wln-railbox-1", 35, 1, 1, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("wln-railbox-1p", 36, 1, 1, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("wln-railbox-2", 37, 1, 1, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("wln-railbox-2p", 38, 1, 1, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("wlg-aboard-4n", 39, 1, 1, "g", "WLg-ABOARD", False))
        Me.Add(New C_ElementCatalogue("wln-railbox-3", 40, 1, 1, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("wln-railbox-3p", 41, 1, 1, "n", "railbox", False))

        Me.Add(New C_ElementCatalogue("wln-xroad-m12-4-v2", 42, 1, 1, "n", "WLn_xROAD", False))
        Me.Add(New C_ElementCatalogue("wln-xroad-ic1-v2", 43, 1, 1, "n", "WLn_xROAD", False))
        Me.Add(New C_ElementCatalogue("wln-link-oem-r-v2", 44, 1, 1, "n", "WLn_LINK_OEM", False))
        Me.Add(New C_ElementCatalogue("wln-link-oem-ttl-v2", 45, 1, 1, "n", "WLn_LINK_OEM", False))
        Me.Add(New C_ElementCatalogue("wln-railbox-1-ic2", 46, 1, 1, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("wln-railbox-2-ic2", 47, 1, 1, "n", "railbox", False))

        Me.Add(New C_ElementCatalogue("RailBox-22A0", 48, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-20A0", 49, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-11A0", 50, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-10A0", 51, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-22AY", 52, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-20AY", 53, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-11AY", 54, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-10AY", 55, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-22P0", 56, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-20P0", 57, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-11P0", 58, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-10P0", 59, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-21A0", 60, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-21AY", 61, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-10B0", 62, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-11B0", 63, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-20B0", 64, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-22B0", 65, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-21P0", 66, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-21B0", 67, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("Railtrack-333A0", 68, 3, 2, "n", "RailTrack", False))
        Me.Add(New C_ElementCatalogue("RailBox-11BY", 69, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("Railtrack-333AY", 70, 3, 2, "n", "RailTrack", False))
        Me.Add(New C_ElementCatalogue("Railtrack-333AP", 71, 3, 2, "n", "RailTrack", False))
        Me.Add(New C_ElementCatalogue("RailBox-22AY", 72, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-b-22B0", 73, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-b-22P0", 74, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-50A0", 75, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-50A0", 76, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-55A0", 77, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-55AY", 78, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-22A0", 79, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-11A0", 80, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-21A0", 81, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-20P0", 82, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-20A0", 83, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-20AY", 84, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("WLn-xROAD SE1", 85, 1, 1, "n", "WLn_xROAD", False))
        Me.Add(New C_ElementCatalogue("RailTrack/222AP", 86, 3, 2, "n", "RailTrack", False))
        Me.Add(New C_ElementCatalogue("RailTrack/555AP", 87, 3, 2, "n", "RailTrack", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-55A0", 88, 2, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-10A0", 89, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-10P0", 90, 1, 2, "n", "railbox", False))
        Me.Add(New C_ElementCatalogue("RailBox-B-24A0", 91, 1, 2, "n", "railbox", True))
        Me.Add(New C_ElementCatalogue("RailBox-B-11P0", 92, 2, 2, "n", "railbox", False))
        '---------------------------------------------------------------------------------------
        Me.Add(New C_ElementCatalogue("EmbedAir100/R", 100, 1, 1, "n", "EmbedAir100", False))
        Me.Add(New C_ElementCatalogue("EmbedAir100/K", 101, 1, 1, "n", "EmbedAir100", False))
        Me.Add(New C_ElementCatalogue("EmbedAir100/T", 102, 1, 1, "n", "EmbedAir100", False))
        Me.Add(New C_ElementCatalogue("EmbedAir1000/R2", 103, 2, 1, "n", "EmbedAir1000", False))
        Me.Add(New C_ElementCatalogue("EmbedAir1000/T2", 104, 2, 1, "n", "EmbedAir1000", False))
        Me.Add(New C_ElementCatalogue("AirLink", 105, 1, 1, "n", "AirLink", False))
        Me.Add(New C_ElementCatalogue("AirBox/10", 106, 1, 1, "n", "AirBox", False))
        Me.Add(New C_ElementCatalogue("AirBox/12", 107, 2, 1, "n", "AirBox", False))
        Me.Add(New C_ElementCatalogue("AirBox/14", 108, 2, 1, "n", "AirBox", True))
        Me.Add(New C_ElementCatalogue("RailTrack/222A0", 109, 3, 2, "n", "RailTrack", False))
        Me.Add(New C_ElementCatalogue("RuggedAir/1A", 110, 1, 1, "n", "RuggedAir", False))
        Me.Add(New C_ElementCatalogue("RuggedAir/2B", 111, 1, 1, "n", "RuggedAir", False))
        Me.Add(New C_ElementCatalogue("AirLink V2", 112, 1, 1, "n", "AirLink", False))
        '---------------------------------------------------------------------------------------

    End Sub
    ''' <summary>
    ''' Linear scan that returns the entry with that number, or Nothing. Since the table's numbers
    ''' are unique, at most one entry can match.
    ''' </summary>
    Public Function Cherche(ByVal NumeroProduit As Integer) As C_ElementCatalogue
        For Each elem As C_ElementCatalogue In Me
            If elem.Numero = NumeroProduit Then Return elem
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The name is matched as given or with every hyphen turned into a slash, exactly and
    ''' case-sensitively. So "AirBox-10" finds "AirBox/10" and "wlg-link" finds "wlg-link". A
    ''' Nothing name throws.
    ''' </summary>
    Public Function Cherche(ByVal NomProduit As String) As C_ElementCatalogue
        Dim Nom1 As String = NomProduit.Replace("-", "/")
        For Each item As C_ElementCatalogue In Me
            ' The scan stops at the first match, so "RailBox-B-55A0" returns entry 77, never entry
            ' 88.
            If item.Nom = NomProduit OrElse item.Nom = Nom1 Then Return item
        Next
        Return Nothing
    End Function
End Class

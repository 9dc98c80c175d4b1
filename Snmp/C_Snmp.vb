' Wraps SnmpSharpNet to read and write values on SNMP agents over v1, v2c and v3, read whole
' tables, send and fetch configuration data in chunks, and receive traps. Request methods take the
' host and usually the version, timeout and retry on each call. Community strings, v3 credentials,
' the last reply list (Result) and the error holder (Erreur) are shared instance state, so a
' caller reads Result or Erreur right after the call that filled them. Writers such as
' SetSysLocation follow a successful set with SaveAndApplyConfig. Upload and Download run a
' transfer handshake through GetSnmp and SetSnmp on the transfer OIDs and report progress through
' events. The trap receiver re-arms an asynchronous UDP receive after each datagram and raises
' EventTrap on the thread of the form given to InitializeReceiver.
Imports System.IO
Imports System.Windows.Forms
Imports SnmpSharpNet
Imports AllanorErreur

Public Class C_Snmp

#Region "Energiz Oids"
    '#####################################################################################################
    '#                                                                                                   #
    '#                                              MIB 2 OIDs                                           #
    '#                                                                                                   #
    '#####################################################################################################
    Public Const OID_SYSDESCR As String = "1.3.6.1.2.1.1.1.0"
    Public Const OID_SYSUPTIME As String = "1.3.6.1.2.1.1.3.0"
    ''' <summary>
    ''' Written as an OctetString by SetSysLocation, which then saves and applies the configuration
    ''' on the device.
    ''' </summary>
    Public Const OID_SYSLOCATION As String = "1.3.6.1.2.1.1.6.0"
    ''' <summary>
    ''' Column 6 of the standard interface table at instance 2, and the next constant is the same
    ''' column at instance 1; OID_G_UNIQUE_ID_ETHERNET and OID_G_UNIQUE_ID_SERIE repeat these two
    ''' strings.
    ''' </summary>
    Public Const OID_MAC_ADDRESS As String = "1.3.6.1.2.1.2.2.1.6.2"
    Public Const OID_MAC_ADDRESS_S As String = "1.3.6.1.2.1.2.2.1.6.1"
    Public Const OID_MAC_TYPE As String = "1.3.6.1.2.1.2.2.1.3.1"

    '#####################################################################################################
    '#                                                                                                   #
    '#                                              Energiz Common OIDs                                  #
    '#                                                                                                   #
    '#####################################################################################################
    Public Const OID_INTERNAL_SERIAL As String = "1.3.6.1.4.1.28097.12.0"
    Public Const OID_PRODUCT_CODE As String = "1.3.6.1.4.1.28097.3.0"
    ''' <summary>
    ''' OID_WIFI_SSID and OID_WLAN_TABLE_SSID are the same string, column 2 of the table rooted at
    ''' OID_WLAN_TABLE; they carry no instance suffix, so a Get on a cell needs a row index
    ''' appended.
    ''' </summary>
    Public Const OID_WIFI_SSID As String = "1.3.6.1.4.1.28097.7.2.1.2"
    Public Const OID_WIFI_BRIDGE_RSSI As String = "1.3.6.1.4.1.28097.1.1.2.5.0"
    '#####################################################################################################
    '#                                                                                                   #
    '#                                              Energiz Wifi OIDs                                    #
    '#                                                                                                   #
    '#####################################################################################################
    Public Const OID_WLAN_TABLE_NPEERS As String = "1.3.6.1.4.1.28097.7.2.1.11" 'ifWlanTableNPeers__1


    Public Const OID_WIFI_MODE As String = "1.3.6.1.4.1.28097.1.1.1.2.0"
    Public Const OID_WIFI_802 As String = "1.3.6.1.4.1.28097.1.1.1.4.0"

    Public Const OID_WIFI_TXPOWER As String = "1.3.6.1.4.1.28097.1.1.1.7.0"
    Public Const OID_WPA_VERSION As String = "1.3.6.1.4.1.28097.1.1.1.9.3.4.0"
    Public Const OID_WIFI_REGION As String = "1.3.6.1.4.1.28097.1.1.1.8.0"
    Public Const OID_WIFI_ANTENNA As String = "1.3.6.1.4.1.28097.1.1.1.10.0"
    Public Const OID_WIFI_TXRATE As String = "1.3.6.1.4.1.28097.1.1.1.11.0"
    Public Const OID_WPA_CIPHER As String = "1.3.6.1.4.1.28097.1.1.1.9.3.5.0"
    Public Const OID_WPA_RADIUS_MAC As String = "1.3.6.1.4.1.28097.1.1.1.9.3.2.5.0"
    Public Const OID_WEP_KEYLEN As String = "1.3.6.1.4.1.28097.1.1.1.9.2.1.0"



    '#####################################################################################################
    '#                                                                                                   #
    '#                                              Energiz W-Lan OIDs                                   #
    '#                                                                                                   #
    '#####################################################################################################
    Public Const OID_WLAN_TABLE As String = "1.3.6.1.4.1.28097.7.2.1"
    ''' <summary>
    ''' Column OIDs of the table rooted at OID_WLAN_TABLE: the last arc is the column number and a
    ''' cell is addressed by appending the row index, the Oid.column.index form that GetQuickTable
    ''' builds.
    ''' </summary>
    Public Const OID_WLAN_TABLE_SSID As String = "1.3.6.1.4.1.28097.7.2.1.2"
    Public Const OID_WLAN_TABLE_ROLE As String = "1.3.6.1.4.1.28097.7.2.1.3"
    Public Const OID_WLAN_TABLE_BAND As String = "1.3.6.1.4.1.28097.7.2.1.4"
    Public Const OID_WLAN_TABLE_CHANNEL As String = "1.3.6.1.4.1.28097.7.2.1.5"
    Public Const OID_WLAN_TABLE_FREQ As String = "1.3.6.1.4.1.28097.7.2.1.6"

    Public Const OID_WLAN_TABLE_ENABLE As String = "1.3.6.1.4.1.28097.7.2.1.7"
    Public Const OID_WLAN_TABLE_PHYINDEX As String = "1.3.6.1.4.1.28097.7.2.1.8"
    Public Const OID_WLAN_TABLE_SECURITY As String = "1.3.6.1.4.1.28097.7.2.1.9"
    Public Const OID_WLAN_TABLE_WPA As String = "1.3.6.1.4.1.28097.7.2.1.10"
    Public Const OID_WLAN_TABLE_QUALITY As String = "1.3.6.1.4.1.28097.7.2.1.12"
    Public Const OID_WLAN_TABLE_BSSID As String = "1.3.6.1.4.1.28097.7.2.1.13"
    Public Const OID_WLAN_TABLE_STATE As String = "1.3.6.1.4.1.28097.7.2.1.14"
    Public Const OID_WLAN_TABLE_BEACON_SIGNAL As String = "1.3.6.1.4.1.28097.7.2.1.16"

    '#####################################################################################################
    '#                                                                                                   #
    '#                                              Energiz Radio OIDs                                   #
    '#                                                                                                   #
    '#####################################################################################################
    Public Const OID_RADIO_TABLE_INDEX As String = "1.3.6.1.4.1.28097.7.3.1.1"
    Public Const OID_RADIO_TABLE_NAME As String = "1.3.6.1.4.1.28097.7.3.1.2"
    Public Const OID_RADIO_TABLE_ENABLE As String = "1.3.6.1.4.1.28097.7.3.1.3"
    Public Const OID_WPA_PSK As String = "1.3.6.1.4.1.28097.1.1.1.9.3.1.1.0"

    '#####################################################################################################
    '#                                                                                                   #
    '#                                              Energiz Interface OIDs                               #
    '#                                                                                                   #
    '#####################################################################################################
    'Interface Table 
    Public Const OID_INTERFACE_TABLE As String = "1.3.6.1.2.1.2.2.1"
    ''' <summary>
    ''' Passed as CptLigne to GetQuickTable by SetSSID: GetQuickTable requests column numbers 1 up
    ''' to this count for every row it finds, so 8 asks for columns 1 to 8 of the interface table.
    ''' </summary>
    Public Const CPT_INTERFACE_TABLE_TAILLE As Integer = 8
    ' LAN
    Public Const OID_LAN_IPADDRMODE As String = "1.3.6.1.4.1.28097.1.5.1.0"
    Public Const OID_LAN_IPADDR As String = "1.3.6.1.4.1.28097.1.5.2.0"
    Public Const OID_LAN_SUBNETMASK As String = "1.3.6.1.4.1.28097.1.5.3.0"
    Public Const OID_LAN_GATEWAY As String = "1.3.6.1.4.1.28097.1.5.4.0"

#End Region

#Region "Nexxt Oids"
    ' New Adrress mngt
    '
    Public Const OID_N_UNIQUE_ID As String = "1.3.6.1.4.1.28097.2.1.0"
    Public Const OID_N_INTERNAL_SERIAL As String = "1.3.6.1.4.1.28097.2.2.0"
    ''' <summary>
    ''' The addressing OIDs in this group share one fixed instance suffix after their column arc, so
    ''' they are used as complete OIDs with nothing appended.
    ''' </summary>
    Public Const OID_N_ADDR_MODE As String = "1.3.6.1.4.1.28097.8.1.1.1.3.3.108.97.110"
    Public Const OID_N_IP_ADDRESS As String = "1.3.6.1.4.1.28097.8.1.1.1.4.3.108.97.110"
    Public Const OID_N_SUBNET_MASK As String = "1.3.6.1.4.1.28097.8.1.1.1.5.3.108.97.110"
    Public Const OID_N_GATEWAY As String = "1.3.6.1.4.1.28097.8.1.1.1.9.3.108.97.110"
    ''' <summary>
    ''' Same string as OID_N_UNIQUE_ID, so both names read the same object.
    ''' </summary>
    Public Const OID_N_MAC_ADDRESS As String = "1.3.6.1.4.1.28097.2.1.0"
#End Region


#Region "Ancienne release"
    Public Const OID_STATUS_IFWLAN_TABLE As String = "1.3.6.1.4.1.28097.7.2.1"
    ''' <summary>
    ''' Each CPT_..._TAILLE constant pairs a table root with a count in the form the table readers
    ''' take as CptLigne: the number of column numbers, from 1 up, requested per row.
    ''' </summary>
    Public Const CPT_STATUS_IFWLAN_TABLE_TAILLE As Integer = 21

    Public Const OID_STATUS_PHY_WIFI_TABLE As String = "1.3.6.1.4.1.28097.7.3.1"
    Public Const CPT_STATUS_PHY_WIFI_TABLE_TAILLE As Integer = 8

    Public Const OID_STATUS_PHY_LAN_TABLE As String = "1.3.6.1.4.1.28097.7.10.1"
    Public Const CPT_STATUS_PHY_LAN_TABLE_TAILLE As Integer = 4
    '---------
    Public Const OID_CONFIG_IP_SUBNET_TABLE As String = "1.3.6.1.4.1.28097.8.1.1.1.1"

    Public Const CPT_CONFIG_IP_SUBNET_TABLE_TAILLE As Integer = 11

    Public Const OID_ASSOCIATION_TABLE As String = "1.3.6.1.4.1.28097.7.9.1"
    Public Const CPT_ASSOCIATION_TABLE_TAILLE As Integer = 8

    Public Const OID_VOISIN_TABLE As String = "1.3.6.1.4.1.28097.7.11.1"
    Public Const CPT_VOISIN_TABLE_TAILLE As Integer = 14
    '------
    Public Const OID_STATUS_IP_SUBNET_TABLE As String = "1.3.6.1.4.1.28097.7.1.1"
    Public Const CPT_STATUS_IP_SUBNET_TABLE_TAILLE As Integer = 10
    '------------------
    '   AP
    '------
    Public Const OID_CONFIG_AP_TABLE As String = "1.3.6.1.4.1.28097.8.3.4.1"
    Public Const CPT_CONFIG_AP_TABLE_TAILLE As Integer = 18
    '---------------------
    ' Sta
    '----------
    Public Const OID_CONFIG_STA_TABLE As String = "1.3.6.1.4.1.28097.8.3.3.1"
    Public Const CPT_CONFIG_STA_TABLE_TAILLE As Integer = 22

    '------
    '   Mesh
    '-------
    Public Const OID_CONFIG_MESH_TABLE As String = "1.3.6.1.4.1.28097.8.3.5.1"
    Public Const CPT_CONFIG_MESH_TABLE_TAILLE As Integer = 15
    '------------
    Public Const OID_CONFIG_PHY_WIFI_TABLE As String = "1.3.6.1.4.1.28097.8.2.1.1"
    Public Const CPT_CONFIG_PHY_WIFI_TABLE As Integer = 8
    '------------
    Public Const OID_CONFIG_HASH As String = "1.3.6.1.4.1.28097.1.2.7.0"
    Public Const OID_TRACKING As String = "1.3.6.1.4.1.28097.1.2.9.0"
#End Region

#Region "Truez Oids"

    Public Const OID_G_UNIQUE_ID_ETHERNET As String = "1.3.6.1.2.1.2.2.1.6.2"
    Public Const OID_G_UNIQUE_ID_SERIE As String = "1.3.6.1.2.1.2.2.1.6.1"

    ''' <summary>
    ''' SetSSID writes the SSID to this OID exactly as written here, with no instance suffix, for
    ''' gamme "g".
    ''' </summary>
    Public Const OID_G_WIFI_SSID As String = "1.3.6.1.4.1.28097.1.1.1.1"


    ' Wifi Mode (AP, Client, Repeater, Mesh)
    Public Const OID_G_WIFI_MODE As String = "1.3.6.1.4.1.28097.1.1.1.2"
    ' WIFI Canal
    Public Const OID_G_WIFI_CANAL As String = "1.3.6.1.4.1.28097.1.1.1.3"

    ' Wifi Band (Wifi A:2.4GHz ou B/G:5GHz + Superag)
    Public Const OID_G_WIFI_BAND As String = "1.3.6.1.4.1.28097.1.1.1.4"
    ''' <summary>
    ''' The enumerations in this region list integer codes for the neighbouring OIDs; only
    ''' CONFIG_SAVE, CONFIG_APPLY, CONFIG_RESET, TRANSFERT_ACTION and TRANSFERT_TYPE are sent by
    ''' code in this class, each wrapped in an Integer32.
    ''' </summary>
    Public Enum WLAN_BAND
        b_only = 1
        g_only = 2
        mixed_b_g = 3
        a_only = 4
        n_g = 10
        n_bg = 11
        n_a = 12
    End Enum

    ' type de chipset wifi, 
    Public Const OID_G_WIFI_SUPERAG As String = "1.3.6.1.4.1.28097.1.1.1.5"

    ' activation de l'interface
    Public Const OID_G_WIFI_ENABLE As String = "1.3.6.1.4.1.28097.1.1.1.6"
    Public Enum WLAN_ENABLE
        disable = 1
        enable = 2
    End Enum

    ' informations WLAN et WIFI
    Public Const OID_G_WIFI_SECURITY As String = "1.3.6.1.4.1.28097.1.1.1.9.1"
    Public Const OID_G_WIFI_BSSID As String = "1.3.6.1.4.1.28097.1.1.2.2" ' MAC addresse associé
    Public Const OID_G_WIFI_WLAN_STATE As String = "1.3.6.1.4.1.28097.1.1.2.1"
    Public Const OID_G_WIFI_SIGNAL_DBM As String = "1.3.6.1.4.1.28097.1.1.2.4" ' Niveau du signal en dBm
    Public Const OID_G_WIFI_SIGNAL_POURCENT As String = "1.3.6.1.4.1.28097.1.1.2.5" ' Niveua du signal en %
    Public Const OID_G_WIFI_WIRELESS_MODE As String = "1.3.6.1.4.1.28097.1.1.2.7"
    Public Const OID_G_WIFI_CLIENT_COUNT As String = "1.3.6.1.4.1.28097.1.1.3.3"

    ' Associated stations
    Public Const OID_G_ASSOCIATION_TABLE As String = "1.3.6.1.4.1.28097.1.1.3.1.1.1"
    Public Const CPT_G_ASSOCIATION_TABLE_TAILLE As Integer = 4

    ' Gestion de la cart réseau
    Public Const OID_G_ADDR_MODE As String = "1.3.6.1.4.1.28097.1.5.1.0"
    Public Const OID_G_IP_ADDRESS As String = "1.3.6.1.4.1.28097.1.5.2.0"
    Public Const OID_G_SUBNET_MASK As String = "1.3.6.1.4.1.28097.1.5.3.0"
    Public Const OID_G_GATEWAY As String = "1.3.6.1.4.1.28097.1.5.4.0"
    Public Const OID_G_WIFI_SECURITY_MODE As String = "1.3.6.1.4.1.28097.1.1.1.9.1.0" 'WPA state
    ''' <summary>
    ''' This and the next constant are the same strings as OID_WPA_VERSION and OID_WPA_PSK.
    ''' </summary>
    Public Const OID_G_WIFI_SECURITY_TYPEWPA As String = "1.3.6.1.4.1.28097.1.1.1.9.3.4.0"  'WPA, WPA2 or WPA Mixed
    Public Const OID_G_WIFI_SECURITY_WPAKEY As String = "1.3.6.1.4.1.28097.1.1.1.9.3.1.1.0" 'Pre Shared Key

    ' Idem Energiz
    Public Enum WLAN_MODE
        Station = 1
        AccessPoint = 2
    End Enum

    ' Gestion Admin
    Public Const OID_ADMIN_SAVE As String = "1.3.6.1.4.1.28097.1.2.5.0"
    ''' <summary>
    ''' Save written to OID_ADMIN_SAVE is the first step of SaveConfig and SaveAndApplyConfig.
    ''' </summary>
    Public Enum CONFIG_SAVE
        Save = 1
        SaveRequired = 2
        SaveNotRequired = 3
    End Enum
    ''' <summary>
    ''' Enable is written here after a successful save; SaveAndApplyConfig shows the order of the
    ''' steps.
    ''' </summary>
    Public Const OID_ADMIN_APPLY As String = "1.3.6.1.4.1.28097.1.2.6.0"
    Public Enum CONFIG_APPLY
        Disable = 1
        Enable = 2
    End Enum
    ''' <summary>
    ''' Reset is written only for gamme "g", as the last step of ApplyConfig and SaveAndApplyConfig.
    ''' </summary>
    Public Const OID_ADMIN_RESET As String = "1.3.6.1.4.1.28097.1.2.1.0"
    Public Enum CONFIG_RESET
        Reset = 1
    End Enum
    ''' <summary>
    ''' Transfer handshake used by Upload and Download: SESSION is read to open, SIZE gives the
    ''' block size, ACTION and TYPE choose direction and content, HASH carries the MD5 as lowercase
    ''' hex, PACKET the block number, CHUNCK the block data and RESULT the state polled before each
    ''' upload block.
    ''' </summary>
    Public Const OID_TRANSFERT_ACTION As String = "1.3.6.1.4.1.28097.1.2.8.1.0"
    Public Enum TRANSFERT_ACTION
        Upload = 1
        Download = 2

    End Enum
    Public Const OID_TRANSFERT_TYPE As String = "1.3.6.1.4.1.28097.1.2.8.2.0"
    Public Enum TRANSFERT_TYPE
        Config = 1
        Firmware = 2

    End Enum
    Public Const OID_TRANSFERT_SIZE As String = "1.3.6.1.4.1.28097.1.2.8.3.0"
    ''' <summary>
    ''' Upload writes the zero-based block number here before each block; Download reads it before
    ''' each chunk and treats a failed read as the end of the data.
    ''' </summary>
    Public Const OID_TRANSFERT_PACKET As String = "1.3.6.1.4.1.28097.1.2.8.4.0"
    Public Const OID_TRANSFERT_HASH As String = "1.3.6.1.4.1.28097.1.2.8.5.0"
    ''' <summary>
    ''' Upload writes each block as an OctetString of raw bytes; Download reads the value as text
    ''' and decodes it as pairs of hex digits.
    ''' </summary>
    Public Const OID_TRANSFERT_CHUNCK As String = "1.3.6.1.4.1.28097.1.2.8.6.0"
    ''' <summary>
    ''' Upload polls this before each block: 1 means send the next block, 3 ends the transfer as
    ''' failed, and any other value leads to another poll after a short pause.
    ''' </summary>
    Public Const OID_TRANSFERT_RESULT As String = "1.3.6.1.4.1.28097.1.2.8.7.0"
    Public Const OID_TRANSFERT_SESSION As String = "1.3.6.1.4.1.28097.1.2.8.8.0"
#End Region


#Region "Declaration"

#Region "Variables Privés"
    'Request Oids
    Private _requestOid As String()

    'Parametres
    ' Snmp V1 : Comunity
    Private _comunity As String = ""

    ' Snm v1 and v2  : Comunity READ 
    Private _comunity_read As String = ""

    ' Snmp v1 and v2 : Comunity WRITE
    Private _comunity_write As String = ""

    'Snmp v3 : Authentification and privacy
    Private _authPrivMode As Integer
    ''' <summary>
    ''' SNMPv3 credentials used by GetSnmp, GetMultipleSnmp and SetSnmp according to _authPrivMode:
    ''' 0 uses only _securityName, 1 adds the authentication secret, 2 adds the privacy secret as
    ''' well. The Get methods fix SHA1 and AES128, while SetSnmp passes _authenticationType and
    ''' _privacyType, so the two type fields affect sets only.
    ''' </summary>
    Private _securityName As String
    Private _authenticationValue As String
    Private _authenticationType As Integer
    Private _privacyValue As String
    Private _privacyType As Integer

    'IP and Port
    Private _hostaddress As String
    'Result
    Private _result As VbCollection

    'Parametres liés au Trap
    Private _socket As System.Net.Sockets.Socket
    ''' <summary>
    ''' Receive buffer and sender endpoint of the trap socket; RegisterReceiveOperation replaces
    ''' both before each receive and ReceiveCallback reads them when the datagram arrives.
    ''' </summary>
    Private _inbuffer As Byte()
    Private _peerIP As System.Net.IPEndPoint
    ''' <summary>
    ''' Form used by PostAsyncMessage to raise EventTrap on its UI thread; set by
    ''' InitializeReceiver, so traps cannot be delivered before that call.
    ''' </summary>
    Private _Myform As Form
    Private _MyListBox As ListBox

    ''' <summary>
    ''' Shared error holder: failures set Status to True and fill Description. The only place in
    ''' this class that sets Status back to False is RequestCallBack, so a caller that wants a
    ''' per-call error state resets it before calling.
    ''' </summary>
    Private _erreur As New C_Erreur

    ''' <summary>
    ''' Target of the last GetSmnpAsync call, kept so RequestCallBack can close it and HostAddress
    ''' can report its address.
    ''' </summary>
    Private _target As UdpTarget

    ''' <summary>
    ''' Chunk size in bytes for Upload and Download when the device's OID_TRANSFERT_SIZE cannot be
    ''' read.
    ''' </summary>
    Private _BlockSize As Integer = 1400

#End Region

#Region "Evènements"
    ''' <summary>
    ''' Transfer progress signals raised by Upload and Download on the caller's thread: Connected
    ''' with the total, Transferring after full blocks, TransferFinished on success and
    ''' TransferFailed with a message when a step fails.
    ''' </summary>
    Public Delegate Sub ConnectedHandler(ByVal BytesTotal As Integer)
    Public Delegate Sub TransferringHandler(ByVal BytesTransferred As Integer, ByVal BytesTotal As Integer)
    Public Delegate Sub TransferFailedHandler(ByVal ErrorMessage As String)
    Public Delegate Sub TransferFinishedHandler()

    Public Event Connected As ConnectedHandler
    Public Event Transferring As TransferringHandler
    Public Event TransferFailed As TransferFailedHandler
    Public Event TransferFinished As TransferFinishedHandler

    ''' <summary>
    ''' Raised through PostAsyncMessage for each trap, inform, invalid SNMPv2 packet or receive
    ''' error while the receiver runs; Args carries a header text and the varbinds, which are
    ''' Nothing for receive errors.
    ''' </summary>
    Public Event EventTrap(ByVal E As Object, ByVal Args As TrapEventArgs)

#End Region

#End Region

#Region "Declare Properties"
    'Config SNMP V1 
    Public Property Comunity() As String
        Get
            ' Only stored; the request methods send _comunity_read for reads and _comunity_write
            ' for sets.
            Return _comunity
        End Get
        Set(ByVal value As String)
            _comunity = value
        End Set
    End Property
    'Config SNMP V2
    Public Property Comunity_Read() As String
        Get
            ' Community sent by every v1 and v2c read: GetSnmp, GetMultipleSnmp, GetSmnpAsync and
            ' all the table readers.
            Return _comunity_read
        End Get
        Set(ByVal value As String)
            _comunity_read = value
        End Set
    End Property

    Public Property Comunity_Write() As String
        Get
            ' Community sent only by SetSnmp's v2c path.
            Return _comunity_write
        End Get
        Set(ByVal value As String)
            _comunity_write = value
        End Set
    End Property


    '   SNMP V3
    ' auth and priv config
    Public Property AuthPrivMode() As Integer
        Get
            ' Security level of every v3 request: 0 noAuthNoPriv, 1 authNoPriv, 2 authPriv. Any
            ' other value passes through the Select Case without setting a user on the discovered
            ' parameters.
            Return _authPrivMode
        End Get
        Set(ByVal value As Integer)
            _authPrivMode = value
        End Set
    End Property

    Public Property SecurityName() As String
        Get
            Return _securityName
        End Get
        Set(ByVal value As String)
            _securityName = value
        End Set
    End Property

    Public Property AuthenticationValue() As String
        Get
            Return _authenticationValue
        End Get
        Set(ByVal value As String)
            _authenticationValue = value
        End Set
    End Property

    Public Property AuthenticationType() As Integer
        Get
            ' Passed by SetSnmp only, as the digest argument of the v3 parameters; the Get methods
            ' use SHA1 whatever it holds.
            Return _authenticationType
        End Get
        Set(ByVal value As Integer)
            _authenticationType = value
        End Set
    End Property

    Public Property PrivacyValue() As String
        Get
            Return _privacyValue
        End Get
        Set(ByVal value As String)
            _privacyValue = value
        End Set
    End Property

    Public Property PrivacyType() As Integer
        Get
            ' Passed by SetSnmp only, as the privacy protocol of authPriv; the Get methods use
            ' AES128 whatever it holds.
            Return _privacyType
        End Get
        Set(ByVal value As Integer)
            _privacyType = value
        End Set
    End Property


    'Host Adddresse
    Public ReadOnly Property HostAddress() As String
        Get
            ' Reads the target created by GetSmnpAsync, so that call must have run first; the
            ' other request methods use their own local targets and leave it unchanged.
            Return _target.Address.ToString
        End Get
    End Property

    Public Property BlockSize() As Integer
        Get
            ' Acts only as the fallback size; a block size read from the device overrides it
            ' within a single transfer without changing this value.
            Return _BlockSize
        End Get
        Set(ByVal value As Integer)
            _BlockSize = value
        End Set
    End Property

    Public Property Result() As VbCollection
        Get
            ' Replaced whenever GetSnmp, GetMultipleSnmp or RequestCallBack receives a reply.
            ' Upload and Download read element 0 right after each GetSnmp, so no other request may
            ' run on the same instance between the two.
            Return _result
        End Get
        Set(ByVal value As VbCollection)
            _result = value
        End Set
    End Property
    Public ReadOnly Property Erreur() As C_Erreur
        Get
            Return _erreur
        End Get
    End Property


#End Region

#Region "Constructeur"
    ''' <summary>
    ''' Nothing is prepared here; the caller sets the communities or the v3 credentials through the
    ''' properties before the first request.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Methodes"

#Region "Get and Set SNMP Requests"
    ' Get snmp Request
    Public Function GetSnmp(ByVal Host As String, ByVal requestOid As String, ByVal Version As Integer, ByVal Timeout As Integer, ByVal Retry As Integer) As Boolean
        ' Reads one OID and, on success, leaves the reply list in Result and returns True. Each
        ' version path builds its own target from Host. Exceptions set Erreur and return at once,
        ' while agent errors set Erreur and reach the final Return with ResultOid still False. A
        ' Version other than 1, 2 or 3 matches no path and returns False without touching Erreur.
        Dim ResultOid As Boolean = False
        ' Used only by the v3 path; the v1 and v2c paths parse Host again for their own targets.
        Dim addr As New IpAddress(Host)


        Dim p As Pdu


        Select Case Version
            Case 1  ' V1
                Dim comunityOctet As New OctetString(_comunity_read)
                Dim agentParam As New AgentParameters(SnmpVersion.Ver1, comunityOctet)
                Dim IpAdress As New IpAddress(Host)
                Dim target As New UdpTarget(IpAdress)
                ' Timeout and Retry are applied to the v1 and v2c targets only; the v3 target
                ' keeps the library defaults.
                target.Timeout = Timeout
                target.Retry = Retry
                p = New Pdu(PduType.Get)
                p.VbList.Add(requestOid)
                Dim v1 As SnmpV1Packet

                Try
                    v1 = target.Request(p, agentParam)
                    If Not (v1 Is Nothing) Then
                        ' An agent-side error comes back in ErrorStatus, with ErrorIndex naming
                        ' the varbind at fault, counted from 1 in SNMP.
                        If (v1.Pdu.ErrorStatus <> 0) Then
                            _erreur.Status = True
                            _erreur.Description = String.Format("Error in SNMP reply. Error {0} index {1}", v1.Pdu.ErrorStatus, v1.Pdu.ErrorIndex)
                        Else
                            ' In v1 a missing object is reported through ErrorStatus, so this path
                            ' has no value check like the v2c one below.
                            _result = v1.Pdu.VbList
                            ResultOid = True
                        End If
                    Else
                        _erreur.Status = True
                        _erreur.Description = "No response received from SNMP agent"
                    End If
                Catch ex As Exception
                    _erreur.Status = True
                    _erreur.Description = ex.Message
                    Return False
                End Try


            Case 2  ' V2
                Dim comunityOctet As New OctetString(_comunity_read)
                Dim agentParam As New AgentParameters(SnmpVersion.Ver2, comunityOctet)
                Dim IpAdress As New IpAddress(Host)
                Dim target As New UdpTarget(IpAdress)
                target.Timeout = Timeout
                target.Retry = Retry
                p = New Pdu(PduType.Get)
                p.VbList.Add(requestOid)
                Dim v2 As SnmpV2Packet
                Try
                    v2 = target.Request(p, agentParam)
                    If Not (v2 Is Nothing) Then
                        If (v2.Pdu.ErrorStatus <> 0) Then
                            _erreur.Status = True
                            _erreur.Description = String.Format("Error in SNMP reply. Error {0} index {1}", v2.Pdu.ErrorStatus, v2.Pdu.ErrorIndex)
                        Else
                            _result = v2.Pdu.VbList
                            ' For v2c a missing instance or object comes back as a value, not as an
                            ' error status, so the text of the first value is checked.
                            If _result(0).Value.ToString <> "SNMP No-Such-Instance" AndAlso _result(0).Value.ToString <> "SNMP No-Such-Object" Then
                                ResultOid = True
                            Else
                                _erreur.Status = True
                                _erreur.Description = _result(0).Value.ToString
                            End If
                        End If
                    Else
                        _erreur.Status = True
                        _erreur.Description = "No response received from SNMP agent"
                    End If
                Catch ex As Exception
                    _erreur.Status = True
                    _erreur.Description = ex.Message
                    Return False
                End Try

            Case 3
                'Socket SNMPv3 function Discovery in nullable AgentParameters() object 
                Dim v3Target As UdpTarget = New UdpTarget(addr)

                'Get agent parameters
                Dim v3Param As SecureAgentParameters = New SecureAgentParameters()

                Dim v3Packet As SnmpV3Packet = New SnmpV3Packet()

                ' A failed discovery closes the target and returns before any PDU is built.
                If (Not v3Target.Discovery(v3Param)) Then
                    v3Target.Close()
                    _erreur.Status = True
                    _erreur.Description = "Discovery failed. Unable to continue..."
                    Return False
                End If

                p = New Pdu(PduType.Get)
                p.VbList.Add(requestOid)
                ' The security level is chosen here; digest and cipher are fixed to SHA1 and
                ' AES128, unlike SetSnmp, which takes them from AuthenticationType and
                ' PrivacyType.
                Select Case _authPrivMode
                    Case 0
                        v3Param.noAuthNoPriv(_securityName)
                    Case 1
                        v3Param.authNoPriv(_securityName, AuthenticationDigests.SHA1, _authenticationValue)
                    Case 2
                        v3Param.authPriv(_securityName, AuthenticationDigests.SHA1, _authenticationValue, PrivacyProtocols.AES128, _privacyValue)
                End Select

                'Send request and wait for response

                Try
                    v3Packet = v3Target.Request(p, v3Param)
                Catch ex As Exception
                    _erreur.Status = True
                    _erreur.Description = ex.Message
                    Return False
                End Try


                'If result is null then agent didn't reply or we couldn't parse the reply. 
                If Not v3Packet Is Nothing Then
                    'Check if the agent sent a report
                    If v3Packet.ScopedPdu.Type = PduType.Report Then
                        ' Description is overwritten for each report varbind, so after the loop it
                        ' holds the last one; the text returned by TranslateError is not kept
                        ' here.
                        _erreur.Status = True
                        'agent reported an error with the request
                        SNMPV3ReportError.TranslateError(v3Packet)
                        For Each answer As Vb In v3Packet.ScopedPdu.VbList
                            _erreur.Description = "SNMPv3 report: " + (String.Format("{0} -> ({1}) {2}", answer.Oid.ToString(), SnmpConstants.GetTypeName(answer.Value.Type), answer.Value.ToString()))
                        Next
                    Else
                        If (v3Packet.ScopedPdu.ErrorStatus = 0) Then
                            _result = v3Packet.ScopedPdu.VbList
                            ' As in v2c, a missing instance or object comes back as a value.
                            If _result(0).Value.ToString <> "SNMP No-Such-Instance" AndAlso _result(0).Value.ToString <> "SNMP No-Such-Object" Then
                                ResultOid = True
                            Else
                                _erreur.Status = True
                                _erreur.Description = _result(0).Value.ToString
                            End If
                        Else
                            _erreur.Status = True
                            _erreur.Description = String.Format("SNMPError: {0} ({1}): {2}", SnmpError.ErrorMessage(v3Packet.ScopedPdu.ErrorStatus), v3Packet.ScopedPdu.ErrorStatus, v3Packet.ScopedPdu.ErrorIndex)
                        End If
                    End If
                End If
        End Select
        Return ResultOid
    End Function

    ''' <summary>
    ''' Sends every OID of requestOid in one Get PDU and returns the reply's varbind list, or
    ''' Nothing with Erreur set on failure. The PDU is built once, before the version switch, and
    ''' the three paths share it. Varbinds come back in request order, as SNMP keeps them.
    ''' </summary>
    Public Function GetMultipleSnmp(ByVal Host As String, ByVal requestOid As String(), ByVal Version As Integer, ByVal Timeout As Integer, ByVal Retry As Integer) As VbCollection

        Dim p As New Pdu(PduType.Get)
        Dim iCpt As Integer
        For iCpt = 0 To requestOid.Length - 1
            p.VbList.Add(requestOid(iCpt))
        Next

        ' Cleared first so a v1 failure, or any failure before a reply, leaves Result as Nothing
        ' rather than an older list.
        _result = Nothing
        Select Case Version
            Case 1  ' V1
                Dim comunityOctet As New OctetString(_comunity_read)
                Dim agentParam As New AgentParameters(SnmpVersion.Ver1, comunityOctet)
                Dim IpAdress As New IpAddress(Host)
                Dim target As New UdpTarget(IpAdress)
                target.Timeout = Timeout
                target.Retry = Retry
                Dim v1 As SnmpV1Packet

                Try
                    v1 = target.Request(p, agentParam)
                    If Not (v1 Is Nothing) Then
                        If (v1.Pdu.ErrorStatus <> 0) Then
                            _erreur.Status = True
                            _erreur.Description = String.Format("Error in SNMP reply. Error {0} index {1}", v1.Pdu.ErrorStatus, v1.Pdu.ErrorIndex)
                            Return Nothing
                        Else
                            _result = v1.Pdu.VbList
                            Return _result
                        End If
                    Else
                        _erreur.Status = True
                        _erreur.Description = "No response received from SNMP agent"
                        Return Nothing
                    End If
                Catch ex As Exception
                    _erreur.Status = True
                    _erreur.Description = ex.Message
                    Return Nothing
                End Try


            Case 2  ' V2
                Dim comunityOctet As New OctetString(_comunity_read)
                Dim agentParam As New AgentParameters(SnmpVersion.Ver2, comunityOctet)
                Dim IpAdress As New IpAddress(Host)
                Dim target As New UdpTarget(IpAdress)
                target.Timeout = Timeout
                target.Retry = Retry
                Dim v2 As SnmpV2Packet
                Try
                    v2 = target.Request(p, agentParam)
                    If Not (v2 Is Nothing) Then
                        If (v2.Pdu.ErrorStatus <> 0) Then
                            _erreur.Status = True
                            _erreur.Description = String.Format("Error in SNMP reply. Error {0} index {1}", v2.Pdu.ErrorStatus, v2.Pdu.ErrorIndex)
                            Return Nothing
                        Else
                            _result = v2.Pdu.VbList
                            ' Only the first varbind is checked for a missing instance or object.
                            ' Later ones can still carry that value.
                            If _result(0).Value.ToString <> "SNMP No-Such-Instance" AndAlso _result(0).Value.ToString <> "SNMP No-Such-Object" Then
                                Return _result
                            Else
                                _erreur.Status = True
                                _erreur.Description = _result(0).Value.ToString
                                Return Nothing
                            End If
                        End If
                    Else
                        _erreur.Status = True
                        _erreur.Description = "No response received from SNMP agent"
                        Return Nothing
                    End If
                Catch ex As Exception
                    _erreur.Status = True
                    _erreur.Description = ex.Message
                    Return Nothing
                End Try

            Case 3
                ' The v3 path parses Host on its own and, as in GetSnmp, keeps the target's
                ' default timeout and retry.
                Dim addrV3 As New IpAddress(Host)
                'Socket SNMPv3 function Discovery in nullable AgentParameters() object 
                Dim targV3 As UdpTarget = New UdpTarget(addrV3)
                'Get agent parameters
                Dim v3Param As SecureAgentParameters = New SecureAgentParameters()
                Dim v3Packet As SnmpV3Packet = New SnmpV3Packet()

                If (Not targV3.Discovery(v3Param)) Then
                    targV3.Close()
                    _erreur.Status = True
                    _erreur.Description = "Discovery failed. Unable to continue..."
                    Return Nothing
                End If

                Select Case _authPrivMode
                    Case 0
                        v3Param.noAuthNoPriv(_securityName)
                    Case 1
                        v3Param.authNoPriv(_securityName, AuthenticationDigests.SHA1, _authenticationValue)
                    Case 2
                        v3Param.authPriv(_securityName, AuthenticationDigests.SHA1, _authenticationValue, PrivacyProtocols.AES128, _privacyValue)
                End Select

                'Send request and wait for response
                Try
                    v3Packet = targV3.Request(p, v3Param)
                Catch ex As Exception
                    _erreur.Status = True
                    _erreur.Description = ex.Message
                    Return Nothing
                End Try


                'If result is null then agent didn't reply or we couldn't parse the reply. 
                If Not v3Packet Is Nothing Then
                    'Check if the agent sent a report
                    If v3Packet.ScopedPdu.Type = PduType.Report Then
                        _erreur.Status = True
                        'agent reported an error with the request
                        SNMPV3ReportError.TranslateError(v3Packet)
                        For Each answer As Vb In v3Packet.ScopedPdu.VbList
                            _erreur.Description = "SNMPv3 report: " + (String.Format("{0} -> ({1}) {2}", answer.Oid.ToString(), SnmpConstants.GetTypeName(answer.Value.Type), answer.Value.ToString()))
                        Next
                        Return Nothing
                    Else
                        If (v3Packet.ScopedPdu.ErrorStatus = 0) Then
                            _result = v3Packet.ScopedPdu.VbList
                            ' As in v2c, only the first varbind is checked for a missing instance or object.
                            If _result(0).Value.ToString <> "SNMP No-Such-Instance" AndAlso _result(0).Value.ToString <> "SNMP No-Such-Object" Then
                                Return _result
                            Else
                                _erreur.Status = True
                                _erreur.Description = _result(0).Value.ToString
                                Return Nothing
                            End If
                        Else
                            _erreur.Status = True
                            _erreur.Description = String.Format("SNMPError: {0} ({1}): {2}", SnmpError.ErrorMessage(v3Packet.ScopedPdu.ErrorStatus), v3Packet.ScopedPdu.ErrorStatus, v3Packet.ScopedPdu.ErrorIndex)
                            Return Nothing
                        End If
                    End If
                Else
                    Return Nothing
                End If
            ' A Version other than 1, 2 or 3 returns Nothing with Erreur untouched.
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Starts a v2c Get and returns at once; the Version argument does not change the protocol
    ''' here. The reply arrives in RequestCallBack, which fills Result and Erreur, so Result means
    ''' nothing for this request until that callback has run.
    ''' </summary>
    Public Sub GetSmnpAsync(ByVal Host As String, ByVal requestOid As String, ByVal Version As Integer, ByVal Timeout As Integer, ByVal Retry As Integer)

        Dim p As Pdu

        Dim comunityOctet As New OctetString(_comunity_read)
        Dim agentParam As New AgentParameters(SnmpVersion.Ver2, comunityOctet)
        Dim IpAdress As New IpAddress(Host)
        _target = New UdpTarget(IpAdress)
        _target.Timeout = Timeout
        _target.Retry = Retry
        p = New Pdu(PduType.Get)
        p.VbList.Add(requestOid)
        _target.RequestAsync(p, agentParam, New SnmpAsyncResponse(AddressOf RequestCallBack))
    End Sub

    ''' <summary>
    ''' Completion handler for GetSmnpAsync, called with the outcome and the decoded packet. A
    ''' packet received without error replaces Result and sets Erreur.Status to False; any other
    ''' outcome, or a missing packet, records the no-response error. The target is closed in each
    ''' case, so each async request uses its own target once.
    ''' </summary>
    Public Sub RequestCallBack(ByVal result As AsyncRequestResult, ByVal packet As SnmpPacket)
        If result = AsyncRequestResult.NoError Then
            ' check for a valid returned packet
            If Not (packet Is Nothing) Then
                Dim pdu As SnmpSharpNet.Pdu = packet.Pdu
                If result = AsyncRequestResult.NoError Then
                    _result = pdu.VbList
                    _erreur.Status = False
                End If
            Else
                _erreur.Status = True
                _erreur.Description = "No response received from SNMP agent"
            End If
        Else
            _erreur.Status = True
            _erreur.Description = "No response received from SNMP agent"
        End If
        If Not _target Is Nothing Then
            _target.Close()
        End If

    End Sub

    ''' <summary>
    ''' Writes one varbind (OID plus typed value) and returns True when the agent accepts it. One
    ''' target is built before the version switch and closed on each path that reaches a request.
    ''' v2c sends Comunity_Write; v3 discovers the engine, then sets the level from AuthPrivMode
    ''' with the digest and cipher from AuthenticationType and PrivacyType. Result is not changed by
    ''' a set.
    ''' </summary>
    Public Function SetSnmp(ByVal Host As String, ByVal OidValue As Vb, ByVal Version As Integer, ByVal Timeout As Integer, ByVal Retry As Integer) As Boolean
        Dim ResultOid As Boolean = False
        Dim p As New Pdu
        Dim addr As New IpAddress(Host)
        Dim target As New UdpTarget(New IpAddress(Host))
        Select Case Version
            Case 1  ' V1
            Case 2  ' V2
                Dim agentV2Param As New AgentParameters(SnmpVersion.Ver2, New OctetString(_comunity_write))
                Dim v2 As SnmpV2Packet = New SnmpV2Packet()
                ' Reset, then switching the type to Set, gives a fresh Set PDU that holds only
                ' OidValue.
                p.Reset()
                p.Type = PduType.Set
                p.VbList.Add(OidValue)

                'Send request and wait for response
                Try
                    v2 = target.Request(p, agentV2Param)
                Catch ex As Exception
                    _erreur.Status = True
                    _erreur.Description = String.Format("Exception: {0}", ex.Message)
                    target.Close()
                    Return False
                End Try

                'If result is null then agent didn't reply or we couldn't parse the reply. 
                If (v2 Is Nothing) Then
                    _erreur.Status = True
                    _erreur.Description = "Error in sending SNMP request."
                Else
                    If (v2.Pdu.ErrorStatus <> 0) Then
                        _erreur.Status = True
                        _erreur.Description = String.Format("SNMP agent returned ErrorStatus {0} on index {1}", v2.Pdu.ErrorStatus, v2.Pdu.ErrorIndex)
                    Else
                        ResultOid = True
                    End If
                End If
                target.Close()
            Case 3

                'Get agent parameters
                Dim agentV3Param As SecureAgentParameters = New SecureAgentParameters()
                'Set v3 defaults by calling constructor
                'Add initial causes error on get in v1 and v2 commands because 
                'they don't include engine id discovery. Therefore a separate call
                'is needed to add discovery values
                If (Not target.Discovery(agentV3Param)) Then
                    _erreur.Status = True
                    _erreur.Description = String.Format("Discovery failed. Unable to continue...")
                    target.Close()
                    Return False
                End If

                p.Reset()
                p.Type = PduType.Set
                p.VbList.Add(OidValue)

                'Initialize new parameters from AgentParamers class to configure
                'discovery enabled SNMPv3 object.
                Select Case _authPrivMode
                    Case 0  'noAuthNoPriv
                        'In most cases ContextName, ContextEngineId and AuthorativeEngineId are
                        'left blank which automatically uses the correct values.
                        agentV3Param.noAuthNoPriv(_securityName)
                    Case 1 'authNoPriv
                        'Because SET request only changes data on a device many SNMP agents require
                        'authentication and some even require the data to be encrypted (usually called
                        'Full priv mode, authPriv).
                        agentV3Param.authNoPriv(_securityName, _authenticationType, _authenticationValue)
                    Case 2 ' authPriv
                        agentV3Param.authPriv(_securityName, _authenticationType, _authenticationValue, _privacyType, _privacyValue)
                    Case Else
                End Select

                'Send request and wait for response
                Dim v3Packet As SnmpV3Packet
                Try
                    ' An exception turns into a Nothing packet, so the checks below are skipped
                    ' but the final Close still runs.
                    v3Packet = target.Request(p, agentV3Param)
                Catch ex As Exception
                    _erreur.Status = True
                    _erreur.Description = String.Format("Error: {0}", ex.Message)
                    v3Packet = Nothing
                End Try

                'If result is null then agent didn't reply or we couldn't parse the reply. 
                If Not (v3Packet Is Nothing) Then
                    'Check if we received an SNMP error from the agent
                    If (v3Packet.ScopedPdu.Type = PduType.Report) Then
                        ' A v3 report (wrong password, unknown user...) sets Erreur; the result stays False.
                        _erreur.Status = True
                        _erreur.Description = SNMPV3ReportError.TranslateError(v3Packet)
                        Console.WriteLine("SNMPv3 report:")
                        For Each v As Vb In v3Packet.ScopedPdu.VbList
                            Console.WriteLine("{0} -> ({1}) {2}", v.Oid.ToString(), SnmpConstants.GetTypeName(v.Value.Type), v.Value.ToString())
                        Next
                    Else
                        ' On success the reply varbinds are only written to the console.
                        If (v3Packet.ScopedPdu.ErrorStatus = 0) Then
                            For Each v As Vb In v3Packet.ScopedPdu.VbList
                                Console.WriteLine("{0} -> ({1}) {2}", v.Oid.ToString(), SnmpConstants.GetTypeName(v.Value.Type), v.Value.ToString())
                            Next
                            ResultOid = True
                        Else
                            _erreur.Status = True
                            _erreur.Description = String.Format("SNMPError: {0} ({1}): {2}", SnmpError.ErrorMessage(v3Packet.ScopedPdu.ErrorStatus), v3Packet.ScopedPdu.ErrorStatus, v3Packet.ScopedPdu.ErrorIndex)
                        End If
                    End If
                End If
                target.Close()
        End Select
        Return ResultOid
    End Function
    'WifiConfiguration
    Public Function SetSysLocation(ByVal Host As String, ByVal Location As String, ByVal VersionSnmp As Integer, ByVal Timeout As Integer, ByVal Retry As Integer, ByVal Gamme As String) As Boolean
        ' Writes the location as an OctetString and, only if the agent accepts it, saves and
        ' applies the configuration; the value returned is that of SaveAndApplyConfig, so a value
        ' stored but not applied still gives False.
        Dim result As Boolean = False
        Dim oidLocation As New Vb(New Oid(OID_SYSLOCATION), New OctetString(Location))

        If SetSnmp(Host, oidLocation, VersionSnmp, Timeout, Retry) Then
            result = SaveAndApplyConfig(Host, VersionSnmp, Timeout, Retry, Gamme)

        End If
        Return result
    End Function
    ''' <summary>
    ''' For gamme "g" writes the SSID and then saves and applies, returning the outcome of that
    ''' chain.
    ''' </summary>
    Public Function SetSSID(ByVal Host As String, ByVal SSID As String, ByVal VersionSnmp As Integer, ByVal Timeout As Integer, ByVal Retry As Integer, ByVal Gamme As String) As Boolean
        Dim result As Boolean = False
        Select Case Gamme
            Case "g"
                Dim oidSsid As New Vb(New Oid(OID_G_WIFI_SSID), New OctetString(SSID))
                If SetSnmp(Host, oidSsid, VersionSnmp, Timeout, Retry) Then
                    result = SaveAndApplyConfig(Host, VersionSnmp, Timeout, Retry, Gamme)
                End If
            Case "n"
                Dim tabres(,) As String = Nothing
                Dim cptcol As Integer
                GetQuickTable(Host, OID_INTERFACE_TABLE, tabres, cptcol, CPT_INTERFACE_TABLE_TAILLE, Timeout, Retry)
        End Select

        Return result
    End Function
#End Region

#Region "Save and Apply"
    ''' <summary>
    ''' Writes Save to OID_ADMIN_SAVE and returns whether the agent accepted it; nothing is applied.
    ''' </summary>
    Public Function SaveConfig(ByVal Host As String, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal Gamme As String) As Boolean
        Dim Result As Boolean = False
        Dim oidValue As New Vb(New Oid(OID_ADMIN_SAVE), New SnmpSharpNet.Integer32(CONFIG_SAVE.Save))
        If SetSnmp(Host, oidValue, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
            Result = True
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Writes Enable to OID_ADMIN_APPLY. For gamme "g" a successful apply is followed by a reset
    ''' write, and the value returned then reflects the reset alone; other gammes return the outcome
    ''' of the apply.
    ''' </summary>
    Public Function ApplyConfig(ByVal Host As String, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal Gamme As String) As Boolean
        Dim Result As Boolean = False
        Dim oidValue As New Vb(New Oid(OID_ADMIN_APPLY), New SnmpSharpNet.Integer32(CONFIG_APPLY.Enable))
        If SetSnmp(Host, oidValue, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
            Result = True
            If (Gamme = "g") Then
                Dim oidValue2 As New Vb(New Oid(OID_ADMIN_RESET), New SnmpSharpNet.Integer32(CONFIG_RESET.Reset))

                Result = SetSnmp(Host, oidValue2, VersionSnmp, SnmpTimeOut, SnmpRetry)
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Chains save, apply and, for gamme "g", reset, each sent only after the previous write
    ''' succeeded, so the first rejected step stops the chain and leaves its message in Erreur.
    ''' Example: save accepted and apply rejected gives False, and no reset is sent.
    ''' </summary>
    Public Function SaveAndApplyConfig(ByVal Host As String, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal Gamme As String) As Boolean
        Dim Result As Boolean = False
        Dim oidValue As New Vb(New Oid(OID_ADMIN_SAVE), New SnmpSharpNet.Integer32(CONFIG_SAVE.Save))
        Dim oidValue2 As New Vb(New Oid(OID_ADMIN_APPLY), New SnmpSharpNet.Integer32(CONFIG_APPLY.Enable))
        If SetSnmp(Host, oidValue, VersionSnmp, SnmpTimeOut, SnmpRetry) Then

            If SetSnmp(Host, oidValue2, VersionSnmp, SnmpTimeOut, SnmpRetry) Then

                Result = True
                If (Gamme = "g") Then
                    Dim oidValue3 As New Vb(New Oid(OID_ADMIN_RESET), New SnmpSharpNet.Integer32(CONFIG_RESET.Reset))
                    Result = SetSnmp(Host, oidValue3, VersionSnmp, SnmpTimeOut, SnmpRetry)
                End If
            End If
        End If
        Return Result
    End Function
#End Region

#Region "Obtention rapide de Table SNMP"

    ''' <summary>
    ''' Walks a whole table with repeated v2c GetBulk requests and groups the cells by row. Each
    ''' returned OID under RequestOid splits into a column number (the first arc after the root) and
    ''' a row instance (the remaining arcs joined with dots). Resultat maps instance text to a
    ''' column-to-value dictionary, and TabCol collects each column number once, in the order first
    ''' met. Each new request starts after the last OID received.
    ''' </summary>
    Public Function GetTable(ByVal Host As String, ByVal RequestOid As String, ByRef TabCol As List(Of UInteger), ByRef Resultat As Dictionary(Of String, Dictionary(Of UInteger, SnmpSharpNet.AsnType)), ByVal MaxRep As Integer) As Boolean
        Dim bResultat As Boolean = True

        Dim pdu As New SnmpSharpNet.Pdu()

        'Socket SNMPv2c UDP class. Same packet
        Dim v2Packet As SnmpPacket
        Dim rootOid, curOid As SnmpSharpNet.Oid

        Dim addrV2 As SnmpSharpNet.IpAddress = New SnmpSharpNet.IpAddress(Host)
        Dim targV2 As SnmpSharpNet.UdpTarget = New SnmpSharpNet.UdpTarget(addrV2)

        rootOid = New SnmpSharpNet.Oid(RequestOid)
        pdu = SnmpSharpNet.Pdu.GetBulkPdu
        pdu.VbList.Add(rootOid)
        pdu.NonRepeaters = 0
        pdu.MaxRepetitions = MaxRep ' pour renseignement 

        ' Loop thru bulk values
        curOid = DirectCast(rootOid.Clone, SnmpSharpNet.Oid)

        ' Always v2c with Comunity_Read, since GetBulk does not exist in v1.
        Dim param As SnmpSharpNet.AgentParameters = New SnmpSharpNet.AgentParameters(SnmpVersion.Ver2, New SnmpSharpNet.OctetString(_comunity_read))

        ' curOid starts equal to the root, so the first pass always runs; each pass moves curOid
        ' to the last varbind examined.
        Do While (rootOid.IsRootOf(curOid))


            Try
                v2Packet = targV2.Request(pdu, param)
            Catch ex As Exception
                _erreur.Status = True
                _erreur.Description = String.Format("Request failed: {0}", ex.Message)
                targV2.Close()
                Return False
            End Try
            If (v2Packet.Version <> SnmpVersion.Ver2) Then
                _erreur.Status = True
                _erreur.Description = String.Format("Received wrong SNMP version response packet.")
                targV2.Close()
                Return False
            End If
            ' check for errors
            If (v2Packet.Pdu.ErrorStatus <> 0) Then
                ' Any error ends the whole walk with False; cells already stored in Resultat and
                ' TabCol stay there, since both are ByRef.
                _erreur.Status = True
                _erreur.Description = String.Format("SNMP agent returned error {0} for request Vb index {1}", v2Packet.Pdu.ErrorStatus, v2Packet.Pdu.ErrorIndex)
                targV2.Close()
                Return False
            End If
            For Each vb As Vb In v2Packet.Pdu.VbList

                ' store that in current oid so we can check it
                ' if it is in the tree we are looking for
                curOid = DirectCast(vb.Oid.Clone, Oid)

                ' check if it the last row if true quit loop
                If rootOid.IsRootOf(vb.Oid) = False Then
                    Exit For
                Else
                    ' Calcul de l'index de l'Instance
                    Dim oidInstance(), oidInstanceDel() As UInteger
                    oidInstance = SnmpSharpNet.Oid.GetChildIdentifiers(rootOid, vb.Oid)
                    ReDim oidInstanceDel(oidInstance.Length - 2)
                    Array.Copy(oidInstance, 1, oidInstanceDel, 0, oidInstance.Length - 1) ' on supprime l index de la colonnes
                    Dim SimpleOidInstance As String = InstanceToString(oidInstanceDel)  ' On crée un oid simple sous forme de String
                    Dim SindCol As UInteger = oidInstance(0) ' on récupere l'Index de la colonnes
                    If Not TabCol.Contains(SindCol) Then TabCol.Add(SindCol) ' on ajoute l'index de la colonnes dans la liste

                    ' On range la valaur dans le bon dictionnaire 
                    If Resultat.ContainsKey(SimpleOidInstance) Then

                        ' A later value for the same row and column replaces the earlier one;
                        ' values are stored as clones of the reply's values.
                        Resultat(SimpleOidInstance).Item(SindCol) = DirectCast(vb.Value.Clone, SnmpSharpNet.AsnType)
                    Else
                        Resultat(SimpleOidInstance) = New Dictionary(Of UInteger, SnmpSharpNet.AsnType)
                        Resultat(SimpleOidInstance).Item(SindCol) = DirectCast(vb.Value.Clone, SnmpSharpNet.AsnType)
                    End If
                End If
            Next
            ' When the reply ended outside the root, curOid is outside too, the request stays as
            ' it was and the Do While condition ends the loop; otherwise the next GetBulk starts
            ' after the last OID received.
            If rootOid.IsRootOf(curOid) Then
                pdu.VbList.Clear()
                pdu.VbList.Add(curOid)
                pdu.NonRepeaters = 0
                pdu.MaxRepetitions = MaxRep
            End If
        Loop
        targV2.Close()
        Return bResultat
    End Function

#End Region

#Region "Ancienne API GetAllTable"
    ''' <summary>
    ''' Reads a table with single GetNext steps into a 1-based string matrix TabRes(line, column). A
    ''' first walk from RequestOid counts in CptCol every OID found under the root. The matrix is
    ''' then sized (CptLigne, CptCol) and filled line by line, each line restarting from a root
    ''' whose last arc is one higher than the previous one.
    ''' </summary>
    Public Function GetAllTable(ByVal Host As String, ByVal RequestOid As String, ByRef TabRes As String(,), ByRef CptCol As Integer, ByVal CptLigne As Integer) As Boolean

        ' OnItr pour une premiere compatibilité avec l'api existante

        Dim bResultat As Boolean = True
        Dim lig As Integer
        Dim col As Integer

        Dim rootOid As New SnmpSharpNet.Oid(RequestOid)
        Dim curOid As SnmpSharpNet.Oid = rootOid
        Dim Oid1d As New List(Of KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType))
        Dim nextOid = rootOid
        Dim Loop1 As Boolean = True
        Dim snmpNext As New SnmpSharpNet.SimpleSnmp(Host, _comunity_read)


        Dim CurOidInstanceTbl As UInteger()
        Dim arcCount As Integer

        Dim ValLast As Integer
        Dim nextOidInstance As SnmpSharpNet.Oid

        If snmpNext.Valid = False Then
            Return False
        End If
        CptCol = 0
        nextOidInstance = rootOid
        ' GetNext repeats from each returned OID; the walk ends on the first reply outside the
        ' root or when GetNext returns Nothing.
        Do While (Loop1)
            Dim reply As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) = snmpNext.GetNext(SnmpVersion.Ver2, {nextOidInstance.ToString})

            If reply IsNot Nothing Then
                For Each vs As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In reply
                    If rootOid.IsRootOf(vs.Key) Then
                        nextOid = vs.Key
                        CptCol = CptCol + 1
                        nextOidInstance = vs.Key
                    Else
                        Loop1 = False
                    End If
                Next
            Else
                Loop1 = False
            End If
        Loop
        CurOidInstanceTbl = rootOid.ToArray
        arcCount = CurOidInstanceTbl.Length
        ValLast = CurOidInstanceTbl(arcCount - 1)
        curOid = rootOid

        ' Index 0 of both dimensions stays unused; cells run from (1, 1) to (CptLigne, CptCol).
        ReDim TabRes(CptLigne, CptCol)

        For lig = 1 To CptLigne
            For col = 1 To CptCol
                Dim reply As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) = snmpNext.GetNext(SnmpVersion.Ver2, {curOid.ToString})
                If Not reply Is Nothing Then
                    For Each vs As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In reply
                        Oid1d.Add(vs)
                        ' The value is stored even when its OID has left the root; only curOid
                        ' stops advancing then, so the later cells of that line repeat the same
                        ' GetNext.
                        TabRes(lig, col) = vs.Value.ToString
                        If rootOid.IsRootOf(vs.Key) Then
                            curOid = vs.Key
                        End If
                    Next
                Else
                    TabRes(lig, col) = ""
                End If
            Next
            ' Example: RequestOid 1.3.6.1.2.1.2.2.1 makes the second line start from
            ' 1.3.6.1.2.1.2.2.2 and the third from 1.3.6.1.2.1.2.2.3.
            CurOidInstanceTbl(arcCount - 1) = CurOidInstanceTbl(arcCount - 1) + 1
            curOid = New SnmpSharpNet.Oid(CurOidInstanceTbl)
            rootOid = curOid
        Next

        Return bResultat
    End Function

#End Region

#Region "Obtention rapide de Table SNMP"

    ' la table ne doit pas avoir de collone de lignes
    Public Function GetQuickTable(ByVal Host As String, ByVal Oid As String, ByRef TabRes As String(,), ByRef CptCol As Integer, ByVal CptLigne As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, Optional ByVal Index As String = "1") As Boolean

        ' Reads a table in one v2c Get. GetExtCptCol first walks the column chosen by Index
        ' (default "1") and its values are taken as the row indexes; CptCol becomes their count.
        ' One OID Oid.column.index is then built for each row index and each column number from 1
        ' to CptLigne, all are fetched in a single Get, and the values fill TabRes(column, row).
        Dim bResultat As Boolean = True
        Dim lig As Integer
        Dim col As Integer

        Dim rootOid As New SnmpSharpNet.Oid(Oid)
        Dim tabResStr() As String

        Dim snmpNext As New SnmpSharpNet.SimpleSnmp(Host, _comunity_read)
        Dim Oid1d As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
        If snmpNext.Valid = False Then
            Return False
        End If
        snmpNext.Timeout = SnmpTimeOut
        snmpNext.Retry = SnmpRetry

        ' oidVerif refers to the same Oid object as rootOid, so Add appends Index to both; the
        ' subtree walked is Oid.Index, for example Oid.1 with the default.
        Dim oidVerif As New SnmpSharpNet.Oid
        oidVerif = rootOid
        oidVerif.Add(Index)

        ' On calcule le nombre de colonnes dans ma table 
        Dim TabColIndex As String() = GetExtCptCol(oidVerif, snmpNext)
        ' When the walked column yields no value, the function returns True and leaves TabRes and
        ' CptCol as passed in.
        If TabColIndex IsNot Nothing Then
            CptCol = TabColIndex.Length

            If CptCol > 0 Then
                ' One slot per cell: with CptLigne column numbers and CptCol rows, the cell of row
                ' r and column c goes to slot (r - 1) * CptLigne + (c - 1).
                ReDim tabResStr(CptLigne * CptCol - 1)

                For lig = 1 To CptCol
                    ' A row index that is not numeric is turned into an OID suffix by TraiteIndex
                    ' before being appended.
                    Dim CurIndex As String = TraiteIndex(TabColIndex(lig - 1))
                    For col = 1 To CptLigne
                        Dim cur_oid As Text.StringBuilder
                        cur_oid = New Text.StringBuilder(Oid)
                        cur_oid.Append(".")
                        cur_oid.Append(col.ToString)
                        cur_oid.Append(".")
                        cur_oid.Append(CurIndex)

                        ' Example: Oid X, CptLigne 3 and row indexes "1" and "2" give X.1.1,
                        ' X.2.1, X.3.1, X.1.2, X.2.2, X.3.2 in slots 0 to 5.
                        tabResStr((lig - 1) * CptLigne + col - 1) = cur_oid.ToString
                    Next
                Next

                ' If this Get returns Nothing, TabRes is left as passed in and the function returns
                ' False.
                Oid1d = snmpNext.Get(SnmpVersion.Ver2, tabResStr)


                If Oid1d IsNot Nothing Then

                    ReDim TabRes(CptLigne, CptCol)
                    col = 1
                    lig = 1
                    ' Cells are filled in the order the returned dictionary lists its entries, the
                    ' column counter wrapping after CptLigne; in the example above the six values
                    ' land in TabRes(1,1), (2,1), (3,1), (1,2), (2,2) and (3,2), trimmed of
                    ' surrounding spaces.
                    For Each vs As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In Oid1d
                        TabRes(col, lig) = vs.Value.ToString.Trim
                        col = col + 1
                        If col > CptLigne Then
                            lig = lig + 1
                            col = 1
                        End If
                    Next
                Else
                    bResultat = False
                End If
            End If
        End If
        Return bResultat
    End Function

    ''' <summary>
    ''' Same lookup and layout as GetQuickTable, but each cell is a TableSnmp: its Oid member
    ''' receives the requested OID while the request list is built, and its Valeur member receives
    ''' the trimmed value text after the Get. TabRes is sized before the Get rather than after it.
    ''' </summary>
    Public Function GetOidTable(ByVal Host As String, ByVal Oid As String, ByRef TabRes As TableSnmp(,), ByRef CptCol As Integer, ByVal CptLigne As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, Optional ByVal Index As String = "1") As Boolean

        Dim bResultat As Boolean = True
        Dim lig As Integer
        Dim col As Integer

        Dim rootOid As New SnmpSharpNet.Oid(Oid)
        Dim tabResStr() As String

        Dim snmpNext As New SnmpSharpNet.SimpleSnmp(Host, _comunity_read)
        Dim Oid1d As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
        If snmpNext.Valid = False Then
            Return False
        End If
        snmpNext.Timeout = SnmpTimeOut
        snmpNext.Retry = SnmpRetry

        Dim oidVerif As New SnmpSharpNet.Oid
        oidVerif = rootOid
        oidVerif.Add(Index)

        ' On calcule le nombre de colonnes dans ma table 
        Dim TabColIndex As String() = GetExtCptCol(oidVerif, snmpNext)
        If TabColIndex IsNot Nothing Then
            CptCol = TabColIndex.Length

            If CptCol > 0 Then
                ReDim tabResStr(CptLigne * CptCol - 1)
                ReDim TabRes(CptLigne, CptCol)


                For lig = 1 To CptCol
                    Dim CurIndex As String = TraiteIndex(TabColIndex(lig - 1))
                    For col = 1 To CptLigne
                        Dim cur_oid As Text.StringBuilder
                        cur_oid = New Text.StringBuilder(Oid)
                        cur_oid.Append(".")
                        cur_oid.Append(col.ToString)
                        cur_oid.Append(".")
                        cur_oid.Append(CurIndex)

                        tabResStr((lig - 1) * CptLigne + col - 1) = cur_oid.ToString
                        ' tabres affecté ici 
                        TabRes(col, lig).Oid = cur_oid.ToString
                    Next
                Next

                Oid1d = snmpNext.Get(SnmpVersion.Ver2, tabResStr)


                If Oid1d IsNot Nothing Then

                    col = 1
                    lig = 1
                    For Each vs As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In Oid1d
                        ' Values are paired with cells by position, in the same order as
                        ' GetQuickTable, not by comparing the returned OID with the stored Oid.
                        TabRes(col, lig).Valeur = vs.Value.ToString.Trim
                        col = col + 1
                        If col > CptLigne Then
                            lig = lig + 1
                            col = 1
                        End If
                    Next
                Else
                    bResultat = False
                End If
            End If
        End If
        Return bResultat
    End Function

    ''' <summary>
    ''' Same lookup and layout as GetQuickTable; the only difference is that values are stored
    ''' without trimming spaces.
    ''' </summary>
    Public Function GetAssocTable(ByVal Host As String, ByVal Oid As String, ByRef TabRes As String(,), ByRef CptCol As Integer, ByVal CptLigne As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, Optional ByVal Index As String = "1") As Boolean

        Dim bResultat As Boolean = True
        Dim lig As Integer
        Dim col As Integer

        Dim rootOid As New SnmpSharpNet.Oid(Oid)
        Dim tabResStr() As String

        Dim snmpNext As New SnmpSharpNet.SimpleSnmp(Host, _comunity_read)
        Dim Oid1d As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
        If snmpNext.Valid = False Then
            Return False
        End If
        snmpNext.Timeout = SnmpTimeOut
        snmpNext.Retry = SnmpRetry

        Dim oidVerif As New SnmpSharpNet.Oid
        oidVerif = rootOid
        oidVerif.Add(Index)

        ' On calcule le nombre de colonnes dans ma table 
        Dim TabColIndex As String() = GetExtCptCol(oidVerif, snmpNext)
        If TabColIndex IsNot Nothing Then
            CptCol = TabColIndex.Length

            If CptCol > 0 Then
                ReDim tabResStr(CptLigne * CptCol - 1)

                For lig = 1 To CptCol
                    Dim CurIndex As String = TraiteIndex(TabColIndex(lig - 1))
                    For col = 1 To CptLigne
                        Dim cur_oid As Text.StringBuilder
                        cur_oid = New Text.StringBuilder(Oid)
                        cur_oid.Append(".")
                        cur_oid.Append(col.ToString)
                        cur_oid.Append(".")
                        cur_oid.Append(CurIndex)

                        tabResStr((lig - 1) * CptLigne + col - 1) = cur_oid.ToString
                    Next
                Next

                Oid1d = snmpNext.Get(SnmpVersion.Ver2, tabResStr)


                If Oid1d IsNot Nothing Then

                    ReDim TabRes(CptLigne, CptCol)
                    col = 1
                    lig = 1
                    For Each vs As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In Oid1d
                        TabRes(col, lig) = vs.Value.ToString

                        col = col + 1
                        If col > CptLigne Then
                            lig = lig + 1
                            col = 1
                        End If
                    Next
                Else
                    bResultat = False
                End If
            End If
        End If
        Return bResultat
    End Function


    ' Get oid last access
    Private Function GetCptCol(ByVal rootOid As Oid, ByVal snmp As SimpleSnmp) As String()
        Dim oid1d As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
        Dim resultatS As String() = Nothing
        Dim iCpt As Integer = 0
        oid1d = snmp.GetBulk(New String() {rootOid.ToString})
        If oid1d IsNot Nothing Then
            ' pas de getmultipple donc measurement = 1
            For Each vs As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In oid1d
                If rootOid.IsRootOf(vs.Key) = False Then
                    Exit For    ' on sort on a dépassé la table
                End If
                ReDim Preserve resultatS(iCpt)
                resultatS(iCpt) = vs.Value.ToString
                iCpt += 1
            Next
        End If

        Return resultatS
    End Function

    ' Effectue un Get snmp Next sur les oid de niveaux 1
    Private Function GetExtCptCol(ByVal rootOid As Oid, ByVal snmp As SimpleSnmp) As String()
        ' Walks the subtree under rootOid with one GetNext per step and returns the text of each
        ' value found, in walk order, or Nothing when the first step already leaves the subtree or
        ' fails. Each request starts from the last OID returned, and the walk stops at the first
        ' OID outside rootOid or at a Nothing reply. Example: rootOid T.1 over rows 1, 2 and 5
        ' returns the values of T.1.1, T.1.2 and T.1.5.
        Dim oid1d As Dictionary(Of Oid, AsnType)
        Dim bContinuer As Boolean
        Dim resultatS As String() = Nothing
        Dim iCpt As Integer = 0
        Dim snmpNext As String() = {rootOid.ToString}
        Do
            oid1d = snmp.GetNext(SnmpVersion.Ver2, snmpNext)

            If oid1d IsNot Nothing Then
                ' pas de getmultipple donc measurement = 1
                For Each vs As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In oid1d
                    If rootOid.IsRootOf(vs.Key) = True Then
                        ReDim Preserve resultatS(iCpt)
                        resultatS(iCpt) = vs.Value.ToString
                        iCpt += 1
                        snmpNext(0) = vs.Key.ToString
                        bContinuer = True
                    Else
                        bContinuer = False ' il faut sortir
                        Exit For
                    End If
                Next
            Else
                bContinuer = False
            End If
        Loop While bContinuer

        Return resultatS
    End Function

    ''' <summary>
    ''' Turns a row index value into an OID suffix. Numeric text is kept as it is; anything else
    ''' becomes its length followed by the character code of each character, the SNMP form of a
    ''' string index. Example: "7" stays "7", while "AB" gives "2.65.66".
    ''' </summary>
    Private Function TraiteIndex(ByVal Index As String) As String
        Dim iCpt As Integer
        Dim IndexTaille As Integer
        Dim csb As Text.StringBuilder
        Dim IndexStr As String
        If IsNumeric(Index) Then
            IndexStr = Index
        Else ' on converti en oid decimal
            IndexTaille = Index.Length
            csb = New Text.StringBuilder(IndexTaille.ToString)
            Dim tabcarac() As Char = Index.ToCharArray
            For iCpt = 0 To IndexTaille - 1
                csb.Append(".")
                csb.Append(Asc(tabcarac(iCpt)))
            Next
            IndexStr = csb.ToString
        End If

        Return IndexStr
    End Function

    Public Function InstanceToString(instance As UInteger()) As String
        Dim sb As New Text.StringBuilder()
        For Each node As UInteger In instance
            If sb.Length = 0 Then
                sb.Append(node)
            Else
                sb.AppendFormat(".{0}", node)
            End If
        Next
        Return sb.ToString()
    End Function

#End Region

#Region "Upload Config and Firmware"
    ''' <summary>
    ''' Sends a local file to the device over the transfer OIDs. The file's MD5 is computed first
    ''' and sent as OID_TRANSFERT_HASH; the file is then read in blocks of the device's size, or
    ''' BlockSize, and each block goes out as a PACKET number followed by a CHUNCK, but only when
    ''' polling RESULT reads 1. A block shorter than the block size, including an empty one, is the
    ''' last and ends the transfer.
    ''' </summary>
    Public Function Upload(ByVal Host As String, ByVal LocalFile As String, ByVal VersionSnmp As Integer, ByVal Timeout As Integer, ByVal Retry As Integer) As Boolean
        Dim Result As Boolean = False
        Dim BytesTotal As Integer
        Dim BytesTransferred As Integer
        Dim BlockSize As Integer = Me._BlockSize
        Dim BlockCount As Integer = 0
        Dim oidValue As Vb
        Dim fileBin As Stream
        Dim BinaryReader As System.IO.BinaryReader = Nothing
        Dim hash As String = ""
        Try
            ' The file is opened twice, once for hashing, which reads it to the end, and again for
            ' the block reader; a missing or locked file returns False before any SNMP traffic and
            ' without any event.
            Dim fichierUpload = File.OpenRead(LocalFile)
            fichierUpload.Position = 0
            Dim hashBytes As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(fichierUpload)
            hash = Me.PrintByteArray(hashBytes)
            fichierUpload.Close()

            fileBin = File.Open(LocalFile, FileMode.Open)
            BinaryReader = New System.IO.BinaryReader(fileBin)
            Dim infoFile As New FileInfo(LocalFile)
            BytesTotal = infoFile.Length
            RaiseEvent Connected(BytesTotal)
        Catch ex As Exception
            If BinaryReader IsNot Nothing Then BinaryReader.Close()
            Return Result
        End Try

        ' Reading OID_TRANSFERT_SESSION opens the exchange; if it cannot be read, TransferFailed
        ' is raised and nothing is written.
        If Me.GetSnmp(Host, OID_TRANSFERT_SESSION, VersionSnmp, Timeout, Retry) Then
            If Me.GetSnmp(Host, OID_TRANSFERT_SIZE, VersionSnmp, Timeout, Retry) Then 'Recupère la taille max du bloc pouvant être transféré
                ' The size the device reports replaces the BlockSize property value for this transfer
                ' only; when it cannot be read, the property value is used. The text is converted to
                ' Integer implicitly, and the property itself is not changed.
                BlockSize = Me._result(0).Value.ToString
            End If
            ' The results of the action, type and hash writes are not checked, so the polling loop
            ' starts whatever the agent answered to them.
            oidValue = New Vb(New Oid(OID_TRANSFERT_ACTION), New SnmpSharpNet.Integer32(TRANSFERT_ACTION.Upload))
            SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry)
            oidValue = New Vb(New Oid(OID_TRANSFERT_TYPE), New SnmpSharpNet.Integer32(TRANSFERT_TYPE.Config))
            SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry)
            oidValue = New Vb(New Oid(OID_TRANSFERT_HASH), New SnmpSharpNet.OctetString(hash))
            SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry)

            While (True)
                Try
                    Dim snmpValue As Byte()

                    ' Each pass reads RESULT again; a failed read ends the loop with
                    ' TransferFailed carrying Erreur's text.
                    If GetSnmp(Host, OID_TRANSFERT_RESULT, VersionSnmp, Timeout, Retry) Then
                        If CInt(_result(0).Value.ToString()) = 1 Then 'TransfertResult
                            ' Example with a block size of 1400: a 3000-byte file goes out as
                            ' blocks 0 and 1 of 1400 bytes and block 2 of 200 bytes, which ends
                            ' the transfer; a 2800-byte file needs a third, empty block 2 to mark
                            ' the end.
                            snmpValue = BinaryReader.ReadBytes(BlockSize)
                            Dim taille = snmpValue.Length
                            ' The block number goes out before the chunk; if that write fails the
                            ' chunk is not sent.
                            oidValue = New Vb(New Oid(OID_TRANSFERT_PACKET), New SnmpSharpNet.Integer32(BlockCount))
                            If Not SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry) Then
                                RaiseEvent TransferFailed(Me.Erreur.Description)
                                Exit While
                            End If
                            Dim OidValue2 = New Vb(New Oid(OID_TRANSFERT_CHUNCK), New SnmpSharpNet.OctetString(snmpValue))
                            If taille = 0 Then
                                If SetSnmp(Host, OidValue2, VersionSnmp, Timeout, Retry) Then
                                    RaiseEvent TransferFinished()
                                    Result = True
                                Else
                                    RaiseEvent TransferFailed(Me.Erreur.Description)
                                End If
                                Exit While
                            ElseIf taille < BlockSize Then
                                If SetSnmp(Host, OidValue2, VersionSnmp, Timeout, Retry) Then
                                    RaiseEvent TransferFinished()
                                    Result = True
                                Else
                                    RaiseEvent TransferFailed(Me.Erreur.Description)
                                End If
                                Exit While
                            Else

                                If SetSnmp(Host, OidValue2, VersionSnmp, Timeout, Retry) Then
                                    BytesTransferred += taille
                                    ' Only full blocks are added to BytesTransferred; the final
                                    ' short block raises TransferFinished without a last
                                    ' Transferring.
                                    RaiseEvent Transferring(BytesTransferred, BytesTotal)
                                Else
                                    RaiseEvent TransferFailed(Me.Erreur.Description)

                                    Exit While
                                End If
                            End If
                            OidValue2 = Nothing
                            oidValue = Nothing
                            BlockCount = BlockCount + 1
                        ElseIf CInt(Me.Result(0).Value.ToString()) = 3 Then
                            ' RESULT 3 ends the transfer as failed; any value other than 1 or 3
                            ' falls through to the pause and the next poll.
                            RaiseEvent TransferFailed("Transfert échoué : fileTransfertResult = nok")
                            BinaryReader.Close()
                            Exit While
                        End If
                    Else
                        RaiseEvent TransferFailed(Me.Erreur.Description)
                        Exit While
                    End If
                Catch ex As Exception
                    RaiseEvent TransferFailed(ex.Message)
                    BinaryReader.Close()
                    Exit While
                End Try
                ' The whole transfer runs on the calling thread, so Sleep and DoEvents let the
                ' form process its messages between polls.
                Threading.Thread.Sleep(3)
                Application.DoEvents()
            End While
        Else

            RaiseEvent TransferFailed("Session unvalaible")
        End If
        BinaryReader.Close()
        Return Result
    End Function

    ''' <summary>
    ''' Same exchange as the file overload, with the data taken from the first Taille bytes of Data;
    ''' Taille is also the total given to Connected and Transferring.
    ''' </summary>
    Public Function Upload(ByVal Host As String, ByVal Data As Byte(), ByVal Taille As Integer, ByVal VersionSnmp As Integer, ByVal Timeout As Integer, ByVal Retry As Integer) As Boolean
        Dim Result As Boolean = False
        Dim BytesTransferred As Integer
        Dim BlockSize As Integer = Me._BlockSize
        Dim BlockCount As Integer = 0
        Dim oidValue As Vb
        Dim binaryReader As System.IO.BinaryReader = Nothing
        Dim hash As String = ""
        Try
            Dim dataStream As New MemoryStream(Data)
            ' SetLength trims the stream to Taille so the hash and the blocks cover only those
            ' bytes; a Taille above Data.Length throws, since a MemoryStream over an existing
            ' array cannot grow, and the method returns False.
            dataStream.SetLength(Taille)

            Dim hashBytes As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(dataStream)
            hash = Me.PrintByteArray(hashBytes)

            ' ComputeHash reads the stream to its end, so the position is rewound before the block
            ' reader starts.
            dataStream.Position = 0
            binaryReader = New System.IO.BinaryReader(dataStream)
            RaiseEvent Connected(Taille)
        Catch ex As Exception
            If binaryReader IsNot Nothing Then binaryReader.Close()
            Return Result
        End Try

        If Me.GetSnmp(Host, OID_TRANSFERT_SESSION, VersionSnmp, Timeout, Retry) Then
            If Me.GetSnmp(Host, OID_TRANSFERT_SIZE, VersionSnmp, Timeout, Retry) Then 'Recupère la taille max du bloc pouvant être transféré
                BlockSize = Me._result(0).Value.ToString
            End If
            oidValue = New Vb(New Oid(OID_TRANSFERT_ACTION), New SnmpSharpNet.Integer32(TRANSFERT_ACTION.Upload))
            SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry)
            oidValue = New Vb(New Oid(OID_TRANSFERT_TYPE), New SnmpSharpNet.Integer32(TRANSFERT_TYPE.Config))
            SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry)
            oidValue = New Vb(New Oid(OID_TRANSFERT_HASH), New SnmpSharpNet.OctetString(hash))
            SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry)

            While (True)
                Try
                    Dim snmpValue As Byte()
                    If GetSnmp(Host, OID_TRANSFERT_RESULT, VersionSnmp, Timeout, Retry) Then
                        If CInt(_result(0).Value.ToString()) = 1 Then 'TransfertResult
                            snmpValue = binaryReader.ReadBytes(BlockSize)
                            Dim tailleBloc = snmpValue.Length
                            oidValue = New Vb(New Oid(OID_TRANSFERT_PACKET), New SnmpSharpNet.Integer32(BlockCount))
                            If Not SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry) Then
                                RaiseEvent TransferFailed(Me.Erreur.Description)
                                Exit While
                            End If
                            Dim OidValue2 = New Vb(New Oid(OID_TRANSFERT_CHUNCK), New SnmpSharpNet.OctetString(snmpValue))
                            If tailleBloc = 0 Then
                                If SetSnmp(Host, OidValue2, VersionSnmp, Timeout, Retry) Then
                                    RaiseEvent TransferFinished()
                                    Result = True
                                Else
                                    RaiseEvent TransferFailed(Me.Erreur.Description)
                                End If
                                Exit While
                            ElseIf tailleBloc < BlockSize Then
                                If SetSnmp(Host, OidValue2, VersionSnmp, Timeout, Retry) Then
                                    RaiseEvent TransferFinished()
                                    Result = True
                                Else
                                    RaiseEvent TransferFailed(Me.Erreur.Description)
                                End If
                                Exit While
                            Else

                                If SetSnmp(Host, OidValue2, VersionSnmp, Timeout, Retry) Then
                                    BytesTransferred += tailleBloc
                                    RaiseEvent Transferring(BytesTransferred, Taille)
                                Else
                                    RaiseEvent TransferFailed(Me.Erreur.Description)
                                    Exit While
                                End If
                            End If
                            OidValue2 = Nothing
                            oidValue = Nothing
                            BlockCount = BlockCount + 1
                        ElseIf CInt(Me.Result(0).Value.ToString()) = 3 Then
                            RaiseEvent TransferFailed("Transfert échoué : fileTransfertResult = nok")
                            binaryReader.Close()
                            Exit While
                        End If
                    Else
                        RaiseEvent TransferFailed(Me.Erreur.Description)
                        Exit While
                    End If
                Catch ex As Exception
                    RaiseEvent TransferFailed(ex.Message)
                    binaryReader.Close()
                    Exit While
                End Try
                Threading.Thread.Sleep(3)
                Application.DoEvents()
            End While
        Else

            RaiseEvent TransferFailed("Session unvalaible")

        End If
        binaryReader.Close()
        Return Result
    End Function

#End Region

#Region "Download Config"
    ''' <summary>
    ''' Fetches the configuration from the device: opens a session, selects a config download, reads
    ''' the device's hash, then reads a block number and a chunk in turn until reading the block
    ''' number fails, which counts as the end. The chunks arrive as hex text; once joined they are
    ''' turned back into bytes in ReceiveData and accepted only if their MD5 in lowercase hex equals
    ''' the device's hash, which strHash then receives. Any exception is caught and the result stays
    ''' False.
    ''' </summary>
    Public Function Download(ByVal Host As String, ByRef ReceiveData As Byte(), ByRef strHash As String, ByVal VersionSnmp As Integer, ByVal Timeout As Integer, ByVal Retry As Integer) As Boolean
        Dim Result As Boolean = False
        Dim BlockSize As Integer = Me._BlockSize
        Dim HexConfig As New Text.StringBuilder()
        Dim oidValue As Vb
        Dim isDownloadOk As Boolean = False
        Dim transferTotal As Integer = 0
        ' Fixed estimate used only as the total in the Connected and Transferring events; the real
        ' size is known only once the loop ends.
        Dim TotalFileSize As Integer = 14000
        Dim hashServeur As String = ""

        Try
            If Me.GetSnmp(Host, OID_TRANSFERT_SESSION, VersionSnmp, Timeout, Retry) Then
                If Me.GetSnmp(Host, OID_TRANSFERT_SIZE, VersionSnmp, Timeout, Retry) Then 'Recupère la taille max du bloc pouvant être transféré
                    BlockSize = Me._result(0).Value.ToString
                End If

                oidValue = New Vb(New Oid(OID_TRANSFERT_ACTION), New SnmpSharpNet.Integer32(TRANSFERT_ACTION.Download))
                ' Only the action write is checked; when it is rejected the method stops with
                ' TransferFailed before reading any data.
                If Not SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry) Then
                    RaiseEvent TransferFailed("Access Failed")
                    Return False
                End If
                oidValue = New Vb(New Oid(OID_TRANSFERT_TYPE), New SnmpSharpNet.Integer32(TRANSFERT_TYPE.Config))
                SetSnmp(Host, oidValue, VersionSnmp, Timeout, Retry)
                oidValue = New Vb(New Oid(OID_TRANSFERT_HASH), New SnmpSharpNet.OctetString(hashServeur))
                GetSnmp(Host, OID_TRANSFERT_HASH, VersionSnmp, Timeout, Retry)
                ' The device's MD5 text, read from Result right after the hash Get, is compared at
                ' the end with the hash of the bytes received.
                hashServeur = Me._result(0).Value.ToString
                RaiseEvent Connected(TotalFileSize)
                While (True)

                    Try
                        Dim taille As Integer = Nothing
                        ' A failed read of the block number is the normal end of the transfer, not
                        ' an error: it sets isDownloadOk and leaves the loop.
                        If Not GetSnmp(Host, OID_TRANSFERT_PACKET, VersionSnmp, Timeout, Retry) Then
                            isDownloadOk = True
                            Exit While
                        End If
                        taille = Me._result(0).Value.ToString
                        If Not GetSnmp(Host, OID_TRANSFERT_CHUNCK, VersionSnmp, Timeout, Retry) Then
                            RaiseEvent TransferFailed(Me.Erreur.Description)
                            Exit While
                        End If


                        ' The decoding below expects this text to be hex digits, possibly
                        ' separated by spaces, which are removed before joining.
                        HexConfig.Append(Me._result(0).Value.ToString.Replace(" ", "")) ' on a une seule valeur attendu donc pas de boucle
                        ' Progress adds the block size for each chunk rather than the bytes
                        ' actually received, so the reported count is an estimate.
                        transferTotal += BlockSize
                        RaiseEvent Transferring(transferTotal, TotalFileSize)
                    Catch ex As Exception
                        RaiseEvent TransferFailed(ex.Message)
                        Exit While
                    End Try

                    Threading.Thread.Sleep(3)
                    Application.DoEvents()
                End While

                ' Example: hex text "0aff12" has length 6, so longBuf is 3 and ReceiveData becomes
                ' {10, 255, 18}; an odd trailing digit is dropped by the integer division.
                If isDownloadOk And HexConfig.Length > 0 Then
                    Dim longBuf As Integer = HexConfig.Length \ 2
                    ReDim ReceiveData(longBuf - 1)
                    Dim bufStr = HexConfig.ToString()
                    For iCpt As Integer = 0 To (longBuf - 1)
                        ReceiveData(iCpt) = Convert.ToByte(bufStr.Substring(iCpt * 2, 2), 16)
                    Next

                    Dim hashBytes As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(ReceiveData)


                    ' The comparison is case-sensitive against PrintByteArray's lowercase output.
                    If hashServeur = Me.PrintByteArray(hashBytes) Then
                        strHash = hashServeur
                        RaiseEvent TransferFinished()
                        Result = True
                    Else
                        RaiseEvent TransferFailed("Erreur hash")
                    End If
                End If
            Else
                RaiseEvent TransferFailed("Session unvalaible")
            End If
        Catch ex As Exception
        End Try
        Return Result
    End Function
#End Region

#End Region

#Region "Trap"
    ''' <summary>
    ''' Starts listening for SNMP traps: keeps the form EventTrap is raised on, stops any earlier
    ''' receiver, creates an IPv4 UDP socket bound to port 162, the standard trap port, on all local
    ''' addresses, and arms the first asynchronous receive. Returns False with Erreur set when the
    ''' socket cannot be created or bound, or when arming fails.
    ''' </summary>
    Public Function InitializeReceiver(ByVal Form As Form) As Boolean


        Me._Myform = Form
        If Not _socket Is Nothing Then
            StopReceiver()
        End If

        'Create the socket object. We are using IP4 only since this is IPV4 library.
        'This will not accept IPV6 packets
        Try
            _socket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Dgram,
                                                    System.Net.Sockets.ProtocolType.Udp)
        Catch ex As Exception
            _erreur.Status = True
            _erreur.Description = String.Format("SNMP trap receiver socket initialization failed with error: " + ex.Message)
            _socket = Nothing
            Return False
        End Try

        'Bind socket with an endpoint -- listen to any address using port 162
        Try
            Dim ep As System.Net.EndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Any, 162)
            _socket.Bind(ep)
        Catch ex As Exception
            _erreur.Status = True
            _erreur.Description = String.Format("SNMP trap receiver initialization failed with error: " + ex.Message)
            _socket.Close()
            _socket = Nothing
            Return False
        End Try
        If (Not RegisterReceiveOperation()) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Closing the socket ends the pending receive. ReceiveCallback then finds _socket no longer its
    ''' socket and stops re-registering.
    ''' </summary>
    Public Sub StopReceiver()
        If (Not _socket Is Nothing) Then
            Dim socket As System.Net.Sockets.Socket = _socket
            _socket = Nothing
            socket.Close()
        End If
    End Sub
    ''' <summary>
    ''' Arms one asynchronous receive on the current socket; ReceiveCallback calls it again after
    ''' each datagram, which keeps the receiver running. A fresh buffer is allocated each time, and
    ''' the socket itself is passed as state so the callback can tell whether it still belongs to
    ''' the live receiver. On failure the socket is closed and cleared and False is returned.
    ''' </summary>
    Public Function RegisterReceiveOperation() As Boolean
        If (_socket Is Nothing) Then
            Return False
        End If

        Try
            _peerIP = New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
            ' New Byte(65536) creates 65537 elements, enough for any UDP datagram.
            _inbuffer = New Byte(65536) {}
            ' (_peerIP) goes by value: copied back after the call, it would overwrite the sender that a
            ' callback already running on another thread has stored for its inform reply.
            _socket.BeginReceiveFrom(_inbuffer, 0, _inbuffer.Length, System.Net.Sockets.SocketFlags.None, (_peerIP), AddressOf ReceiveCallback, _socket)
        Catch ex As Exception
            _erreur.Status = True
            _erreur.Description = String.Format("Registering receive operation failed with message: " + ex.Message)
            _socket.Close()
            _socket = Nothing
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Completes one receive, decodes the datagram by SNMP version and posts it through
    ''' PostAsyncMessage. v1 traps and v2c traps and informs are reported with the sender in the
    ''' header text; informs are also answered with the response built from them, which the sender
    ''' waits for. Other versions are ignored. If the socket that completed is no longer the current
    ''' one, nothing is posted and no new receive is armed, which is how StopReceiver ends the
    ''' cycle.
    ''' </summary>
    Public Sub ReceiveCallback(ByVal result As IAsyncResult)
        Dim socket As System.Net.Sockets.Socket = result.AsyncState
        _peerIP = New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
        Dim inlen As Integer = -1
        Try
            ' EndReceiveFrom returns the byte count and replaces _peerIP with the sender's
            ' address.
            inlen = socket.EndReceiveFrom(result, _peerIP)
        Catch ex As Exception
            'socket is closed or other error occured
            If socket Is _socket Then
                PostAsyncMessage("Receive operation failed with message: " + ex.Message, Nothing)
            End If
            inlen = -1
        End Try
        If socket Is _socket Then
            ' An empty datagram or a failed receive skips decoding but still re-arms the receive
            ' while the socket is current.
            If (inlen > 0) Then
                ' GetProtocolVersion reads the version from the buffer so the packet class can be
                ' chosen before the full decode.
                Dim version As Integer = SnmpPacket.GetProtocolVersion(_inbuffer, inlen)
                Select Case version
                    'Handle SNMPv1 Trap
                    Case SnmpVersion.Ver1
                        Dim trap As New SnmpV1TrapPacket()
                        Try
                            trap.decode(_inbuffer, inlen)
                        Catch ex As Exception
                            ' A v1 trap that fails to decode is still posted, with whatever
                            ' varbind list the packet object holds.
                            PostAsyncMessage("Error parsing SNMPv1 Trap: " + ex.Message, trap.Pdu.VbList)
                            trap = Nothing
                        End Try
                        If (Not trap Is Nothing) Then
                            PostAsyncMessage(String.Format("------------ SNMPv1 TRAP from {0} ------------ ", _peerIP.ToString()), trap.Pdu.VbList)
                        End If
                    Case SnmpVersion.Ver2
                        'v2c uses SNMPv2Trap packet type
                        Dim trap As New SnmpV2Packet()
                        Try
                            trap.decode(_inbuffer, inlen)
                        Catch ex As Exception
                            trap = Nothing
                        End Try

                        If trap IsNot Nothing Then
                            If (trap.Pdu.Type = PduType.V2Trap) Then
                                PostAsyncMessage(String.Format("------------ SNMPv2 TRAP from {0} ------------", _peerIP.ToString()), trap.Pdu.VbList)
                            ElseIf (trap.Pdu.Type = PduType.Inform) Then
                                PostAsyncMessage(String.Format("------------ SNMPv2 INFORM from {0} ------------", _peerIP.ToString()), trap.Pdu.VbList)
                            Else
                                PostAsyncMessage(String.Format("Invalid SNMPv2 packet from {0}", _peerIP.ToString()), trap.Pdu.VbList)
                                trap = Nothing
                            End If
                        End If
                        ' After the checks above, trap is either Nothing or a V2Trap or Inform, so
                        ' this condition selects informs only.
                        If ((Not (trap) Is Nothing) AndAlso (trap.Pdu.Type <> PduType.V2Trap)) Then
                            'send a response when inform was received
                            Dim p As SnmpPacket = trap.BuildInformResponse()
                            Dim sendbuffer As Byte() = p.encode()
                            ' The acknowledgement goes to _peerIP, the sender of this datagram.
                            _socket.SendTo(sendbuffer, _peerIP)
                        End If
                    Case Else
                        'Invalid packet type
                        'Ignoring
                End Select
            End If
            RegisterReceiveOperation()
        End If
    End Sub

    ''' <summary>
    ''' Matches PostAsyncMessage's signature so the call can be re-issued through the form's Invoke.
    ''' </summary>
    Public Delegate Sub PostAsyncMessageDelegate(ByVal msg As String, ByVal OidList As VbCollection)

    ''' <summary>
    ''' Raises EventTrap on the UI thread of the form set by InitializeReceiver: when called from
    ''' the socket's callback thread it re-invokes itself through the form with the same arguments,
    ''' and Invoke waits until the handlers have run. On the UI thread it raises the event directly.
    ''' </summary>
    Protected Sub PostAsyncMessage(ByVal msg As String, ByVal OidList As VbCollection)
        Dim e As TrapEventArgs = New TrapEventArgs(msg, OidList)
        If (_Myform.InvokeRequired) Then
            Dim d(1) As Object
            d(0) = msg
            d(1) = OidList
            _Myform.Invoke(New PostAsyncMessageDelegate(AddressOf PostAsyncMessage), d)
        Else
            'notify consumers
            RaiseEvent EventTrap(Me, e)
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Formats bytes as two lowercase hex digits each with no separator, e.g. {10, 255} gives
    ''' "0aff"; the MD5 strings sent to the device and compared with its hash use this form.
    ''' </summary>
    Public Function PrintByteArray(ByVal array As Byte()) As String
        Dim hex As String = ""
        For i As Integer = 0 To array.Length - 1
            hex = hex & array(i).ToString("X2")
        Next
        Return hex.ToLower()

    End Function


End Class

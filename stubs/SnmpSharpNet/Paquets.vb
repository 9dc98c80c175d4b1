'----------------------------------------------------------------------------------------------------
'   Remplace la bibliotheque SnmpSharpNet : messages SNMP v1 et v2c a communaute (RFC 1157, 1901),
'   et trap v1 (SNMPv3 : Usm.vb).
'----------------------------------------------------------------------------------------------------

''' <summary>
''' Message SNMP : SEQUENCE { version, communaute, PDU }.
''' </summary>
Public MustInherit Class SnmpPacket
    Private _version As SnmpVersion
    Private _community As New OctetString
    Private _pdu As New Pdu

    Protected Sub New(ByVal Version As SnmpVersion)
        _version = Version
    End Sub

    Public ReadOnly Property Version As SnmpVersion
        Get
            Return _version
        End Get
    End Property

    Public Property Community As OctetString
        Get
            Return _community
        End Get
        Set(ByVal v As OctetString)
            _community = v
        End Set
    End Property

    Public Overridable ReadOnly Property Pdu As Pdu
        Get
            Return _pdu
        End Get
    End Property

    Friend Sub SetPdu(ByVal Value As Pdu)
        _pdu = Value
    End Sub

    Protected Overridable Sub DecodePdu(ByVal Buf As Byte(), ByRef Pos As Integer, ByVal Fin As Integer)
        _pdu.Decode(Buf, Pos, Fin)
    End Sub

    Public Overridable Function encode() As Byte()
        Return Ber.Tlv(&H30, Ber.Joint(Ber.Tlv(2, Ber.EntierSigne(_version)), _community.Encode, _pdu.Encode))
    End Function

    ' Lit un message de Length octets ; rend le nombre d'octets lus
    Public Overridable Function decode(ByVal Buf As Byte(), ByVal Length As Integer) As Integer
        Dim Pos As Integer = 0
        Dim Contenu As Byte() = Ber.LitAttendu(Buf, Pos, Length, &H30)
        Dim Fin As Integer = Pos
        Pos -= Contenu.Length
        Dim v As Integer = CInt(Ber.LitSigne(Ber.LitAttendu(Buf, Pos, Fin, 2), 4))
        If v <> _version Then Throw New SnmpDecodingException(String.Format("Version SNMP {0} au lieu de {1}", v, CInt(_version)))
        _community = New OctetString(Ber.LitAttendu(Buf, Pos, Fin, 4))
        DecodePdu(Buf, Pos, Fin)
        Return Fin
    End Function

    ' Version d'un message recu (0 = v1, 1 = v2c, 3 = v3), -1 s'il est illisible
    Public Shared Function GetProtocolVersion(ByVal Buf As Byte(), ByVal Length As Integer) As Integer
        Try
            Dim Pos As Integer = 0
            Dim Tag As Byte
            Dim n As Integer = Ber.Lit(Buf, Pos, Length, Tag)
            If Tag <> &H30 Then Return -1
            Return CInt(Ber.LitSigne(Ber.LitAttendu(Buf, Pos, Pos + n, 2), 4))
        Catch
            Return -1
        End Try
    End Function
End Class

Public Class SnmpV1Packet
    Inherits SnmpPacket
    Public Sub New()
        MyBase.New(SnmpVersion.Ver1)
    End Sub
End Class

Public Class SnmpV2Packet
    Inherits SnmpPacket
    Public Sub New()
        MyBase.New(SnmpVersion.Ver2)
    End Sub
    ' Reponse a un Inform : meme communaute, meme identifiant, memes varbinds
    Public Function BuildInformResponse() As SnmpV2Packet
        Dim Rep As New SnmpV2Packet With {.Community = Community}
        Rep.Pdu.Type = PduType.Response
        Rep.Pdu.RequestId = Pdu.RequestId
        For Each v In Pdu.VbList
            Rep.Pdu.VbList.Add(v)
        Next
        Return Rep
    End Function
End Class

''' <summary>
''' Only decoding is provided here. encode is inherited, so it writes the base class's plain Pdu and
''' not this TrapPdu. The library's SnmpV1TrapPacket instead encodes its Trap-PDU, so it can also be
''' used to send traps.
''' </summary>
Public Class SnmpV1TrapPacket
    Inherits SnmpPacket
    Private _trapPdu As New TrapPdu
    Public Sub New()
        MyBase.New(SnmpVersion.Ver1)
    End Sub
    Public Shadows ReadOnly Property Pdu As TrapPdu
        Get
            Return _trapPdu
        End Get
    End Property
    Protected Overrides Sub DecodePdu(ByVal Buf As Byte(), ByRef Pos As Integer, ByVal Fin As Integer)
        _trapPdu.Decode(Buf, Pos, Fin)
    End Sub
End Class


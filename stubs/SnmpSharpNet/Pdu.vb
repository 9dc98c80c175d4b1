'----------------------------------------------------------------------------------------------------
'   Remplace la bibliotheque SnmpSharpNet : varbinds, listes de varbinds et PDU (RFC 1157, 3416),
'   avec leur codage BER.
'----------------------------------------------------------------------------------------------------

Public Enum SnmpVersion
    Ver1 = 0
    Ver2 = 1
    Ver3 = 3
End Enum

' Les valeurs sont les types BER des PDU
Public Enum PduType As Byte
    [Get] = &HA0
    GetNext = &HA1
    Response = &HA2
    [Set] = &HA3
    Trap = &HA4
    GetBulk = &HA5
    Inform = &HA6
    V2Trap = &HA7
    Report = &HA8
End Enum

''' <summary>
''' Un OID et sa valeur (Null pour une demande).
''' </summary>
Public Class Vb
    Private _oid As SnmpSharpNet.Oid
    Private _value As AsnType
    Public Sub New(ByVal Id As SnmpSharpNet.Oid, ByVal Value As AsnType)
        _oid = Id
        _value = Value
    End Sub
    Public Sub New(ByVal Id As SnmpSharpNet.Oid)
        Me.New(Id, New Null)
    End Sub
    Public Sub New(ByVal Id As String)
        Me.New(New SnmpSharpNet.Oid(Id))
    End Sub
    Public ReadOnly Property Oid As SnmpSharpNet.Oid
        Get
            Return _oid
        End Get
    End Property
    Public Property Value As AsnType
        Get
            Return _value
        End Get
        Set(ByVal v As AsnType)
            _value = v
        End Set
    End Property
    Friend Function Encode() As Byte()
        Return Ber.Tlv(&H30, Ber.Joint(_oid.Encode, If(_value, New Null).Encode))
    End Function
    Public Overrides Function ToString() As String
        Return String.Format("{0}: ({1}) {2}", _oid, SnmpConstants.GetTypeName(_value.Type), _value)
    End Function
End Class

''' <summary>
''' Liste ordonnee de varbinds : l'ordre d'ajout, ou celui de la reponse.
''' </summary>
Public Class VbCollection
    Implements IEnumerable(Of Vb)
    Private ReadOnly _liste As New List(Of Vb)
    Public Sub Add(ByVal Id As String)
        _liste.Add(New Vb(Id))
    End Sub
    Public Sub Add(ByVal Id As Oid)
        _liste.Add(New Vb(Id))
    End Sub
    Public Sub Add(ByVal Item As Vb)
        _liste.Add(Item)
    End Sub
    Public Sub Clear()
        _liste.Clear()
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return _liste.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Vb
        Get
            Return _liste(Index)
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of Vb) Implements IEnumerable(Of Vb).GetEnumerator
        Return _liste.GetEnumerator
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _liste.GetEnumerator
    End Function
    Friend Function Encode() As Byte()
        Return Ber.Tlv(&H30, Ber.Joint(_liste.Select(Function(v) v.Encode).ToArray))
    End Function
    Friend Sub Decode(ByVal Buf As Byte(), ByRef Pos As Integer, ByVal Fin As Integer)
        Dim Tag As Byte
        Dim n As Integer = Ber.Lit(Buf, Pos, Fin, Tag)
        If Tag <> &H30 Then Throw New SnmpDecodingException("BER : liste de varbinds attendue")
        Dim FinListe As Integer = Pos + n
        _liste.Clear()
        Do While Pos < FinListe
            n = Ber.Lit(Buf, Pos, FinListe, Tag)
            If Tag <> &H30 Then Throw New SnmpDecodingException("BER : varbind attendu")
            Dim FinVb As Integer = Pos + n
            Dim Id = TryCast(AsnType.Decode(Buf, Pos, FinVb), Oid)
            If Id Is Nothing Then Throw New SnmpDecodingException("BER : OID de varbind attendu")
            _liste.Add(New Vb(Id, AsnType.Decode(Buf, Pos, FinVb)))
            Pos = FinVb
        Loop
    End Sub
End Class

''' <summary>
''' PDU v1/v2c : type, identifiant de requete, statut et index d'erreur (NonRepeaters et
''' MaxRepetitions pour GetBulk) et varbinds.
''' </summary>
Public Class Pdu
    Private _type As PduType = PduType.Get
    Private _requestId As Integer
    Private _errorStatus As Integer
    Private _errorIndex As Integer
    Private ReadOnly _vbList As New VbCollection
    Public Sub New()
    End Sub
    Public Sub New(ByVal Type As PduType)
        _type = Type
    End Sub
    Public Shared Function GetBulkPdu() As Pdu
        Return New Pdu(PduType.GetBulk)
    End Function
    Public Property Type As PduType
        Get
            Return _type
        End Get
        Set(ByVal v As PduType)
            _type = v
        End Set
    End Property
    Public Property RequestId As Integer
        Get
            Return _requestId
        End Get
        Set(ByVal v As Integer)
            _requestId = v
        End Set
    End Property
    Public Property ErrorStatus As Integer
        Get
            Return _errorStatus
        End Get
        Set(ByVal v As Integer)
            _errorStatus = v
        End Set
    End Property
    Public Property ErrorIndex As Integer
        Get
            Return _errorIndex
        End Get
        Set(ByVal v As Integer)
            _errorIndex = v
        End Set
    End Property
    Public Property NonRepeaters As Integer
        Get
            Return _errorStatus
        End Get
        Set(ByVal v As Integer)
            _errorStatus = v
        End Set
    End Property
    Public Property MaxRepetitions As Integer
        Get
            Return _errorIndex
        End Get
        Set(ByVal v As Integer)
            _errorIndex = v
        End Set
    End Property
    Public ReadOnly Property VbList As VbCollection
        Get
            Return _vbList
        End Get
    End Property
    ' Vide la liste et remet a zero identifiant et erreurs ; le type reste
    Public Sub Reset()
        _vbList.Clear()
        _requestId = 0
        _errorStatus = 0
        _errorIndex = 0
    End Sub
    Friend Overridable Function Encode() As Byte()
        Return Ber.Tlv(CByte(_type), Ber.Joint(Ber.Tlv(2, Ber.EntierSigne(_requestId)), Ber.Tlv(2, Ber.EntierSigne(_errorStatus)),
                                               Ber.Tlv(2, Ber.EntierSigne(_errorIndex)), _vbList.Encode))
    End Function
    Friend Overridable Sub Decode(ByVal Buf As Byte(), ByRef Pos As Integer, ByVal Fin As Integer)
        Dim Tag As Byte
        Dim n As Integer = Ber.Lit(Buf, Pos, Fin, Tag)
        If Tag < &HA0 OrElse Tag > &HA8 OrElse Tag = &HA4 Then Throw New SnmpDecodingException(String.Format("BER : type de PDU {0:X2} inattendu", Tag))
        _type = CType(Tag, PduType)
        Fin = Pos + n
        _requestId = CInt(Ber.LitSigne(Ber.LitAttendu(Buf, Pos, Fin, 2), 4))
        _errorStatus = CInt(Ber.LitSigne(Ber.LitAttendu(Buf, Pos, Fin, 2), 4))
        _errorIndex = CInt(Ber.LitSigne(Ber.LitAttendu(Buf, Pos, Fin, 2), 4))
        _vbList.Decode(Buf, Pos, Fin)
    End Sub
End Class

''' <summary>
''' Trap-PDU SNMPv1 (RFC 1157) : entreprise, adresse de l'agent, traps generique et specifique,
''' horodatage et varbinds ; seuls les varbinds sont gardes.
''' </summary>
Public Class TrapPdu
    Private ReadOnly _vbList As New VbCollection
    Public ReadOnly Property VbList As VbCollection
        Get
            Return _vbList
        End Get
    End Property
    Friend Sub Decode(ByVal Buf As Byte(), ByRef Pos As Integer, ByVal Fin As Integer)
        Dim Tag As Byte
        Dim n As Integer = Ber.Lit(Buf, Pos, Fin, Tag)
        If Tag <> &HA4 Then Throw New SnmpDecodingException("BER : Trap-PDU attendue")
        Fin = Pos + n
        ' Entreprise (OID), adresse de l'agent, trap generique, trap specifique, horodatage
        For Each Attendu As Byte In {6, &H40, 2, 2, &H43}
            ' Each of these five fields is read only to be skipped and is then lost, unlike
            ' SnmpSharpNet's TrapPdu, which keeps them and exposes them as Enterprise,
            ' AgentAddress, Generic, Specific and TimeStamp.
            Ber.LitAttendu(Buf, Pos, Fin, Attendu)
        Next
        _vbList.Decode(Buf, Pos, Fin)
    End Sub
End Class

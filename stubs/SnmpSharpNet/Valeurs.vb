'----------------------------------------------------------------------------------------------------
'   Remplace la bibliotheque SnmpSharpNet : les types de valeurs SNMP (SMIv2, RFC 2578 et 3416) et
'   leur codage BER, avec les formes texte que le code compare.
'----------------------------------------------------------------------------------------------------

''' <summary>
''' Valeur SNMP : son type BER (Type), son contenu et sa forme texte.
''' </summary>
Public MustInherit Class AsnType
    Private ReadOnly _type As Byte

    Protected Sub New(ByVal Tag As Byte)
        _type = Tag
    End Sub

    Public ReadOnly Property Type As Byte
        Get
            Return _type
        End Get
    End Property

    ' Contenu BER, sans type ni longueur
    Friend MustOverride Function Contenu() As Byte()

    Friend Function Encode() As Byte()
        Return Ber.Tlv(_type, Contenu())
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so a cloned OctetString or Oid shares its byte or arc
    ''' array with the original; in SnmpSharpNet, Clone is abstract and each value type builds a new
    ''' object with its own copy of the data.
    ''' </summary>
    Public Function Clone() As Object
        Return MemberwiseClone()
    End Function

    ' Lit une valeur en Pos, quel que soit son type
    Friend Shared Function Decode(ByVal Buf As Byte(), ByRef Pos As Integer, ByVal Fin As Integer) As AsnType
        Dim Tag As Byte
        Dim n As Integer = Ber.Lit(Buf, Pos, Fin, Tag)
        Dim c(n - 1) As Byte
        Array.Copy(Buf, Pos, c, 0, n)
        Pos += n
        Select Case Tag
            Case &H2 : Return New Integer32(CInt(Ber.LitSigne(c, 4)))
            Case &H4 : Return New OctetString(c)
            Case &H5 : Return New Null
            Case &H6 : Return New Oid(Ber.LitOid(c))
            Case &H40
                If n <> 4 Then Throw New SnmpDecodingException("BER : IpAddress de " & n & " octets")
                Return New IpAddress(c)
            Case &H41 : Return New Counter32(CUInt(Ber.LitNonSigne(c, 4)))
            Case &H42 : Return New Gauge32(CUInt(Ber.LitNonSigne(c, 4)))
            Case &H43 : Return New TimeTicks(CUInt(Ber.LitNonSigne(c, 4)))
            Case &H44 : Return New Opaque(c)
            Case &H46 : Return New Counter64(Ber.LitNonSigne(c, 8))
            Case &H80 : Return New NoSuchObject
            Case &H81 : Return New NoSuchInstance
            Case &H82 : Return New EndOfMibView
            Case Else : Throw New SnmpDecodingException(String.Format("BER : type de valeur {0:X2} inconnu", Tag))
        End Select
    End Function
End Class

Public Class Integer32
    Inherits AsnType
    Private _value As Integer
    Public Sub New()
        Me.New(0)
    End Sub
    Public Sub New(ByVal Value As Integer)
        MyBase.New(&H2)
        _value = Value
    End Sub
    Public Sub New(ByVal Value As String)
        Me.New(Integer.Parse(Value.Trim))
    End Sub
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(ByVal v As Integer)
            _value = v
        End Set
    End Property
    Friend Overrides Function Contenu() As Byte()
        Return Ber.EntierSigne(_value)
    End Function
    Public Overrides Function ToString() As String
        Return _value.ToString
    End Function
End Class

''' <summary>
''' Base des entiers non signes de 32 bits (Counter32, Gauge32, TimeTicks).
''' </summary>
Public MustInherit Class UInteger32
    Inherits AsnType
    Private _value As UInteger
    Protected Sub New(ByVal Tag As Byte, ByVal Value As UInteger)
        MyBase.New(Tag)
        _value = Value
    End Sub
    Public Property Value As UInteger
        Get
            Return _value
        End Get
        Set(ByVal v As UInteger)
            _value = v
        End Set
    End Property
    Friend Overrides Function Contenu() As Byte()
        Return Ber.EntierNonSigne(_value)
    End Function
    Public Overrides Function ToString() As String
        Return _value.ToString
    End Function
End Class

Public Class Counter32
    Inherits UInteger32
    Public Sub New(ByVal Value As UInteger)
        MyBase.New(&H41, Value)
    End Sub
End Class

Public Class Gauge32
    Inherits UInteger32
    Public Sub New(ByVal Value As UInteger)
        MyBase.New(&H42, Value)
    End Sub
End Class

Public Class TimeTicks
    Inherits UInteger32
    Public Sub New(ByVal Value As UInteger)
        MyBase.New(&H43, Value)
    End Sub
End Class

Public Class Counter64
    Inherits AsnType
    Private _value As ULong
    Public Sub New(ByVal Value As ULong)
        MyBase.New(&H46)
        _value = Value
    End Sub
    Public ReadOnly Property Value As ULong
        Get
            Return _value
        End Get
    End Property
    Friend Overrides Function Contenu() As Byte()
        Return Ber.EntierNonSigne(_value)
    End Function
    Public Overrides Function ToString() As String
        Return _value.ToString
    End Function
End Class

''' <summary>
''' Chaine d'octets : son texte si elle est imprimable, sinon ses octets en hexadecimal majuscule
''' separes par des espaces ("00 1A 2B").
''' </summary>
Public Class OctetString
    Inherits AsnType
    Protected _data As Byte()
    Public Sub New()
        Me.New(New Byte() {})
    End Sub
    Public Sub New(ByVal Value As String)
        Me.New(Text.Encoding.UTF8.GetBytes(If(Value, "")))
    End Sub
    Public Sub New(ByVal Value As Byte())
        Me.New(&H4, Value)
    End Sub
    Protected Sub New(ByVal Tag As Byte, ByVal Value As Byte())
        MyBase.New(Tag)
        _data = CType(If(Value, New Byte() {}).Clone, Byte())
    End Sub
    Public Function ToArray() As Byte()
        Return CType(_data.Clone, Byte())
    End Function
    Friend Overrides Function Contenu() As Byte()
        Return _data
    End Function
    Public Overrides Function ToString() As String
        Dim Texte As String = Nothing
        If EstImprimable(Texte) Then Return Texte
        Return String.Join(" ", _data.Select(Function(o) o.ToString("X2")))
    End Function
    ' Imprimable : UTF-8 valide sans caractere de controle autre que tabulation et fin de ligne
    Private Function EstImprimable(ByRef Texte As String) As Boolean
        Try
            Texte = New Text.UTF8Encoding(False, True).GetString(_data)
        Catch
            Return False
        End Try
        For Each c In Texte
            If (Char.IsControl(c) AndAlso c <> vbTab AndAlso c <> vbCr AndAlso c <> vbLf) Then Return False
        Next
        Return True
    End Function
End Class

Public Class Opaque
    Inherits OctetString
    Public Sub New(ByVal Value As Byte())
        MyBase.New(&H44, Value)
    End Sub
    Public Overrides Function ToString() As String
        Return String.Join(" ", _data.Select(Function(o) o.ToString("X2")))
    End Function
End Class

''' <summary>
''' Adresse IPv4 (4 octets), ecrite en notation pointee.
''' </summary>
Public Class IpAddress
    Inherits OctetString
    Public Sub New(ByVal Value As Byte())
        MyBase.New(&H40, Value)
    End Sub
    Public Sub New(ByVal Value As Net.IPAddress)
        Me.New(Value.GetAddressBytes)
    End Sub
    ' Adresse pointee, ou nom d'hote resolu en IPv4
    Public Sub New(ByVal Value As String)
        Me.New(Resout(Value))
    End Sub
    Friend Shared Function Resout(ByVal Hote As String) As Net.IPAddress
        Dim Ip As Net.IPAddress = Nothing
        If Net.IPAddress.TryParse(If(Hote, "").Trim, Ip) AndAlso Ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then Return Ip
        Try
            Return Net.Dns.GetHostAddresses(Hote).First(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
        Catch ex As Exception
            Throw New ArgumentException("Invalid IP address: " & Hote, ex)
        End Try
    End Function
    Public Shared Narrowing Operator CType(ByVal Value As IpAddress) As Net.IPAddress
        Return New Net.IPAddress(Value._data)
    End Operator
    Public Overrides Function ToString() As String
        Return String.Join(".", _data)
    End Function
End Class

Public Class Null
    Inherits AsnType
    Public Sub New()
        MyBase.New(&H5)
    End Sub
    Protected Sub New(ByVal Tag As Byte)
        MyBase.New(Tag)
    End Sub
    Friend Overrides Function Contenu() As Byte()
        Return New Byte() {}
    End Function
    Public Overrides Function ToString() As String
        Return "Null"
    End Function
End Class

''' <summary>
''' Exceptions v2c (RFC 3416) : une valeur sans contenu a la place de celle demandee.
''' </summary>
Public Class NoSuchObject
    Inherits Null
    Public Sub New()
        MyBase.New(&H80)
    End Sub
    Public Overrides Function ToString() As String
        Return "SNMP No-Such-Object"
    End Function
End Class

Public Class NoSuchInstance
    Inherits Null
    Public Sub New()
        MyBase.New(&H81)
    End Sub
    Public Overrides Function ToString() As String
        Return "SNMP No-Such-Instance"
    End Function
End Class

Public Class EndOfMibView
    Inherits Null
    Public Sub New()
        MyBase.New(&H82)
    End Sub
    Public Overrides Function ToString() As String
        Return "SNMP End-of-MIB-View"
    End Function
End Class

''' <summary>
''' Identifiant d'objet : une suite d'arcs, ecrite "1.3.6.1" (sans point de tete). Deux Oid aux
''' memes arcs sont egaux ; l'ordre est l'ordre lexicographique des arcs (celui de GetNext).
''' </summary>
Public Class Oid
    Inherits AsnType
    Implements IComparable(Of Oid)
    Private _arcs As UInteger()
    Public Sub New()
        Me.New(New UInteger() {})
    End Sub
    Public Sub New(ByVal Arcs As UInteger())
        MyBase.New(&H6)
        _arcs = CType(Arcs.Clone, UInteger())
    End Sub
    Public Sub New(ByVal Value As String)
        Me.New(Analyse(Value))
    End Sub
    Private Shared Function Analyse(ByVal Value As String) As UInteger()
        Return If(Value, "").Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) UInteger.Parse(s.Trim)).ToArray
    End Function
    ' Ajoute un ou plusieurs arcs ("1" ou "5.1")
    Public Sub Add(ByVal Arcs As String)
        _arcs = _arcs.Concat(Analyse(Arcs)).ToArray
    End Sub
    Public Function ToArray() As UInteger()
        Return CType(_arcs.Clone, UInteger())
    End Function
    ' Vrai si Leaf est cet OID ou un OID en dessous
    Public Function IsRootOf(ByVal Leaf As Oid) As Boolean
        If Leaf Is Nothing OrElse Leaf._arcs.Length < _arcs.Length Then Return False
        For i = 0 To _arcs.Length - 1
            If _arcs(i) <> Leaf._arcs(i) Then Return False
        Next
        Return True
    End Function
    ' Arcs de Leaf sous Root, Nothing si Leaf n'est pas sous Root
    Public Shared Function GetChildIdentifiers(ByVal Root As Oid, ByVal Leaf As Oid) As UInteger()
        If Not Root.IsRootOf(Leaf) Then Return Nothing
        Return Leaf._arcs.Skip(Root._arcs.Length).ToArray
    End Function
    Friend Overrides Function Contenu() As Byte()
        Return Ber.CodeOid(_arcs)
    End Function
    Public Overrides Function ToString() As String
        Return String.Join(".", _arcs)
    End Function
    Public Function CompareTo(ByVal Other As Oid) As Integer Implements IComparable(Of Oid).CompareTo
        For i = 0 To Math.Min(_arcs.Length, Other._arcs.Length) - 1
            If _arcs(i) <> Other._arcs(i) Then Return _arcs(i).CompareTo(Other._arcs(i))
        Next
        Return _arcs.Length.CompareTo(Other._arcs.Length)
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim o = TryCast(obj, Oid)
        Return o IsNot Nothing AndAlso CompareTo(o) = 0
    End Function
    Public Overrides Function GetHashCode() As Integer
        Dim h As Long = 17
        For Each a In _arcs
            h = (h * 31 + a) And &H7FFFFFFFL
        Next
        Return CInt(h)
    End Function
End Class

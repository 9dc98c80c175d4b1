'----------------------------------------------------------------------------------------------------
'   Remplace la bibliotheque SnmpSharpNet : parametres d'agent, envoi des requetes v1/v2c en UDP
'   (port 161, delai en ms, reessais, reponse reconnue a son identifiant), requete asynchrone,
'   SimpleSnmp, et les textes des types et des erreurs ; en v3, decouverte du moteur puis requete USM
'   (messages et cles : Usm.vb).
'----------------------------------------------------------------------------------------------------

Public Enum AsyncRequestResult
    NoError = 0
    Timeout = 1
    SocketSendError = 2
    SocketReceiveError = 3
    Terminated = 4
    NoDataReceived = 5
    AuthenticationError = 6
    PrivacyError = 7
    EncodeError = 8
    TerminatedByUser = 9
End Enum

' Valeurs numeriques des reglages SNMPv3 de C_Snmp (AuthenticationType, PrivacyType)
Public Enum AuthenticationDigests
    None = 0
    MD5 = 1
    SHA1 = 2
End Enum

Public Enum PrivacyProtocols
    None = 0
    DES = 1
    AES128 = 2
    AES192 = 3
    AES256 = 4
End Enum

Public Delegate Sub SnmpAsyncResponse(ByVal Result As AsyncRequestResult, ByVal Packet As SnmpPacket)

Public Interface IAgentParameters
    ReadOnly Property SnmpVersion As SnmpVersion
End Interface

''' <summary>
''' Version (v1 ou v2c) et communaute d'une requete.
''' </summary>
Public Class AgentParameters
    Implements IAgentParameters
    Private _version As SnmpVersion = SnmpVersion.Ver1
    Private _community As OctetString
    Public Sub New(ByVal Community As OctetString)
        _community = Community
    End Sub
    Public Sub New(ByVal Version As SnmpVersion, ByVal Community As OctetString)
        _version = Version
        _community = Community
    End Sub
    Public Property Version As SnmpVersion
        Get
            Return _version
        End Get
        Set(ByVal v As SnmpVersion)
            _version = v
        End Set
    End Property
    Public ReadOnly Property Community As OctetString
        Get
            Return _community
        End Get
    End Property
    Private ReadOnly Property SnmpVersion As SnmpVersion Implements IAgentParameters.SnmpVersion
        Get
            Return _version
        End Get
    End Property
End Class

''' <summary>
''' Aucune reponse dans le delai, reessais compris.
''' </summary>
Public Class SnmpTimeoutException
    Inherits SnmpException
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

''' <summary>
''' Un agent SNMP a une adresse IPv4, port 161. Timeout en ms par essai, Retry essais de plus.
''' </summary>
Public Class UdpTarget
    Implements IDisposable
    Private ReadOnly _address As Net.IPAddress
    ''' <summary>
    ''' The port is fixed at 161 and no member changes it. The library's UdpTarget also has a
    ''' constructor that takes the port, together with the timeout and retry count.
    ''' </summary>
    Private ReadOnly _port As Integer = 161
    Private _timeout As Integer = 2000
    Private _retry As Integer = 1
    Private _socket As Socket
    Private ReadOnly _verrou As New Object
    Private Shared ReadOnly _hasard As New Random

    Public Sub New(ByVal Address As Net.IPAddress)
        _address = Address
    End Sub

    Public ReadOnly Property Address As Net.IPAddress
        Get
            Return _address
        End Get
    End Property
    Public Property Timeout As Integer
        Get
            Return _timeout
        End Get
        Set(ByVal v As Integer)
            _timeout = v
        End Set
    End Property
    Public Property Retry As Integer
        Get
            Return _retry
        End Get
        Set(ByVal v As Integer)
            _retry = v
        End Set
    End Property

    ' Envoie la requete et rend la reponse : SnmpV1Packet en v1, SnmpV2Packet en v2c, SnmpV3Packet en v3
    ' (un rapport de l'agent est rendu tel quel)
    Public Function Request(ByVal Pdu As Pdu, ByVal Param As IAgentParameters) As SnmpPacket
        If TypeOf Param Is SecureAgentParameters Then Return RequestV3(Pdu, CType(Param, SecureAgentParameters))
        Dim Ap = TryCast(Param, AgentParameters)
        If Ap Is Nothing OrElse Ap.Version = SnmpVersion.Ver3 Then Throw New SnmpException("SNMPv3 needs SecureAgentParameters")
        If Ap.Version = SnmpVersion.Ver1 AndAlso Pdu.Type = PduType.GetBulk Then Throw New SnmpException("GetBulk is not defined in SNMPv1")
        Dim Paquet As SnmpPacket
        If Ap.Version = SnmpVersion.Ver1 Then Paquet = New SnmpV1Packet Else Paquet = New SnmpV2Packet
        Paquet.Community = Ap.Community
        Pdu.RequestId = Hasard()
        Paquet.SetPdu(Pdu)
        Return Echange(Paquet.encode(),
            Function(Buf, n)
                Dim Rep As SnmpPacket
                Select Case SnmpPacket.GetProtocolVersion(Buf, n)
                    Case 0 : Rep = New SnmpV1Packet
                    Case 1 : Rep = New SnmpV2Packet
                    Case Else : Return Nothing
                End Select
                Rep.decode(Buf, n)
                If Rep.Pdu.Type = PduType.Response AndAlso Rep.Pdu.RequestId = Pdu.RequestId Then Return Rep
                Return Nothing
            End Function)
    End Function

    ' Requete v3 apres la decouverte : niveau de securite d'apres l'authentification et la confidentialite
    Private Function RequestV3(ByVal Pdu As Pdu, ByVal P As SecureAgentParameters) As SnmpPacket
        ' MD5 authentication throws here. The library's UdpTarget accepts both MD5 and SHA1 for
        ' SNMPv3.
        If P.Authentication <> AuthenticationDigests.None AndAlso P.Authentication <> AuthenticationDigests.SHA1 Then
            Throw New SnmpException(String.Format("SNMPv3 authentication {0} is not implemented (SHA1 only)", P.Authentication))
        End If
        ' Only AES128 privacy is accepted here, and DES, AES192 and AES256 throw. The library
        ' encrypts with each of these protocols.
        If P.Privacy <> PrivacyProtocols.None AndAlso P.Privacy <> PrivacyProtocols.AES128 Then
            Throw New SnmpException(String.Format("SNMPv3 privacy {0} is not implemented (AES128 only)", P.Privacy))
        End If
        If P.Privacy <> PrivacyProtocols.None AndAlso P.Authentication = AuthenticationDigests.None Then Throw New SnmpException("SNMPv3 privacy needs authentication")
        Dim Paquet As New SnmpV3Packet With {.MsgId = Hasard(), .EngineId = P.EngineId, .EngineBoots = P.EngineBoots, .EngineTime = P.TempsMoteur,
                                             .UserName = Text.Encoding.UTF8.GetBytes(P.SecurityName), .Flags = SnmpV3Packet.REPORTABLE}
        If P.Authentication <> AuthenticationDigests.None Then
            Paquet.Flags = Paquet.Flags Or SnmpV3Packet.AUTH
            Paquet.CleAuth = Usm.Cle(P.AuthenticationSecret, P.EngineId)
        End If
        If P.Privacy <> PrivacyProtocols.None Then
            Paquet.Flags = Paquet.Flags Or SnmpV3Packet.PRIV
            Paquet.ClePriv = Usm.Cle(P.PrivacySecret, P.EngineId)
        End If
        Pdu.RequestId = Hasard()
        Paquet.ScopedPdu.Copie(Pdu)
        Paquet.ScopedPdu.ContextEngineId = P.EngineId
        Return Echange(Paquet.encode(),
            Function(Buf, n)
                If SnmpPacket.GetProtocolVersion(Buf, n) <> 3 Then Return Nothing
                Dim Rep As New SnmpV3Packet With {.CleAuth = Paquet.CleAuth, .ClePriv = Paquet.ClePriv}
                Rep.decode(Buf, n)
                If Rep.MsgId <> Paquet.MsgId Then Return Nothing
                If Rep.ScopedPdu.Type = PduType.Report Then Return Rep
                If Rep.ScopedPdu.Type = PduType.Response AndAlso Rep.ScopedPdu.RequestId = Pdu.RequestId AndAlso
                   (Rep.Flags And 3) = (Paquet.Flags And 3) Then Return Rep
                Return Nothing
            End Function)
    End Function

    ' Decouverte (RFC 3414 4) : une requete vide sans utilisateur ; le rapport de l'agent donne
    ' l'identifiant, les demarrages et le temps de son moteur. False sans rapport exploitable.
    Public Function Discovery(ByVal Param As SecureAgentParameters) As Boolean
        Dim Demande As New SnmpV3Packet With {.MsgId = Hasard(), .Flags = SnmpV3Packet.REPORTABLE}
        Demande.ScopedPdu.RequestId = Hasard()
        Try
            Dim Rep = CType(Echange(Demande.encode(),
                Function(Buf, n)
                    If SnmpPacket.GetProtocolVersion(Buf, n) <> 3 Then Return Nothing
                    Dim r As New SnmpV3Packet
                    r.decode(Buf, n)
                    If r.MsgId = Demande.MsgId AndAlso r.ScopedPdu.Type = PduType.Report Then Return r
                    Return Nothing
                End Function), SnmpV3Packet)
            If Rep.EngineId.Length = 0 Then Return False
            Param.EngineId = Rep.EngineId
            Param.EngineBoots = Rep.EngineBoots
            Param.EngineTime = Rep.EngineTime
            Param.TempsDecouverte = DateTime.UtcNow
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Hasard() As Integer
        SyncLock _hasard
            Return _hasard.Next(1, Integer.MaxValue)
        End SyncLock
    End Function

    ' Envoie la trame (Retry fois de plus apres chaque delai) et rend le premier message de l'agent que
    ' Lit accepte ; Lit rend Nothing pour un message qui n'est pas la reponse attendue
    Private Function Echange(ByVal Trame As Byte(), ByVal Lit As Func(Of Byte(), Integer, SnmpPacket)) As SnmpPacket
        Dim Sock As Socket
        SyncLock _verrou
            If _socket Is Nothing Then
                _socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                _socket.Bind(New IPEndPoint(Net.IPAddress.Any, 0))
            End If
            Sock = _socket
        End SyncLock
        Dim Dest As New IPEndPoint(_address, _port)
        Dim Buf(65535) As Byte
        For Essai = 0 To Math.Max(0, _retry)
            Sock.SendTo(Trame, Dest)
            Dim Chrono = Stopwatch.StartNew
            Do
                Dim Reste As Long = _timeout - Chrono.ElapsedMilliseconds
                If Reste <= 0 OrElse Not Sock.Poll(CInt(Math.Min(Reste, Integer.MaxValue \ 1000)) * 1000, SelectMode.SelectRead) Then Exit Do
                Dim De As EndPoint = New IPEndPoint(Net.IPAddress.Any, 0)
                Dim n As Integer
                Try
                    n = Sock.ReceiveFrom(Buf, De)
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
                    Continue Do
                End Try
                If Not CType(De, IPEndPoint).Address.Equals(_address) Then Continue Do
                Dim Rep As SnmpPacket
                Try
                    Rep = Lit(Buf, n)
                Catch ex As SnmpException
                    Continue Do
                End Try
                If Rep IsNot Nothing Then Return Rep
            Loop
        Next
        Throw New SnmpTimeoutException(String.Format("Request to {0} timed out after {1} attempt(s)", _address, Math.Max(0, _retry) + 1))
    End Function

    ' Envoie la requete sur un autre fil ; Callback est appele une fois, sur ce fil
    Public Function RequestAsync(ByVal Pdu As Pdu, ByVal Param As IAgentParameters, ByVal Callback As SnmpAsyncResponse) As Boolean
        Dim Fil As New Threading.Thread(
            Sub()
                Dim Resultat As AsyncRequestResult = AsyncRequestResult.NoError
                Dim Paquet As SnmpPacket = Nothing
                Try
                    Paquet = Request(Pdu, Param)
                Catch ex As SnmpTimeoutException
                    Resultat = AsyncRequestResult.Timeout
                Catch ex As ObjectDisposedException
                    Resultat = AsyncRequestResult.Terminated
                Catch ex As SocketException
                    Resultat = AsyncRequestResult.SocketSendError
                Catch ex As Exception
                    Resultat = AsyncRequestResult.EncodeError
                End Try
                Callback(Resultat, Paquet)
            End Sub)
        Fil.IsBackground = True
        Fil.Start()
        Return True
    End Function

    Public Sub Close()
        SyncLock _verrou
            If _socket IsNot Nothing Then _socket.Close()
            _socket = Nothing
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub
End Class

''' <summary>
''' Requetes simples a un hote : chaque appel rend un dictionnaire OID -> valeur dans l'ordre de la
''' reponse, ou Nothing (pas de reponse, statut d'erreur). GetNext et GetBulk ne rendent pas les
''' fins de vue MIB.
''' </summary>
Public Class SimpleSnmp
    Private ReadOnly _host As Net.IPAddress
    Private ReadOnly _community As String
    Private _timeout As Integer = 2000
    Private _retry As Integer = 1
    ''' <summary>
    ''' The repetition count is fixed at 50, and NonRepeaters stays 0 because Envoie never sets it.
    ''' The library's SimpleSnmp exposes MaxRepetitions and NonRepeaters as settable properties.
    ''' </summary>
    Private Const MAX_REPETITIONS As Integer = 50

    Public Sub New(ByVal Host As String, ByVal Community As String)
        Try
            _host = IpAddress.Resout(Host)
        Catch
            _host = Nothing
        End Try
        _community = Community
    End Sub
    Public ReadOnly Property Valid As Boolean
        Get
            Return _host IsNot Nothing AndAlso _community IsNot Nothing
        End Get
    End Property
    Public Property Timeout As Integer
        Get
            Return _timeout
        End Get
        Set(ByVal v As Integer)
            _timeout = v
        End Set
    End Property
    Public Property Retry As Integer
        Get
            Return _retry
        End Get
        Set(ByVal v As Integer)
            _retry = v
        End Set
    End Property

    Public Function [Get](ByVal Version As SnmpVersion, ByVal Oids As String()) As Dictionary(Of Oid, AsnType)
        Return Envoie(PduType.Get, Version, Oids)
    End Function
    Public Function GetNext(ByVal Version As SnmpVersion, ByVal Oids As String()) As Dictionary(Of Oid, AsnType)
        Return Envoie(PduType.GetNext, Version, Oids)
    End Function
    Public Function GetBulk(ByVal Oids As String()) As Dictionary(Of Oid, AsnType)
        Return Envoie(PduType.GetBulk, SnmpVersion.Ver2, Oids)
    End Function

    Private Function Envoie(ByVal Type As PduType, ByVal Version As SnmpVersion, ByVal Oids As String()) As Dictionary(Of Oid, AsnType)
        If Not Valid Then Return Nothing
        Dim Requete As New Pdu(Type)
        For Each o In Oids
            Requete.VbList.Add(o)
        Next
        If Type = PduType.GetBulk Then Requete.MaxRepetitions = MAX_REPETITIONS
        Dim Rep As SnmpPacket
        Using Cible As New UdpTarget(_host) With {.Timeout = _timeout, .Retry = _retry}
            Try
                Rep = Cible.Request(Requete, New AgentParameters(Version, New OctetString(_community)))
            Catch
                Return Nothing
            End Try
        End Using
        If Rep.Pdu.ErrorStatus <> 0 Then Return Nothing
        Dim Res As New Dictionary(Of Oid, AsnType)
        For Each v In Rep.Pdu.VbList
            If Type <> PduType.Get AndAlso TypeOf v.Value Is EndOfMibView Then Continue For
            If Not Res.ContainsKey(v.Oid) Then Res.Add(v.Oid, v.Value)
        Next
        If Type <> PduType.Get AndAlso Res.Count = 0 Then Return Nothing
        Return Res
    End Function
End Class

''' <summary>
''' Noms des types de valeurs.
''' </summary>
Public Class SnmpConstants
    Public Shared Function GetTypeName(ByVal Type As Byte) As String
        Select Case Type
            Case &H2 : Return "Integer32"
            Case &H4 : Return "OctetString"
            Case &H5 : Return "Null"
            Case &H6 : Return "ObjectId"
            Case &H40 : Return "IPAddress"
            Case &H41 : Return "Counter32"
            Case &H42 : Return "Gauge32"
            Case &H43 : Return "TimeTicks"
            Case &H44 : Return "Opaque"
            Case &H46 : Return "Counter64"
            Case &H80 : Return "NoSuchObject"
            Case &H81 : Return "NoSuchInstance"
            Case &H82 : Return "EndOfMibView"
            Case Else : Return "Unknown"
        End Select
    End Function
End Class

''' <summary>
''' Textes des statuts d'erreur (RFC 3416).
''' </summary>
Public Class SnmpError
    Private Shared ReadOnly _messages As String() = {"noError", "tooBig", "noSuchName", "badValue", "readOnly", "genErr", "noAccess",
        "wrongType", "wrongLength", "wrongEncoding", "wrongValue", "noCreation", "inconsistentValue", "resourceUnavailable",
        "commitFailed", "undoFailed", "authorizationError", "notWritable", "inconsistentName"}
    Public Shared Function ErrorMessage(ByVal ErrorStatus As Integer) As String
        If ErrorStatus >= 0 AndAlso ErrorStatus < _messages.Length Then Return _messages(ErrorStatus)
        Return "Unknown error " & ErrorStatus
    End Function
End Class

''' <summary>
''' Texte d'un rapport SNMPv3 d'apres ses compteurs usmStats (RFC 3414).
''' </summary>
Public Class SNMPV3ReportError
    Public Shared Function TranslateError(ByVal Packet As SnmpV3Packet) As String
        Dim Textes As String() = {"", "unsupported security level", "not in time window", "unknown user name", "unknown engine id",
                                  "wrong digest", "decryption error"}
        For Each v In Packet.ScopedPdu.VbList
            Dim Arcs = Oid.GetChildIdentifiers(New Oid("1.3.6.1.6.3.15.1.1"), v.Oid)
            If Arcs IsNot Nothing AndAlso Arcs.Length > 0 AndAlso Arcs(0) < Textes.Length Then Return "SNMPv3 report: " & Textes(CInt(Arcs(0)))
        Next
        Return "SNMPv3 report"
    End Function
End Class

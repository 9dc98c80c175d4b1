'----------------------------------------------------------------------------------------------------
'   Remplace la bibliotheque SnmpSharpNet : SNMPv3 ecrit d'apres les RFC 3412 (message v3, ScopedPDU),
'   3414 (USM : cle tiree du mot de passe et localisee, HMAC-SHA1-96) et 3826 (AES-128 CFB).
'   Seuls SHA1 et AES128 sont ecrits : MD5, DES, AES192 et AES256 font echouer la requete.
'----------------------------------------------------------------------------------------------------

''' <summary>
''' Parametres SNMPv3 (USM) : utilisateur, authentification et confidentialite, et ce que la
''' decouverte a appris du moteur de l'agent (identifiant, demarrages, temps).
''' </summary>
Public Class SecureAgentParameters
    Implements IAgentParameters
    Friend SecurityName As String = ""
    Friend Authentication As AuthenticationDigests
    Friend AuthenticationSecret As String = ""
    Friend Privacy As PrivacyProtocols
    Friend PrivacySecret As String = ""
    Friend EngineId As Byte() = {}
    Friend EngineBoots As Integer
    Friend EngineTime As Integer
    Friend TempsDecouverte As DateTime
    Public Sub noAuthNoPriv(ByVal SecurityName As String)
        authPriv(SecurityName, AuthenticationDigests.None, "", PrivacyProtocols.None, "")
    End Sub
    Public Sub authNoPriv(ByVal SecurityName As String, ByVal Digest As AuthenticationDigests, ByVal Secret As String)
        authPriv(SecurityName, Digest, Secret, PrivacyProtocols.None, "")
    End Sub
    Public Sub authPriv(ByVal SecurityName As String, ByVal Digest As AuthenticationDigests, ByVal Secret As String, ByVal Privacy As PrivacyProtocols, ByVal PrivacySecret As String)
        Me.SecurityName = If(SecurityName, "")
        Authentication = Digest
        AuthenticationSecret = Secret
        Me.Privacy = Privacy
        Me.PrivacySecret = PrivacySecret
    End Sub
    ' Temps du moteur de l'agent maintenant : celui de la decouverte plus le temps ecoule depuis
    Friend ReadOnly Property TempsMoteur As Integer
        Get
            Return CInt(Math.Min(Integer.MaxValue, EngineTime + Math.Max(0, (DateTime.UtcNow - TempsDecouverte).TotalSeconds)))
        End Get
    End Property
    Private ReadOnly Property SnmpVersion As SnmpVersion Implements IAgentParameters.SnmpVersion
        Get
            Return SnmpVersion.Ver3
        End Get
    End Property
End Class

''' <summary>
''' Message SNMPv3 : msgGlobalData (identifiant, taille maximale, drapeaux, modele USM = 3), parametres
''' USM et ScopedPDU, en clair ou chiffree. Les cles (deja localisees) servent au codage et au decodage.
''' </summary>
Public Class SnmpV3Packet
    Inherits SnmpPacket
    Friend Const AUTH As Byte = 1, PRIV As Byte = 2, REPORTABLE As Byte = 4
    Private Const TAILLE_MAX As Integer = 65507
    Private ReadOnly _scopedPdu As New ScopedPdu
    Friend MsgId As Integer
    Friend Flags As Byte
    Friend EngineId As Byte() = {}
    Friend EngineBoots As Integer
    Friend EngineTime As Integer
    Friend UserName As Byte() = {}
    Friend CleAuth As Byte()
    Friend ClePriv As Byte()
    Private Shared _sel As Long = New Random().Next() * 65536L

    Public Sub New()
        MyBase.New(SnmpVersion.Ver3)
        SetPdu(_scopedPdu)
    End Sub

    Public ReadOnly Property ScopedPdu As ScopedPdu
        Get
            Return _scopedPdu
        End Get
    End Property

    Public Overrides Function encode() As Byte()
        Dim Scoped As Byte() = _scopedPdu.EncodeScoped
        Dim Sel As Byte() = {}
        If (Flags And PRIV) <> 0 Then
            Sel = BitConverter.GetBytes(Threading.Interlocked.Increment(_sel))
            Scoped = Ber.Tlv(4, Usm.AesCfb(ClePriv, Usm.Iv(EngineBoots, EngineTime, Sel), Scoped, True))
        End If
        Dim SelTlv As Byte() = Ber.Tlv(4, Sel)
        Dim Securite As Byte() = Ber.Tlv(&H30, Ber.Joint(Ber.Tlv(4, EngineId), Ber.Tlv(2, Ber.EntierSigne(EngineBoots)), Ber.Tlv(2, Ber.EntierSigne(EngineTime)),
                                                       Ber.Tlv(4, UserName), Ber.Tlv(4, New Byte(If((Flags And AUTH) <> 0, 11, -1)) {}), SelTlv))
        Dim Globales As Byte() = Ber.Tlv(&H30, Ber.Joint(Ber.Tlv(2, Ber.EntierSigne(MsgId)), Ber.Tlv(2, Ber.EntierSigne(TAILLE_MAX)),
                                                       Ber.Tlv(4, {Flags}), Ber.Tlv(2, {3})))
        Dim Message As Byte() = Ber.Tlv(&H30, Ber.Joint(Ber.Tlv(2, {3}), Globales, Ber.Tlv(4, Securite), Scoped))
        ' msgAuthenticationParameters : les 12 octets qui precedent msgPrivacyParameters et les donnees
        If (Flags And AUTH) <> 0 Then Array.Copy(Usm.Hmac96(CleAuth, Message), 0, Message, Message.Length - Scoped.Length - SelTlv.Length - 12, 12)
        Return Message
    End Function

    ' Lit un message v3 : verifie son authentification et dechiffre ses donnees s'il le faut
    Public Overrides Function decode(ByVal Buf As Byte(), ByVal Length As Integer) As Integer
        Dim Pos As Integer = 0, Tag As Byte
        Dim Fin As Integer = Ber.Lit(Buf, Pos, Length, Tag)
        Fin += Pos
        If Tag <> &H30 OrElse Ber.LitSigne(Ber.LitAttendu(Buf, Pos, Fin, 2), 4) <> 3 Then Throw New SnmpDecodingException("SNMPv3 : message v3 attendu")
        Dim FinBloc As Integer = Ber.Lit(Buf, Pos, Fin, Tag) + Pos
        MsgId = CInt(Ber.LitSigne(Ber.LitAttendu(Buf, Pos, FinBloc, 2), 4))
        Ber.LitAttendu(Buf, Pos, FinBloc, 2)
        Dim Drapeaux As Byte() = Ber.LitAttendu(Buf, Pos, FinBloc, 4)
        If Drapeaux.Length <> 1 OrElse Ber.LitSigne(Ber.LitAttendu(Buf, Pos, FinBloc, 2), 4) <> 3 Then Throw New SnmpDecodingException("SNMPv3 : modele de securite USM attendu")
        Flags = Drapeaux(0)
        FinBloc = Ber.Lit(Buf, Pos, Fin, Tag) + Pos
        Ber.Lit(Buf, Pos, FinBloc, Tag)
        EngineId = Ber.LitAttendu(Buf, Pos, FinBloc, 4)
        EngineBoots = CInt(Ber.LitSigne(Ber.LitAttendu(Buf, Pos, FinBloc, 2), 4))
        EngineTime = CInt(Ber.LitSigne(Ber.LitAttendu(Buf, Pos, FinBloc, 2), 4))
        UserName = Ber.LitAttendu(Buf, Pos, FinBloc, 4)
        Dim Signature As Byte() = Ber.LitAttendu(Buf, Pos, FinBloc, 4)
        Dim PosSignature As Integer = Pos - Signature.Length
        Dim Sel As Byte() = Ber.LitAttendu(Buf, Pos, FinBloc, 4)
        Pos = FinBloc
        If (Flags And AUTH) <> 0 Then
            If CleAuth Is Nothing OrElse Signature.Length <> 12 Then Throw New SnmpException("SNMPv3 : message authentifie inattendu")
            Dim Copie(Fin - 1) As Byte
            Array.Copy(Buf, Copie, Fin)
            Array.Clear(Copie, PosSignature, 12)
            If Not Usm.Hmac96(CleAuth, Copie).SequenceEqual(Signature) Then Throw New SnmpException("SNMPv3 : authentification du message refusee")
        End If
        If (Flags And PRIV) <> 0 Then
            If ClePriv Is Nothing OrElse Sel.Length <> 8 Then Throw New SnmpException("SNMPv3 : message chiffre inattendu")
            Dim Clair As Byte() = Usm.AesCfb(ClePriv, Usm.Iv(EngineBoots, EngineTime, Sel), Ber.LitAttendu(Buf, Pos, Fin, 4), False)
            _scopedPdu.DecodeScoped(Clair, 0, Clair.Length)
        Else
            _scopedPdu.DecodeScoped(Buf, Pos, Fin)
        End If
        Return Fin
    End Function
End Class

''' <summary>
''' PDU d'un message v3 avec son contexte (contextEngineID, contextName).
''' </summary>
Public Class ScopedPdu
    Inherits Pdu
    Friend ContextEngineId As Byte() = {}
    Friend ContextName As Byte() = {}
    ' Reprend type, identifiant, erreurs (ou NonRepeaters/MaxRepetitions) et varbinds d'une PDU
    Friend Sub Copie(ByVal Source As Pdu)
        Type = Source.Type
        RequestId = Source.RequestId
        ErrorStatus = Source.ErrorStatus
        ErrorIndex = Source.ErrorIndex
        VbList.Clear()
        For Each v In Source.VbList
            VbList.Add(v)
        Next
    End Sub
    Friend Function EncodeScoped() As Byte()
        Return Ber.Tlv(&H30, Ber.Joint(Ber.Tlv(4, ContextEngineId), Ber.Tlv(4, ContextName), Encode))
    End Function
    Friend Sub DecodeScoped(ByVal Buf As Byte(), ByVal Pos As Integer, ByVal Fin As Integer)
        Dim Tag As Byte
        Fin = Ber.Lit(Buf, Pos, Fin, Tag) + Pos
        If Tag <> &H30 Then Throw New SnmpDecodingException("SNMPv3 : ScopedPDU attendue")
        ContextEngineId = Ber.LitAttendu(Buf, Pos, Fin, 4)
        ContextName = Ber.LitAttendu(Buf, Pos, Fin, 4)
        Decode(Buf, Pos, Fin)
    End Sub
End Class

' Cles et chiffrement USM
Friend Module Usm
    ' Cle localisee (RFC 3414 A.2.2) : SHA1 du mot de passe repete sur 1 Mo, puis SHA1(Ku + EngineId + Ku)
    Friend Function Cle(ByVal MotDePasse As String, ByVal EngineId As Byte()) As Byte()
        If String.IsNullOrEmpty(MotDePasse) Then Throw New SnmpException("SNMPv3: the password is empty")
        Dim Mdp As Byte() = Text.Encoding.UTF8.GetBytes(MotDePasse)
        Dim Bloc(63) As Byte, Index As Integer = 0
        Using H = Security.Cryptography.SHA1.Create
            For Cpt = 1 To 1048576 \ 64
                For j = 0 To 63
                    Bloc(j) = Mdp(Index Mod Mdp.Length)
                    Index += 1
                Next
                H.TransformBlock(Bloc, 0, 64, Nothing, 0)
            Next
            H.TransformFinalBlock(Bloc, 0, 0)
            Dim Ku As Byte() = H.Hash
            Using L = Security.Cryptography.SHA1.Create
                Return L.ComputeHash(Ber.Joint(Ku, EngineId, Ku))
            End Using
        End Using
    End Function

    ' HMAC-SHA1-96 : les 12 premiers octets du HMAC-SHA1 du message
    Friend Function Hmac96(ByVal CleAuth As Byte(), ByVal Message As Byte()) As Byte()
        Using H As New Security.Cryptography.HMACSHA1(CleAuth)
            Return H.ComputeHash(Message).Take(12).ToArray
        End Using
    End Function

    ' IV AES (RFC 3826 3.1.2.1) : demarrages et temps du moteur (4 octets chacun, gros-boutiste), puis le sel
    Friend Function Iv(ByVal Boots As Integer, ByVal Temps As Integer, ByVal Sel As Byte()) As Byte()
        Return {24, 16, 8, 0, 24, 16, 8, 0}.Select(Function(d, k) CByte((If(k < 4, Boots, Temps) >> d) And &HFF)).Concat(Sel).ToArray
    End Function

    ' AES-128 en mode CFB 128 bits, sans bourrage : 16 premiers octets de la cle localisee
    Friend Function AesCfb(ByVal ClePriv As Byte(), ByVal Iv As Byte(), ByVal Donnees As Byte(), ByVal Chiffre As Boolean) As Byte()
        Dim Res(Donnees.Length - 1) As Byte, Flux(15) As Byte
        Dim Retour As Byte() = CType(Iv.Clone, Byte())
        Using A = Security.Cryptography.Aes.Create
            A.Mode = Security.Cryptography.CipherMode.ECB
            A.Padding = Security.Cryptography.PaddingMode.None
            A.Key = ClePriv.Take(16).ToArray
            Using E = A.CreateEncryptor
                For i = 0 To Donnees.Length - 1 Step 16
                    E.TransformBlock(Retour, 0, 16, Flux, 0)
                    For j = 0 To Math.Min(16, Donnees.Length - i) - 1
                        Res(i + j) = Donnees(i + j) Xor Flux(j)
                        Retour(j) = If(Chiffre, Res(i + j), Donnees(i + j))
                    Next
                Next
            End Using
        End Using
        Return Res
    End Function
End Module

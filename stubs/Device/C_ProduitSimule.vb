'----------------------------------------------------------------------------------------------------
'   Stand-in des produits reseau (Device) : un produit simule. Ses valeurs SNMP viennent d'un fichier
'   de donnees (format dans le README et en tete de data/produit_g.txt), un SET les change en memoire.
'   L'agent SNMP v1/v2c ecoute sur <adresse>:161 et repond comme net-snmp : communaute inconnue, pas
'   de reponse ; instance absente, noSuchName en v1, noSuchInstance/noSuchObject en v2c ; fin de MIB,
'   noSuchName en v1, endOfMibView en v2c ; SET avec la communaute de lecture, noSuchName/noAccess ;
'   SET d'un OID absent, noSuchName/notWritable ; SET d'un autre type, badValue/wrongType.
'   Crochets par OID (Lectures, Ecritures) pour les comportements propres a un OID.
'----------------------------------------------------------------------------------------------------
Public Class C_ProduitSimule
    ''' <summary>
    ''' Crochet de lecture : recoit la valeur enregistree (Nothing si aucune) et rend celle a repondre
    ''' (Nothing = instance absente).
    ''' </summary>
    Public Delegate Function LectureHandler(ByVal Id As Oid, ByVal Valeur As AsnType) As AsnType
    ''' <summary>
    ''' Crochet d'ecriture : appele avant d'enregistrer la valeur ; rend un statut d'erreur SNMP
    ''' (0 = accepte, la valeur est alors enregistree).
    ''' </summary>
    Public Delegate Function EcritureHandler(ByVal Id As Oid, ByVal Valeur As AsnType) As Integer

    Private ReadOnly _champs As New Dictionary(Of String, String)
    Private ReadOnly _valeurs As New SortedList(Of Oid, AsnType)
    Private ReadOnly _objets As New List(Of Oid)
    Private ReadOnly _lectures As New Dictionary(Of Oid, LectureHandler)
    Private ReadOnly _ecritures As New Dictionary(Of Oid, EcritureHandler)
    Private _adresse As Net.IPAddress
    Private _ecoute As C_EcouteUdp

    Public Sub New(ByVal Fichier As String)
        Charge(Fichier)
        C_Transfert.Installe(Me)
    End Sub

#Region "Proprietes"
    Public ReadOnly Property Adresse As Net.IPAddress
        Get
            Return _adresse
        End Get
    End Property
    Public ReadOnly Property Lecture As String
        Get
            Return Champ("lecture")
        End Get
    End Property
    Public ReadOnly Property Ecriture As String
        Get
            Return Champ("ecriture")
        End Get
    End Property
    ' Champ du fichier de donnees (mac, nom, udap_utilisateur, ...), "" s'il manque
    Public ReadOnly Property Champ(ByVal Nom As String) As String
        Get
            Dim v As String = ""
            _champs.TryGetValue(Nom.ToLower, v)
            Return v
        End Get
    End Property
    ' Valeur SNMP enregistree (sans crochet), Nothing si l'OID manque
    Public Property Valeur(ByVal Id As String) As AsnType
        Get
            SyncLock _valeurs
                Dim v As AsnType = Nothing
                _valeurs.TryGetValue(New Oid(Id), v)
                Return v
            End SyncLock
        End Get
        Set(ByVal v As AsnType)
            SyncLock _valeurs
                _valeurs(New Oid(Id)) = v
            End SyncLock
        End Set
    End Property
    Public ReadOnly Property Lectures As Dictionary(Of Oid, LectureHandler)
        Get
            Return _lectures
        End Get
    End Property
    Public ReadOnly Property Ecritures As Dictionary(Of Oid, EcritureHandler)
        Get
            Return _ecritures
        End Get
    End Property
#End Region

#Region "Fichier de donnees"
    Private Sub Charge(ByVal Fichier As String)
        Dim Table As Oid = Nothing
        Dim Types As String() = Nothing
        Dim NumLigne As Integer = 0
        For Each Brute In IO.File.ReadAllLines(Fichier)
            NumLigne += 1
            Dim Ligne As String = Brute.Trim
            If Ligne = "" OrElse Ligne.StartsWith("#") Then Continue For
            Try
                If Ligne.Contains("|") Then
                    ' ligne de table : instance | colonne 1 | colonne 2 ...
                    If Table Is Nothing Then Throw New FormatException("ligne de table hors d'une table")
                    Dim Cellules As String() = Ligne.Split("|"c).Select(Function(c) c.Trim).ToArray
                    If Cellules.Length <> Types.Length + 1 Then Throw New FormatException(String.Format("{0} cellules au lieu de {1}", Cellules.Length - 1, Types.Length))
                    For Col = 1 To Types.Length
                        Dim Id As New Oid(String.Format("{0}.{1}.{2}", Table, Col, Instance(Cellules(0))))
                        _valeurs(Id) = If(Cellules(Col) = "~", New Null, Convertit(Types(Col - 1), Cellules(Col)))
                    Next
                    Continue For
                End If
                Dim m = Text.RegularExpressions.Regex.Match(Ligne, "^(\S+)\s*(.*)$")
                Dim Cle As String = m.Groups(1).Value
                Dim Reste As String = m.Groups(2).Value.Trim
                Table = Nothing
                If Cle = "table" Then
                    ' debut de table : OID de l'entree puis le type de chaque colonne
                    Dim Mots As String() = Reste.Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                    Table = New Oid(Mots(0))
                    Types = Mots.Skip(1).ToArray
                    For Col = 1 To Types.Length
                        _objets.Add(New Oid(Table.ToString & "." & Col))
                    Next
                ElseIf Char.IsDigit(Cle(0)) OrElse Cle(0) = "."c Then
                    ' valeur scalaire : OID TYPE VALEUR ; l'objet d'un OID en .0 est son parent
                    Dim Id As New Oid(Cle)
                    Dim m2 = Text.RegularExpressions.Regex.Match(Reste, "^(\S+)\s*(.*)$")
                    _valeurs(Id) = Convertit(m2.Groups(1).Value, m2.Groups(2).Value.Trim)
                    Dim Arcs As UInteger() = Id.ToArray
                    _objets.Add(If(Arcs.Last = 0, New Oid(Arcs.Take(Arcs.Length - 1).ToArray), Id))
                Else
                    _champs(Cle.ToLower) = Reste
                End If
            Catch ex As Exception
                Throw New FormatException(String.Format("{0}, ligne {1} : {2}", Fichier, NumLigne, ex.Message), ex)
            End Try
        Next
        _adresse = Net.IPAddress.Parse(Champ("adresse"))
    End Sub

    ' Instance d'une ligne : numerique telle quelle, sinon longueur puis codes des caracteres
    Private Shared Function Instance(ByVal Texte As String) As String
        If Texte.All(Function(c) Char.IsDigit(c) OrElse c = "."c) Then Return Texte
        Dim Octets As Byte() = Text.Encoding.UTF8.GetBytes(Texte)
        Return Octets.Length & "." & String.Join(".", Octets)
    End Function

    Private Shared Function Convertit(ByVal Type As String, ByVal Texte As String) As AsnType
        Select Case Type
            Case "i" : Return New Integer32(Integer.Parse(Texte))
            Case "u" : Return New Gauge32(UInteger.Parse(Texte))
            Case "c" : Return New Counter32(UInteger.Parse(Texte))
            Case "C" : Return New Counter64(ULong.Parse(Texte))
            Case "t" : Return New TimeTicks(UInteger.Parse(Texte))
            Case "a" : Return New SnmpSharpNet.IpAddress(Texte)
            Case "o" : Return New Oid(Texte)
            Case "s" : Return New OctetString(Texte)
            Case "x" : Return New OctetString(Texte.Split(New Char() {" "c, ":"c, "-"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray)
            Case "n" : Return New Null
            Case Else : Throw New FormatException("type inconnu : " & Type)
        End Select
    End Function
#End Region

#Region "Agent SNMP"
    Public Sub Start()
        _ecoute = New C_EcouteUdp(Function(Trame)
                                      Dim Rep As Byte() = Repond(Trame, Trame.Length)
                                      Return If(Rep Is Nothing, New Byte()() {}, {Rep})
                                  End Function)
        _ecoute.Start(New Net.IPEndPoint(_adresse, 161))
    End Sub

    Public Sub [Stop]()
        If _ecoute IsNot Nothing Then _ecoute.Stop()
        _ecoute = Nothing
    End Sub

    ' Nouvelle adresse du produit (SET_IP par UDAP) : l'agent SNMP est relance sur elle
    Public Sub ChangeAdresse(ByVal Nouvelle As Net.IPAddress)
        [Stop]()
        _adresse = Nouvelle
        Start()
    End Sub

    ''' <summary>
    ''' Traite un message SNMP et rend la reponse codee, Nothing s'il n'en faut pas.
    ''' </summary>
    Public Function Repond(ByVal Trame As Byte(), ByVal Longueur As Integer) As Byte()
        Dim Requete As SnmpPacket
        Select Case SnmpPacket.GetProtocolVersion(Trame, Longueur)
            Case 0 : Requete = New SnmpV1Packet
            Case 1 : Requete = New SnmpV2Packet
            Case Else : Return Nothing
        End Select
        Requete.decode(Trame, Longueur)
        Dim v1 As Boolean = Requete.Version = SnmpVersion.Ver1
        Dim Communaute As String = Requete.Community.ToString
        If Communaute <> Lecture AndAlso Communaute <> Ecriture Then Return Nothing
        Dim q As Pdu = Requete.Pdu
        If q.Type = PduType.GetBulk AndAlso v1 Then Return Nothing
        Dim MaxRep As Integer = Math.Min(Math.Max(q.MaxRepetitions, 0), 1000)
        Do
            Dim Reponse As SnmpPacket = If(v1, CType(New SnmpV1Packet, SnmpPacket), New SnmpV2Packet)
            Reponse.Community = Requete.Community
            Dim r As Pdu = Reponse.Pdu
            r.Type = PduType.Response
            r.RequestId = q.RequestId
            SyncLock _valeurs
                Select Case q.Type
                    Case PduType.Get : Lit(q, r, v1)
                    Case PduType.GetNext : LitSuivants(q, r, v1)
                    Case PduType.GetBulk : LitEnBloc(q, r, MaxRep)
                    Case PduType.Set : Ecrit(q, r, v1, Communaute = Ecriture)
                    Case Else : Return Nothing
                End Select
            End SyncLock
            If r.ErrorStatus <> 0 Then
                ' en erreur, la reponse reprend les varbinds de la requete
                r.VbList.Clear()
                For Each v In q.VbList
                    r.VbList.Add(v)
                Next
            End If
            Dim Octets As Byte() = Reponse.encode
            ' une reponse GetBulk trop grande pour UDP est refaite avec moins de repetitions
            If Octets.Length <= 65000 OrElse q.Type <> PduType.GetBulk OrElse MaxRep <= 1 Then Return Octets
            MaxRep \= 2
        Loop
    End Function

    ' Valeur a repondre pour un OID (crochet compris), Nothing si l'instance manque
    Private Function Servie(ByVal Id As Oid) As AsnType
        Dim v As AsnType = Nothing
        _valeurs.TryGetValue(Id, v)
        Dim h As LectureHandler = Nothing
        If _lectures.TryGetValue(Id, h) Then v = h(Id, v)
        Return v
    End Function

    ' Premier OID servi apres Id dans l'ordre lexicographique, Nothing en fin de MIB
    Private Function Suivant(ByVal Id As Oid) As Vb
        Dim Cles As IList(Of Oid) = _valeurs.Keys
        Dim Bas As Integer = 0
        Dim Haut As Integer = Cles.Count
        While Bas < Haut
            Dim m As Integer = (Bas + Haut) \ 2
            If Cles(m).CompareTo(Id) <= 0 Then Bas = m + 1 Else Haut = m
        End While
        For k = Bas To Cles.Count - 1
            Dim v As AsnType = Servie(Cles(k))
            If v IsNot Nothing Then Return New Vb(Cles(k), v)
        Next
        Return Nothing
    End Function

    Private Sub Lit(ByVal q As Pdu, ByVal r As Pdu, ByVal v1 As Boolean)
        For i = 0 To q.VbList.Count - 1
            Dim Id As Oid = q.VbList(i).Oid
            Dim v As AsnType = Servie(Id)
            If v Is Nothing Then
                If v1 Then
                    r.ErrorStatus = 2 ' noSuchName
                    r.ErrorIndex = i + 1
                    Return
                End If
                v = If(_objets.Any(Function(o) o.IsRootOf(Id)), CType(New NoSuchInstance, AsnType), New NoSuchObject)
            End If
            r.VbList.Add(New Vb(Id, v))
        Next
    End Sub

    Private Sub LitSuivants(ByVal q As Pdu, ByVal r As Pdu, ByVal v1 As Boolean)
        For i = 0 To q.VbList.Count - 1
            Dim s As Vb = Suivant(q.VbList(i).Oid)
            If s Is Nothing Then
                If v1 Then
                    r.ErrorStatus = 2 ' noSuchName
                    r.ErrorIndex = i + 1
                    Return
                End If
                s = New Vb(q.VbList(i).Oid, New EndOfMibView)
            End If
            r.VbList.Add(s)
        Next
    End Sub

    ' GetBulk (RFC 3416 4.2.3) : un suivant pour chaque non-repeteur, puis MaxRep tours sur les autres
    Private Sub LitEnBloc(ByVal q As Pdu, ByVal r As Pdu, ByVal MaxRep As Integer)
        Dim n As Integer = Math.Min(Math.Max(q.NonRepeaters, 0), q.VbList.Count)
        For i = 0 To n - 1
            r.VbList.Add(If(Suivant(q.VbList(i).Oid), New Vb(q.VbList(i).Oid, New EndOfMibView)))
        Next
        Dim Derniers As List(Of Oid) = q.VbList.Skip(n).Select(Function(v) v.Oid).ToList
        For Tour = 1 To If(Derniers.Count = 0, 0, MaxRep)
            Dim Fin As Boolean = True
            For j = 0 To Derniers.Count - 1
                Dim s As Vb = If(Suivant(Derniers(j)), New Vb(Derniers(j), New EndOfMibView))
                r.VbList.Add(s)
                Derniers(j) = s.Oid
                If Not TypeOf s.Value Is EndOfMibView Then Fin = False
            Next
            If Fin Then Exit For
        Next
    End Sub

    ' SET : tout est verifie avant d'ecrire
    Private Sub Ecrit(ByVal q As Pdu, ByVal r As Pdu, ByVal v1 As Boolean, ByVal Autorise As Boolean)
        For i = 0 To q.VbList.Count - 1
            Dim Actuelle As AsnType = Nothing
            If Not Autorise Then
                r.ErrorStatus = If(v1, 2, 6) ' noSuchName / noAccess
            ElseIf Not _valeurs.TryGetValue(q.VbList(i).Oid, Actuelle) Then
                r.ErrorStatus = If(v1, 2, 17) ' noSuchName / notWritable
            ElseIf Actuelle.Type <> q.VbList(i).Value.Type Then
                r.ErrorStatus = If(v1, 3, 7) ' badValue / wrongType
            End If
            If r.ErrorStatus <> 0 Then
                r.ErrorIndex = i + 1
                Return
            End If
        Next
        For i = 0 To q.VbList.Count - 1
            Dim v As Vb = q.VbList(i)
            Dim h As EcritureHandler = Nothing
            If _ecritures.TryGetValue(v.Oid, h) Then r.ErrorStatus = h(v.Oid, v.Value)
            If r.ErrorStatus <> 0 Then
                r.ErrorIndex = i + 1
                Return
            End If
            _valeurs(v.Oid) = v.Value
            r.VbList.Add(v)
        Next
    End Sub
#End Region
End Class

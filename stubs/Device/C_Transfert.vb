'----------------------------------------------------------------------------------------------------
'   Stand-in des produits reseau (Device) : le cote produit du transfert de configuration par SNMP,
'   tel que C_Snmp.Upload et Download le menent, sur E.1.2.8.{1..8}.0 (E = 1.3.6.1.4.1.28097) :
'   1 action (SET 1 envoi, 2 lecture), 2 type, 3 taille d'un bloc, 4 numero de bloc, 5 empreinte MD5
'   (hexa minuscule), 6 bloc, 7 resultat (1 pret, 2 en cours, 3 echec), 8 session.
'   Envoi : chaque bloc est precede de son numero (0, 1, ... sans trou) et fait au plus la taille ;
'   un bloc plus court (ou vide) est le dernier : le fichier recu n'est garde que si son empreinte est
'   celle annoncee. Le produit range chaque bloc plein : la lecture du resultat qui suit rend 2.
'   Lecture : chaque GET du bloc rend le suivant en hexa ("0a 1f ..") ; apres le dernier, le numero de
'   bloc manque (noSuchName en v1, noSuchInstance en v2c). Un refus rend genErr (5).
'   Le fichier est garde en memoire, par produit.
'----------------------------------------------------------------------------------------------------
Public Class C_Transfert
    Private Const Racine As String = "1.3.6.1.4.1.28097.1.2.8."
    Private Const GenErr As Integer = 5
    Private ReadOnly _produit As C_ProduitSimule
    Private _fichier As Byte()          ' fichier garde, Nothing avant le premier envoi reussi
    Private _recu As IO.MemoryStream    ' blocs recus, Nothing hors d'un envoi
    Private _empreinte As String = ""   ' empreinte annoncee pour l'envoi
    Private _paquet As Integer          ' envoi : bloc attendu ; lecture : prochain bloc servi
    Private _annonce As Integer = -1    ' numero ecrit pour le bloc qui suit
    Private _lecture As Boolean
    Private _resultat As Integer = 1

    ' Branche le transfert sur le produit si son fichier de donnees declare ces OID
    Public Shared Function Installe(ByVal Produit As C_ProduitSimule) As C_Transfert
        Return If(Produit.Valeur(Racine & "8.0") Is Nothing, Nothing, New C_Transfert(Produit))
    End Function

    Private Sub New(ByVal Produit As C_ProduitSimule)
        _produit = Produit
        _produit.Ecritures(New Oid(Racine & "1.0")) = AddressOf EcritAction
        _produit.Ecritures(New Oid(Racine & "4.0")) = AddressOf EcritPaquet
        _produit.Ecritures(New Oid(Racine & "5.0")) = Function(Id, v)
                                                         _empreinte = v.ToString
                                                         Return 0
                                                     End Function
        _produit.Ecritures(New Oid(Racine & "6.0")) = AddressOf EcritBloc
        _produit.Lectures(New Oid(Racine & "4.0")) = Function(Id, v) If(_lecture AndAlso _paquet < NbBlocs(), New Integer32(_paquet), Nothing)
        _produit.Lectures(New Oid(Racine & "5.0")) = Function(Id, v) If(_fichier Is Nothing, v, New OctetString(Empreinte(_fichier)))
        _produit.Lectures(New Oid(Racine & "6.0")) = AddressOf LitBloc
        _produit.Lectures(New Oid(Racine & "7.0")) = AddressOf LitResultat
    End Sub

    Private ReadOnly Property Taille As Integer
        Get
            Return CInt(_produit.Valeur(Racine & "3.0").ToString)
        End Get
    End Property

    Private Function NbBlocs() As Integer
        Return (_fichier.Length + Taille - 1) \ Taille
    End Function

    Private Shared Function Empreinte(ByVal Octets As Byte()) As String
        Return String.Concat(Security.Cryptography.MD5.Create().ComputeHash(Octets).Select(Function(o) o.ToString("x2")))
    End Function

    Private Function Echec() As Integer
        _resultat = 3
        _recu = Nothing
        Return GenErr
    End Function

    Private Function EcritAction(ByVal Id As Oid, ByVal Valeur As AsnType) As Integer
        Select Case Valeur.ToString
            Case "1"
                _recu = New IO.MemoryStream
                _lecture = False
            Case "2"
                If _fichier Is Nothing Then Return GenErr ' rien a servir
                _recu = Nothing
                _lecture = True
            Case Else
                Return GenErr
        End Select
        _paquet = 0
        _annonce = -1
        _resultat = 1
        Return 0
    End Function

    Private Function EcritPaquet(ByVal Id As Oid, ByVal Valeur As AsnType) As Integer
        If _recu Is Nothing OrElse CInt(Valeur.ToString) <> _paquet Then Return Echec()
        _annonce = _paquet
        Return 0
    End Function

    Private Function EcritBloc(ByVal Id As Oid, ByVal Valeur As AsnType) As Integer
        Dim Octets As Byte() = CType(Valeur, OctetString).ToArray
        If _recu Is Nothing OrElse _annonce <> _paquet OrElse Octets.Length > Taille Then Return Echec()
        _recu.Write(Octets, 0, Octets.Length)
        _annonce = -1
        If Octets.Length = Taille Then
            _paquet += 1
            _resultat = 2 ' bloc en cours de rangement
            Return 0
        End If
        ' dernier bloc : le fichier n'est garde que si son empreinte est celle annoncee
        If Not String.Equals(Empreinte(_recu.ToArray), _empreinte, StringComparison.OrdinalIgnoreCase) Then Return Echec()
        _fichier = _recu.ToArray
        _recu = Nothing
        _resultat = 1
        Return 0
    End Function

    Private Function LitBloc(ByVal Id As Oid, ByVal Valeur As AsnType) As AsnType
        If Not _lecture OrElse _paquet >= NbBlocs() Then Return Nothing
        Dim Bloc = _fichier.Skip(_paquet * Taille).Take(Taille)
        _paquet += 1
        Return New OctetString(String.Join(" ", Bloc.Select(Function(o) o.ToString("x2"))))
    End Function

    ' Un bloc range, le produit est pret a la lecture suivante
    Private Function LitResultat(ByVal Id As Oid, ByVal Valeur As AsnType) As AsnType
        Dim r As Integer = _resultat
        If r = 2 Then _resultat = 1
        Return New Integer32(r)
    End Function
End Class

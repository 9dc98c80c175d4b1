' Holds one function of a network product as a row of the Fonctions table, and moves that row
' between SQL Server and live SNMP readings. A caller loads the row by UniqueID (Charge), by
' product and interface index (Charge with two arguments) or by product and function index
' (Cherche). It then refreshes the volatile values with GetSignal or GetQuickSignal, which
' overwrite the signal, BSSID, association count and connection state in the fields. Those values
' are written back either by QuickSauve, which updates only the volatile columns of an existing
' row, or by Sauve, which updates or inserts the full row. Each database method opens and closes
' its own connection, so instances hold no open resources between calls. The Libelle properties
' turn the numeric role, security, band, channel and signal codes into display text, partly
' through the resource managers of ProduitReseauGlobal and AldaViaGlobal.
Imports AllanorErreur
Imports ProduitReseau
Imports Snmp
Imports System.Data.SqlClient

''' <summary>
''' Serialization copies every instance field, including the Groupe reference, so an instance that
''' has a group assigned can only be serialized if C_dbGroupe is serializable too.
''' </summary>
<Serializable>
Public Class C_dbFonction

    ''' <summary>
    ''' Primary key of the row in Fonctions. Zero means no row has been chosen yet: _Charge, _Update
    ''' and _QUpdate skip the database unless it is above 0, and Sauve() replaces it with GetNext
    ''' when no row carries it.
    ''' </summary>
    Private _uniqueID As Integer = 0
    ''' <summary>
    ''' Product key, held as a string. _Charge(ProductID, ifIndex), _Cherche and _Delete all return
    ''' False without querying when it is empty.
    ''' </summary>
    Private _produitID As String = ""
    Private _elementID As Integer = 0

    ''' <summary>
    ''' nom de l'élément de la fonction
    ''' </summary>
    ''' <remarks></remarks>
    Private _elementName As String

    ''' <summary>
    ''' etat de l'élément de la fonction
    ''' </summary>
    ''' <remarks></remarks>
    Private _elementStatus As Integer

    ''' <summary>
    ''' Network index of the function, stored in column IndexFct. GetSignal matches it against
    ''' column 8 of the WLAN status table, and GetQuickSignal appends it to the table OIDs, so it
    ''' must equal the device's own row number for the interface.
    ''' </summary>
    Private _index As Integer = 0
    ''' <summary>
    ''' Role code compared against TypeRole. It decides which SNMP values GetSignal and
    ''' GetQuickSignal read, and which text each Libelle property returns.
    ''' </summary>
    Private _role As Integer = 0
    Private _SSID As String = ""
    Private _BSSID As String = ""
    ''' <summary>
    ''' -1 is the unset value. LibelleCanal shows the number only when it is above 0, and a NULL
    ''' Canal column loads as 0, which takes the same fallback path as -1.
    ''' </summary>
    Private _canal As Integer = -1
    Private _canalAuto As Boolean = False
    Private _securite As Integer = 0
    Private _band As Integer = 0
    Private _association As Integer = 0
    ''' <summary>
    ''' Only "g" and "n" lead anywhere. Any other text makes GetSignal, GetQuickSignal and
    ''' AbsSignaldBm read or compute nothing.
    ''' </summary>
    Private _gamme As String = ""
    Private _name As String


    ''' <summary>
    ''' _physAdresse and _groupeId are neither loaded from nor written to Fonctions. The same holds
    ''' for the name, product, firmware and b* flag fields below, apart from Isolating and
    ''' Connected. ReseauID, IfIndex, Isolating and Connected are persisted.
    ''' </summary>
    Private _physAdresse As String = ""
    Private _groupeId As Integer = 0
    Private _reseauID As Integer = 0
    Private _ifIndex As Integer = 0
    Private _bIsolating As Boolean = False
    ''' <summary>
    ''' Set by GetQuickSignal from the SNMP link state (1 on "g", 9 on "n" means connected). It is
    ''' stored in column Connected by both Sauve and QuickSauve.
    ''' </summary>
    Private _stateConnected As Boolean = False

    ''' <summary>
    ''' puissance du signal en dBm
    ''' </summary>
    ''' <remarks></remarks>
    Private _signal As Integer
    
    ''' <summary>
    ''' puissance du signal en dBm
    ''' </summary>
    ''' <remarks></remarks>
    Private _signaldBm As Integer

    ''' <summary>
    ''' Puissance brute au format pourcentage (Probablement pour du SuperAG)
    ''' </summary>
    ''' <remarks></remarks>
    Private _signalPrct As Integer
   
    ''' <summary>
    ''' Nom du produit
    ''' </summary>
    ''' <remarks></remarks>
    Private _productName As String

    ''' <summary>
    ''' inofs additionnelle du produit
    ''' </summary>
    ''' <remarks></remarks>
    Private _productDescription As String

    ''' <summary>
    ''' info sur la version du firmware
    ''' </summary>
    ''' <remarks></remarks>
    Private _firmwareExt As String
    Private _bHashValide As Boolean
    Private _bNew As Boolean
    ''' <summary>
    ''' Gates SignaldBm, SignalPrct and both signal labels. While it is False they report -100, 0 or
    ''' an empty string, whatever the stored values are. Nothing in this class sets it except its
    ''' property.
    ''' </summary>
    Private _bDetected As Boolean
    Private _bIpconflit As Boolean
    Private _canSnmp As Boolean


    ''' <summary>
    ''' Id unique de la mesure
    ''' </summary>
    ''' <value>nouvelle valeur de l'ID</value>
    ''' <returns>ID unique de la mesure</returns>
    ''' <remarks></remarks>
    Public Property UniqueID() As Integer
        Get
            Return _uniqueID
        End Get

        Set(ByVal value As Integer)
            _uniqueID = value
        End Set
    End Property

    ''' <summary>
    ''' Référence du produit parent
    ''' </summary>
    ''' <value>Identifiant du produit</value>
    ''' <returns>Identifiant du produit parent</returns>
    ''' <remarks></remarks>
    Public Property ProduitID() As String
        Get
            Return _produitID
        End Get

        Set(ByVal value As String)
            _produitID = value
        End Set
    End Property

    ''' <summary>
    ''' Référence de l'élément primaire de la fonction
    ''' </summary>
    ''' <value>Identifiant de l'élément</value>
    ''' <returns>Identifiant de l'élément parent</returns>
    ''' <remarks></remarks>
    Public Property ElementID() As Integer
        Get
            Return _elementID
        End Get
        Set(ByVal value As Integer)
            _elementID = value
        End Set
    End Property

    'Nom de l'élément
    Public Property ElementName() As String
        Get
            Return Me._elementName
        End Get
        Set(ByVal value As String)
            Me._elementName = value
        End Set
    End Property

    'etat de l'élément
    Public Property ElementStatus() As Integer
        Get
            Return Me._elementStatus
        End Get
        Set(ByVal value As Integer)
            Me._elementStatus = value
        End Set
    End Property


    ''' <summary>
    ''' Index de la fonction, c'est l'index réseau de la fonction
    ''' </summary>
    ''' <value>Index de la fonctionn</value>
    ''' <returns>Index de la fonction</returns>
    ''' <remarks>
    ''' Un élément de type Engenius 250AP peut avoir jusqu'à 8 fonctions physique.
    ''' L'index de la première fonction correspond à l'index réseau de 1
    ''' </remarks>
    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property


    ''' <summary>
    ''' Role de la fonction
    ''' </summary>
    ''' <value>role de la fonction</value>
    ''' <returns>roel de la fonction</returns>
    ''' <remarks></remarks>
    Public Property Role() As Integer
        Get
            Return _role
        End Get

        Set(ByVal value As Integer)
            _role = value
        End Set
    End Property

    ''' <summary>
    ''' Libellé du rôle de la fonction basé sur l'itentifiant du rôle
    ''' </summary>
    ''' <returns>Chaine de caractère representant le rôle de la fonction</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LibelleRole() As String
        Get
            ' Unknown role codes, including the default 0 if 0 is not a TypeRole value, give an
            ' empty string rather than an exception.
            Select Case _role
                Case TypeRole.InfraClient
                    Return ProduitReseau.ProduitReseauGlobal.LocRM.GetString("Role_Infraclient")
                Case TypeRole.AccessPoint
                    ' An AccessPoint whose isolation flag is set shows the same localized text as
                    ' the AccessPointIsolated role, so both ways of expressing isolation display
                    ' alike.
                    If _bIsolating Then
                        Return ProduitReseau.ProduitReseauGlobal.LocRM.GetString("Role_AccessPointIsolated")
                    Else
                        Return ProduitReseau.ProduitReseauGlobal.LocRM.GetString("Role_AccessPoint")
                    End If
                Case TypeRole.AccessPointIsolated
                    Return ProduitReseau.ProduitReseauGlobal.LocRM.GetString("Role_AccessPointIsolated")
                Case TypeRole.AdHoc
                    Return ProduitReseau.ProduitReseauGlobal.LocRM.GetString("Role_Adhoc")
                Case TypeRole.Repeater
                    Return ProduitReseau.ProduitReseauGlobal.LocRM.GetString("Role_Repeater")
                Case TypeRole.Mesh
                    Return ProduitReseau.ProduitReseauGlobal.LocRM.GetString("Role_Mesh")
                Case Else
                    Return ""
            End Select
        End Get
    End Property


    ''' <summary>
    ''' SSID de la fonction
    ''' </summary>
    ''' <value>nouvelle valeur du SSID</value>
    ''' <returns>SSID de la fonction</returns>
    ''' <remarks></remarks>
    Public Property SSID() As String
        Get
            Return _SSID
        End Get

        Set(ByVal value As String)
            _SSID = value
        End Set
    End Property

    ''' <summary>
    ''' Adresse MAC de la fonction
    ''' </summary>
    ''' <value>nouvelle valeur du BSSID</value>
    ''' <returns>BSSID de la fonction ou chaine de caractère vide si projet envrionnement</returns>
    ''' <remarks></remarks>
    Public Property BSSID() As String
        Get
            ' Colons are removed before the comparison, so both "00:00:00:00:00:00" and
            ' "000000000000" read back as an empty string. The stored value itself is left
            ' unchanged and is still what gets saved.
            If Not _BSSID.Replace(":", "") = "000000000000" Then
                Return _BSSID
            Else
                Return ""
            End If
        End Get

        Set(ByVal value As String)
            ' Spaces and dashes both become colons. For example, "00 1A 2B 3C 4D 5E" and
            ' "00-1A-2B-3C-4D-5E" are each stored as "00:1A:2B:3C:4D:5E". The SNMP methods write
            ' _BSSID directly and replace only spaces.
            Dim BSSID = value.Replace(" "c, ":"c)
            _BSSID = BSSID.Replace("-"c, ":"c)
        End Set
    End Property

    ''' <summary>
    ''' Type de sécurité utilisé par la fonction
    ''' </summary>
    ''' <value>nouvelle valeur du type de sécurité</value>
    ''' <returns>type de sécurité utulisé par la fonction</returns>
    ''' <remarks></remarks>
    Public Property Securite() As Integer
        Get
            Return _securite
        End Get

        Set(ByVal value As Integer)
            _securite = value
        End Set
    End Property

    ''' <summary>
    ''' Libellé du type de sécurité de la fonction
    ''' </summary>
    ''' <returns>Chaine de caractère representant le type de sécurité de la fonction</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LibelleSecurity() As String
        Get
            ' Only None goes through the localized resources. The other known codes return fixed
            ' acronyms, and any unlisted code returns an empty string.
            Select Case _securite
                Case TypeSecurity.None
                    Return ProduitReseau.ProduitReseauGlobal.LocRM.GetString("Security_none")
                Case TypeSecurity.sae
                    Return "SAE"
                Case TypeSecurity.Wep
                    Return "WEP"
                Case TypeSecurity.wpa_wpa2
                    Return " WPA/WPA2"
                Case TypeSecurity.wpa_wpa2_psk
                    Return "WPA/WPA2-PSK"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Canal de la fonction
    ''' </summary>
    ''' <value>nouvelle valeur du canal</value>
    ''' <returns>Canal de la fonction</returns>
    ''' <remarks></remarks>
    Public Property Canal() As Integer
        Get
            Return _canal
        End Get

        Set(ByVal value As Integer)
            _canal = value
        End Set
    End Property

    ''' <summary>
    ''' Libellé du canal de la fonction
    ''' </summary>
    ''' <returns>Chaine de caractère representant le canal de la fonction</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LibelleCanal() As String
        Get
            ' A channel of 6 shows "6". Otherwise the text depends on the role: -1 or 0 shows "NC"
            ' for InfraClient or AdHoc and "..." for either access point role. Repeater, Mesh or
            ' an unknown role shows an empty string.
            If _canal > 0 Then
                Return _canal.ToString
            Else
                Select Case _role
                    Case TypeRole.InfraClient
                        Return "NC"
                    Case TypeRole.AccessPoint
                        Return "..."
                    Case TypeRole.AccessPointIsolated
                        Return "..."
                    Case TypeRole.AdHoc
                        Return "NC"
                    Case Else
                        Return ""

                End Select
            End If

        End Get
    End Property

    ''' <summary>
    ''' Indique si le canal de la fonction est change automatiquement
    ''' </summary>
    ''' <value>true, si le canal n'est pas fixe</value>
    ''' <returns>True, si le canal n'est pas fixe</returns>
    ''' <remarks></remarks>
    Public Property CanalAuto() As Boolean
        Get
            Return _canalAuto
        End Get

        Set(ByVal value As Boolean)
            _canalAuto = value
        End Set
    End Property


    ''' <summary>
    ''' Norme radio utilisée
    ''' </summary>
    ''' <value>Valeur representant la norme utilisée</value>
    ''' <returns>valeur representant la norme utilisée</returns>
    ''' <remarks></remarks>
    Public Property Band() As Integer
        Get
            Return _band
        End Get

        Set(ByVal value As Integer)
            _band = value
        End Set
    End Property

    ''' <summary>
    ''' Chaine de caractère representant la norme utilisé
    ''' </summary>
    ''' <returns>Norme utilisée</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LibelleBand() As String
        Get
            ' Each TypeWifiBand code maps to a fixed mode label such as "mixed b+g+n" for n_bg. A
            ' band code that is not listed, including the default 0 unless it is one of them,
            ' gives an empty string.
            Select Case _band
                Case TypeWifiBand.a_only
                    Return "a-only"
                Case TypeWifiBand.b_only
                    Return "b-only"
                Case TypeWifiBand.g_only
                    Return "g-only"
                Case TypeWifiBand.mixed_b_g
                    Return "mixed b+g"
                Case TypeWifiBand.n_a
                    Return "mixed a+n"
                Case TypeWifiBand.n_bg
                    Return "mixed b+g+n"
                Case TypeWifiBand.n_g
                    Return "mixed g+n"
                Case TypeWifiBand.ac
                    Return "ac"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    'Nom de la fonction
    Public Property Name() As String
        Get
            Return _name
        End Get

        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' Nombre de clients peers ou stations connectés à la fonction
    ''' </summary>
    ''' <value>Nombre de clients peers ou stations connectés à la fonction</value>
    ''' <returns>Nombre de clients peers ou stations connectés à la fonction</returns>
    ''' <remarks>Utilisé pour les fonctions de type Base Wifi/Pont</remarks>
    Public Property Association() As Integer
        Get
            Return _association
        End Get

        Set(ByVal value As Integer)
            _association = value
        End Set
    End Property

    ''' <summary>
    ''' Chaine de caractère representant le rôle du nombre de list association
    ''' </summary>
    ''' <returns>chaine representant le role du nombre connecté à la fonction</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LibelleAssociation() As String
        Get
            ' Only access point and Mesh roles produce text. For example, 1 on an AccessPoint
            ' gives "1 " plus the Client resource, 3 gives "3 " plus the Clients resource, 2 on
            ' Mesh gives "2 " plus Peers, and 0 gives an empty string.
            Select Case _role
                Case TypeRole.AccessPoint, TypeRole.AccessPointIsolated
                    Select Case _association
                        Case 0
                            Return ""
                        Case 1
                            Return _association.ToString + " " + AldaVia.AldaViaGlobal.DalRM.GetString("Client")
                        Case Else
                            Return _association.ToString + " " + AldaVia.AldaViaGlobal.DalRM.GetString("Clients")
                    End Select
                Case TypeRole.Mesh
                    Select Case _association
                        Case 0
                            Return ""
                        Case 1
                            Return _association.ToString + " " + AldaVia.AldaViaGlobal.DalRM.GetString("Peer")
                        Case Else
                            Return _association.ToString + " " + AldaVia.AldaViaGlobal.DalRM.GetString("Peers")
                    End Select
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Gamme de fréquence utilisée par la fonction
    ''' </summary>
    ''' <value>Nouvelle gamme de fréquence</value>
    ''' <returns>gamme de fréquence</returns>
    ''' <remarks></remarks>
    Public Property Gamme() As String
        Get
            Return _gamme
        End Get

        Set(ByVal value As String)
            _gamme = value
        End Set
    End Property

    ''' <summary>
    ''' Référence de l'interface utilisé par la fonction
    ''' </summary>
    ''' <value>Nouvel identifiant pour l'interface</value>
    ''' <returns>identifiant de l'interface</returns>
    ''' <remarks></remarks>
    Public Property ifIndex() As Integer
        Get
            Return _ifIndex
        End Get

        Set(ByVal value As Integer)
            _ifIndex = value
        End Set
    End Property


    ''' <summary>
    ''' The setter normalizes separators the same way as BSSID, turning "00-1A-…" into "00:1A:…".
    ''' The getter applies no all-zero filtering, and the value is never persisted.
    ''' </summary>
    Public Property MacAdresse() As String
        Get
            Return _physAdresse
        End Get

        Set(ByVal value As String)
            Dim MacAdresse = value.Replace(" "c, ":"c)
            _physAdresse = MacAdresse.Replace("-"c, ":"c)
        End Set
    End Property

    ''' <summary>
    ''' libellé du produit obtenue par snmp
    ''' <remarks>Allanor oblige les elements électroniques à se renommer obligatoirement avec cet ID</remarks>
    ''' </summary>
    ''' <value>nouveau libellé</value>
    ''' <returns>libelle du produit</returns>
    ''' <remarks></remarks>
    Public Property ProductName() As String
        Get
            Return _productName
        End Get

        Set(ByVal value As String)
            _productName = value
        End Set
    End Property

    ''' <summary>
    ''' informations obtenues par snmp (attention mis dans l'espace synopsis)
    ''' </summary>
    ''' <value>information</value>
    ''' <returns>information</returns>
    ''' <remarks></remarks>
    Public Property ProductDescription() As String
        Get
            Return _productDescription
        End Get
        Set(ByVal value As String)
            _productDescription = value
        End Set
    End Property

    'version du firmware
    ''' <summary>
    ''' version du firmware de la borne
    ''' </summary>
    ''' <value>nouvelle version du firmaware</value>
    ''' <returns>version du firmware actuel</returns>
    ''' <remarks></remarks>
    Public Property FirmwareExt() As String
        Get
            Return _firmwareExt
        End Get
        Set(ByVal value As String)
            _firmwareExt = value
        End Set
    End Property

    ''' <summary>
    ''' la hash obtenue est-elle valide?
    ''' </summary>
    ''' <value>(true/false)</value>
    ''' <returns>(true/false)</returns>
    ''' <remarks></remarks>
    Public Property bHashValide() As Boolean
        Get
            Return _bHashValide
        End Get
        Set(ByVal value As Boolean)
            _bHashValide = value
        End Set
    End Property

    ''' <summary>
    ''' Indique si c'est la premiere fois que l'on découvre ce produit
    ''' </summary>
    ''' <value>(true/false)</value>
    ''' <returns>(true/false)</returns>
    ''' <remarks></remarks>
    Public Property bNew() As Boolean
        Get
            Return _bNew
        End Get
        Set(ByVal value As Boolean)
            _bNew = value
        End Set
    End Property

    ''' <summary>
    ''' Produit/Fonction detecté par le dernier scan
    ''' </summary>
    ''' <value>(true/false)</value>
    ''' <returns>(true/false)</returns>
    ''' <remarks></remarks>
    Public Property bDetected() As Boolean
        Get
            Return _bDetected
        End Get
        Set(ByVal value As Boolean)
            _bDetected = value
        End Set
    End Property

    ''' <summary>
    ''' ip en conflit sur le réseau
    ''' </summary>
    ''' <value>(true/false)</value>
    ''' <returns>(true/false)</returns>
    ''' <remarks></remarks>
    Public Property bIpconflit() As Boolean
        Get
            Return _bIpconflit
        End Get
        Set(ByVal value As Boolean)
            _bIpconflit = value
        End Set
    End Property

    'indique si le produit reconnait le SNMP
    ''' <summary>
    ''' indique qu'un element répond au SNMP valide
    ''' </summary>
    ''' <value>(true/false)</value>
    ''' <returns>(true/false)</returns>
    ''' <remarks></remarks>
    Public Property canSnmp() As Boolean
        Get
            Return _canSnmp
        End Get
        Set(ByVal value As Boolean)
            _canSnmp = value
        End Set
    End Property

    ''' <summary>
    ''' Puissance brute du signal en dBm
    ''' </summary>
    ''' <value>nouvelle puissance du signal</value>
    ''' <returns>puissance du signal en dBm</returns>
    ''' <remarks></remarks>
    Public Property SignaldBm() As Integer
        Get
            ' -100 is the value the SNMP methods reset to when nothing is read, so an undetected
            ' function looks like the weakest reading. The setter stores the value without any
            ' check.
            If _bDetected Then
                Return _signaldBm
            Else
                Return -100
            End If
        End Get
        Set(ByVal value As Integer)
            _signaldBm = value
        End Set
    End Property

    ''' <summary>
    ''' Puissance brute du signal en pourcentage (Probablement reservé à du SuperAG)
    ''' </summary>
    ''' <value>Puissance en pourcentage du signal</value>
    ''' <returns>Puissance du signal</returns>
    ''' <remarks></remarks>
    Public Property SignalPrct() As Integer
        Get
            ' Returns 0 while the function is not detected, which LibelleSignalPrct also treats as
            ' no value.
            If _bDetected Then
                Return _signalPrct
            Else
                Return 0
            End If

        End Get
        Set(ByVal value As Integer)
            _signalPrct = value
        End Set
    End Property


    ''' <summary>
    ''' Converts a dBm reading into a positive distance from a per-band floor, for client-side roles
    ''' only. For example, -70 dBm on "g" gives |-70 + 95| = 25, and -70 dBm on "n" gives |-70 +
    ''' 110| = 40. Access point or Mesh roles, an unknown Gamme, or a stored 0 return 0.
    ''' </summary>
    Public ReadOnly Property AbsSignaldBm() As Integer
        Get
            Dim Valeur As Integer = 0

            Select Case _role
                Case TypeRole.InfraClient, TypeRole.AdHoc, TypeRole.Repeater
                    ' 0 is what a NULL SignaldBm column loads as, so it is treated as no reading.
                    ' Unlike SignaldBm, this ignores _bDetected and uses the raw field, so a -100
                    ' reset on "g" still gives 5.
                    If _signaldBm <> 0 Then

                        Select Case _gamme
                            Case "g"
                                Valeur = Math.Abs(_signaldBm + 95)
                            Case "n"
                                Valeur = Math.Abs(_signaldBm + 110)
                        End Select
                    End If
            End Select


            Return Valeur
        End Get
    End Property

    ''' <summary>
    ''' Puissance du signal sous la forme de chaine de caractere 
    ''' </summary>
    ''' <value>Chaine de caractere représentant la puissance du signal</value>
    ''' <returns>La puissance du signal</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LibelleSignaldBm() As String
        Get
            Dim Valeur As String = ""
            Select Case _role
                Case TypeRole.InfraClient, TypeRole.AdHoc, TypeRole.Repeater
                    ' Both -100 (the reset value of the SNMP methods) and 0 (a NULL column) count
                    ' as no reading. For example, -67 on a detected Repeater shows "-67", while
                    ' the same value on an access point shows an empty string.
                    If _bDetected AndAlso _signaldBm <> -100 And _signaldBm <> 0 Then
                        Valeur = _signaldBm.ToString
                    End If
            End Select

            Return Valeur
        End Get
    End Property

    ''' <summary>
    ''' Puissance du signal sous la forme de chaine de caractere au format pourcentage
    ''' </summary>
    ''' <value>Chaine de caractere représentant la puissance du signal</value>
    ''' <returns>La puissance du signal</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LibelleSignalPrct() As String
        Get
            Dim Valeur As String = ""
            Select Case _role
                Case TypeRole.InfraClient, TypeRole.AdHoc, TypeRole.Repeater
                    ' A 0 percentage, which is both the reset value and what a NULL column loads
                    ' as, shows an empty string, as do undetected functions and access point or
                    ' Mesh roles.
                    If _bDetected And _signalPrct <> 0 Then
                        Valeur = _signalPrct.ToString
                    End If


            End Select

            Return Valeur
        End Get
    End Property

    ''' <summary>
    ''' Etat de la fonction (oui - connecté / non - non connecté)
    ''' </summary>
    ''' <value>Nouvel état</value>
    ''' <returns>Etat actuel de la fonction</returns>
    ''' <remarks></remarks>
    Public Property StateConnected() As Boolean
        Get
            Return _stateConnected
        End Get

        Set(ByVal value As Boolean)
            _stateConnected = value
        End Set
    End Property


    ''' <summary>
    ''' Identifiant du groupe auquel la fonction appartient
    ''' </summary>
    ''' <value>Nouvelle groupe</value>
    ''' <returns>Identifiant du groupe</returns>
    ''' <remarks></remarks>
    Public Property GroupeId() As Integer
        Get
            Return _groupeId
        End Get

        Set(ByVal value As Integer)
            _groupeId = value
        End Set
    End Property

    ''' <summary>
    ''' Identifiant du réseau auquel la fonction appartient
    ''' </summary>
    ''' <value>Nouvelle Identifiant réseau</value>
    ''' <returns>Identifiant du réseau</returns>
    ''' <remarks></remarks>
    Public Property ReseauID() As Integer
        Get
            Return _reseauID
        End Get

        Set(ByVal value As Integer)
            _reseauID = value
        End Set
    End Property

    ''' <summary>
    ''' Le réseau de la fonction est isolé du réseau (Reseau de la borne WIFI)
    ''' </summary>
    ''' <value>True, si le réseau de la fonction est isolé</value>
    ''' <returns>True, si le réseau de la fonction est isolé</returns>
    ''' <remarks></remarks>
    Public Property bIsolating() As Boolean
        Get
            Return _bIsolating
        End Get

        Set(ByVal value As Boolean)
            _bIsolating = value
        End Set
    End Property

    'Instance du groupe 
    Private _groupe As C_dbGroupe

    'Accesseur de instance du groupe 
    Public Property Groupe() As C_dbGroupe
        Get
            Return _groupe
        End Get

        Set(ByVal value As C_dbGroupe)
            _groupe = value
        End Set

    End Property

    ''' <summary>
    ''' Chaine de caractère representant le groupe auquelle se trouve l'élément phyusique
    ''' </summary>
    ''' <returns>groupe de l'élément </returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LibelleGroupe() As String
        Get
            ' Requires Groupe to have been assigned, because _groupe is set only through that
            ' property and none of the load methods fills it.
            Return _groupe.Libelle
        End Get
    End Property


    ''' <summary>
    ''' Creates an empty instance with the declared field defaults and does no database access. Use
    ''' a Charge, Cherche or Sauve call to bind it to a row.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads by the UniqueID already held. With no ID above 0 it returns False and leaves every
    ''' field unchanged.
    ''' </summary>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function

    ''' <summary>
    ''' The ID is stored before the query, so it stays set even when no row is found, and a later
    ''' Sauve() would insert under it.
    ''' </summary>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    ''' <summary>
    ''' Selects the row by ProduitID and IfIndex and, unlike the UniqueID overloads, overwrites
    ''' UniqueID from that row. Only the first matching row is read.
    ''' </summary>
    Public Function Charge(ProductID As String, ifIndex As Integer) As Boolean
        Return _Charge(ProductID, ifIndex)
    End Function


    ''' <summary>
    ''' Reports whether a row with the current UniqueID exists. A database error also gives False.
    ''' </summary>
    Public Function Existe() As Boolean
        Return _Existe()
    End Function

    ''' <summary>
    ''' Sets the ID first, so the instance keeps the tested ID whatever the answer is.
    ''' </summary>
    Public Function Existe(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' Updates the row with the current ID if one exists; otherwise it inserts under a new ID. An
    ''' instance left at ID 0 normally finds no row, so its first save takes GetNext.
    ''' </summary>
    Public Function Sauve() As Boolean

        If _Existe() Then
            Return _Update()
        Else
            ' The new ID is MAX(UniqueID)+1, read just before the insert. For example, with a
            ' highest ID of 41 the row is inserted as 42.
            _uniqueID = GetNext()
            Return _Insert()
        End If

    End Function

    ''' <summary>
    ''' Inserts under the caller's ID when no such row exists, without calling GetNext. The update
    ''' branch still fails when that ID is 0 or below, because _Update requires a positive ID.
    ''' </summary>
    Public Function Sauve(UniqueID As Integer) As Boolean

        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If

    End Function

    ''' <summary>
    ''' The row of this ProduitID and Index is updated, or a new one is inserted under GetNext.
    ''' </summary>
    Public Function Sauve(ProduitID As String, Index As Integer) As Boolean

        _produitID = ProduitID
        _index = Index
        ' A separate instance runs the lookup, so the stored values it loads do not overwrite the
        ' fields of the instance about to be saved. Only the found UniqueID is taken from it.
        Dim Trouve As New C_dbFonction
        ' Cherche also returns False when ProduitID is empty or Index is 0 or below, and that case
        ' also takes a fresh ID.
        _uniqueID = If(Trouve.Cherche(ProduitID, Index), Trouve.UniqueID, GetNext())
        ' Checked again because the chosen ID may belong to an existing row (update) or be a new
        ' one (insert).
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If

    End Function

    ''' <summary>
    ''' Writes only the volatile columns listed in _QUpdate. It never inserts, so a missing row or
    ''' an ID of 0 returns False.
    ''' </summary>
    Public Function QuickSauve() As Boolean
        Return _QUpdate()
    End Function

    ''' <summary>
    ''' The row is selected by ProduitID and index. ProduitID must not be empty and Index must be
    ''' above 0, or nothing is loaded.
    ''' </summary>
    Public Function Cherche(ProduitID As String, Index As Integer) As Boolean
        ' Both keys are stored before the search, so they stay on the instance even when nothing
        ' is found.
        _produitID = ProduitID
        _index = Index
        Return _Cherche()
    End Function

    ''' <summary>
    ''' Returns the highest UniqueID currently in Fonctions, on a connection opened just for this
    ''' query.
    ''' </summary>
    Public Function GetMax() As Integer

        Dim LeMax As Integer = -1

        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            Dim mySQLQuery As New SqlCommand("Select MAX(UniqueID) FROM Fonctions", cn)
            ' LeMax starts at -1. If the helper leaves it unchanged, GetNext returns 0.
            MaBaseSQL.ExecuteScalar(mySQLQuery, LeMax)
            cn.Close()
        End Using

        Return LeMax

    End Function

    ''' <summary>
    ''' Used by both Sauve() and Sauve(ProduitID, Index) to pick the ID of a new row.
    ''' </summary>
    Public Function GetNext() As Integer
        Return GetMax() + 1
    End Function

    'get signal
    Public Function GetSignal(UnSnmp As C_Snmp, VersionSnmp As Integer, SnmpTimeOut As Integer, SnmpRetry As Integer, host As String, Gamme As String, dbProduit As C_dbProduit, dbElement As C_dbElementPhys) As Integer

        ' Reads the live values through the C_Snmp helper and writes them into the fields,
        ' returning the resulting _signaldBm. On "g" it sends one request per value. On "n" it
        ' reads the whole WLAN status table once and uses the row for _index. Only Radio elements
        ' produce reads. dbProduit supplies the MAC that becomes the BSSID of an access point on
        ' "g".
        Dim chaine As String
        Dim ListTable(,) As String
        Dim NbLignes As Integer

        ' Reset first, so any path that reads nothing leaves -100 dBm and 0 %. The label
        ' properties show those values as empty.
        _signaldBm = -100
        _signalPrct = 0


        Try


            Select Case Gamme
                Case "g"
                    Select Case dbElement.Type
                        Case TypeElement.Radio
                            Select Case _role
                                Case ProduitReseau.TypeRole.AccessPoint, ProduitReseau.TypeRole.AccessPointIsolated, ProduitReseau.TypeRole.Mesh

                                    ' The reply value is assigned as text to an Integer field
                                    ' through implicit conversion. Non-numeric text throws, and
                                    ' the outer Catch then ends the method with the values
                                    ' gathered so far.
                                    If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_CLIENT_COUNT, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                        _association = UnSnmp.Result(0).Value.ToString
                                        ' On "g" the access point's BSSID is not queried. It is
                                        ' copied from the product's MAC address, directly into the
                                        ' field, so the setter's normalization is not applied.
                                        _BSSID = dbProduit.MacAddress
                                    End If

                                Case ProduitReseau.TypeRole.InfraClient, ProduitReseau.TypeRole.AdHoc, ProduitReseau.TypeRole.Repeater

                                    ' A failure on any of the three requests skips the remaining
                                    ' ones, but values already assigned are kept.
                                    Try
                                        If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_SIGNAL_DBM, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                            _signaldBm = UnSnmp.Result(0).Value.ToString
                                        End If

                                        If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_SIGNAL_POURCENT, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                            _signalPrct = UnSnmp.Result(0).Value.ToString
                                        End If

                                        If UnSnmp.GetSnmp(host, C_Snmp.OID_G_WIFI_BSSID, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                            ' Only spaces become colons here, because the BSSID
                                            ' setter is bypassed.
                                            _BSSID = UnSnmp.Result(0).Value.ToString.Replace(" "c, ":"c)
                                        End If

                                    Catch

                                    End Try




                            End Select
                        ' Ethernet elements read nothing, so the method returns the reset value of
                        ' -100.
                        Case TypeElement.Ethernet

                    End Select
                Case "n"

                    Select Case dbElement.Type
                        Case TypeElement.Radio

                            Dim Maliste As String(,) = Nothing

                            Try
                                ' The table is returned as rows 1 to NbLignes. Its columns are
                                ' used as follows: 8 holds the function index, 11 the peer or
                                ' client count, 12 the signal percentage, 13 the BSSID and 16 the
                                ' signal in dBm.
                                If UnSnmp.GetQuickTable(host, C_Snmp.OID_STATUS_IFWLAN_TABLE, Maliste, NbLignes, C_Snmp.CPT_STATUS_IFWLAN_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1") Then
                                    For I As Integer = 1 To NbLignes

                                        ' The first row whose column 8 equals _index is used, and
                                        ' the loop stops there. For example, with _index 2 and
                                        ' rows indexed 1, 2, 3, only the second row is applied. If
                                        ' no row matches, the reset values stay.
                                        If _index = CInt(Maliste(8, I)) Then
                                            Select Case _role
                                                Case ProduitReseau.TypeRole.AccessPoint, ProduitReseau.TypeRole.AccessPointIsolated, ProduitReseau.TypeRole.Mesh

                                                    _association = CInt(Maliste(11, I))
                                                    _BSSID = Maliste(13, I).Replace(" "c, ":"c)

                                                Case ProduitReseau.TypeRole.InfraClient, ProduitReseau.TypeRole.AdHoc, ProduitReseau.TypeRole.Repeater
                                                    _BSSID = Maliste(13, I).Replace(" "c, ":"c)
                                                    ' CInt throws on non-numeric text. The surrounding
                                                    ' Catch then keeps the fields already assigned from
                                                    ' this row and leaves the rest at their reset
                                                    ' values.
                                                    _signaldBm = CInt(Maliste(16, I))
                                                    _signalPrct = CInt(Maliste(12, I))
                                            End Select
                                            Exit For
                                        End If

                                    Next
                                End If
                            Catch

                            End Try


                        Case TypeElement.Ethernet

                    End Select
            End Select

        Catch

        End Try

        ' Access point and Mesh roles never set a dBm value, so for them this always returns -100.
        Return _signaldBm
    End Function


    Public Function GetQuickSignal(UnSnmp As C_Snmp, VersionSnmp As Integer, SnmpTimeOut As Integer, SnmpRetry As Integer, host As String, Gamme As String, dbProduit As C_dbProduit, dbElement As C_dbElementPhys) As Boolean

        ' Gets the same values as GetSignal but in a single SNMPv2 Get built with the SnmpSharpNet
        ' library. It returns True when an error-free reply arrives, not when a value changed.
        ' Replies are matched to fields by their position in the request.
        Dim Resultat As Boolean = False
        Dim tmpPdu As SnmpSharpNet.Pdu

        Dim Target As SnmpSharpNet.UdpTarget
        Dim tmpVbCollection As SnmpSharpNet.VbCollection
        Dim tmpPacket As SnmpSharpNet.SnmpV2Packet

        Dim tmpErreur As New C_Erreur

        ' Reset so that a failed or skipped reading leaves -100 and 0, matching GetSignal.
        _signaldBm = -100
        _signalPrct = 0

        'preparation de la requete SNMP
        Dim Community As SnmpSharpNet.OctetString = New SnmpSharpNet.OctetString(UnSnmp.Comunity_Read)
        ' Built from the helper's read community string. The request is always sent as version 2.
        Dim Parameters As SnmpSharpNet.AgentParameters = New SnmpSharpNet.AgentParameters(Community) With {.Version = SnmpSharpNet.SnmpVersion.Ver2}

        ' The target is the product's IP address, not the host argument. IPAddress.Parse runs
        ' before the Try, so an unparsable address raises its exception to the caller.
        Target = New SnmpSharpNet.UdpTarget(System.Net.IPAddress.Parse(dbProduit.IpAddress))
        Target.Timeout = SnmpTimeOut
        Target.Retry = SnmpRetry
        ' The order of the Add calls below sets the position of each value in the reply. Any OID
        ' added or moved must be matched by the Item indexes read back later.
        tmpPdu = New SnmpSharpNet.Pdu(SnmpSharpNet.PduType.Get)

        'ajout des oID neccessaire pour cette fonctions
        Select Case Gamme
            Case "g"
                Select Case dbElement.Type
                    Case TypeElement.Radio
                        Select Case _role
                            Case TypeRole.AccessPoint, TypeRole.AccessPointIsolated, TypeRole.Mesh

                                ' For this role on "g", item 0 of the reply is the client count.
                                tmpPdu.VbList.Add(C_Snmp.OID_G_WIFI_CLIENT_COUNT)

                            Case TypeRole.InfraClient, TypeRole.AdHoc, TypeRole.Repeater
                                ' The order here gives item 0 as the link state, 1 as dBm, 2 as
                                ' percent and 3 as BSSID, which is how the reply is read back.
                                tmpPdu.VbList.Add(C_Snmp.OID_G_WIFI_WLAN_STATE)
                                tmpPdu.VbList.Add(C_Snmp.OID_G_WIFI_SIGNAL_DBM)
                                tmpPdu.VbList.Add(C_Snmp.OID_G_WIFI_SIGNAL_POURCENT)

                                tmpPdu.VbList.Add(C_Snmp.OID_G_WIFI_BSSID)

                        End Select
                    Case TypeElement.Ethernet

                End Select
            Case "n"

                Select Case dbElement.Type
                    Case TypeElement.Radio

                        Select Case _role

                            Case TypeRole.AccessPoint, TypeRole.AccessPointIsolated, TypeRole.Mesh
                                ' The table column OID is suffixed with the function index to
                                ' select its row. For example, index 2 queries
                                ' OID_WLAN_TABLE_NPEERS followed by ".2".
                                tmpPdu.VbList.Add(C_Snmp.OID_WLAN_TABLE_NPEERS & "." & _index.ToString)
                                tmpPdu.VbList.Add(C_Snmp.OID_WLAN_TABLE_BSSID & "." & _index.ToString)

                            Case TypeRole.InfraClient, TypeRole.AdHoc, TypeRole.Repeater

                                ' The order here gives item 0 as quality (stored as the
                                ' percentage), 1 as BSSID, 2 as state and 3 as the beacon signal
                                ' (stored as dBm).
                                tmpPdu.VbList.Add(C_Snmp.OID_WLAN_TABLE_QUALITY & "." & _index.ToString)
                                tmpPdu.VbList.Add(C_Snmp.OID_WLAN_TABLE_BSSID & "." & _index.ToString)
                                tmpPdu.VbList.Add(C_Snmp.OID_WLAN_TABLE_STATE & "." & _index.ToString)
                                tmpPdu.VbList.Add(C_Snmp.OID_WLAN_TABLE_BEACON_SIGNAL & "." & _index.ToString)

                        End Select
                    Case TypeElement.Ethernet

                End Select
        End Select

        'execution de la requete snmp
        Try

            ' One round trip, using the timeout and retry set on the target. DirectCast throws if
            ' the reply is not a v2 packet, and the empty Catch then leaves Resultat False.
            tmpPacket = DirectCast(Target.Request(tmpPdu, Parameters), SnmpSharpNet.SnmpV2Packet)
            If tmpPacket IsNot Nothing Then

                ' When the agent reports an error, no field is changed and the result stays False.
                ' The description is kept only in a local object.
                If tmpPacket.Pdu.ErrorStatus <> 0 Then
                    ' agent reported an error with the request
                    tmpErreur.Status = True
                    tmpErreur.Description = String.Format("Error in SNMP reply. Error {0} index {1}",
                        tmpPacket.Pdu.ErrorStatus,
                        tmpPacket.Pdu.ErrorIndex)
                Else
                    ' Reply variables are returned in the same order as they were added
                    '  to the VbList

                    tmpVbCollection = tmpPacket.Pdu.VbList
                    ' Set before the individual values are checked, so True can come back even
                    ' when every value was skipped.
                    Resultat = True

                    Select Case Gamme
                        Case "g"
                            Select Case dbElement.Type
                                Case TypeElement.Radio
                                    Select Case _role
                                        Case ProduitReseau.TypeRole.AccessPoint, ProduitReseau.TypeRole.AccessPointIsolated, ProduitReseau.TypeRole.Mesh
                                            ' A value whose text contains "SNMP" is skipped,
                                            ' leaving the field at its reset or previous value.
                                            ' The count is converted to Integer implicitly.
                                            If Not tmpVbCollection.Item(0).Value.ToString.Contains("SNMP") Then _association = tmpVbCollection.Item(0).Value.ToString
                                            _BSSID = dbProduit.MacAddress

                                        Case ProduitReseau.TypeRole.InfraClient, ProduitReseau.TypeRole.AdHoc, ProduitReseau.TypeRole.Repeater

                                            If Not tmpVbCollection.Item(0).Value.ToString.Contains("SNMP") Then
                                                ' On "g", a state of 1 means connected and any other
                                                ' number means not connected. A skipped state leaves
                                                ' _stateConnected as it was.
                                                If CInt(tmpVbCollection.Item(0).Value.ToString) = 1 Then
                                                    _stateConnected = True
                                                Else
                                                    _stateConnected = False
                                                End If
                                            End If

                                            If Not tmpVbCollection.Item(1).Value.ToString.Contains("SNMP") Then _signaldBm = tmpVbCollection.Item(1).Value.ToString
                                            If Not tmpVbCollection.Item(2).Value.ToString.Contains("SNMP") Then _signalPrct = tmpVbCollection.Item(2).Value.ToString
                                            If Not tmpVbCollection.Item(3).Value.ToString.Contains("SNMP") Then _BSSID = tmpVbCollection.Item(3).Value.ToString.Replace(" "c, ":"c)

                                    End Select
                                Case TypeElement.Ethernet

                            End Select
                        Case "n"
                            Select Case dbElement.Type
                                Case TypeElement.Radio
                                    Select Case _role
                                        Case TypeRole.AccessPoint, TypeRole.AccessPointIsolated, TypeRole.Mesh
                                            If Not tmpVbCollection.Item(0).Value.ToString.Contains("SNMP") Then _association = tmpVbCollection.Item(0).Value.ToString
                                            If Not tmpVbCollection.Item(1).Value.ToString.Contains("SNMP") Then _BSSID = tmpVbCollection.Item(1).Value.ToString.Replace(" "c, ":"c)

                                        Case TypeRole.InfraClient, TypeRole.AdHoc, TypeRole.Repeater
                                            If Not tmpVbCollection.Item(0).Value.ToString.Contains("SNMP") Then _signalPrct = tmpVbCollection.Item(0).Value.ToString
                                            If Not tmpVbCollection.Item(1).Value.ToString.Contains("SNMP") Then _BSSID = tmpVbCollection.Item(1).Value.ToString.Replace(" "c, ":"c)
                                            If Not tmpVbCollection.Item(2).Value.ToString.Contains("SNMP") Then
                                                ' On "n", the table's state column reports 9 for
                                                ' connected. Any other number clears the flag.
                                                If CInt(tmpVbCollection.Item(2).Value.ToString) = 9 Then
                                                    _stateConnected = True
                                                Else
                                                    _stateConnected = False
                                                End If
                                            End If
                                            ' The beacon signal goes into the dBm field, while
                                            ' item 0 (quality) went into the percentage field.
                                            If Not tmpVbCollection.Item(3).Value.ToString.Contains("SNMP") Then _signaldBm = tmpVbCollection.Item(3).Value.ToString

                                    End Select
                                Case TypeElement.Ethernet

                            End Select
                    End Select

                End If
            End If

        Catch

        Finally
            ' Closes the UDP socket on every path, including the exceptions swallowed above.
            Target.Close()
        End Try


        ' False after an agent error, a swallowed exception or a missing reply. True after any
        ' error-free reply.
        Return Resultat
    End Function

#Region "Fonctions Privées"

    ''' <summary>
    ''' Loads the row whose UniqueID is the current ID. Every column except UniqueID is copied, and
    ''' a NULL column gives a default value. With an ID of 0 or below, or no row, it returns False
    ''' and no field changes. Fields with no column, such as names and flags, keep their values.
    ''' </summary>
    Private Function _Charge() As Boolean

        Dim mySQLQuery As SqlCommand
        Dim mySQLText As String
        Dim mySDR As SqlDataReader

        Dim Resultat As Boolean = False

        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            ' This guard skips the query entirely, so the connection is opened and closed without
            ' any use.
            If _uniqueID > 0 Then

                mySQLText = "Select * FROM Fonctions WHERE UniqueID = @UniqueID"
                mySQLQuery = New SqlCommand(mySQLText, cn)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.[Int]).ParameterName, _uniqueID)

                Try
                    mySDR = MaBaseSQL.GetDataReader(mySQLQuery, Data.CommandBehavior.Default)


                    If mySDR IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                        If mySDR.HasRows Then
                            mySDR.Read()
                            ' If() with a DBNull test picks a default (empty string, 0 or False).
                            ' Otherwise the column's object is converted implicitly to the field's
                            ' type.
                            _produitID = If(Convert.IsDBNull(mySDR("ProduitID")), String.Empty, mySDR("ProduitID"))
                            _elementID = If(Convert.IsDBNull(mySDR("ElementID")), 0, mySDR("ElementID"))
                            _index = If(Convert.IsDBNull(mySDR("IndexFct")), 0, mySDR("IndexFct"))
                            _gamme = If(Convert.IsDBNull(mySDR("Gamme")), String.Empty, mySDR("Gamme"))
                            _role = If(Convert.IsDBNull(mySDR("Role")), 0, mySDR("Role"))
                            _SSID = If(Convert.IsDBNull(mySDR("SSID")), String.Empty, mySDR("SSID"))
                            _BSSID = If(Convert.IsDBNull(mySDR("BSSID")), String.Empty, mySDR("BSSID"))
                            ' A NULL channel loads as 0 rather than the field's initial -1.
                            ' LibelleCanal treats both the same.
                            _canal = If(Convert.IsDBNull(mySDR("Canal")), 0, mySDR("Canal"))
                            _canalAuto = If(Convert.IsDBNull(mySDR("CanalAuto")), False, mySDR("CanalAuto"))
                            _securite = If(Convert.IsDBNull(mySDR("Securite")), 0, mySDR("Securite"))
                            _band = If(Convert.IsDBNull(mySDR("Bande")), 0, mySDR("Bande"))
                            _association = If(Convert.IsDBNull(mySDR("Association")), 0, mySDR("Association"))

                            _signaldBm = If(Convert.IsDBNull(mySDR("SignaldBm")), 0, mySDR("SignaldBm"))
                            _signalPrct = If(Convert.IsDBNull(mySDR("SignalPrct")), 0, mySDR("SignalPrct"))

                            _reseauID = If(Convert.IsDBNull(mySDR("ReseauID")), 0, mySDR("ReseauID"))
                            _ifIndex = If(Convert.IsDBNull(mySDR("IfIndex")), 0, mySDR("IfIndex"))
                            _bIsolating = If(Convert.IsDBNull(mySDR("Isolating")), False, mySDR("Isolating"))
                            _stateConnected = If(Convert.IsDBNull(mySDR("Connected")), False, mySDR("Connected"))
                            mySDR.Close()
                            Resultat = True
                        End If
                    End If

                Catch ex As SqlException
                    ' A SqlException reaches the caller here, whereas _Existe, _Insert, _Update
                    ' and _Cherche swallow it and return False.
                    Throw ex

                End Try

            End If
            cn.Close()


        End Using


        Return Resultat

    End Function

    ''' <summary>
    ''' Same column mapping as _Charge, but it selects by ProduitID and IfIndex and also reloads
    ''' UniqueID, so a later Sauve() updates the found row.
    ''' </summary>
    Private Function _Charge(ProductID As String, ifIndex As Integer) As Boolean

        Dim Resultat As Boolean = False
        Dim mySQLQuery As SqlCommand
        Dim mySQLText As String
        Dim mySDR As SqlDataReader

        Using cn As New SqlConnection(MaConnectionString)

            cn.Open()

            ' An empty product key returns False without a query. An IfIndex of 0 is still
            ' searched.
            If ProductID <> "" Then
                mySQLText = "Select * FROM Fonctions WHERE ProduitID = @ProduitID AND IfIndex = @IfIndex"
                mySQLQuery = New SqlCommand(mySQLText, cn)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar).ParameterName, ProductID)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@IfIndex", SqlDbType.Int).ParameterName, ifIndex)

                Try
                    mySDR = MaBaseSQL.GetDataReader(mySQLQuery, Data.CommandBehavior.Default)


                    If mySDR IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then

                        If mySDR.HasRows Then

                            mySDR.Read()
                            ' Taken from the row, so the instance is re-bound to whichever row
                            ' matched first.
                            _uniqueID = If(Convert.IsDBNull(mySDR("UniqueID")), 0, mySDR("UniqueID"))
                            _produitID = If(Convert.IsDBNull(mySDR("ProduitID")), String.Empty, mySDR("ProduitID"))
                            _elementID = If(Convert.IsDBNull(mySDR("ElementID")), 0, mySDR("ElementID"))
                            _index = If(Convert.IsDBNull(mySDR("IndexFct")), 0, mySDR("IndexFct"))
                            _gamme = If(Convert.IsDBNull(mySDR("Gamme")), String.Empty, mySDR("Gamme"))
                            _role = If(Convert.IsDBNull(mySDR("Role")), 0, mySDR("Role"))
                            _SSID = If(Convert.IsDBNull(mySDR("SSID")), String.Empty, mySDR("SSID"))
                            _BSSID = If(Convert.IsDBNull(mySDR("BSSID")), String.Empty, mySDR("BSSID"))
                            _canal = If(Convert.IsDBNull(mySDR("Canal")), 0, mySDR("Canal"))
                            _canalAuto = If(Convert.IsDBNull(mySDR("CanalAuto")), False, mySDR("CanalAuto"))
                            _securite = If(Convert.IsDBNull(mySDR("Securite")), 0, mySDR("Securite"))
                            _band = If(Convert.IsDBNull(mySDR("Bande")), 0, mySDR("Bande"))
                            _association = If(Convert.IsDBNull(mySDR("Association")), 0, mySDR("Association"))

                            _signaldBm = If(Convert.IsDBNull(mySDR("SignaldBm")), 0, mySDR("SignaldBm"))
                            _signalPrct = If(Convert.IsDBNull(mySDR("SignalPrct")), 0, mySDR("SignalPrct"))

                            _reseauID = If(Convert.IsDBNull(mySDR("ReseauID")), 0, mySDR("ReseauID"))
                            _ifIndex = If(Convert.IsDBNull(mySDR("IfIndex")), 0, mySDR("IfIndex"))
                            _bIsolating = If(Convert.IsDBNull(mySDR("Isolating")), False, mySDR("Isolating"))
                            _stateConnected = If(Convert.IsDBNull(mySDR("Connected")), False, mySDR("Connected"))

                            mySDR.Close()
                            Resultat = True

                        End If

                    End If
                Catch ex As SqlException
                    Throw ex
                End Try

            End If

            cn.Close()

        End Using

        Return Resultat

    End Function

    ''' <summary>
    ''' Tests only whether a row with the current UniqueID exists. A swallowed SqlException or a
    ''' failed reader gives False, which makes Sauve try an insert.
    ''' </summary>
    Private Function _Existe() As Boolean

        Dim bResultat As Boolean = False

        Dim mySQLQuery As SqlCommand
        Dim mySQLText As String
        Dim mySDR As SqlDataReader

        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            mySQLText = "Select * FROM Fonctions WHERE UniqueID = @UniqueID"
            mySQLQuery = New SqlCommand(mySQLText, cn)
            mySQLQuery.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.[Int]).ParameterName, _uniqueID)

            Try
                mySDR = MaBaseSQL.GetDataReader(mySQLQuery, Data.CommandBehavior.Default)

                If mySDR IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                    bResultat = mySDR.HasRows
                    mySDR.Close()
                End If

            Catch ex As SqlException

            End Try
            cn.Close()

        End Using

        Return bResultat

    End Function

    ''' <summary>
    ''' Inserts every persisted field as a new row. The UniqueID must already be set, by GetNext or
    ''' by the caller. Errors give False.
    ''' </summary>
    Private Function _Insert() As Boolean

        Dim Resultat As Boolean = False
        Dim mySQLQuery As SqlCommand
        Dim mySQLText As String

        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()

            mySQLText = "INSERT INTO Fonctions (UniqueID, ProduitID, ElementID, IndexFct, Gamme, Role, SSID, BSSID, Canal, CanalAuto, Securite, Bande, Association, SignalDbm, SignalPrct, ReseauID, IfIndex, Isolating, Connected) VALUES (@UniqueID, @ProduitID, @ElementID, @IndexFct, @Gamme, @Role, @SSID, @BSSID, @Canal, @CanalAuto, @Securite, @Bande, @Association, @SignalDbm, @SignalPrct, @ReseauID, @IfIndex, @Isolating, @Connected)"
            mySQLQuery = New SqlCommand(mySQLText, cn)
            ' The parameter names set in _MajParametres must match the placeholders in the column
            ' list above.
            _MajParametres(mySQLQuery)

            Try
                Resultat = MaBaseSQL.ExecuteNonQuery(mySQLQuery)

            Catch ex As SqlException
            End Try

            cn.Close()

        End Using

        Return Resultat

    End Function

    ''' <summary>
    ''' Rewrites every persisted column of the row with the current UniqueID. With an ID of 0 or
    ''' below it returns False without touching the database.
    ''' </summary>
    Private Function _Update() As Boolean

        Dim Resultat As Boolean = False
        Dim mySQLQuery As SqlCommand
        Dim mySQLText As String

        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()

            ' Keeps the update from running with an unset ID. Sauve relies on _Existe having found
            ' the row first.
            If _uniqueID > 0 Then

                mySQLText = "UPDATE Fonctions Set ProduitID = @ProduitID,ElementID = @ElementID,IndexFct = @IndexFct,Gamme = @Gamme,Role = @Role,SSID = @SSID,BSSID = @BSSID,Canal = @Canal,CanalAuto = @CanalAuto,Securite = @Securite,Bande = @Bande,Association = @Association,SignalDbm = @SignalDbm,SignalPrct = @SignalPrct,ReseauID = @ReseauID,IfIndex = @IfIndex,Isolating = @Isolating,Connected = @Connected WHERE UniqueID = @UniqueID"
                mySQLQuery = New SqlCommand(mySQLText, cn)
                _MajParametres(mySQLQuery)

                Try

                    Resultat = MaBaseSQL.ExecuteNonQuery(mySQLQuery)

                Catch ex As SqlException
                End Try

            End If

            cn.Close()

        End Using

        Return Resultat

    End Function

    ''' <summary>
    ''' Writes only the values refreshed by the SNMP methods, plus SSID and Canal. Keys, role, band,
    ''' isolation and ReseauID in the row are left as stored.
    ''' </summary>
    Private Function _QUpdate() As Boolean

        Dim Resultat As Boolean = False
        Dim mySQLQuery As SqlCommand
        Dim mySQLText As String

        Using cn As New SqlConnection(MaConnectionString)

            cn.Open()
            If _uniqueID > 0 Then

                mySQLText = "UPDATE Fonctions Set BSSID = @BSSID,Association = @Association,SSID = @SSID,Canal = @Canal,Securite = @Securite,SignalDbm = @SignalDbm,SignalPrct = @SignalPrct,Connected = @Connected WHERE UniqueID = @UniqueID"
                mySQLQuery = New SqlCommand(mySQLText, cn)

                ' The parameters are bound here instead of through _MajParametres, because this
                ' statement uses only a subset of the columns.
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.[Int]).ParameterName, _uniqueID)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@BSSID", SqlDbType.NVarChar, 50).ParameterName, _BSSID)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@Association", SqlDbType.[Int]).ParameterName, _association)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@SSID", SqlDbType.NVarChar, 50).ParameterName, _SSID)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@Canal", SqlDbType.[Int]).ParameterName, _canal)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@Securite", SqlDbType.[Int]).ParameterName, _securite)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@SignalDbm", SqlDbType.[Int]).ParameterName, _signaldBm)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@SignalPrct", SqlDbType.[Int]).ParameterName, _signalPrct)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@Connected", SqlDbType.Bit).ParameterName, _stateConnected)

                Try

                    Resultat = MaBaseSQL.ExecuteNonQuery(mySQLQuery)

                Catch ex As SqlException
                End Try

            End If

            cn.Close()

        End Using

        Return Resultat

    End Function

    ''' <summary>
    ''' Loads the first row matching ProduitID and IndexFct into the fields. It returns False
    ''' without a query when ProduitID is empty or _index is 0 or below, and False when no row
    ''' matches.
    ''' </summary>
    Private Function _Cherche() As Boolean

        Dim Resultat As Boolean = False
        Dim mySQLQuery As SqlCommand
        Dim mySQLText As String
        Dim mySDR As SqlDataReader

        Using cn As New SqlConnection(MaConnectionString)

            cn.Open()
            ' Both conditions are evaluated because And does not short-circuit. Either failing
            ' skips the query.
            If _produitID <> "" And _index > 0 Then

                ' The statement uses only @ProduitID and @IndexFct. Any other parameters added to
                ' the command are not referenced by it.
                mySQLText = "Select * FROM Fonctions WHERE ProduitID = @ProduitID And IndexFct = @IndexFct"

                mySQLQuery = New SqlCommand(mySQLText, cn)

                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, _produitID)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@ElementID", SqlDbType.NVarChar, 50).ParameterName, _elementID)
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@IndexFct", SqlDbType.NVarChar, 50).ParameterName, _index)

                Try
                    mySDR = MaBaseSQL.GetDataReader(mySQLQuery, Data.CommandBehavior.Default)


                    If mySDR IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then

                        If mySDR.HasRows Then

                            mySDR.Read()
                            ' Sets the found ID, which Sauve(ProduitID, Index) reads from the
                            ' lookup instance. ProduitID and Gamme are not read in this query, so
                            ' _produitID keeps the searched value and _gamme keeps its previous
                            ' value.
                            _uniqueID = If(Convert.IsDBNull(mySDR("UniqueID")), 0, mySDR("UniqueID"))
                            _elementID = If(Convert.IsDBNull(mySDR("ElementID")), 0, mySDR("ElementID"))
                            _index = If(Convert.IsDBNull(mySDR("IndexFct")), 0, mySDR("IndexFct"))
                            _role = If(Convert.IsDBNull(mySDR("Role")), 0, mySDR("Role"))
                            _SSID = If(Convert.IsDBNull(mySDR("SSID")), String.Empty, mySDR("SSID"))
                            _BSSID = If(Convert.IsDBNull(mySDR("BSSID")), String.Empty, mySDR("BSSID"))
                            _canal = If(Convert.IsDBNull(mySDR("Canal")), 0, mySDR("Canal"))
                            _canalAuto = If(Convert.IsDBNull(mySDR("CanalAuto")), False, mySDR("CanalAuto"))
                            _securite = If(Convert.IsDBNull(mySDR("Securite")), 0, mySDR("Securite"))
                            _band = If(Convert.IsDBNull(mySDR("Bande")), 0, mySDR("Bande"))
                            _association = If(Convert.IsDBNull(mySDR("Association")), 0, mySDR("Association"))

                            _signaldBm = If(Convert.IsDBNull(mySDR("SignalDbm")), 0, mySDR("SignalDbm"))
                            _signalPrct = If(Convert.IsDBNull(mySDR("SignalPrct")), 0, mySDR("SignalPrct"))

                            _reseauID = If(Convert.IsDBNull(mySDR("ReseauID")), 0, mySDR("ReseauID"))
                            _ifIndex = If(Convert.IsDBNull(mySDR("IfIndex")), 0, mySDR("IfIndex"))
                            _bIsolating = If(Convert.IsDBNull(mySDR("Isolating")), False, mySDR("Isolating"))
                            _stateConnected = If(Convert.IsDBNull(mySDR("Connected")), False, mySDR("Connected"))

                            mySDR.Close()
                            Resultat = True

                        End If
                    End If

                Catch ex As SqlException
                End Try

            End If

            cn.Close()

        End Using

        Return Resultat

    End Function

    ''' <summary>
    ''' Deletes every Fonctions row of the current product, not only this function's row. It returns
    ''' False when ProduitID is empty.
    ''' </summary>
    Private Function _Delete() As Boolean

        Dim Resultat As Boolean = False
        Dim mySQLQuery As SqlCommand
        Dim mySQLText As String

        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()

            If _produitID <> "" Then

                mySQLText = "DELETE Fonctions WHERE ProduitID = @ProduitID"
                mySQLQuery = New SqlCommand(mySQLText, cn)
                ' The SqlParameter object only supplies its name. AddWithValue infers the type
                ' from the string value, so the declared Int type plays no part.
                mySQLQuery.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.[Int]).ParameterName, _produitID)

                Try
                    Resultat = MaBaseSQL.ExecuteNonQuery(mySQLQuery)

                Catch ex As SqlException
                End Try

            End If
            cn.Close()

        End Using

        Return Resultat

    End Function

    ''' <summary>
    ''' Binds every persisted field for _Insert and _Update. Both statements rely on these exact
    ''' names, and any column added to either statement needs a matching line here.
    ''' </summary>
    Private Sub _MajParametres(Cmd As SqlCommand)

        ' As elsewhere in this class, each new SqlParameter only supplies its name. AddWithValue
        ' infers the SQL type and size from the field's value, so the declared SqlDbType and
        ' length are not applied.
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.[Int]).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, _produitID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ElementID", SqlDbType.NVarChar, 50).ParameterName, _elementID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@IndexFct", SqlDbType.[Int]).ParameterName, _index)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Gamme", SqlDbType.NVarChar, 2).ParameterName, _gamme)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Role", SqlDbType.[Int]).ParameterName, _role)
        Cmd.Parameters.AddWithValue(New SqlParameter("@SSID", SqlDbType.NVarChar, 50).ParameterName, _SSID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@BSSID", SqlDbType.NVarChar, 50).ParameterName, _BSSID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Canal", SqlDbType.[Int]).ParameterName, _canal)
        Cmd.Parameters.AddWithValue(New SqlParameter("@CanalAuto", SqlDbType.[Bit]).ParameterName, _canalAuto)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Securite", SqlDbType.[Int]).ParameterName, _securite)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Bande", SqlDbType.[Int]).ParameterName, _band)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Association", SqlDbType.[Int]).ParameterName, _association)
        Cmd.Parameters.AddWithValue(New SqlParameter("@SignalDbm", SqlDbType.[Int]).ParameterName, _signaldBm)
        Cmd.Parameters.AddWithValue(New SqlParameter("@SignalPrct", SqlDbType.[Int]).ParameterName, _signalPrct)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ReseauID", SqlDbType.Int).ParameterName, _reseauID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@IfIndex", SqlDbType.Int).ParameterName, _ifIndex)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Isolating", SqlDbType.Bit).ParameterName, _bIsolating)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Connected", SqlDbType.Bit).ParameterName, _stateConnected)


    End Sub

#End Region


End Class

' Models a product's physical network elements and the wireless functions (WLAN interfaces) they
' carry, and fills both from SNMP reads against a host. C_ElementPhys holds one element's settings
' and rebuilds its function list through GetFonctions. For range "g" that list is built from
' single scalars one after another. For range "n" it comes from an interface table, keeping the
' rows whose element column equals the element's Index. Each C_Fonction can then refresh its own
' clients with GetAssociations and its mesh neighbours with GetVoisins, while GetSignal reads only
' a signal level. MAC-like strings have spaces and dashes turned into colons so values from
' different tables compare equal, and SNMP or conversion failures are swallowed, leaving partly
' filled objects instead of raising.
Imports Util

''' <summary>
''' Classe d'acc蘯ｽs aux ﾃｩlﾃｩments physiques du produit
''' </summary>


Public Class C_ElementPhys

    ''' <summary>
    ''' Element number compared with column 8 of the interface table in range "n", so it must be set
    ''' before GetFonctions or GetSignal is called for that range.
    ''' </summary>
    Private _index As Integer = 0
    Private _indextab As Integer = 0
    ''' <summary>
    ''' Only the value 1 triggers any SNMP reading in GetFonctions and GetSignal; 2 is a listed case
    ''' that reads nothing, and any other value also yields no functions.
    ''' </summary>
    Private _type As Integer = 0
    Private _productID As String = ""
    Private _label As String = ""
    Private _status As Integer = 0
    Private _name As String = ""
    Private _canal As Integer = 0
    Private _mode As Integer = 0
    Private _speed As Long = 0
    Private _mtu As Integer = 0
    Private _macaddress As String = ""
    Private _ifindex As Integer = 0
    ''' <summary>
    ''' Created with the element so GetFonctions can clear it straight away; GetFonctions returns
    ''' this same instance, so a list obtained earlier is emptied and refilled by the next call.
    ''' </summary>
    Private _Fonctions As New C_Fonctions


    ''' <summary>
    ''' 0 (the default) makes GetSignal return dBm with a floor of -100; any other value makes it
    ''' return a percentage with a floor of 0.
    ''' </summary>
    Private _UniteSignal As Integer


    Public Property Index() As Integer
        Set(ByVal Value As Integer)
            _index = Value
        End Set
        Get
            Return _index
        End Get
    End Property


    Public Property Type() As Integer
        Set(ByVal Value As Integer)
            _type = Value
        End Set
        Get
            Return _type
        End Get
    End Property


    Public Property ProducID() As String
        Set(ByVal Value As String)
            _productID = Value
        End Set
        Get
            Return _productID
        End Get
    End Property

    Public Property Label() As String
        Set(ByVal Value As String)
            _label = Value
        End Set
        Get
            Return _label
        End Get
    End Property

    ''' <summary>
    ''' Status de l'ﾃｩlﾃｩment
    ''' </summary>
    Public Property Status() As Integer
        Set(ByVal Value As Integer)
            _status = Value
        End Set
        Get
            Return _status
        End Get
    End Property


    Public Property Name() As String
        Set(ByVal Value As String)
            _name = Value
        End Set
        Get
            Return _name
        End Get
    End Property

    Public Property Canal() As Integer
        Set(ByVal Value As Integer)
            _canal = Value
        End Set
        Get
            Return _canal
        End Get
    End Property

    ''' <summary>
    ''' Maps the stored mode through TypeWifiBand; an unknown value gives an empty string. These
    ''' labels use dashes ("mixed-b-g"), unlike the "mixed b+g" style of C_Fonction.LibelleMode.
    ''' </summary>
    Public ReadOnly Property LibelleMode() As String

        Get
            Select Case _mode
                Case TypeWifiBand.b_only
                    Return "b-only"
                Case TypeWifiBand.g_only
                    Return "g-only"
                Case TypeWifiBand.mixed_b_g
                    Return "mixed-b-g"
                Case TypeWifiBand.a_only
                    Return "a-only"
                Case TypeWifiBand.n_g
                    Return "n-g"
                Case TypeWifiBand.n_bg
                    Return "n-bg"
                Case TypeWifiBand.n_a
                    Return "n-a"
                Case TypeWifiBand.ac
                    Return "ac"
                Case Else
                    Return ""
            End Select

        End Get
    End Property

    Public Property Mode() As Integer
        Set(ByVal Value As Integer)
            _mode = Value
        End Set
        Get
            Return _mode
        End Get
    End Property

    ''' <summary>
    ''' Vitesse de l'ﾃｩlﾃｩment
    ''' </summary>
    Public Property Speed() As Long
        Set(ByVal Value As Long)
            _speed = Value
        End Set
        Get
            Return _speed
        End Get
    End Property

    Public Property Mtu() As Integer
        Set(ByVal Value As Integer)
            _mtu = Value
        End Set
        Get
            Return _mtu
        End Get
    End Property

    Public Property AdresseMAC() As String
        Set(ByVal Value As String)
            ' Spaces and then dashes become colons, so "00-11 22" is stored as "00:11:22"; a
            ' Nothing value raises NullReferenceException on Replace.
            Dim s As String = Value.Replace(" "c, ":"c)
            _macaddress = s.Replace("-"c, ":"c)
        End Set
        Get
            Return _macaddress
        End Get
    End Property

    Public Property IfIndex() As Integer
        Set(ByVal Value As Integer)
            _ifindex = Value
        End Set
        Get
            Return _ifindex
        End Get
    End Property

    ''' <summary>
    ''' Replacing this list changes which object GetFonctions clears, fills and returns.
    ''' </summary>
    Public Property Fonctions() As C_Fonctions
        Set(ByVal Value As C_Fonctions)
            _Fonctions = Value
        End Set
        Get
            Return _Fonctions
        End Get
    End Property

    Public Property UniteSignal() As Integer
        Set(ByVal value As Integer)
            _UniteSignal = value
        End Set
        Get
            Return _UniteSignal
        End Get
    End Property


#Region "Constructeur/Destructeur"

    ''' <summary>
    ''' Mﾃｩthode de construction.
    ''' </summary>
    Public Sub New()
    End Sub


#End Region

#Region "Mﾃｩthodes publiques"
    ''' <summary>
    ''' Mﾃｩthode de lecture des fonctionnalitﾃｩs en cours
    ''' </summary>
    ''' <param name="UnSnmp">Instance du composant SNMP >= 4 </param>
    ''' <param name="VersionSnmp">Version SNMP (1,2,3)</param>
    ''' <param name="SnmpTimeOut">Temps maximum d'attente de la rﾃｩponse</param>
    ''' <param name="SnmpRetry">Nombre de rﾃｩessai en cas d'absence de rﾃｩponse</param>
    ''' <param name="host">Constructeur de l'oid</param>
    ''' <returns>Collection des C_Fonction instanciﾃｩes</returns>
    Public Function GetFonctions(ByVal UnSnmp As Snmp.C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal host As String, ByVal Gamme As String, Optional ByVal bAssociation As Boolean = True) As C_Fonctions
        ' Cleared through the property before the Try, so every call starts empty and a failed
        ' read never leaves entries from an earlier call mixed with new ones.
        Fonctions.Clear()
        Try
            Dim i As Integer

            ' A Gamme other than "g" or "n" matches neither case, and the emptied list is
            ' returned.
            Select Case Gamme
                ' Range "g" yields at most one function per element, assembled from separate
                ' scalar reads.
                Case "g" 'Canal Actif = 2 / Canal Passif = 1
                    Select Case _type
                        Case 1 ' Wlan
                            Dim uneFonctionwlan = New C_Fonction()
                            uneFonctionwlan.Gamme = Gamme

                            ' This inner Try also encloses the Add below, so an exception anywhere
                            ' in the scalar reads drops the function altogether.
                            Try
                                Dim Retour As Boolean
                                Dim BSSID As String

                                'SSID
                                Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_SSID, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                ' When the SSID read fails, no other scalar is read, but the
                                ' function is still added below with its constructor defaults
                                ' (empty SSID, role 0).
                                If Retour Then
                                    uneFonctionwlan.SSID = UnSnmp.Result(0).Value.ToString
                                    'Role
                                    Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_MODE, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                    If Retour Then
                                        ' The value is converted with CInt on its text; a
                                        ' non-numeric reply throws and the function is lost
                                        ' through the inner Catch.
                                        uneFonctionwlan.Role = CInt(UnSnmp.Result(0).Value.ToString)
                                        Select Case uneFonctionwlan.Role
                                            Case TypeRole.AccessPoint ' Role 2 = AP.
                                                uneFonctionwlan.bIsolating = False
                                            Case TypeRole.InfraClient 'Role = InfraClient
                                                Dim wirelessMode As Integer
                                                ' Role 1 is refined by a second scalar: value 2
                                                ' turns the entry into role 7 (repeater), and any
                                                ' other value keeps role 1.
                                                Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_WIRELESS_MODE, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                                wirelessMode = CInt(UnSnmp.Result(0).Value.ToString)
                                                If (wirelessMode = 2) Then 'Sinon role = InfraClient
                                                    uneFonctionwlan.Role = TypeRole.Repeater 'Role 7 = Repeteur
                                                End If
                                            ' Role 8 is normalised to AccessPoint with the
                                            ' isolation flag set, so later tests check AccessPoint
                                            ' alone while LibelleRole still shows the isolated
                                            ' label.
                                            Case TypeRole.AccessPointIsolated 'Role 8 = AP Isole.
                                                uneFonctionwlan.Role = TypeRole.AccessPoint
                                                uneFonctionwlan.bIsolating = True
                                        End Select
                                    End If
                                    'Canal
                                    Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_CANAL, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                    If Retour Then
                                        uneFonctionwlan.Canal = CInt(UnSnmp.Result(0).Value.ToString)
                                    End If
                                    'BAND 
                                    Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_BAND, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                    If Retour Then
                                        uneFonctionwlan.Band = CInt(UnSnmp.Result(0).Value.ToString)
                                    End If
                                    'ENABLE / DISABLE
                                    Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_ENABLE, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                    If Retour Then
                                        uneFonctionwlan.Enable = CInt(UnSnmp.Result(0).Value.ToString)
                                    End If
                                    'SECURITY MODE
                                    Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_SECURITY, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                    If Retour Then
                                        uneFonctionwlan.SecurityMode = CInt(UnSnmp.Result(0).Value.ToString)
                                    End If
                                    'Association et cMe
                                    If uneFonctionwlan.Role = TypeRole.AccessPoint Or uneFonctionwlan.Role = TypeRole.AccessPointIsolated Or uneFonctionwlan.Role = TypeRole.Mesh Then
                                        Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_CLIENT_COUNT, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                        If Retour Then
                                            uneFonctionwlan.Association = CInt(UnSnmp.Result(0).Value.ToString)

                                            uneFonctionwlan.SignaldBm = 0
                                            uneFonctionwlan.SignalPrct = 0
                                        End If

                                    End If
                                    ' Client-side roles (including those just changed to Repeater)
                                    ' read their own signal in dBm and percent and the upstream
                                    ' BSSID, and their Association is forced to 0.
                                    If uneFonctionwlan.Role = TypeRole.InfraClient Or uneFonctionwlan.Role = TypeRole.AdHoc Or uneFonctionwlan.Role = TypeRole.Repeater Then

                                        'cMe
                                        Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_SIGNAL_DBM, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                        If Retour Then
                                            uneFonctionwlan.SignaldBm = CInt(UnSnmp.Result(0).Value.ToString)
                                        End If

                                        Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_SIGNAL_POURCENT, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                        If Retour Then
                                            uneFonctionwlan.SignalPrct = CInt(UnSnmp.Result(0).Value.ToString)
                                        End If

                                        'BSSID
                                        Retour = UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_BSSID, VersionSnmp, SnmpTimeOut, SnmpRetry)
                                        If Retour Then
                                            ' Spaces then dashes become colons; the BSSID setter
                                            ' applies the same replacement again.
                                            BSSID = UnSnmp.Result(0).Value.ToString.Replace(" ", ":")
                                            uneFonctionwlan.BSSID = BSSID.Replace("-", ":")
                                        End If
                                        uneFonctionwlan.Association = 0
                                    End If
                                    ' In range "g" the function is always element 1, index 1,
                                    ' whatever this element's Index holds.
                                    uneFonctionwlan.EltPhy = 1
                                    uneFonctionwlan.Index = 1

                                    ' The client table is read only when bAssociation is True,
                                    ' which is the default.
                                    If bAssociation Then

                                        Dim tab As String(,) = Nothing
                                        Dim nbElt As Integer
                                        ' A failure here leaves the clients built so far attached,
                                        ' and the function is still added afterwards.
                                        Try
                                            ' GetAllTable is called without the timeout and retry
                                            ' values, unlike the GetQuickTable calls in range "n".
                                            Retour = UnSnmp.GetAllTable(host, Snmp.C_Snmp.OID_G_ASSOCIATION_TABLE, tab, nbElt, Snmp.C_Snmp.CPT_G_ASSOCIATION_TABLE_TAILLE)
                                            If Retour = True Then
                                                If nbElt > 0 Then
                                                    Dim index As Integer = 0
                                                    ' The table is indexed (column, row) with rows from
                                                    ' 1. Column 1 supplies both BSSID and MACAddress,
                                                    ' and column 4 is a percentage turned into dBm by
                                                    ' Percent2dBm; three rows give client indexes 1, 2
                                                    ' and 3.
                                                    For i = 1 To nbElt
                                                        index += 1
                                                        Dim uneAssocwlan = New C_Association()
                                                        uneAssocwlan.Index = index
                                                        Dim s As String = tab(1, i).Replace(" "c, ":"c)
                                                        uneAssocwlan.BSSID = s.Replace("-"c, ":"c)
                                                        uneAssocwlan.MACAddress = uneAssocwlan.BSSID
                                                        uneAssocwlan.SSID = uneFonctionwlan.SSID
                                                        uneAssocwlan.SignalPrct = CInt(tab(4, i))
                                                        uneAssocwlan.SignaldBm = C_Convert.Percent2dBm(uneAssocwlan.SignalPrct, Gamme)
                                                        uneFonctionwlan.Clients.Add(uneAssocwlan)
                                                    Next i
                                                End If
                                            End If
                                        Catch
                                        End Try
                                    End If
                                End If
                                Fonctions.Add(uneFonctionwlan)
                            Catch
                            End Try

                        ' Ethernet elements get no function in either range.
                        Case 2 ' Ethernet
                    End Select
                ' Range "n" reads one table holding every WLAN interface of the device and keeps
                ' only the rows of this element.
                Case "n" 'Canal Actif = 2 / Canal Passif = 1
                    Select Case _type
                        Case 1 ' Wlan
                            Dim tab As String(,) = Nothing
                            Dim j As Integer
                            Dim nbElt As Integer
                            Dim retour As Boolean
                            Dim BSSID As String = ""

                            retour = UnSnmp.GetQuickTable(host, Snmp.C_Snmp.OID_STATUS_IFWLAN_TABLE, tab, nbElt, Snmp.C_Snmp.CPT_STATUS_IFWLAN_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1")
                            If retour = True Then
                                ' A function object is made for every row, but only rows of this
                                ' element are filled and added.
                                For i = 1 To nbElt
                                    Dim uneFonctionwlan As New C_Fonction
                                    uneFonctionwlan.Gamme = Gamme

                                    ' Column 8 names the owning element; a non-numeric cell
                                    ' throws, and the outer Catch ends the method while keeping
                                    ' the functions already added.
                                    If Index = CInt(tab(8, i)) Then
                                        'occurrence appartenant ﾃ cet ﾃｩlﾃｩment
                                        uneFonctionwlan.EltPhy = CInt(tab(8, i))
                                        uneFonctionwlan.Index = CInt(tab(1, i))
                                        'Libelle
                                        uneFonctionwlan.SSID = tab(2, i)
                                        ' Unlike range "g", role 1 is not refined into Repeater
                                        ' here; only role 8 is normalised.
                                        uneFonctionwlan.Role = CInt(tab(3, i))
                                        Select Case uneFonctionwlan.Role
                                            Case TypeRole.AccessPoint ' Role 2 = AP.
                                                uneFonctionwlan.bIsolating = False
                                            Case TypeRole.AccessPointIsolated 'Role 8 = AP Isole.
                                                uneFonctionwlan.Role = TypeRole.AccessPoint
                                                uneFonctionwlan.bIsolating = True
                                        End Select
                                        ' Columns 4, 5, 7 and 9 give band, channel, enable state
                                        ' and security mode; any non-numeric cell throws like
                                        ' column 8.
                                        uneFonctionwlan.Band = CInt(tab(4, i))
                                        uneFonctionwlan.Canal = CInt(tab(5, i))
                                        uneFonctionwlan.Enable = CInt(tab(7, i))
                                        uneFonctionwlan.SecurityMode = CInt(tab(9, i))


                                        ' Column 13 holds the interface BSSID, normalised to
                                        ' colons before it is stored.
                                        BSSID = tab(13, i).Replace(" ", ":")
                                        uneFonctionwlan.BSSID = BSSID.Replace("-", ":")

                                        uneFonctionwlan.Name = tab(20, i)
                                        'Rﾃｪgle de validation avec CMI-CP
                                        If tab(21, i) <> "Null" Then
                                            uneFonctionwlan.ifIndex = CInt(tab(21, i))
                                        End If

                                        ' Column 11 holds the client count directly; the Clients
                                        ' list is filled separately below.
                                        uneFonctionwlan.Association = CInt(tab(11, i))


                                        ' Column 14 acts as a flag: non-zero means column 16 is
                                        ' read as dBm and converted to percent; 0 gives -100 dBm
                                        ' and 0 %, the same floor GetSignal uses.
                                        If CInt(tab(14, i)) <> 0 Then
                                            uneFonctionwlan.SignaldBm = CInt(tab(16, i))
                                            uneFonctionwlan.SignalPrct = C_Convert.Dbm2percent(uneFonctionwlan.SignaldBm, Gamme)
                                        Else
                                            uneFonctionwlan.SignaldBm = -100
                                            uneFonctionwlan.SignalPrct = 0
                                        End If

                                        Fonctions.Add(uneFonctionwlan)
                                    End If
                                Next
                            End If

                            ' Clients are matched to functions only after all functions exist, so
                            ' one read of the association table serves every interface of the
                            ' element.
                            If bAssociation Then

                                Dim tabAssoc As String(,) = Nothing
                                Dim cpt As Integer
                                Dim nbEltAssoc As Integer

                                Try


                                    ' If this read fails, the functions stay in the list without
                                    ' clients.
                                    retour = UnSnmp.GetQuickTable(host, Snmp.C_Snmp.OID_ASSOCIATION_TABLE, tabAssoc, nbEltAssoc, Snmp.C_Snmp.CPT_ASSOCIATION_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1")
                                    If retour Then
                                        If nbEltAssoc > 0 Then
                                            ' Every function is compared with every row. A
                                            ' function whose BSSID is all zeros reads back as an
                                            ' empty string, so it matches only rows whose column 4
                                            ' is empty after normalisation.
                                            For Each uneFonctionwlan As C_Fonction In Fonctions
                                                cpt = 0
                                                For j = 1 To nbEltAssoc
                                                    ' Spaces and dashes are turned into colons in column 4
                                                    ' before comparing, and the interface side goes
                                                    ' through the BSSID getter. Client indexes restart
                                                    ' at 1 for each interface; three matching rows get
                                                    ' 1, 2 and 3.
                                                    If uneFonctionwlan.BSSID = tabAssoc(4, j).Replace(" ", ":").Replace("-", ":") Then
                                                        cpt = cpt + 1
                                                        Dim uneAssocwlan = New C_Association()
                                                        uneAssocwlan.Index = cpt

                                                        BSSID = tabAssoc(4, j).Replace(" ", ":")
                                                        uneAssocwlan.BSSID = BSSID.Replace("-", ":")

                                                        ' Column 2 is the client MAC, column 3 its SSID,
                                                        ' column 5 its label and column 6 its dBm level,
                                                        ' which Dbm2percent turns into a percentage.
                                                        Dim MAC As String = tabAssoc(2, j).Replace(" ", ":")
                                                        uneAssocwlan.MACAddress = MAC.Replace("-", ":")

                                                        uneAssocwlan.SSID = tabAssoc(3, j)
                                                        uneAssocwlan.Libelle = tabAssoc(5, j)
                                                        uneAssocwlan.SignaldBm = CInt(tabAssoc(6, j))
                                                        uneAssocwlan.SignalPrct = C_Convert.Dbm2percent(uneAssocwlan.SignaldBm, Gamme)


                                                        uneFonctionwlan.Clients.Add(uneAssocwlan)
                                                    End If
                                                Next j
                                            Next uneFonctionwlan

                                        End If
                                    End If
                                Catch
                                End Try
                            End If

                        Case 2 ' Ethernet
                    End Select
            End Select


        Catch

        End Try
        ' The field itself is returned, so the caller's list and this element's Fonctions are the
        ' same object.
        Return _Fonctions
    End Function

    ''' <summary>
    ''' Reads only the current signal of this element, in the unit chosen by _UniteSignal, without
    ''' rebuilding functions. When nothing is read the result is the floor: -100 for dBm or 0 for
    ''' percent. In range "n" the first row of this element also sets the BSSID of the given
    ''' Fonction; a Nothing Fonction throws before the signal is assigned, and the floor is
    ''' returned.
    ''' </summary>
    Public Function GetSignal(ByVal UnSnmp As Snmp.C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal host As String, ByVal Gamme As String, ByVal Fonction As C_Fonction) As Integer
        Dim Signal As Integer
        ' Example: with _UniteSignal 0 and an unreachable host the method returns -100; with 1 it
        ' returns 0.
        If _UniteSignal = 0 Then
            Signal = -100
        Else
            Signal = 0
        End If

        Try
            Select Case Gamme
                ' Range "g" has a single interface, so the value comes from one scalar chosen by
                ' the unit.
                Case "g" 'Canal Actif = 2 / Canal Passif = 1
                    Select Case _type
                        Case 1 'Wlan
                            Try
                                If _UniteSignal = 0 Then
                                    'Signal dBm
                                    If UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_SIGNAL_DBM, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                        Signal = CInt(UnSnmp.Result(0).Value.ToString)
                                    End If
                                Else
                                    'Signal %
                                    If UnSnmp.GetSnmp(host, Snmp.C_Snmp.OID_G_WIFI_SIGNAL_POURCENT, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                                        Signal = CInt(UnSnmp.Result(0).Value.ToString)
                                    End If
                                End If
                            Catch
                            End Try
                        Case 2 'Ehternet
                    End Select
                Case "n" 'Canal Actif = 2 / Canal Passif = 1
                    Select Case _type
                        Case 1 ' Wlan
                            Dim tab As String(,) = Nothing
                            Dim i As Integer
                            Dim nbElt As Integer

                            Try
                                ' Same interface table as GetFonctions; the whole table is fetched
                                ' even though only one row is used.
                                If UnSnmp.GetQuickTable(host, Snmp.C_Snmp.OID_STATUS_IFWLAN_TABLE, tab, nbElt, Snmp.C_Snmp.CPT_STATUS_IFWLAN_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1") Then
                                    For i = 1 To nbElt
                                        ' Only the first row whose column 8 equals Index is used;
                                        ' column 16 gives dBm and column 12 gives percent.
                                        If Index = CInt(tab(8, i)) Then
                                            'BSSID
                                            Fonction.BSSID = tab(13, i).Replace(" ", ":")
                                            If _UniteSignal = 0 Then
                                                Signal = CInt(tab(16, i))
                                            Else
                                                Signal = CInt(tab(12, i))
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                            Catch
                            End Try
                        Case 2 ' Ethernet
                    End Select
            End Select
        Catch
        End Try
        Return Signal
    End Function

#End Region
End Class


''' <summary>
''' Plain list of physical elements with no behaviour beyond List(Of C_ElementPhys).
''' </summary>
Public Class C_ElementsPhy
    Inherits List(Of C_ElementPhys)

#Region "Constructeur/Destructeur"
    Public Sub New()

    End Sub
#End Region
End Class
#Region "C_FonctionsCollection"
''' <summary>
''' Function list that GetFonctions clears, fills and returns.
''' </summary>
Public Class C_Fonctions
    Inherits List(Of C_Fonction)

#Region "Constructeur/Destructeur"
    Public Sub New()
    End Sub
#End Region

End Class
#End Region

#Region "C_Fonction"
''' <summary>
''' Classe d'acc蘯ｽs aux fonctions associable ﾃ un ﾃｩlﾃｩment physique
''' </summary>
Public Class C_Fonction

#Region "Variables"
    Private _indexEltPhy As Integer
    Private _index As Integer
    Private _ssid As String
    Private _role As Integer
    Private _bIsolating As Boolean
    Private _band As Integer
    ''' <summary>
    ''' Channel kept as text; Canal converts in both directions, and the constructor sets "0" so the
    ''' getter's CInt has a number to read.
    ''' </summary>
    Private _channel As String
    Private _enable As Integer
    Private _securityMode As Integer
    Private _association As Integer
    Private _voisin As Integer
    Private _signal As Integer
    Private _signaldBm As Integer
    Private _signalPrct As Integer
    Private _wlanName As String
    Private _ifIndex As Integer
    Private _physAdresse As String
    ''' <summary>
    ''' Set to "" by the constructor so the BSSID getter's Replace has a string to work on before
    ''' any assignment.
    ''' </summary>
    Private _bssid As String
    Private _gamme As String
    Private _groupe As Integer
    ''' <summary>
    ''' ClientCount is independent of Association and of Clients.Count; GetFonctions fills
    ''' Association, not this field.
    ''' </summary>
    Private _clientCnt As Integer
    ''' <summary>
    ''' Created with the function; GetFonctions and GetAssociations add clients to it, and
    ''' GetAssociations clears it first.
    ''' </summary>
    Private _Clients As New C_Associations
    ''' <summary>
    ''' Created with the function; GetVoisins clears and refills it.
    ''' </summary>
    Private _Voisins As New C_Voisins
#End Region
#Region "Accesseurs"
    Public Property Index() As Integer
        Set(ByVal Value As Integer)
            _index = Value
        End Set
        Get
            Return _index
        End Get
    End Property


    Public Property SSID() As String
        Set(ByVal Value As String)
            _ssid = Value
        End Set
        Get
            Return _ssid
        End Get
    End Property


    Public Property Role() As Integer
        Set(ByVal Value As Integer)
            _role = Value
        End Set
        Get
            Return _role
        End Get
    End Property

    ''' <summary>
    ''' True when role 8 was normalised to AccessPoint; LibelleRole uses it to pick the isolated
    ''' label.
    ''' </summary>
    Public Property bIsolating() As Boolean
        Set(ByVal Value As Boolean)
            _bIsolating = Value
        End Set
        Get
            Return _bIsolating
        End Get
    End Property


    Public Property Band() As Integer
        Set(ByVal Value As Integer)
            _band = Value
        End Set
        Get
            Return _band
        End Get
    End Property


    ''' <summary>
    ''' Example: setting 6 stores "6" and reading gives 6 again.
    ''' </summary>
    Public Property Canal() As Integer
        Set(ByVal Value As Integer)
            _channel = Value.ToString
        End Set
        Get
            Return CInt(_channel)
        End Get
    End Property

    Public Property Enable() As Integer
        Set(ByVal Value As Integer)
            _enable = Value
        End Set
        Get
            Return _enable
        End Get
    End Property

    ''' <summary>
    ''' Element number this function belongs to: column 8 of the interface table in range "n", or 1
    ''' in range "g".
    ''' </summary>
    Public Property EltPhy() As Integer
        Set(ByVal Value As Integer)
            _indexEltPhy = Value
        End Set
        Get
            Return _indexEltPhy
        End Get
    End Property

    Public Property SecurityMode() As Integer
        Set(ByVal Value As Integer)
            _securityMode = Value
        End Set
        Get
            Return _securityMode
        End Get
    End Property

    ''' <summary>
    ''' Client or peer count shown by LibelleAssoc; it is not derived from the Clients list.
    ''' </summary>
    Public Property Association() As Integer
        Set(ByVal Value As Integer)
            _association = Value
        End Set
        Get
            Return _association
        End Get
    End Property

    Public Property Voisin() As Integer
        Set(ByVal Value As Integer)
            _voisin = Value
        End Set
        Get
            Return _voisin
        End Get
    End Property

    ''' <summary>
    ''' Signal en dBm 
    ''' </summary>
    Public Property SignaldBm() As Integer
        Set(ByVal Value As Integer)
            _signaldBm = Value
        End Set
        Get
            Return _signaldBm
        End Get
    End Property

    ''' <summary>
    ''' Signal en %
    ''' </summary>
    Public Property SignalPrct() As Integer
        Set(ByVal Value As Integer)
            _signalPrct = Value
        End Set
        Get
            Return _signalPrct
        End Get
    End Property

    Public Property BSSID() As String
        Set(ByVal Value As String)
            ' Spaces then dashes become colons, so comparisons with table values normalised the
            ' same way succeed; a Nothing value throws.
            Dim s As String = Value.Replace(" "c, ":"c)
            _bssid = s.Replace("-"c, ":"c)
        End Set
        Get
            ' An all-zero address, with or without separators, reads back as an empty string; for
            ' example "00:00:00:00:00:00" returns "". GetAssociations compares the raw field
            ' instead, so it still sees the zeros.
            If _bssid.Replace(":", "") <> "000000000000" Then
                Return _bssid
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Libellﾃｩ
    ''' </summary>
    Public Property Name() As String
        Set(ByVal Value As String)
            _wlanName = Value
        End Set
        Get
            Return _wlanName
        End Get
    End Property


    ''' <summary>
    ''' Index SNMP de l'ﾃｩlﾃｩment dans la table des interfaces physiques
    ''' </summary>
    Public Property ifIndex() As Integer
        Set(ByVal value As Integer)
            _ifIndex = value
        End Set
        Get
            Return _ifIndex
        End Get
    End Property

    ''' <summary>
    ''' Adresse MAC physique de l'ﾃｩlﾃｩment
    ''' </summary>
    Public Property MacAdresse() As String
        Set(ByVal value As String)
            ' Same colon normalisation as BSSID; the constructor does not set this field, so the
            ' getter returns Nothing until a value is assigned.
            Dim s As String = value.Replace(" ", ":")
            _physAdresse = s.Replace("-", ":")
        End Set
        Get
            Return _physAdresse
        End Get
    End Property


    ''' <summary>
    ''' Libellﾃｩ d'accﾃｨs du Band
    ''' </summary>
    Public ReadOnly Property LibelleMode() As String

        Get
            ' Unknown band values give an empty string.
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

    ''' <summary>
    ''' Libellﾃｩ d'accﾃｨs du Role
    ''' </summary>
    Public ReadOnly Property LibelleRole() As String

        Get
            ' Texts come from the LocRM resources; AccessPoint with bIsolating set gives the same
            ' label as a raw role 8.
            Select Case _role
                Case TypeRole.InfraClient
                    Return LocRM.GetString("Role_Infraclient")
                Case TypeRole.AccessPoint
                    If _bIsolating = True Then
                        Return LocRM.GetString("Role_AccessPointIsolated")
                    Else
                        Return LocRM.GetString("Role_AccessPoint")
                    End If
                Case TypeRole.AccessPointIsolated 'Mode 8 = Access poin isolateur.
                    Return LocRM.GetString("Role_AccessPointIsolated")
                Case TypeRole.AdHoc
                    Return LocRM.GetString("Role_Adhoc")
                Case TypeRole.Repeater
                    Return LocRM.GetString("Role_Repeater")
                Case TypeRole.Mesh
                    Return LocRM.GetString("Role_Mesh")
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Libellﾃｩ d'accﾃｨs du mode sﾃｩcuritﾃｩ
    ''' </summary>
    Public ReadOnly Property LibelleSecurity() As String

        Get
            Select Case _securityMode
                Case TypeSecurity.None
                    Return LocRM.GetString("Security_none")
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
    ''' Libellﾃｩ d'accﾃｨs au status
    ''' </summary>
    Public ReadOnly Property LibelleEnable() As String

        Get
            Select Case _enable
                Case TypeEnable.Disable
                    Return LocRM.GetString("Enable_Disable")
                Case TypeEnable.Enable
                    Return LocRM.GetString("Enable_Enable")
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Libellﾃｩ d'accﾃｨs au status de l'association si Point d'accﾃｨs 
    ''' </summary>
    Public ReadOnly Property LibelleAssoc() As String

        Get
            ' Examples: an access point with 1 gives "1 " plus the Client text, 3 gives "3 " plus
            ' the Clients text, and 0 gives "". Mesh uses the peer texts, and any other role gives
            ' "".
            Select Case _role
                Case TypeRole.AccessPoint, TypeRole.AccessPointIsolated ' Point d'accﾃｨs & point d'accﾃｨs isolateur.
                    Select Case _association
                        Case 0
                            Return ""
                        Case 1
                            Return _association.ToString & " " & LocRM.GetString("Client")
                        Case Else
                            Return _association.ToString & " " & LocRM.GetString("Clients")
                    End Select
                Case TypeRole.Mesh
                    Select Case _association
                        Case 0
                            Return ""
                        Case 1
                            Return _association.ToString & " " & LocRM.GetString("Peer")
                        Case Else
                            Return _association.ToString & " " & LocRM.GetString("Peers")
                    End Select
                Case Else
                    Return ""
            End Select
        End Get
    End Property


    Public Property Gamme() As String
        Set(ByVal Value As String)
            _gamme = Value
        End Set
        Get
            Return _gamme
        End Get
    End Property

    Public Property ClientCount() As Integer
        Set(ByVal Value As Integer)
            _clientCnt = Value
        End Set
        Get
            Return _clientCnt
        End Get
    End Property

    Public Property Clients() As C_Associations
        Set(ByVal Value As C_Associations)
            _Clients = Value
        End Set
        Get
            Return _Clients
        End Get
    End Property

    Public Property Voisins() As C_Voisins
        Set(ByVal Value As C_Voisins)
            _Voisins = Value
        End Set
        Get
            Return _Voisins
        End Get
    End Property
#End Region

#Region "Constructeur/Destructeur"

    ''' <summary>
    ''' Mﾃｩthode de construction.
    ''' </summary>
    Public Sub New()

        ' These defaults let the BSSID and Canal getters work on a new object.
        _index = 0
        _ssid = ""
        _bssid = ""
        _role = 0
        _band = 0
        _channel = "0"
        _indexEltPhy = 0
        _securityMode = 0
        _association = 0
        _signal = 0
        _wlanName = ""
        _ifIndex = 0
        _clientCnt = 0


    End Sub
#End Region

#Region "Mﾃｩthodes publiques"
    ''' <summary>
    ''' Mﾃｩthode de lecture des associations
    ''' </summary>
    ''' <param name="UnSnmp">Instance du composant SNMP >= 4 </param>
    ''' <param name="VersionSnmp">Version SNMP (1,2,3)</param>
    ''' <param name="SnmpTimeOut">Temps maximum d'attente de la rﾃｩponse</param>
    ''' <param name="SnmpRetry">Nombre de rﾃｩessai en cas d'absence de rﾃｩponse</param>
    ''' <param name="host">Constructeur de l'oid</param>
    Public Sub GetAssociations(ByVal UnSnmp As Snmp.C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal host As String, ByVal Gamme As String)
        Dim tab As String(,) = Nothing
        Dim nbElt As Integer
        Dim i As Integer
        Dim k As Integer
        ' Cleared before the Gamme test, so an unknown Gamme or a failed read leaves an empty
        ' list.
        _Clients.Clear()
        Select Case Gamme
            Case "g" 'Canal Actif = 2 / Canal Passif = 1
                Try
                    Dim Retour As Boolean
                    Retour = UnSnmp.GetAllTable(host, Snmp.C_Snmp.OID_G_ASSOCIATION_TABLE, tab, nbElt, Snmp.C_Snmp.CPT_G_ASSOCIATION_TABLE_TAILLE)
                    If Retour = True Then
                        If nbElt > 0 Then
                            k = 0
                            For i = 1 To nbElt

                                k = k + 1
                                Dim uneAssoc = New C_Association()
                                uneAssoc.Index = k
                                ' Column 1 gives the client address used for both BSSID and
                                ' MACAddress; column 4 is a percentage converted to dBm.
                                Dim s As String = tab(1, i).Replace(" "c, ":"c)
                                uneAssoc.BSSID = s.Replace("-"c, ":"c)
                                uneAssoc.MACAddress = uneAssoc.BSSID
                                uneAssoc.SSID = _ssid
                                uneAssoc.SignalPrct = CInt(tab(4, i))
                                uneAssoc.SignaldBm = C_Convert.Percent2dBm(uneAssoc.SignalPrct, Gamme)
                                _Clients.Add(uneAssoc)
                            Next
                        End If
                    End If
                Catch
                End Try
            Case "n" 'Canal Actif = 2 / Canal Passif = 1
                Try
                    Dim retour As Boolean

                    retour = UnSnmp.GetQuickTable(host, Snmp.C_Snmp.OID_ASSOCIATION_TABLE, tab, nbElt, Snmp.C_Snmp.CPT_ASSOCIATION_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1")
                    If retour Then
                        If nbElt > 0 Then
                            k = 0
                            For i = 1 To nbElt
                                ' Compares the raw stored BSSID, not the getter, with the spaces
                                ' and dashes in column 4 turned into colons. k restarts at 1 for
                                ' each call.
                                If _bssid = tab(4, i).Replace(" "c, ":"c).Replace("-"c, ":"c) Then
                                    ' k numbers only the matching rows: if rows 2 and 5 match,
                                    ' they get indexes 1 and 2.
                                    k = k + 1
                                    Dim uneAssoc = New C_Association()
                                    uneAssoc.Index = k

                                    Dim s As String = tab(4, i).Replace(" "c, ":"c)
                                    uneAssoc.BSSID = s.Replace("-"c, ":"c)

                                    ' Column 2 is the client MAC, column 3 its SSID, column 5 its
                                    ' label and column 6 its dBm level.
                                    s = tab(2, i).Replace(" "c, ":"c)
                                    uneAssoc.MACAddress = s.Replace("-"c, ":"c)
                                    uneAssoc.SSID = tab(3, i)
                                    uneAssoc.Libelle = tab(5, i)
                                    uneAssoc.SignaldBm = CInt(tab(6, i))
                                    uneAssoc.SignalPrct = C_Convert.Dbm2percent(uneAssoc.SignaldBm, Gamme)
                                    _Clients.Add(uneAssoc)
                                End If
                            Next
                        End If
                    End If
                Catch
                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Mﾃｩthode de lecture des voisins
    ''' </summary>
    ''' <param name="UnSnmp">Instance du composant SNMP >= 4 </param>
    ''' <param name="VersionSnmp">Version SNMP (1,2,3)</param>
    ''' <param name="SnmpTimeOut">Temps maximum d'attente de la rﾃｩponse</param>
    ''' <param name="SnmpRetry">Nombre de rﾃｩessai en cas d'absence de rﾃｩponse</param>
    ''' <param name="host">Constructeur de l'oid</param>
    Public Sub GetVoisins(ByVal UnSnmp As Snmp.C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer, ByVal host As String, ByVal Gamme As String)
        Dim tab As String(,) = Nothing
        Dim nbElt As Integer
        Dim i As Integer
        Dim k As Integer
        _Voisins.Clear()

        ' Range "g" and unknown values return straight after clearing, leaving no neighbours.
        Select Case Gamme
            Case "g" 'Canal Actif = 2 / Canal Passif = 1
                k = 0
                Exit Sub
            Case "n" 'Canal Actif = 2 / Canal Passif = 1
            Case Else
                Exit Sub
        End Select
        Try
            Dim retour As Boolean

            retour = UnSnmp.GetQuickTable(host, Snmp.C_Snmp.OID_VOISIN_TABLE, tab, nbElt, Snmp.C_Snmp.CPT_VOISIN_TABLE_TAILLE, SnmpTimeOut, SnmpRetry, "1")
            If retour Then
                If nbElt > 0 Then
                    k = 0
                    For i = 1 To nbElt
                        ' Example: a function with Index 2 keeps only the rows whose column 14 is
                        ' 2; a non-numeric cell throws and ends the loop through the Catch,
                        ' keeping the neighbours already added.
                        If _index = CInt(tab(14, i)) Then
                            k = k + 1
                            Dim UnVoisin = New C_Voisin()
                            ' The neighbour index comes from column 1; the k counter does not set
                            ' it.
                            UnVoisin.Index = CInt(tab(1, i))
                            ' Only spaces become colons for these addresses; dashes are kept.
                            UnVoisin.MACAddress = tab(2, i).Replace(" "c, ":"c)
                            UnVoisin.NextHop = tab(3, i).Replace(" "c, ":"c)
                            UnVoisin.Phy = CInt(tab(4, i))
                            UnVoisin.Metric = CInt(tab(5, i))
                            UnVoisin.DiscoveryTimeOut = CInt(tab(6, i))
                            UnVoisin.DiscoveryRetries = CInt(tab(7, i))
                            ' Each state flag is True only when its column is exactly 1; 0, 2 or
                            ' any other number gives False.
                            UnVoisin.StateActive = CInt(tab(8, i)) = 1
                            UnVoisin.StateResolving = CInt(tab(9, i)) = 1
                            UnVoisin.DNSValid = CInt(tab(10, i)) = 1
                            UnVoisin.StateFixed = CInt(tab(11, i)) = 1
                            UnVoisin.StateResolved = CInt(tab(12, i)) = 1
                            UnVoisin.MeshId = tab(13, i)
                            ' Column 14 holds the owning interface number used in the filter
                            ' above.
                            UnVoisin.WlanIndex = CInt(tab(14, i))
                            _Voisins.Add(UnVoisin)
                        End If
                    Next
                End If
            End If
        Catch
        End Try
    End Sub

#End Region

End Class
#End Region

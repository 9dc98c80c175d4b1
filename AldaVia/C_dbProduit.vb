' Represents one network product both as a row of the Produits table and as a device that can be
' probed over SNMP. Charge, Existe, Sauve, Delete, SetDetected and SetUdap each open their own
' connection from DalGlobal.MaConnectionString and run a parameterized command. The overloads that
' take an ID store it in _uniqueID first, so every later call targets that key. Detecte probes
' synchronously, while DetecteAsync sends one multi-OID GET whose reply is parsed in
' DetecteAsyncCallBack. Both compare the device MAC with _uniqueID, refresh the firmware,
' description and hash fields in memory, and recompute _bDetected, leaving persistence to
' SetDetected or Sauve. _MajParametres supplies the parameter set shared by the insert and the
' update.
Imports ProduitReseau
Imports AllanorErreur
Imports Snmp


''' <summary>
''' Marked Serializable for the BinaryFormatter round trip in Clone; the SNMP target and reply list
''' below are excluded, so a copy carries neither.
''' </summary>
<System.Serializable()> _
Public Class C_dbProduit
    Implements ICloneable
    ''' <summary>
    ''' Key of the Produits row. Detection treats the product as answering SNMP only when this
    ''' equals the device MAC with dashes and spaces removed and upper-cased, for example
    ''' 001A2B3C4D5E.
    ''' </summary>
    Private _uniqueID As String         ' PK String(50)
    Private _serial As String
    ''' <summary>
    ''' Persisted as MacAddress; the property setter turns spaces and dashes into colons before
    ''' storing.
    ''' </summary>
    Private _macAddress As String
    Private _ipAddress As String
    Private _ipGateway As String
    Private _ipMask As String
    ''' <summary>
    ''' Persisted as a bit and written back both by Sauve and by SetUdap.
    ''' </summary>
    Private _isDhcpEnable As Boolean
    Private _ipInterface As String
    Private _firmwareName As String
    Private _firmwareId As String
    Private _firmwareVersion As String
    Private _firmwareExt As String
    ''' <summary>
    ''' Filled from the device sysLocation by detection, so a successful probe replaces any text
    ''' loaded from the table.
    ''' </summary>
    Private _description As String
    Private _productCode As Integer
    Private _standardNdm As Boolean
    Private _canUdap As Boolean
    Private _canSnmp As Boolean
    ''' <summary>
    ''' Range code read from the Gamme column. "n" and "g" select the MAC OID in detection, and only
    ''' "n" enables the config hash read; any other value leaves the MAC OID empty.
    ''' </summary>
    Private _gamme As String
    ''' <summary>
    ''' Recomputed by both detection paths as _canUdap Or _canSnmp, and loaded from bDetected by
    ''' Charge.
    ''' </summary>
    Private _bDetected As Boolean
    ''' <summary>
    ''' Loaded by Charge. SetDetected and SetUdap stamp the column with the current time without
    ''' updating this field.
    ''' </summary>
    Private _dateDetected As Date
    Private _bNew As Boolean
    Private _dateDecouverte As Date
    Private _bProblem As Boolean
    Private _bIpConflit As Boolean
    ''' <summary>
    ''' Persisted in the Groupe column and used by Charge to load _groupe; assigning the Groupe
    ''' object does not change it.
    ''' </summary>
    Private _groupeID As Integer       ' FK
    Private _Longitude As String
    Private _Latitude As String
    ''' <summary>
    ''' Hash stored in the table; distinct from _hashLu, which holds what the device last reported.
    ''' </summary>
    Private _ConfigHash As String
    Private _bHashValide As Boolean
    Private _bModif As Boolean

    ' NOTE MEMO on utilise des variables  externes pour leur trai,tement séparé
    Private _groupe As C_dbGroupe
    ''' <summary>
    ''' Loaded by Charge from the product key; not written by Sauve.
    ''' </summary>
    Private _elements As C_dbElementsPhys
    Private _fonctions As C_dbFonctions
    Private _reseaux As C_dbReseaux
    ''' <summary>
    ''' Only live between DetecteAsync and its callback, which closes and disposes it after a reply
    ''' or a timeout; NonSerialized so a clone never carries a socket.
    ''' </summary>
    <NonSerialized>
    Private _target As SnmpSharpNet.UdpTarget
    ''' <summary>
    ''' Variable list of the last async reply, indexed in the order DetecteAsync added its OIDs.
    ''' </summary>
    <NonSerialized>
    Private _result As SnmpSharpNet.VbCollection
    ''' <summary>
    ''' For async detection, Status True means the last request failed and Description holds the
    ''' kind of failure.
    ''' </summary>
    Private _Erreur As C_Erreur     ' Class C_erreur
    ''' <summary>
    ''' Reused by every async callback to split sysDescr, whereas Detecte builds a fresh C_Firmware
    ''' each time.
    ''' </summary>
    Private _firmwareInfo As C_Firmware
    ''' <summary>
    ''' True from just before an async request is queued until its callback ends; Detecte clears it.
    ''' </summary>
    Private _lock As Boolean
    ' Données old pour verif lors des updating
    Private _oldProductID As String         ' PK String(50) pour le check udap ancien Groupe.
    Private _oldEtat As Boolean
    Private _oldCanSnmp As Boolean
    ''' <summary>
    ''' Hash read from the device during detection; _MajParametres does not write it to the table.
    ''' </summary>
    Private _hashLu As String
    Private _OldVersion As String

#Region "Proprietes"

    Public Property UniqueID As String
        Get
            Return _uniqueID
        End Get
        Set(value As String)
            _uniqueID = value
        End Set
    End Property

    Public Property Serial As String
        Get
            Return _serial
        End Get
        Set(value As String)
            _serial = value
        End Set
    End Property

    Public Property MacAddress As String
        Get
            Return _macAddress
        End Get
        Set(value As String)
            Dim sMac As String
            ' Both separators become colons, so "00-1A 2B" is stored as "00:1A:2B"; a Nothing
            ' value makes Replace throw.
            sMac = value.Replace(" "c, ":"c)
            _macAddress = sMac.Replace("-"c, ":"c)

        End Set
    End Property

    Public Property IpAddress As String
        Get
            Return _ipAddress
        End Get
        Set(value As String)
            _ipAddress = value
        End Set
    End Property

    Public Property IpGateway As String
        Get
            Return _ipGateway
        End Get
        Set(value As String)
            _ipGateway = value
        End Set
    End Property

    Public Property IpMask As String
        Get
            Return _ipMask
        End Get
        Set(value As String)
            _ipMask = value
        End Set
    End Property

    Public Property IsDhcpEnable As Boolean
        Get
            Return _isDhcpEnable
        End Get
        Set(value As Boolean)
            _isDhcpEnable = value
        End Set
    End Property

    Public Property IpInterface As String
        Get
            Return _ipInterface
        End Get
        Set(value As String)
            _ipInterface = value
        End Set
    End Property

    ''' <summary>
    ''' Nom lisible du produit
    ''' </summary>
    ''' <returns></returns>
    Public Property FirmwareName As String
        Get
            Return _firmwareName
        End Get
        Set(value As String)
            _firmwareName = value
        End Set
    End Property

    ''' <summary>
    ''' Idenfiaiant du produit dans les fichiers UDAP
    ''' </summary>
    ''' <returns></returns>
    Public Property FirmwareId As String
        Get
            Return _firmwareId
        End Get
        Set(value As String)
            _firmwareId = value
        End Set
    End Property

    ''' <summary>
    ''' Overwritten by detection from sysDescr; the async path reports on the console when the
    ''' device value differs from the one held here.
    ''' </summary>
    Public Property FirmwareVersion As String
        Get
            Return _firmwareVersion
        End Get
        Set(value As String)
            _firmwareVersion = value
        End Set
    End Property

    Public Property FirmwareExt As String
        Get
            Return _firmwareExt
        End Get
        Set(value As String)
            _firmwareExt = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

    Public Property ProductCode As Integer
        Get
            Return _productCode
        End Get
        Set(value As Integer)
            _productCode = value
        End Set
    End Property

    Public Property StandardNdm As Boolean
        Get
            Return _standardNdm
        End Get
        Set(value As Boolean)
            _standardNdm = value
        End Set
    End Property

    ''' <summary>
    ''' Not changed by detection itself; it feeds _bDetected and is persisted by SetUdap and Sauve.
    ''' </summary>
    Public Property CanUdap As Boolean
        Get
            Return _canUdap
        End Get
        Set(value As Boolean)
            _canUdap = value
        End Set
    End Property

    ''' <summary>
    ''' Set True only by detection after a MAC match; persisted by SetDetected and Sauve.
    ''' </summary>
    Public Property CanSnmp As Boolean
        Get
            Return _canSnmp
        End Get
        Set(value As Boolean)
            _canSnmp = value
        End Set
    End Property

    Public Property Gamme As String
        Get
            Return _gamme
        End Get
        Set(value As String)
            _gamme = value
        End Set
    End Property

    ''' <summary>
    ''' Read after detection to decide whether SetDetected also stamps DateDetected.
    ''' </summary>
    Public Property Detected As Boolean
        Get
            Return _bDetected
        End Get
        Set(value As Boolean)
            _bDetected = value
        End Set
    End Property

    Public Property bNew As Boolean
        Get
            Return _bNew
        End Get
        Set(value As Boolean)
            _bNew = value
        End Set
    End Property

    Public Property DateLastDetected As Date
        Get
            Return _dateDetected
        End Get
        Set(value As Date)
            _dateDetected = value
        End Set
    End Property

    Public Property DateDecouverte As Date
        Get
            Return _dateDecouverte
        End Get
        Set(value As Date)
            _dateDecouverte = value
        End Set
    End Property

    Public Property bProblem As Boolean
        Get
            Return _bProblem
        End Get
        Set(value As Boolean)
            _bProblem = value
        End Set
    End Property

    Public Property bIpConflit As Boolean
        Get
            Return _bIpConflit
        End Get
        Set(value As Boolean)
            _bIpConflit = value
        End Set
    End Property

    Public Property GroupeID As Integer
        Get
            Return _groupeID
        End Get
        Set(value As Integer)
            _groupeID = value
        End Set
    End Property

    Public Property Latitude As String
        Get
            Return _Latitude
        End Get
        Set(value As String)
            _Latitude = value
        End Set
    End Property

    Public Property Longitude As String
        Get
            Return _Longitude
        End Get
        Set(value As String)
            _Longitude = value
        End Set
    End Property


    Public Property ConfigHash As String
        Get
            Return _ConfigHash
        End Get
        Set(value As String)
            _ConfigHash = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes _bHashValide, which is persisted in the bHashValide column.
    ''' </summary>
    Public Property bConfigValide As Boolean
        Get
            Return _bHashValide
        End Get
        Set(value As Boolean)
            _bHashValide = value
        End Set
    End Property

    Public Property bModif As Boolean
        Get
            Return _bModif
        End Get
        Set(value As Boolean)
            _bModif = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by Charge from GroupeID. Replacing it does not change GroupeID, which is the value
    ''' Sauve writes.
    ''' </summary>
    Public Property Groupe As C_dbGroupe
        Get
            Return _groupe
        End Get
        Set(value As C_dbGroupe)
            _groupe = value
        End Set
    End Property

    Public ReadOnly Property LibelleGroupe As String
        Get
            ' Relies on _groupe being non-Nothing, which the constructor ensures unless Groupe is
            ' later set to Nothing.
            Return _groupe.Libelle
        End Get
    End Property

    Public Property Elements As C_dbElementsPhys
        Get
            Return _elements
        End Get
        Set(value As C_dbElementsPhys)
            _elements = value
        End Set
    End Property

    Public Property Fonctions As C_dbFonctions
        Get
            Return _fonctions
        End Get
        Set(value As C_dbFonctions)
            _fonctions = value
        End Set
    End Property

    Public Property Reseaux As C_dbReseaux
        Get
            Return _reseaux
        End Get
        Set(value As C_dbReseaux)
            _reseaux = value
        End Set
    End Property

    Public Property OldProductID As String
        Get
            Return _oldProductID
        End Get
        Set(value As String)
            _oldProductID = value
        End Set
    End Property

    Public Property OldEtat As Boolean
        Get
            Return _oldEtat
        End Get
        Set(value As Boolean)
            _oldEtat = value
        End Set
    End Property


    Public Property OldVersion As String
        Get
            Return _OldVersion
        End Get
        Set(value As String)
            _OldVersion = value
        End Set
    End Property

    Public Property OldCanSnmp As Boolean
        Get
            Return _oldCanSnmp
        End Get
        Set(value As Boolean)
            _oldCanSnmp = value
        End Set
    End Property

    ''' <summary>
    ''' Only detection writes it; GetHashConfig returns a fresh value without touching it.
    ''' </summary>
    Public Property HashLu As String
        Get
            Return _hashLu
        End Get
        Set(value As String)
            _hashLu = value
        End Set
    End Property

    ''' <summary>
    ''' Lets callers see that an async detection on this product is still in flight before reading
    ''' its fields or saving.
    ''' </summary>
    Public ReadOnly Property [Lock] As Boolean
        Get
            Return _lock
        End Get
    End Property

#End Region
#Region "Constructeur"
    ''' <summary>
    ''' Dependent objects are created here so Charge and LibelleGroupe can use them at once. Fields
    ''' not set here, such as _uniqueID, _ipAddress, _firmwareId and _description, start as Nothing,
    ''' so Detecte on a "g" product needs FirmwareId set first.
    ''' </summary>
    Public Sub New()
        _Erreur = New C_Erreur
        _firmwareInfo = New C_Firmware
        _serial = ""
        _groupe = New C_dbGroupe
        _elements = New C_dbElementsPhys
        _fonctions = New C_dbFonctions
        _reseaux = New C_dbReseaux
        _Longitude = ""
        _Latitude = ""
        _ConfigHash = ""
        _bHashValide = False
        _gamme = ""
        _bIpConflit = False
        _bModif = False
        _oldCanSnmp = False
        _OldVersion = ""

    End Sub
#End Region
#Region "Methodes Public"
    ''' <summary>
    ''' Loads using the key already held in UniqueID.
    ''' </summary>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function

    Public Function Charge(ByVal UniqueID As String) As Boolean
        ' The key is stored before loading, so it stays changed even when no row matches and False
        ' is returned.
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    Public Function Existe() As Boolean
        Return _Existe()
    End Function

    Public Function Existe(ByVal UniqueID As String) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' Chooses UPDATE or INSERT through a separate existence query. A lookup that throws counts as
    ''' absent, so an insert is attempted in that case.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function

    Public Function Sauve(ByVal UniqueID As String) As Boolean
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function

    ''' <summary>
    ''' Removes only the Produits row; group, elements and networks are not touched here.
    ''' </summary>
    Public Function Delete() As Boolean
        Return _Delete()
    End Function

    Public Function Delete(ByVal UniqueID As String) As Boolean
        _uniqueID = UniqueID
        Return _Delete()
    End Function

    ''' <summary>
    ''' Persists only the detection flags, so call it after Detecte, or after the async callback has
    ''' cleared Lock.
    ''' </summary>
    Public Function SetDetected() As Boolean
        Return _SetDetected()
    End Function

    Public Function SetDetected(ByVal UniqueID As String) As Boolean
        _uniqueID = UniqueID
        Return _SetDetected()
    End Function

    ''' <summary>
    ''' Writes the IP settings, MAC, UDAP flag and conflict flag held in memory, leaving the other
    ''' columns as they are.
    ''' </summary>
    Public Function SetUdap() As Boolean
        Return _SetUdap()
    End Function

    Public Function SetUdap(ByVal UniqueID As String) As Boolean
        _uniqueID = UniqueID
        Return _SetUdap()
    End Function

    ''' <summary>
    ''' Fixe Candetected canSnmp camUdap bDetected
    ''' </summary>
    ''' <param name="UnSnmp"></param>
    ''' <param name="VersionSnmp"></param>
    ''' <param name="SnmpTimeOut"></param>
    ''' <param name="SnmpRetry"></param>
    ''' <remarks></remarks>
    Public Sub Detecte(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer)
        Dim txOid As String = ""
        Dim UnMac As String = ""
        '=== Estce quil repond au SNMP
        Select Case _gamme
            Case "n"
                txOid = C_Snmp.OID_N_MAC_ADDRESS   'oidMAC_NEW
            Case "g"
                If _firmwareId.Contains("2080") Then        ' cas de la chaine oem
                    txOid = C_Snmp.OID_MAC_ADDRESS  'oidMAC_OLD
                Else
                    txOid = C_Snmp.OID_MAC_ADDRESS_S  'oidMAC_OLD
                End If
        End Select
        ' Reset first, so any path that does not confirm the MAC ends with SNMP marked
        ' unavailable.
        _canSnmp = False        ' pas d'exception
        ' Clears a lock left by an earlier async detection, because this call finishes before it
        ' returns.
        _lock = False

        ' First GET reads the MAC. When it fails, description, firmware fields and _hashLu keep
        ' their previous values.
        If UnSnmp.GetSnmp(_ipAddress, txOid, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
            ' === == Si c'est un ''New'' On ajoute la mac = ,est pas une adresse Ipv6
            'si c'est old 
            UnMac = UnSnmp.Result.Item(0).Value.ToString()
            ' Dashes and spaces are stripped, so "00-1a-2b-3c-4d-5e" becomes "001a2b3c4d5e"; an
            ' empty value leaves UnMac empty, which matches no non-empty key.
            If UnSnmp.Result.Item(0).Value.ToString() <> String.Empty Then
                UnMac = UnSnmp.Result.Item(0).Value.ToString().Replace("-", "").Replace(" ", "")  'c'est peut etre un enreg old
            End If

            ' Upper-cased before comparing, so the stored key must be upper-case hex without
            ' separators for SNMP to be confirmed.
            If _uniqueID = UnMac.ToUpper() Then
                _canSnmp = True
                ' verif si description  1.3.6.1.4.1.28097.1.4.14
                If UnSnmp.GetSnmp(_ipAddress.ToString(), C_Snmp.OID_SYSLOCATION, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                    ' The sysLocation value becomes the description; a failed read blanks it.
                    _description = UnSnmp.Result.Item(0).Value.ToString()
                Else
                    _description = ""
                End If
                '  verif si Version de firmware
                If UnSnmp.GetSnmp(_ipAddress.ToString(), C_Snmp.OID_SYSDESCR, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                    Dim txInfo As String
                    Dim UnFirm As C_Firmware
                    txInfo = UnSnmp.Result.Item(0).Value.ToString()
                    ' An empty sysDescr keeps the previous firmware fields; otherwise
                    ' C_Firmware.SplitInfo supplies model, id, version and extension.
                    If txInfo <> "" Then
                        UnFirm = New C_Firmware
                        UnFirm.SplitInfo(txInfo)
                        _firmwareName = UnFirm.Modele
                        _firmwareId = UnFirm.FirmwareId
                        _firmwareVersion = UnFirm.FirmwareVersion
                        _firmwareExt = UnFirm.Extension
                    End If
                End If
            End If
            ' Lecture du hashcheking si on produit gamme N 
            If _gamme = "n" Then
                ' The hash is read whenever the MAC GET succeeded, even when the MAC did not
                ' match; products of any other range get it cleared.
                If UnSnmp.GetSnmp(_ipAddress.ToString(), C_Snmp.OID_CONFIG_HASH, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                    _hashLu = UnSnmp.Result.Item(0).Value.ToString()
                End If
            Else
                _hashLu = ""
            End If

        End If

        ' Detection counts either protocol, so a product that answered UDAP stays detected even
        ' when SNMP fails.
        _bDetected = _canUdap Or _canSnmp    ' pas de paralelism de cette partie

    End Sub

    ''' <summary>
    ''' Same OID choice as Detecte, but one GET carries all OIDs and the method returns at once. The
    ''' results arrive later in DetecteAsyncCallBack, so callers must wait for Lock to drop before
    ''' reading fields or saving.
    ''' </summary>
    Public Sub DetecteAsync(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer)
        ' lock fait son boulot, trop d'appel asynchrone sur une meme carte identiques
        Dim txOid As String = ""
        Dim IpCard As Net.IPAddress ' On cree notre propre objet IPaddress et on utilise pas celui du produit
        '=== Estce quil repond au SNMP
        Select Case _gamme
            Case "n"
                txOid = C_Snmp.OID_N_MAC_ADDRESS   'oidMAC_NEW
            Case "g"
                If _firmwareId.Contains("2080") Then        ' cas de la chaine oem
                    txOid = C_Snmp.OID_MAC_ADDRESS  'oidMAC_OLD
                Else
                    txOid = C_Snmp.OID_MAC_ADDRESS_S  'oidMAC_OLD
                End If
        End Select
        ' Cleared before sending, so a failed or unmatched reply leaves SNMP unavailable.
        _canSnmp = False        ' pas d'exception
        Try
            ' Uses the read community of UnSnmp, and the protocol version is fixed to v2 here.
            Dim UnCom As New SnmpSharpNet.OctetString(UnSnmp.Comunity_Read)
            Dim UnParam As New SnmpSharpNet.AgentParameters(UnCom)
            UnParam.Version = SnmpSharpNet.SnmpVersion.Ver2
            'Snmp v2 est binaire pas v.3
            IpCard = Net.IPAddress.Parse(_ipAddress)
            ' The target gets a freshly parsed address. An unparsable _ipAddress throws just
            ' above, is swallowed, and no callback runs, so Lock and Detected keep their earlier
            ' values.
            _target = New SnmpSharpNet.UdpTarget(IpCard) With {
                .Timeout = SnmpTimeOut,
                .Retry = SnmpRetry
            }
            ' Order matters: the callback reads index 0 as MAC, 1 as sysLocation, 2 as sysDescr
            ' and 3 as the hash, which is added only for gamme "n".
            Dim pdu = New SnmpSharpNet.Pdu(SnmpSharpNet.PduType.Get)
            pdu.VbList.Add(txOid)
            pdu.VbList.Add(C_Snmp.OID_SYSLOCATION)
            pdu.VbList.Add(C_Snmp.OID_SYSDESCR)
            If _gamme = "n" Then
                pdu.VbList.Add(C_Snmp.OID_CONFIG_HASH)
            End If
            ' Lock is raised before the request is queued, since the callback may end first, and it
            ' is cleared at the end of the callback whatever the outcome.
            _lock = True
            _target.RequestAsync(pdu, UnParam, AddressOf DetecteAsyncCallBack)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Parses the reply of DetecteAsync. _Erreur.Status starts True and becomes False once a
    ''' NoError packet has been processed, even when the MAC does not match; error results record a
    ''' short description instead.
    ''' </summary>
    Private Sub DetecteAsyncCallBack(ByVal result As SnmpSharpNet.AsyncRequestResult, ByVal packet As SnmpSharpNet.SnmpPacket)
        Dim UnMac As String = ""
        _Erreur.Status = True
        Try
            If result = SnmpSharpNet.AsyncRequestResult.NoError Then
                If Not IsNothing(packet) Then
                    Dim pdu As SnmpSharpNet.Pdu = packet.Pdu 'recup de la reponse
                    Dim txInfo As String
                    If result = 0 Then
                        _result = pdu.VbList                            'on recup les variables dans result
                        ' Same normalization and comparison as Detecte; on a mismatch no other
                        ' field is touched.
                        If _result.Item(0).Value.ToString() <> String.Empty Then
                            UnMac = _result.Item(0).Value.ToString().Replace("-", "").Replace(" ", "")  'Doit etre un enreg old
                            If _uniqueID = UnMac.ToUpper() Then
                                _canSnmp = True
                                _Erreur.Status = False
                                ' verif si description 
                                _description = _result.Item(1).Value.ToString()
                                '  verif si Version de firmware
                                txInfo = _result.Item(2).Value.ToString()
                                If txInfo <> "" Then
                                    _firmwareInfo.SplitInfo(txInfo)
                                    _firmwareName = _firmwareInfo.Modele
                                    _firmwareId = _firmwareInfo.FirmwareId
                                    ' A version that differs from the one in memory is only
                                    ' reported on the console before being overwritten.
                                    If _firmwareVersion <> _firmwareInfo.FirmwareVersion Then
                                        Console.WriteLine("Erreur version")
                                    End If
                                    _firmwareVersion = _firmwareInfo.FirmwareVersion
                                    _firmwareExt = _firmwareInfo.Extension
                                End If
                                If _gamme = "n" Then
                                    'si c'est new
                                    _hashLu = _result.Item(3).Value.ToString()
                                    ' Only a trimmed value of exactly 32 characters is kept; a
                                    ' 31-character or empty reply leaves _hashLu empty.
                                    If _result.Item(3).Value.ToString().Trim.Length = 32 Then
                                        ' donc OK 
                                        _hashLu = _result.Item(3).Value.ToString().Trim()

                                    Else
                                        _hashLu = ""
                                    End If
                                End If
                            End If
                        End If
                        _Erreur.Status = False
                    End If
                End If

                ' The target is closed and disposed after a NoError result and after a timeout.
                If _target IsNot Nothing Then
                    _target.Close()
                    _target.Dispose()
                End If
            Else
                ' Records the failure kind; TerminatedByUser leaves the previous description in
                ' place.
                Select Case result
                    Case SnmpSharpNet.AsyncRequestResult.Timeout
                        _Erreur.Description = "Timeout"
                        If _target IsNot Nothing Then
                            _target.Close()
                            _target.Dispose()
                        End If
                    Case SnmpSharpNet.AsyncRequestResult.AuthenticationError
                        _Erreur.Description = "Authentication error"
                    Case SnmpSharpNet.AsyncRequestResult.TerminatedByUser
                    Case SnmpSharpNet.AsyncRequestResult.NoDataReceived
                        _Erreur.Description = "No data received"
                    Case SnmpSharpNet.AsyncRequestResult.PrivacyError
                        _Erreur.Description = "Privacy error"
                    Case SnmpSharpNet.AsyncRequestResult.SocketSendError, SnmpSharpNet.AsyncRequestResult.SocketReceiveError
                        _Erreur.Description = "Socket error"
                    Case Else
                        _Erreur.Description = ""
                End Select
            End If
        Catch ex As Exception
        End Try
        ' Outside the Try, so these run even when parsing throws, for example on a reply shorter
        ' than the indexes read above; the lock is released and detection is recomputed from the
        ' current flags.
        _lock = False
        _bDetected = _canUdap Or _canSnmp
    End Sub
    ''' <summary>
    ''' Retourne le hash d'une carte Ndm New ou vide si carte non Ndm New
    ''' </summary>
    ''' <param name="UnSnmp"></param>
    ''' <param name="VersionSnmp"></param>
    ''' <param name="SnmpTimeOut"></param>
    ''' <param name="SnmpRetry"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHashConfig(ByVal UnSnmp As C_Snmp, ByVal VersionSnmp As Integer, ByVal SnmpTimeOut As Integer, ByVal SnmpRetry As Integer) As String
        ' Unlike the async callback, this accepts any trimmed length and does not store the value
        ' in _hashLu; it returns empty for a product of any other range or after a failed GET.
        Dim UnHash As String
        UnHash = ""
        If _gamme = "n" Then
            If UnSnmp.GetSnmp(_ipAddress, C_Snmp.OID_CONFIG_HASH, VersionSnmp, SnmpTimeOut, SnmpRetry) Then
                UnHash = UnSnmp.Result.Item(0).Value.ToString().Trim
            End If
        End If
        Return UnHash

    End Function
    ''' <summary>
    ''' Duplique une instance de l'objet courant via la serialization
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Attention il faut que toute les classes de l'objet soit serializable ( Sauf les handles etc ..</remarks>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' Deep copy by a round trip through memory; fields marked NonSerialized come back as
        ' Nothing in the copy.
        Dim bf As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim obj As Object = New Object()
        Using ms As System.IO.MemoryStream = New System.IO.MemoryStream()
            bf.Serialize(ms, Me)
            ms.Position = 0
            obj = bf.Deserialize(ms)
        End Using
        Return obj
    End Function
    Public Overrides Function ToString() As String
        Dim unBuild As New System.Text.StringBuilder
        unBuild.Append("[")
        unBuild.Append(_ipAddress)
        unBuild.Append("] ")
        unBuild.Append(_description?.Trim())
        Return unBuild.ToString
    End Function

    ''' <summary>
    ''' Equality rests on UniqueID alone.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If
        Try
            Dim UnProduit As New C_dbProduit

            ' Implicit cast: any object that is not a C_dbProduit throws here and is caught,
            ' returning False.
            UnProduit = obj
            If UniqueID = UnProduit.UniqueID Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region
#Region "Methodes private"
    ''' <summary>
    ''' Lecture dans la base
    ''' </summary>
    ''' <returns></returns>
    Private Function _Charge() As Boolean
        Dim reader As SqlClient.SqlDataReader
        Dim sSQL As String
        Dim UneCom As SqlClient.SqlCommand

        ' Default result, returned when the key is empty, no row matches, the data layer reports
        ' an error, or anything throws.
        _Charge = False
        Using Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            Connection.Open()
            ' In VB, Nothing compares equal to String.Empty, so an unset key also skips the query.
            If _uniqueID <> String.Empty Then
                sSQL = "SELECT * FROM Produits WHERE UniqueID = @UniqueID"

                UneCom = New SqlClient.SqlCommand(sSQL, Connection)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.NVarChar, 50).ParameterName, _uniqueID)
                Try
                    reader = DalGlobal.MaBaseSQL.GetDataReader(UneCom, CommandBehavior.Default)
                    If reader IsNot Nothing Then
                        ' When MaBaseSQL.Erreur.Status is True, the reader is treated as failed
                        ' and nothing is loaded.
                        If Not DalGlobal.MaBaseSQL.Erreur.Status Then
                            If reader.HasRows Then
                                ' Only the first row is used.
                                reader.Read()
                                ' Each column maps DBNull to a default. Values are converted
                                ' implicitly, so a column that does not convert throws, leaving
                                ' earlier fields already overwritten and returning False.
                                _serial = If(Convert.IsDBNull(reader("Serial")), String.Empty, reader("Serial"))
                                _macAddress = If(Convert.IsDBNull(reader("MacAddress")), String.Empty, reader("MacAddress"))
                                _ipAddress = If(Convert.IsDBNull(reader("IpAddress")), String.Empty, reader("IpAddress"))
                                _ipGateway = If(Convert.IsDBNull(reader("IpGateway")), String.Empty, reader("IpGateway"))
                                _ipMask = If(Convert.IsDBNull(reader("IpMask")), String.Empty, reader("IpMask"))
                                _isDhcpEnable = If(Convert.IsDBNull(reader("IsDhcpEnable")), False, reader("IsDhcpEnable"))
                                _ipInterface = If(Convert.IsDBNull(reader("IpInterface")), String.Empty, reader("IpInterface"))
                                _firmwareName = If(Convert.IsDBNull(reader("FirmwareName")), String.Empty, reader("FirmwareName"))
                                _firmwareId = If(Convert.IsDBNull(reader("FirmwareId")), String.Empty, reader("FirmwareId"))
                                _firmwareVersion = If(Convert.IsDBNull(reader("FirmwareVersion")), String.Empty, reader("FirmwareVersion"))
                                _firmwareExt = If(Convert.IsDBNull(reader("FirmwareExt")), String.Empty, reader("FirmwareExt"))
                                _gamme = If(Convert.IsDBNull(reader("Gamme")), String.Empty, reader("Gamme"))
                                _description = If(Convert.IsDBNull(reader("Description")), String.Empty, reader("Description"))
                                _productCode = If(Convert.IsDBNull(reader("ProductCode")), 0, reader("ProductCode"))
                                _standardNdm = If(Convert.IsDBNull(reader("StandardNdm")), False, reader("StandardNdm"))
                                _canUdap = If(Convert.IsDBNull(reader("CanUdap")), False, reader("CanUdap"))
                                _canSnmp = If(Convert.IsDBNull(reader("CanSnmp")), False, reader("CanSnmp"))
                                _bDetected = If(Convert.IsDBNull(reader("bDetected")), False, reader("bDetected"))
                                ' A NULL date becomes the default Date value, which _MajParametres
                                ' turns back into NULL on save.
                                _dateDetected = If(Convert.IsDBNull(reader("DateDetected")), Nothing, reader("DateDetected"))
                                _bNew = If(Convert.IsDBNull(reader("bNew")), False, reader("bNew"))
                                _dateDecouverte = If(Convert.IsDBNull(reader("DateDecouverte")), Nothing, reader("DateDecouverte"))
                                _bProblem = If(Convert.IsDBNull(reader("bProblem")), False, reader("bProblem"))
                                _bIpConflit = If(Convert.IsDBNull(reader("bIpConflit")), False, reader("bIpConflit"))
                                _groupeID = If(Convert.IsDBNull(reader("Groupe")), 0, reader("Groupe"))
                                ' NULL coordinates load as "0.0", whereas a new object starts with
                                ' empty strings.
                                _Latitude = If(Convert.IsDBNull(reader("Latitude")), "0.0", reader("Latitude"))
                                _Longitude = If(Convert.IsDBNull(reader("Longitude")), "0.0", reader("Longitude"))
                                _ConfigHash = If(Convert.IsDBNull(reader("ConfigHash")), String.Empty, reader("ConfigHash"))
                                _bHashValide = If(Convert.IsDBNull(reader("bHashValide")), False, reader("bHashValide"))
                                _bModif = If(Convert.IsDBNull(reader("bModif")), False, reader("bModif"))
                                ' The reader is closed before the dependents are loaded.
                                reader.Close()
                                ' Chargement des dépendantces
                                _groupe.Charge(_groupeID)   ' Ki sauve un groupe par produit!
                                _elements.Charge(_uniqueID)
                                _reseaux.Charge(_uniqueID)
                                _Charge = True
                            End If
                        End If
                    End If
                Catch ex As SqlClient.SqlException
                Catch ex As Exception
                End Try
            End If
        End Using
    End Function

    Private Function _Existe() As Boolean
        Dim reader As SqlClient.SqlDataReader
        Dim sSQL As String
        Dim UneCom As SqlClient.SqlCommand

        ' Any failure, including a data-layer error or an exception, reports False.
        _Existe = False
        Using Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            Connection.Open()
            ' Selects only the key column; HasRows alone decides the answer.
            sSQL = "SELECT UniqueID FROM Produits WHERE UniqueID = @UniqueID"

            UneCom = New SqlClient.SqlCommand(sSQL, Connection)
            UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.NVarChar).ParameterName, _uniqueID)
            Try
                reader = DalGlobal.MaBaseSQL.GetDataReader(UneCom, CommandBehavior.Default)
                If reader IsNot Nothing Then
                    If Not DalGlobal.MaBaseSQL.Erreur.Status Then
                        _Existe = reader.HasRows
                        reader.Close()
                    End If
                End If
            Catch ex As SqlClient.SqlException
            Catch ex As Exception
            End Try
        End Using
    End Function

    Private Function _Insert() As Boolean
        Dim sSQL As String
        Dim UneCom As SqlClient.SqlCommand

        ' Parameters come from _MajParametres, which must match the column list below. The result
        ' is whatever MaBaseSQL.ExecuteNonQuery reports, or False on an exception.
        _Insert = False
        Using Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            Connection.Open()
            sSql = "INSERT INTO Produits (UniqueID, Serial, MacAddress, IpAddress, IpGateway, IpMask, IsDhcpEnable, IpInterface, FirmwareName, FirmwareId, FirmwareVersion, FirmwareExt, ProductCode, StandardNdm, CanUdap, CanSnmp, Gamme, Description, bDetected, DateDetected, bNew, bProblem, bIpconflit, DateDecouverte, Groupe, Latitude, Longitude, ConfigHash, bHashValide, bModif) " +
                "VALUES (@UniqueID, @Serial, @MacAddress, @IpAddress, @IpGateway, @IpMask, @IsDhcpEnable, @IpInterface, @FirmwareName, @FirmwareId,  @FirmwareVersion, @FirmwareExt, @ProductCode, @StandardNdm, @CanUdap, @CanSnmp, @Gamme, @Description, @bDetected, @DateDetected, @bNew, @bProblem, @bIpconflit, @DateDecouverte, @Groupe, @Latitude, @Longitude, @ConfigHash, @bHashValide, @bModif)"

            UneCom = New SqlClient.SqlCommand(sSQL, Connection)
            _MajParametres(UneCom)
            Try
                Return DalGlobal.MaBaseSQL.ExecuteNonQuery(UneCom)
            Catch ex As SqlClient.SqlException
                Return False
            Catch ex As System.Exception
                Return False
            End Try
        End Using
    End Function

    Private Function _Update() As Boolean
        Dim sSQL As String
        Dim UneCom As SqlClient.SqlCommand

        _Update = False
        Using Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            Connection.Open()
            ' An empty or Nothing key returns False without writing anything.
            If _uniqueID <> String.Empty Then
                ' Every column except the key is rewritten from memory, so fields never loaded, as
                ' after New without Charge, overwrite the stored values.
                sSql = "UPDATE Produits SET Serial = @Serial," +
                    "MacAddress = @MacAddress," +
                    "IpAddress = @IpAddress," +
                    "IpGateway = @IpGateway," +
                    "IpMask = @IpMask," +
                    "IsDhcpEnable = @IsDhcpEnable," +
                    "IpInterface = @IpInterface," +
                    "FirmwareName = @FirmwareName," +
                    "FirmwareId = @FirmwareId," +
                    "FirmwareVersion = @FirmwareVersion," +
                    "FirmwareExt = @FirmwareExt," +
                    "ProductCode = @ProductCode," +
                    "StandardNdm = @StandardNdm," +
                    "CanUdap = @CanUdap," +
                    "CanSnmp = @CanSnmp," +
                    "Gamme = @Gamme," +
                    "Description = @Description," +
                    "bDetected = @bDetected," +
                    "DateDetected = @DateDetected," +
                    "bNew = @bNew," +
                    "DateDecouverte = @DateDecouverte," +
                    "bProblem = @bProblem," +
                    "bIpConflit = @bIpConflit," +
                    "Groupe = @Groupe," +
                    "Latitude = @Latitude," +
                    "Longitude = @Longitude," +
                    "ConfigHash = @ConfigHash," +
                    "bHashValide = @bHashValide," +
                    "bModif = @bModif " +
                    "WHERE UniqueID = @UniqueID"

                UneCom = New SqlClient.SqlCommand(sSQL, Connection)
                _MajParametres(UneCom)
                Try
                    Return DalGlobal.MaBaseSQL.ExecuteNonQuery(UneCom)
                Catch ex As SqlClient.SqlException
                    Return False
                Catch ex As System.Exception
                    Return False
                End Try
            End If
        End Using
    End Function

    Private Function _Delete() As Boolean
        Dim sSQL As String
        Dim UneCom As SqlClient.SqlCommand

        _Delete = False
        Using Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            Connection.Open()
            ' An empty or Nothing key returns False without deleting.
            If _uniqueID <> "" Then
                sSql = "DELETE Produits WHERE UniqueID = @UniqueID"
                UneCom = New SqlClient.SqlCommand(sSQL, Connection)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    Return DalGlobal.MaBaseSQL.ExecuteNonQuery(UneCom)
                Catch ex As SqlClient.SqlException
                    Return False
                Catch ex As System.Exception
                    Return False
                End Try
            End If
        End Using

    End Function

    Private Function _SetDetected() As Boolean
        Dim sSQL As String
        Dim UneCom As SqlClient.SqlCommand

        _SetDetected = False
        Using Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            Connection.Open()
            If _uniqueID <> String.Empty Then
                ' When the product is detected, DateDetected is stamped; when it is not, the last
                ' detection date in the table is left intact.
                If _bDetected Then
                    sSql = "UPDATE Produits SET bDetected = @bDetected, CanSnmp = @CanSnmp,  DateDetected = @DateDetected WHERE UniqueID = @UniqueID"
                    UneCom = New SqlClient.SqlCommand(sSQL, Connection)
                    UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.NVarChar, 50).ParameterName, _uniqueID)
                    UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, _bDetected)
                    UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@CanSnmp", SqlDbType.Bit).ParameterName, _canSnmp)
                    ' The local clock is written, not _dateDetected, and the in-memory field is
                    ' not updated.
                    UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@DateDetected", SqlDbType.DateTime).ParameterName, Now)
                Else
                    sSql = "UPDATE Produits SET bDetected = @bDetected, CanSnmp = @CanSnmp WHERE UniqueID = @UniqueID"
                    UneCom = New SqlClient.SqlCommand(sSQL, Connection)
                    UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.NVarChar, 50).ParameterName, _uniqueID)
                    UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, _bDetected)
                    UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@CanSnmp", SqlDbType.Bit).ParameterName, _canSnmp)
                End If
                ' Exceptions are swallowed and the default False is returned.
                Try
                    Return DalGlobal.MaBaseSQL.ExecuteNonQuery(UneCom)
                Catch ex As SqlClient.SqlException

                Catch ex As Exception

                End Try
            End If
        End Using
    End Function

    Private Function _SetUdap() As Boolean
        Dim sSQL As String
        Dim UneCom As SqlClient.SqlCommand

        _SetUdap = False
        Using Connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            Connection.Open()
            If _uniqueID <> String.Empty Then
                ' DateDetected is stamped with the current time here even when _bDetected is
                ' False.
                sSql = "UPDATE Produits SET IpAddress = @IpAddress, IpGateway = @IpGateway, IpMask = @IpMask, IsDhcpEnable = @IsDhcpEnable, " +
                        "CanUdap = @CanUdap, bDetected = @bDetected, DateDetected = @DateDetected, bIpConflit = @bIpConflit, ipInterface = @ipInterface, MacAddress = @MacAddress WHERE UniqueID = @UniqueID"
                UneCom = New SqlClient.SqlCommand(sSQL, Connection)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.NVarChar, 50).ParameterName, _uniqueID)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, _bDetected)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@CanUdap", SqlDbType.Bit).ParameterName, _canUdap)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@bIpConflit", SqlDbType.Bit).ParameterName, _bIpConflit)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@DateDetected", SqlDbType.DateTime).ParameterName, Now)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@IpAddress", SqlDbType.NVarChar, 50).ParameterName, _ipAddress)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@IpGateway", SqlDbType.NVarChar, 50).ParameterName, _ipGateway)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@IpMask", SqlDbType.NVarChar, 50).ParameterName, _ipMask)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@IsDhcpEnable", SqlDbType.Bit).ParameterName, _isDhcpEnable)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@IpInterface", SqlDbType.NVarChar, 50).ParameterName, _ipInterface)
                UneCom.Parameters.AddWithValue(New SqlClient.SqlParameter("@MacAddress", SqlDbType.NVarChar, 50).ParameterName, _macAddress)
                Try
                    Return DalGlobal.MaBaseSQL.ExecuteNonQuery(UneCom)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)

                End Try
            End If
        End Using
    End Function

    ''' <summary>
    ''' The SqlDbType and size given to each new SqlParameter are never applied, because only its
    ''' ParameterName reaches AddWithValue, which infers the type from the .NET value. Strings go as
    ''' nvarchar, Booleans as bit, Dates as datetime or NULL when Nothing. The parameter names here
    ''' must cover every placeholder of both the INSERT and the UPDATE.
    ''' </summary>
    Private Sub _MajParametres(ByVal Cmd As SqlClient.SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.NVarChar, 50).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Serial", SqlDbType.NVarChar).ParameterName, _serial)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@MacAddress", SqlDbType.NVarChar, 50).ParameterName, _macAddress)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@IpAddress", SqlDbType.NVarChar, 50).ParameterName, _ipAddress)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@IpGateway", SqlDbType.NVarChar, 50).ParameterName, _ipGateway)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@IpMask", SqlDbType.NVarChar, 50).ParameterName, _ipMask)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@IsDhcpEnable", SqlDbType.Bit).ParameterName, _isDhcpEnable)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@IpInterface", SqlDbType.NVarChar, 50).ParameterName, _ipInterface)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@FirmwareName", SqlDbType.NVarChar, 50).ParameterName, _firmwareName)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@FirmwareId", SqlDbType.NVarChar, 50).ParameterName, _firmwareId)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@FirmwareVersion", SqlDbType.NVarChar, 50).ParameterName, _firmwareVersion)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@FirmwareExt", SqlDbType.NVarChar, 50).ParameterName, _firmwareExt)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Gamme", SqlDbType.NVarChar, 2).ParameterName, _gamme)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProductCode", SqlDbType.Int).ParameterName, _productCode)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Description", SqlDbType.NVarChar, 50).ParameterName, _description)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@StandardNdm", SqlDbType.Bit).ParameterName, _standardNdm)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@CanUdap", SqlDbType.Bit).ParameterName, _canUdap)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@CanSnmp", SqlDbType.Bit).ParameterName, _canSnmp)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, _bDetected)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@bNew", SqlDbType.Bit).ParameterName, _bNew)
        ' The default Date value is sent as NULL, mirroring how _Charge loads NULL dates, so an
        ' unset date round-trips as NULL.
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@DateDetected", SqlDbType.DateTime).ParameterName, If(_dateDetected = Nothing, DBNull.Value, CObj(_dateDetected)))
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@DateDecouverte", SqlDbType.DateTime).ParameterName, If(_dateDecouverte = Nothing, DBNull.Value, CObj(_dateDecouverte)))
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@bProblem", SqlDbType.Bit).ParameterName, _bProblem)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@bIpConflit", SqlDbType.Bit).ParameterName, _bIpConflit)
        ' A product whose group was never set or loaded writes 0.
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Groupe", SqlDbType.Int).ParameterName, _groupeID)
        ' Coordinates are held as strings in memory, such as "0.0" after loading a NULL, and
        ' passed as such.
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Latitude", SqlDbType.Decimal).ParameterName, _Latitude)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Longitude", SqlDbType.Decimal).ParameterName, _Longitude)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ConfigHash", SqlDbType.NVarChar, 250).ParameterName, _ConfigHash)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@bHashValide", SqlDbType.Bit).ParameterName, _bHashValide)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@bModif", SqlDbType.Bit).ParameterName, _bModif)
    End Sub
#End Region

End Class

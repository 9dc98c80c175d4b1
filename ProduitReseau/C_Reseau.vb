' Models the IP networks of an SNMP-managed device and the interfaces each one uses, filling them
' from queries made through C_Snmp. C_Reseaux.GetReseaux clears the list and builds the networks:
' a single fixed LAN entry for Gamme "g", or one entry per row of the subnet status table for
' Gamme "n". GetIfTable then fills each network's MAC and status from the interface table by
' matching IfIndex. C_Reseau.GetFonctionsReseaux builds a network's C_FonctionReseau list from the
' same interface table; for Gamme "n" it relies on MemberIndex, which GetReseaux fills, so
' GetReseaux is called first. SNMP errors are swallowed, which leaves objects partly filled or
' empty.
Imports AllanorErreur.C_Erreur
Imports Util
Imports Snmp

''' <summary>
''' One IP network of the device, with its addressing and member indexes, and the interfaces that
''' GetFonctionsReseaux stores as C_FonctionReseau objects.
''' </summary>
Public Class C_Reseau
    Private _index As Integer = 0
    Private _ifindex As Integer = 0
    Private _name As String = ""
    Private _label As String = ""
    ''' <summary>
    ''' Holds a TypeModeAdressage code as read from the device, and LibelleMode turns it into text.
    ''' </summary>
    Private _mode As Integer = 0
    Private _ipAddress As String = ""
    Private _mask As String = ""
    Private _gateway As String = ""
    ''' <summary>
    ''' Names and numeric interface indexes of the network's members, each split from a
    ''' space-separated column of the subnet table. Both stay Nothing until assigned, and
    ''' GetFonctionsReseaux reads _memberindex for Gamme "n".
    ''' </summary>
    Private _member() As String
    Private _memberindex() As Integer
    Private _macAddress As String = ""
    ''' <summary>
    ''' Status code 1 to 7 as decoded by LibelleStatus; 0 until a table row sets it.
    ''' </summary>
    Private _status As Integer = 0
    ''' <summary>
    ''' Created empty here and refilled in place by GetFonctionsReseaux, which clears it first.
    ''' </summary>
    Private _fonctionsreseaux As New C_FonctionsReseaux

    ''' <summary>
    ''' Addressing mode codes matched against Mode. None has no label, so LibelleMode gives an empty
    ''' string for it.
    ''' </summary>
    Public Enum TypeModeAdressage
        [Static] = 1
        Dhcp = 2
        None = 3
    End Enum

    Public Property Index() As Integer
        Get
            Index = _index
        End Get
        Set(value As Integer)
            _index = value
        End Set
    End Property

    Public Property IfIndex() As Integer
        Get
            IfIndex = _ifindex
        End Get
        Set(value As Integer)
            _ifindex = value
        End Set
    End Property


    Public Property Nom() As String
        Get
            Nom = _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property Libelle() As String
        Get
            Libelle = _label
        End Get
        Set(value As String)
            _label = value
        End Set
    End Property

    Public Property Mode() As Integer
        Get
            Mode = _mode
        End Get
        Set(value As Integer)
            _mode = value
        End Set
    End Property

    Public ReadOnly Property LibelleMode() As String
        Get
            Dim tmp As String
            ' The Dhcp text is fixed while Static is localized through LocRM. None (3) and any
            ' unknown code fall to the empty string.
            Select Case _mode
                Case TypeModeAdressage.Dhcp
                    tmp = "Dhcp"
                Case TypeModeAdressage.Static
                    tmp = LocRM.GetString("Mode_Static")
                Case Else
                    tmp = ""
            End Select
            Return tmp
        End Get
    End Property

    Public Property AdresseIP() As String
        Get
            AdresseIP = _ipAddress
        End Get
        Set(value As String)
            _ipAddress = value
        End Set
    End Property

    Public Property Masque() As String
        Get
            Masque = _mask
        End Get
        Set(value As String)
            _mask = value
        End Set
    End Property

    Public Property Passerelle() As String
        Get
            Passerelle = _gateway
        End Get
        Set(value As String)
            _gateway = value
        End Set
    End Property

    Public Property Member() As String()
        Get
            Member = _member
        End Get
        Set(value As String())
            _member = value
        End Set
    End Property

    Public Property MemberIndex() As Integer()
        Get
            MemberIndex = _memberindex
        End Get
        Set(value As Integer())
            _memberindex = value
        End Set
    End Property

    Public Property MacAdresse() As String
        Get
            MacAdresse = _macAddress
        End Get
        Set(value As String)
            Dim tmp As String
            ' Turns spaces and hyphens into colons so MAC text has one form whatever the device
            ' returns, e.g. "00 1A-2B" becomes "00:1A:2B". Other characters and letter case are
            ' kept as given.
            tmp = value.Replace(" "c, ":"c)
            _macAddress = tmp.Replace("-"c, ":"c)
        End Set
    End Property
    Public Property Status() As Integer
        Get
            Status = _status
        End Get
        Set(value As Integer)
            _status = value
        End Set
    End Property

    Public ReadOnly Property LibelleStatus() As String
        Get
            Dim tmp As String
            ' Codes follow the ifOperStatus numbering of the SNMP interface table. Only Up and
            ' Down are localized, 3 to 7 are fixed English text, and 0 or any other code gives an
            ' empty string.
            Select Case _status
                Case 1
                    tmp = LocRM.GetString("Status_Up")
                Case 2
                    tmp = LocRM.GetString("Status_Down")
                Case 3
                    tmp = "Testing"
                Case 4
                    tmp = "Unknown"
                Case 5
                    tmp = "Dormant"
                Case 6
                    tmp = "Not Present"
                Case 7
                    tmp = "LowerLayer Down"
                Case Else
                    tmp = ""
            End Select
            Return tmp
        End Get
    End Property

    Public Property FonctionsReseaux() As C_FonctionsReseaux
        Get
            FonctionsReseaux = _fonctionsreseaux
        End Get
        Set(value As C_FonctionsReseaux)
            _fonctionsreseaux = value
        End Set
    End Property


    ''' <summary>
    ''' Rebuilds FonctionsReseaux from the device interface table. The collection is cleared first
    ''' and errors are swallowed, so a failed query leaves it empty or partly filled. A Gamme other
    ''' than "g" or "n" leaves it empty.
    ''' </summary>
    Public Sub GetFonctionsReseaux(ByVal UnSnmp As C_Snmp,
                                    ByVal VersionSnmp As Integer,
                                    ByVal SnmpTimeOut As Integer,
                                    ByVal SnmpRetry As Integer,
                                    ByVal host As String,
                                    ByVal Gamme As String)
        Dim nbIf As Integer
        Dim i As Integer
        Dim j As Integer
        Dim indexEth As Integer = 0
        ' Receives the table by column and row, with rows counted from 1. Column 1 is the
        ' interface index, 2 the name, 3 the type, 4 the MTU, 6 the MAC and 8 the status, as read
        ' below.
        Dim VarBind(0 To 7, 0) As String

        ' Cleared before any query so stale interfaces never survive a failed refresh.
        _fonctionsreseaux.Clear()

        Try
            Select Case Gamme
                Case "g"
                    If UnSnmp.GetQuickTable(host,
                                            C_Snmp.OID_INTERFACE_TABLE,
                                            VarBind,
                                            nbIf,
                                            C_Snmp.CPT_INTERFACE_TABLE_TAILLE,
                                            SnmpTimeOut,
                                            SnmpRetry,
                                            "1") Then
                        ' For Gamme "g" only the second table row is used, so at least two rows
                        ' are needed; with nbIf = 1 nothing is added. The row always becomes
                        ' interface number 1.
                        If nbIf > 1 Then
                            Dim unefn As New C_FonctionReseau
                            unefn.Index = 1
                            unefn.Nom = VarBind(2, 2)
                            ' Type, Mtu and Status are Integer properties, so the string cells are
                            ' converted on assignment. A non-numeric cell throws, and the outer
                            ' Catch ends the method.
                            unefn.Type = VarBind(3, 2)
                            unefn.Mtu = VarBind(4, 2)
                            unefn.MacAdresse = VarBind(6, 2)
                            unefn.Status = VarBind(8, 2)
                            _fonctionsreseaux.Add(unefn)
                        End If
                    End If
                Case "n"
                    Try
                        If UnSnmp.GetQuickTable(host,
                                                C_Snmp.OID_INTERFACE_TABLE,
                                                VarBind,
                                                nbIf,
                                                C_Snmp.CPT_INTERFACE_TABLE_TAILLE,
                                                SnmpTimeOut,
                                                SnmpRetry,
                                                "1") Then
                            If nbIf > 0 Then
                                ' If MemberIndex was never assigned, reading Length throws and the
                                ' inner Catch leaves the collection empty.
                                If _memberindex.Length > 0 Then
                                    ' Output follows the order of MemberIndex, not table order.
                                    ' Example: MemberIndex {5, 3}, with rows whose column 1 holds
                                    ' 3 and 5, gives interface 1 from the row with index 5 and
                                    ' interface 2 from the row with index 3.
                                    For i = 1 To _memberindex.Length
                                        For j = 1 To nbIf
                                            ' The string cell is compared numerically with the
                                            ' stored index. A member with no matching row is
                                            ' skipped without using up a number, so Index values
                                            ' stay consecutive from 1.
                                            If _memberindex(i - 1) = VarBind(1, j) Then
                                                Dim unefn As New C_FonctionReseau
                                                indexEth = indexEth + 1
                                                unefn.Index = indexEth
                                                unefn.Nom = VarBind(2, j)
                                                unefn.Type = VarBind(3, j)
                                                unefn.Mtu = VarBind(4, j)
                                                unefn.MacAdresse = VarBind(6, j)
                                                unefn.Status = VarBind(8, j)
                                                _fonctionsreseaux.Add(unefn)
                                                ' Stops at the first matching row, so a duplicated
                                                ' table index still adds one interface per member. A
                                                ' value repeated in MemberIndex adds the same row
                                                ' twice.
                                                Exit For
                                            End If
                                        Next j
                                    Next i
                                End If
                            End If
                        End If
                    Catch

                    End Try

            End Select

        Catch

        End Try

    End Sub


End Class


''' <summary>
''' List of the device's networks, filled by GetReseaux and completed by GetIfTable.
''' </summary>
Public Class C_Reseaux
    Inherits List(Of C_Reseau)

    ''' <summary>
    ''' Replaces the list contents with the networks read from host. Gamme "g" always yields exactly
    ''' one network, even if every query fails, and Gamme "n" yields one network per table row. Any
    ''' other Gamme leaves the list empty.
    ''' </summary>
    Sub GetReseaux(ByVal UnSnmp As C_Snmp,
                                    ByVal VersionSnmp As Integer,
                                    ByVal SnmpTimeOut As Integer,
                                    ByVal SnmpRetry As Integer,
                                    ByVal host As String,
                                    ByVal Gamme As String)
        Dim i As Integer, j As Integer, nb As Integer
        Dim Membre() As String
        Dim VarBind(0 To 9, 0) As String

        Me.Clear()

        Try
            Select Case Gamme
                Case "g"
                    Dim unReseau As New C_Reseau
                    ' Fixed identity for the single network. IfIndex 2 is the value GetIfTable
                    ' later matches against column 1 of the interface table.
                    unReseau.Index = 1
                    unReseau.Nom = "ethernet"
                    unReseau.Libelle = "LAN"
                    unReseau.IfIndex = 2
                    Try
                        ' The address mode read acts as a gate: the IP, mask and gateway are
                        ' queried only when it succeeds. Each of them is queried on its own, so a
                        ' failed one stays an empty string while the others are still tried.
                        If UnSnmp.GetSnmp(host,
                                          C_Snmp.OID_G_ADDR_MODE,
                                          VersionSnmp,
                                          SnmpTimeOut,
                                          SnmpRetry) Then
                            ' The returned value text is converted to the Integer Mode.
                            unReseau.Mode = (UnSnmp.Result(0).Value.ToString())
                            If UnSnmp.GetSnmp(host,
                                          C_Snmp.OID_G_IP_ADDRESS,
                                          VersionSnmp,
                                          SnmpTimeOut,
                                          SnmpRetry) Then
                                unReseau.AdresseIP = UnSnmp.Result(0).Value.ToString()
                            End If
                            If UnSnmp.GetSnmp(host,
                                          C_Snmp.OID_G_SUBNET_MASK,
                                          VersionSnmp,
                                          SnmpTimeOut,
                                          SnmpRetry) Then
                                unReseau.Masque = UnSnmp.Result(0).Value.ToString()
                            End If
                            If UnSnmp.GetSnmp(host,
                                          C_Snmp.OID_G_GATEWAY,
                                          VersionSnmp,
                                          SnmpTimeOut,
                                          SnmpRetry) Then
                                unReseau.Passerelle = UnSnmp.Result(0).Value.ToString()
                            End If
                        End If
                    Catch

                    End Try

                    ' Added outside the inner Try, so the network is kept with whatever fields
                    ' were filled before an error.
                    Me.Add(unReseau)
                Case "n"
                    Try
                        If UnSnmp.GetQuickTable(host,
                                                C_Snmp.OID_STATUS_IP_SUBNET_TABLE,
                                                VarBind,
                                                nb,
                                                C_Snmp.CPT_STATUS_IP_SUBNET_TABLE_TAILLE,
                                                SnmpTimeOut,
                                                SnmpRetry,
                                                "1") Then
                            ' Each table row becomes one network. Columns 1 to 5 give index, name,
                            ' label, interface index and mode, 6 and 7 give IP and mask, and 9 and
                            ' 10 give member names and indexes. A conversion error in a row ends
                            ' the loop through the inner Catch, and rows already added are kept.
                            If nb > 0 Then
                                For i = 1 To nb
                                    Dim unres As New C_Reseau
                                    unres.Index = VarBind(1, i)
                                    unres.Nom = VarBind(2, i)
                                    unres.Libelle = VarBind(3, i)
                                    unres.IfIndex = VarBind(4, i)
                                    unres.Mode = VarBind(5, i)
                                    ' An absent address arrives as the text "Null". Such cells are
                                    ' skipped, so the field stays an empty string.
                                    If VarBind(6, i) <> "Null" Then
                                        unres.AdresseIP = VarBind(6, i)
                                    End If
                                    If VarBind(7, i) <> "Null" Then
                                        unres.Masque = VarBind(7, i)
                                    End If
                                    ' Member names are split on single spaces, so consecutive
                                    ' spaces produce empty entries.
                                    unres.Member = VarBind(9, i).Split(" ")
                                    ' Example: "3 4" gives MemberIndex {3, 4}. An empty cell
                                    ' yields one empty token, whose conversion to Integer throws
                                    ' and ends the loop.
                                    Membre = VarBind(10, i).Split(" ")
                                    If Membre.Length - 1 >= 0 Then
                                        ReDim unres.MemberIndex(0 To Membre.Length - 1)
                                        For j = 0 To Membre.Length - 1
                                            unres.MemberIndex(j) = Membre(j)
                                        Next j
                                    Else
                                        unres.MemberIndex = Nothing
                                    End If
                                    Me.Add(unres)
                                Next i
                            End If
                        End If
                    Catch

                    End Try
            End Select


        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Fills MacAdresse and Status of each listed network from the interface table, so it has an
    ''' effect only after GetReseaux. The table is queried again for every network. A network whose
    ''' IfIndex matches no row, or whose query fails, keeps its previous values, and an exception
    ''' stops the remaining updates.
    ''' </summary>
    Sub GetIfTable(ByVal UnSnmp As C_Snmp,
                                    ByVal VersionSnmp As Integer,
                                    ByVal SnmpTimeOut As Integer,
                                    ByVal SnmpRetry As Integer,
                                    ByVal host As String,
                                    ByVal Gamme As String)
        Dim nbIf As Integer
        Dim j As Integer
        Dim VarBind(0 To 7, 0) As String

        Try
            For Each unRes As C_Reseau In Me
                If UnSnmp.GetQuickTable(host,
                                        C_Snmp.OID_INTERFACE_TABLE,
                                        VarBind,
                                        nbIf,
                                        C_Snmp.CPT_INTERFACE_TABLE_TAILLE,
                                        SnmpTimeOut,
                                        SnmpRetry,
                                        "1") Then
                    If nbIf > 0 Then
                        For j = 1 To nbIf
                            ' Matches the network's interface index against column 1 and stops at
                            ' the first hit. The MAC setter then normalizes the separators.
                            If unRes.IfIndex = VarBind(1, j) Then
                                unRes.MacAdresse = VarBind(6, j)
                                unRes.Status = VarBind(8, j)
                                Exit For
                            End If
                        Next j
                    End If
                End If
            Next unRes

        Catch

        End Try

    End Sub
End Class

''' <summary>
''' One device interface taken from an interface table row (name, type, MTU, MAC and status),
''' numbered by GetFonctionsReseaux.
''' </summary>
Public Class C_FonctionReseau
    Private _index As Integer = 0
    Private _name As String = ""
    Private _libelle As String = ""
    Private _status As Integer = 0
    Private _macAddress As String = ""
    Private _type As Integer = 0
    Private _mtu As Integer = 0
    Private _mask As String

    ''' <summary>
    ''' A subset of the SNMP ifType numbers. Type holds the raw number, so values outside this list
    ''' are still stored but get no label.
    ''' </summary>
    Public Enum TypeReseau
        other = 1
        ethernetCsmacd = 6
        softwareLoopback = 24
        fibreChannel = 56
        fastEther = 62
        ieee80211 = 71
        gigabitEthernet = 117
        tunnel = 131
        usb = 160
        radioMAC = 188
        bridge = 209
    End Enum

    Public Property Index() As Integer
        Get
            Index = _index
        End Get
        Set(value As Integer)
            _index = value
        End Set
    End Property

    Public Property Nom() As String
        Get
            Nom = _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property Libelle() As String
        Get
            Libelle = _libelle
        End Get
        Set(value As String)
            _libelle = value
        End Set
    End Property

    Public Property Type() As Integer
        Get
            Type = _type
        End Get
        Set(value As Integer)
            _type = value
        End Set
    End Property

    Public ReadOnly Property LibelleType() As String
        Get
            Dim tmp As String
            ' Each listed type has a label localized through LocRM, and unlisted numbers give an
            ' empty string.
            Select Case _type
                Case TypeReseau.other
                    tmp = LocRM.GetString("TypeRes_Other")
                Case TypeReseau.ethernetCsmacd
                    tmp = LocRM.GetString("TypeRes_EthernetCsmacd")
                Case TypeReseau.softwareLoopback
                    tmp = LocRM.GetString("TypeRes_SoftwareLoopback")
                Case TypeReseau.fibreChannel
                    tmp = LocRM.GetString("TypeRes_FibreChannel")
                Case TypeReseau.fastEther
                    tmp = LocRM.GetString("TypeRes_FastEther")
                Case TypeReseau.ieee80211
                    tmp = LocRM.GetString("TypeRes_Ieee80211")
                Case TypeReseau.gigabitEthernet
                    tmp = LocRM.GetString("TypeRes_GigabitEthernet")
                Case TypeReseau.tunnel
                    tmp = LocRM.GetString("TypeRes_Tunnel")
                Case TypeReseau.usb
                    tmp = LocRM.GetString("TypeRes_Usb")
                Case TypeReseau.radioMAC
                    tmp = LocRM.GetString("TypeRes_RadioMAC")
                Case TypeReseau.bridge
                    tmp = LocRM.GetString("TypeRes_Bridge")
                Case Else
                    tmp = ""
            End Select
            Return tmp
        End Get
    End Property

    Public Property Mtu() As Integer
        Get
            Mtu = _mtu
        End Get
        Set(value As Integer)
            _mtu = value
        End Set
    End Property

    Public Property MacAdresse() As String
        Get
            MacAdresse = _macAddress
        End Get
        Set(value As String)
            ' Same normalization as C_Reseau.MacAdresse: spaces and hyphens become colons, e.g.
            ' "AA-BB" becomes "AA:BB".
            Dim tmp As String
            tmp = value.Replace(" "c, ":"c)
            _macAddress = tmp.Replace("-"c, ":"c)
        End Set
    End Property
    Public Property Status() As Integer
        Get
            Status = _status
        End Get
        Set(value As Integer)
            _status = value
        End Set
    End Property

    Public ReadOnly Property LibelleStatus() As String
        Get
            Dim tmp As String
            ' Same code table as C_Reseau.LibelleStatus. 0, the value before any row is read, is
            ' listed explicitly and gives an empty string like any unknown code.
            Select Case _status
                Case 0
                    tmp = ""
                Case 1
                    tmp = LocRM.GetString("Status_Up")
                Case 2
                    tmp = LocRM.GetString("Status_Down")
                Case 3
                    tmp = "Testing"
                Case 4
                    tmp = "Unknown"
                Case 5
                    tmp = "Dormant"
                Case 6
                    tmp = "Not Present"
                Case 7
                    tmp = "LowerLayer Down"
                Case Else
                    tmp = ""
            End Select
            Return tmp
        End Get
    End Property

End Class



''' <summary>
''' Typed list of the interfaces held by C_Reseau.FonctionsReseaux, adding no members of its own.
''' </summary>
Public Class C_FonctionsReseaux
    Inherits List(Of C_FonctionReseau)

End Class

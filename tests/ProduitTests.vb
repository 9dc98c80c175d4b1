'----------------------------------------------------------------------------------------------------
'   Travaux P1-P15 de ProduitReseau, appeles comme le ferait le frontal, contre le stand-in Device
'   ("g" en 127.0.0.2, "n" en 127.0.0.3 ; UDAP sur 0.0.0.0:17784, diffusion vers 127.255.255.255),
'   puis les regles dont ils dependent. Chaque test remet le produit dans l'etat ou il l'a trouve.
'----------------------------------------------------------------------------------------------------
<Collection("Device")>
Public Class ProduitTests
    ''' <summary>
    ''' The addresses of the two served products, "g" and "n".
    ''' </summary>
    Private Const G As String = "127.0.0.2"
    Private Const N As String = "127.0.0.3"
    ''' <summary>
    ''' An OID prefix shared by the product-specific values; each test appends the suffix it reads
    ''' or sets.
    ''' </summary>
    Private Const E As String = "1.3.6.1.4.1.28097."
    ''' <summary>
    ''' The loopback broadcast address used for UDAP discovery and for the UDAP calls.
    ''' </summary>
    Private Shared ReadOnly Diffusion As IPAddress = IPAddress.Parse("127.255.255.255")
    ''' <summary>
    ''' Taken from DeviceFixture; Produit(ip) gives direct access to each product's served values,
    ''' which the tests use to arrange and restore state without going through SNMP.
    ''' </summary>
    Private ReadOnly Produits As C_Device
    ''' <summary>
    ''' One SNMP client for all tests: the read community for queries and the write community for
    ''' sets.
    ''' </summary>
    Private ReadOnly Snmp As New C_Snmp With {.Comunity_Read = "public", .Comunity_Write = "private"}

    Public Sub New(ByVal Fixture As DeviceFixture)
        Produits = Fixture.Produits
    End Sub

    ' Decouverte UDAP depuis 127.0.0.1, comme le frontal
    Private Function Decouvre() As C_Produits
        ' Discovery waits TimeOutDiscover for replies before returning.
        Dim L As New C_Produits With {.AdresseBroadcast = Diffusion, .TimeOutDiscover = 1000}
        ' Discovery is sent from loopback; P1 expects IpLocal to read 127.0.0.1.
        L.Discover(IPAddress.Loopback)
        Return L
    End Function

    ' Produit ajoute par son adresse puis lu en SNMP
    Private Function Lu(ByVal Ip As String) As C_Produit
        Dim p As New C_Produit With {.IpAddress = IPAddress.Parse(Ip)}
        ' Every SNMP call in this class passes the same three values 2, 2000, 1 after the client;
        ' if the read fails, the test stops here.
        Assert.True(p.GetAllInfos(Snmp, 2, 2000, 1))
        Return p
    End Function

    ' Les methodes UDAP de C_Produit n'attendent la reponse que 200 ms : quelques essais
    Private Shared Function Essaie(ByVal Appel As Func(Of Boolean)) As Boolean
        ' Any stops at the first True, so Appel runs at most five times; if the second try returns
        ' True, only two calls are made.
        Return Enumerable.Range(1, 5).Any(Function(i) Appel())
    End Function

    ' P1 : les deux produits repondent, TLV lus ; une seconde decouverte n'ajoute rien
    <Fact>
    Public Sub P1_Discover()
        Dim L = Decouvre()
        ' Only the two served products answer.
        Assert.Equal(2, L.Count)
        Dim Prg = L.Single(Function(p) p.UniqueID = "024700000001")
        Assert.Equal({"StandG-Atelier", "02:47:00:00:00:01", G, "255.0.0.0", "127.0.0.1", "StandG", "UTL2", "127.0.0.1"},
                     {Prg.DeviceName, Prg.MacAddress, Prg.IpAddress.ToString, Prg.IpMask.ToString, Prg.IpGateway.ToString, Prg.FirmwareName, Prg.Extension, Prg.IpLocal.ToString})
        ' Location must equal the value the product serves at that OID, read directly through
        ' Produits.
        Assert.Equal(Produits.Produit(G).Valeur("1.3.6.1.2.1.1.6.0").ToString, Prg.Location)
        Assert.True(Prg.CanUdap)
        Assert.Equal(3, Prg.ProductCode)
        Dim Prn = L.Single(Function(p) p.UniqueID = "024E00000001")
        Assert.Equal({"StandN-Quai", N, "5010"}, {Prn.DeviceName, Prn.IpAddress.ToString, Prn.FirmwareId})
        Assert.Equal(50, Prn.ProductCode)
        Assert.Equal(2, L.Discover())
    End Sub

    ' P2 : GET_IP relit l'adressage de chaque produit ; une MAC que personne ne sert reste invalide
    <Fact>
    Public Sub P2_GetIP()
        Dim L = Decouvre()
        Dim pg = Produits.Produit(G)
        ' Changing the served mask shows whether GetIP reads fresh data instead of keeping the
        ' values from discovery.
        pg.Valeur(E & "1.5.3.0") = New SnmpSharpNet.IpAddress("255.255.0.0")
        Try
            Assert.Equal(2, L.GetIP())
            Assert.Equal("255.255.0.0", L.Single(Function(p) p.IpAddress.ToString = G).IpMask.ToString)
            Assert.True(L.All(Function(p) p.bIpValide))
        Finally
            ' Back to the mask that P1 expects.
            pg.Valeur(E & "1.5.3.0") = New SnmpSharpNet.IpAddress("255.0.0.0")
        End Try
        ' No served product has this MAC, so GET_IP gets no reply and returns False.
        Dim Inconnu As New C_Produit With {.IpLocal = IPAddress.Loopback, .MacAddress = "02:00:00:00:00:99", .AdresseBroadcast = Diffusion}
        Assert.False(Inconnu.GetIP())
    End Sub

    ' P3 : decouverte envoyee a une IP ; seul ce produit repond, meme sans IpLocal
    <Fact>
    Public Sub P3_GetMAC()
        ' GetMAC sends discovery to a single address and fills MacAddress, IpAddress, Location and
        ' ProductCode from the reply.
        Dim p As New C_Produit With {.IpLocal = IPAddress.Loopback}
        Assert.True(Essaie(Function()
                               p.GetMAC(N)
                               Return p.MacAddress = "02:4E:00:00:00:01"
                           End Function))
        Assert.Equal({N, "Quai 4", "50"}, {p.IpAddress.ToString, p.Location, p.ProductCode.ToString})
        ' Even without IpLocal, the call gets the reply from G.
        Dim SansIp As New C_Produit
        Assert.True(Essaie(Function()
                               SansIp.GetMAC(G)
                               Return SansIp.MacAddress = "02:47:00:00:00:01"
                           End Function))
        Dim Personne As New C_Produit With {.IpLocal = IPAddress.Loopback}
        Personne.GetMAC("127.0.0.9")
        Assert.Null(Personne.MacAddress)
    End Sub

    ' P4 : SET_IP par UDAP (mauvais puis bon mot de passe), le produit change d'adresse en UDAP comme
    ' en SNMP ; SetIPSnmp ecrit l'adressage ; tout est remis en place
    <Fact>
    Public Sub P4_SetIP()
        Dim pg = Produits.Produit(G)
        Dim Prg = Decouvre().Single(Function(p) p.IpAddress.ToString = G)
        Prg.TimeOutGetIP = 2000
        Prg.IpNewAddress = IPAddress.Parse("127.0.0.12")
        Try
            ' A wrong password gives ErrorCode 1, and the product keeps its address.
            Assert.False(Prg.SetIPUdap("admin", "faux"))
            Assert.Equal(1, Prg.ErrorCode)
            Assert.Equal(G, pg.Adresse.ToString)
            ' With the correct password the product moves; SNMP at the new address and a new
            ' discovery both see it.
            Assert.True(Prg.SetIPUdap("admin", "secret-g"))
            Assert.Equal("127.0.0.12", pg.Adresse.ToString)
            Assert.True(Snmp.GetSnmp("127.0.0.12", E & "1.5.2.0", 2, 2000, 1))
            Assert.Equal("127.0.0.12", Snmp.Result(0).Value.ToString)
            Assert.Contains("127.0.0.12", Decouvre().Select(Function(p) p.IpAddress.ToString))
            ' A second SET_IP moves the product back to G.
            Prg.IpNewAddress = IPAddress.Parse(G)
            Assert.True(Prg.SetIPUdap("admin", "secret-g"))
            Assert.Equal(G, pg.Adresse.ToString)
        Finally
            ' If an assertion failed partway, the product is moved back directly and its served
            ' address value is reset, so later tests find G at its usual address.
            If pg.Adresse.ToString <> G Then pg.ChangeAdresse(IPAddress.Parse(G))
            pg.Valeur(E & "1.5.2.0") = New SnmpSharpNet.IpAddress(G)
        End Try
        ' Sans sysHash recu (pas de decouverte), le mot de passe ne part pas en clair dans la trame
        Dim NonDecouvert As New C_Produit With {.IpLocal = IPAddress.Loopback, .MacAddress = "02:47:00:00:00:01", .IpNewAddress = IPAddress.Parse("127.0.0.12"), .AdresseBroadcast = Diffusion}
        Assert.False(NonDecouvert.SetIPUdap("admin", "secret-g"))
        ' _Buffer is private, so reflection with the NonPublic and Instance flags reads the bytes
        ' last built for sending.
        Dim Trame = CType(GetType(C_Produit).GetField("_Buffer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(NonDecouvert), Byte())
        Assert.DoesNotContain("secret-g", Text.Encoding.UTF8.GetString(Trame))
        ' The failed call left the product at G.
        Assert.Equal(G, pg.Adresse.ToString)

        Dim Prn = Lu(N)
        Dim pn = Produits.Produit(N)
        Prn.IpNewAddress = IPAddress.Parse("127.0.0.13")
        ' This mask goes out through SNMP together with the new address.
        Prn.IpMask = IPAddress.Parse("255.255.0.0")
        Try
            Assert.True(Prn.SetIPSnmp(Snmp, 2, 2000, 1, "n", False, True, True, False))
            ' The three written values are read back directly from the product: 1, then the new
            ' address, then the mask.
            Assert.Equal({"1", "127.0.0.13", "255.255.0.0"}, {"1.5.1.0", "1.5.2.0", "1.5.3.0"}.Select(Function(o) pn.Valeur(E & o).ToString))
        Finally
            pn.Valeur(E & "1.5.2.0") = New SnmpSharpNet.IpAddress(N)
            pn.Valeur(E & "1.5.3.0") = New SnmpSharpNet.IpAddress("255.0.0.0")
        End Try
    End Sub

    ' P5 : identification par UDAP (les deux formes) et suivi SNMP ; le produit garde la duree
    <Fact>
    Public Sub P5_Identify()
        Dim L = Decouvre()
        Dim pn = Produits.Produit(N)
        ' The previous duration is saved so Finally can restore it whatever happens.
        Dim Avant = pn.Valeur(E & "1.2.9.0")
        Try
            Dim Prn = L.Single(Function(p) p.IpAddress.ToString = N)
            Assert.True(Essaie(Function() Prn.Ident_Product(30)))
            Assert.Equal("30", pn.Valeur(E & "1.2.9.0").ToString)
            Assert.True(Essaie(Function() Prn.Ident_Product(40, IPAddress.Loopback)))
            Assert.Equal("40", pn.Valeur(E & "1.2.9.0").ToString)
            ' SetTracking writes the same value through SNMP.
            Assert.True(Prn.SetTracking(Snmp, 2, 2000, 1, "n", 50))
            Assert.Equal("50", pn.Valeur(E & "1.2.9.0").ToString)
            ' The same call against the "g" product returns False.
            Assert.False(L.Single(Function(p) p.IpAddress.ToString = G).SetTracking(Snmp, 2, 2000, 1, "g", 50))
        Finally
            pn.Valeur(E & "1.2.9.0") = Avant
        End Try
    End Sub

    ' P6 : identite et configuration en SNMP
    <Fact>
    Public Sub P6_Infos()
        Dim Prn = Lu(N)
        Assert.Equal({"n", "024E00000001", "02:4E:00:00:00:01", "51024017", "StandN", "3.1.7"},
                     {Prn.Gamme, Prn.UniqueID, Prn.MacAddress, Prn.Serial, Prn.FirmwareName, Prn.FirmwareVersion})
        Assert.True(Prn.StandardNdm)
        Assert.True(Prn.CanSnmp)
        ' GetProductID returns the code directly; 50 matches the ProductCode that discovery gave
        ' in P1.
        Assert.Equal(50, Prn.GetProductID(Snmp, 2, 2000, 1))
        Assert.True(Prn.GetInfos(Snmp, 2, 2000, 1))
        Assert.Equal({"Quai 4", "3f2a9c0d5b7e41a88c6d2e0f1b3a5c7d"}, {Prn.Location, Prn.Hash})
        Assert.Equal("3f2a9c0d5b7e41a88c6d2e0f1b3a5c7d", Prn.GetHashConfig(Snmp, 2, 2000, 1, "n"))
        ' Serial is cleared so GetSerial has to fetch it again.
        Prn.Serial = ""
        Assert.True(Prn.GetSerial(Snmp, 2, 2000, 1))
        Assert.Equal("51024017", Prn.Serial)
        ' GetSerialAsync returns before the reply arrives; the loop waits at most 100 × 50 ms,
        ' about 5 s, for a non-empty Serial.
        Assert.True(Prn.GetSerialAsync(Snmp, 2, 2000, 1))
        For i = 1 To 100
            If Prn.Serial <> "" Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.Equal("51024017", Prn.Serial)
        Dim Prg = Lu(G)
        ' The "g" product gives an empty configuration hash.
        Assert.Equal({"g", "024700000001", "255.0.0.0", ""}, {Prg.Gamme, Prg.UniqueID, Prg.IpMask.ToString, Prg.GetHashConfig(Snmp, 2, 2000, 1, "g")})
    End Sub

    ' P7 : presence d'un produit connu (UniqueID, gamme) ; le firmware est relu ; une autre MAC ne
    ' compte pas
    <Fact>
    Public Sub P7_Detecte()
        Dim Prn As New C_Produit With {.IpAddress = IPAddress.Parse(N), .UniqueID = "024E00000001", .Gamme = "n"}
        ' Detecte is given a known UniqueID and Gamme; on a match CanSnmp is set and the firmware
        ' details are read again.
        Prn.Detecte(Snmp, 2, 2000, 1)
        Assert.True(Prn.CanSnmp)
        Assert.Equal({"Quai 4", "5010", "UTL2", "StandN"}, {Prn.Location, Prn.FirmwareId, Prn.Extension, Prn.FirmwareInfos.Modele})
        Dim Prg As New C_Produit With {.IpAddress = IPAddress.Parse(G), .UniqueID = "024700000001", .Gamme = "g"}
        ' The async form returns at once, so Extension is polled for up to about 5 s.
        Prg.DetecteAsync(Snmp, 2, 2000, 1)
        For i = 1 To 100
            If Prg.Extension <> "" Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.True(Prg.CanSnmp)
        Assert.Equal({"1003", "UTL2"}, {Prg.FirmwareInfos.FirmwareId, Prg.Extension})
        ' N's address with G's UniqueID does not match, so CanSnmp stays False.
        Dim Autre As New C_Produit With {.IpAddress = IPAddress.Parse(N), .UniqueID = "024700000001", .Gamme = "n"}
        Autre.Detecte(Snmp, 2, 2000, 1)
        Assert.False(Autre.CanSnmp)
    End Sub

    ' P8 : elements physiques, radios puis ports Ethernet completes par l'ifTable
    <Fact>
    Public Sub P8_GetElements()
        Dim Elts = Lu(N).GetElements(Snmp, 2, 2000, 1)
        ' Radios (type 1) come first, then Ethernet ports (type 2); Status is shown only for type
        ' 2.
        Assert.Equal({"1 radio0 ", "1 radio1 ", "2 eth0 1", "2 eth1 2"}, Elts.Select(Function(x) x.Type & " " & x.Name & " " & If(x.Type = 2, x.Status.ToString, "")))
        ' The fourth element, eth1, carries its MAC, speed and ifIndex.
        Assert.Equal({"02:4E:00:00:00:02", "100000000", "3"}, {Elts(3).AdresseMAC, Elts(3).Speed.ToString, Elts(3).IfIndex.ToString})
        Dim Prg = Lu(G).GetElements(Snmp, 2, 2000, 1)
        Assert.Equal({"radio0", "eth0"}, Prg.Select(Function(x) x.Name))
        Assert.Equal(3, Prg(0).Mode)
    End Sub

    ' P9 : fonctions Wi-Fi et leurs clients, signal d'un element, associations, voisins de maille
    <Fact>
    Public Sub P9_Fonctions()
        Dim Prn = Lu(N)
        Dim Fs = Prn.GetFonctions(Snmp, 2, 2000, 1, N, "n")
        Assert.Equal({"Quai-Nord", "Quai-Nord-2G", "Dorsale", "Maille-Ligne"}, Fs.Select(Function(x) x.SSID))
        Assert.Equal({"tablette-1", "tablette-2"}, Fs(0).Clients.Select(Function(c) c.Libelle))
        ' The third function carries its signal in dBm and in percent.
        Assert.Equal({-61, 78}, {Fs(2).SignaldBm, Fs(2).SignalPrct})
        ' GetAssociations refreshes the client list of a single function.
        Fs(1).GetAssociations(Snmp, 2, 2000, 1, N, "n")
        Assert.Equal("02:10:00:00:02:01", Fs(1).Clients.Single.MACAddress)
        Fs(3).GetVoisins(Snmp, 2, 2000, 1, N, "n")
        Assert.Equal({"02:4E:00:00:09:03", "02:4E:00:00:0A:03"}, Fs(3).Voisins.Select(Function(v) v.MACAddress))
        Assert.Equal({1, 2}, Fs(3).Voisins.Select(Function(v) v.Metric))
        ' Index 1 is radio1; it holds three of the four functions.
        Dim Radio = Prn.GetElements(Snmp, 2, 2000, 1)(1)
        Assert.Equal(3, Radio.GetFonctions(Snmp, 2, 2000, 1, N, "n").Count)
        Assert.Equal(-45, Radio.GetSignal(Snmp, 2, 2000, 1, N, "n", Radio.Fonctions(0)))
        ' BSSID des clients servi en octets ("02 4E 00 ..") : les clients sont rattaches de meme
        Dim pn = Produits.Produit(N)
        ' The served BSSID values are text; the originals are kept so Finally can put them back.
        Dim Textes = {1, 2, 3}.Select(Function(i) pn.Valeur(E & "7.9.1.4." & i)).ToArray
        Try
            For i = 1 To 3
                ' Each hyphen-separated hex pair becomes one byte, for example "AA-0F" gives &HAA,
                ' &H0F, so the same BSSID is now served as raw octets.
                pn.Valeur(E & "7.9.1.4." & i) = New SnmpSharpNet.OctetString(Textes(i - 1).ToString.Split("-"c).Select(Function(h) Convert.ToByte(h, 16)).ToArray)
            Next
            ' With octet BSSIDs the first two functions still get 2 and 1 clients, the same counts
            ' as with text (see P14).
            Assert.Equal({2, 1}, Prn.GetFonctions(Snmp, 2, 2000, 1, N, "n").Take(2).Select(Function(f) f.Clients.Count))
            Fs(1).GetAssociations(Snmp, 2, 2000, 1, N, "n")
            Assert.Equal("02:10:00:00:02:01", Fs(1).Clients.Single.MACAddress)
            Assert.Equal("capteur-1", Radio.GetFonctions(Snmp, 2, 2000, 1, N, "n")(0).Clients.Single.Libelle)
        Finally
            For i = 1 To 3
                pn.Valeur(E & "7.9.1.4." & i) = Textes(i - 1)
            Next
        End Try
        Dim Fg = Lu(G).GetFonctions(Snmp, 2, 2000, 1, G, "g").Single
        ' The "g" product reports three associations and lists three clients.
        Assert.Equal({3, 3}, {Fg.Association, Fg.Clients.Count})
        Assert.Equal(-60, Fg.Clients(0).SignaldBm)
        ' Client "g" en mode repeteur (1.1.2.7 = 2) : role 7, libelle repeteur
        Dim pg = Produits.Produit(G)
        pg.Valeur(E & "1.1.1.2") = New SnmpSharpNet.Integer32(1)
        pg.Valeur(E & "1.1.2.7") = New SnmpSharpNet.Integer32(2)
        Try
            Dim Prg = Lu(G)
            ' Both reads, one from the product and one from its first element, must give role 7.
            Dim Rep = {Prg.GetFonctions(Snmp, 2, 2000, 1, G, "g").Single, Prg.GetElements(Snmp, 2, 2000, 1)(0).GetFonctions(Snmp, 2, 2000, 1, G, "g").Single}
            Assert.Equal({"7 Répéteur", "7 Répéteur"}, Rep.Select(Function(f) f.Role & " " & f.LibelleRole))
        Finally
            ' Restores the two mode values that were set above.
            pg.Valeur(E & "1.1.1.2") = New SnmpSharpNet.Integer32(2)
            pg.Valeur(E & "1.1.2.7") = New SnmpSharpNet.Integer32(1)
        End Try
    End Sub

    ' P10 : changement de SSID et de canal, relus puis remis
    <Fact>
    Public Sub P10_SetSSIDCanal()
        Dim Prg = Lu(G)
        Dim pg = Produits.Produit(G)
        ' The original SSID is saved and passed as the old value to SetSSID.
        Dim Ssid = pg.Valeur(E & "1.1.1.1")
        Try
            Assert.True(Prg.SetSSID(Snmp, 2, 2000, 1, "g", Ssid.ToString, "Essai-G", False, 0, ""))
            Assert.True(Prg.SetCanal(Snmp, 2, 2000, 1, "g", "6", "11"))
            Dim Fs = Prg.GetFonctions(Snmp, 2, 2000, 1, G, "g", False).Single
            ' Each successful SetSSID or SetCanal call raises CptSsid or CptCanal by one.
            Assert.Equal({"Essai-G", "11", "1", "1"}, {Fs.SSID, Fs.Canal.ToString, Prg.CptSsid.ToString, Prg.CptCanal.ToString})
        Finally
            ' Restores the SSID and channel 6.
            pg.Valeur(E & "1.1.1.1") = Ssid
            pg.Valeur(E & "1.1.1.3") = New SnmpSharpNet.Integer32(6)
        End Try

        Dim Prn = Lu(N)
        Dim pn = Produits.Produit(N)
        ' The served values that SetSSID and SetCanal change on "n"; all of them are saved and
        ' restored.
        Dim Oids = {"8.3.4.1.4.1", "8.3.4.1.8.1", "8.3.4.1.15.1", "8.3.4.1.17.1", "8.2.1.1.8.2"}
        Dim Avant = Oids.Select(Function(o) pn.Valeur(E & o)).ToArray
        Try
            Assert.True(Prn.SetSSID(Snmp, 2, 2000, 1, "n", "Quai-Nord", "Quai-Sud", True, 1, "cle-neuve"))
            Assert.True(Prn.SetCanal(Snmp, 2, 2000, 1, "n", "11", "6"))
            ' The test expects the new SSID, then 3 and 1, the new key and channel 6 at these
            ' OIDs, in that order.
            Assert.Equal({"Quai-Sud", "3", "1", "cle-neuve", "6"}, Oids.Select(Function(o) pn.Valeur(E & o).ToString))
            Assert.Equal({1, 1}, {Prn.CptSsid, Prn.CptCanal})
        Finally
            For i = 0 To Oids.Length - 1
                pn.Valeur(E & Oids(i)) = Avant(i)
            Next
        End Try
    End Sub

    ' P11 : reseaux, leur etat dans l'ifTable et leurs interfaces membres
    <Fact>
    Public Sub P11_Reseaux()
        Dim Prn = Lu(N)
        ' GetReseaux reads the networks; GetIfTable then fills in their MAC and Status.
        Prn.Reseaux.GetReseaux(Snmp, 2, 2000, 1, N, "n")
        Prn.Reseaux.GetIfTable(Snmp, 2, 2000, 1, N, "n")
        ' wan has no address, which matches its Dhcp mode in P14.
        Assert.Equal({"lan 127.0.0.3 02:4E:00:00:00:01 1", "wan  02:4E:00:00:00:02 2"}, Prn.Reseaux.Select(Function(r) r.Nom & " " & r.AdresseIP & " " & r.MacAdresse & " " & r.Status))
        ' The interfaces that belong to the second network.
        Prn.Reseaux(1).GetFonctionsReseaux(Snmp, 2, 2000, 1, N, "n")
        Assert.Equal({"eth1", "wlan1"}, Prn.Reseaux(1).FonctionsReseaux.Select(Function(f) f.Nom))
        Dim Prg = Lu(G)
        Prg.Reseaux.GetReseaux(Snmp, 2, 2000, 1, G, "g")
        ' The "g" product has a single network.
        Assert.Equal({"LAN", G, "255.0.0.0"}, {Prg.Reseaux.Single.Libelle, Prg.Reseaux(0).AdresseIP, Prg.Reseaux(0).Masque})
    End Sub

    ' P12 : catalogue par code et par nom (avec ou sans tirets)
    <Fact>
    Public Sub P12_Catalogue()
        Dim C As New C_Catalogue
        ' Lookup by product code; an unknown code gives Nothing.
        Assert.Equal({"RailBox-11A0", "n"}, {C.Cherche(50).Nom, C.Cherche(50).Gamme})
        Assert.Null(C.Cherche(999))
        ' Lookup by name; the test expects both name forms to resolve and an unknown name to give
        ' Nothing.
        Assert.Equal(106, C.Cherche("AirBox-10").Numero)
        Assert.Equal(1, C.Cherche("wlg-link").Numero)
        Assert.Equal(2, C.Cherche("RailBox-11A0").CptRadio)
        Assert.Null(C.Cherche("inconnu"))
    End Sub

    ' P13 : identite du firmware et ses drapeaux ; un nom mal forme ne change rien
    <Fact>
    Public Sub P13_Firmware()
        Dim Fs As New C_Firmware
        ' SplitInfo splits on underscores into model, firmware id, version and extension.
        Fs.SplitInfo("StandN_5010_3.1.7_UTL2")
        Assert.Equal({"StandN", "5010", "3.1.7", "UTL2"}, {Fs.Modele, Fs.FirmwareId, Fs.FirmwareVersion, Fs.Extension})
        ' With three parts instead of four, the fields keep their previous values.
        Fs.SplitInfo("Autre_1_2")
        Assert.Equal("StandN", Fs.Modele)
        Dim Drapeaux As New C_Flag
        Drapeaux.SplitInfo("UT3")
        ' The test expects "UT3" to set bUdap and bTFTP, leave bLocalisation False, and give
        ' VersionSNMP 3.
        Assert.Equal({True, True, False}, {Drapeaux.bUdap, Drapeaux.bTFTP, Drapeaux.bLocalisation})
        Assert.Equal(3, Drapeaux.VersionSNMP)
    End Sub

    ' P14 : libelles affiches pour les valeurs lues
    <Fact>
    Public Sub P14_Libelles()
        Dim Prn = Lu(N)
        Dim Fs = Prn.GetFonctions(Snmp, 2, 2000, 1, N, "n")
        Assert.Equal({"Point d'accès", "Point d'accès isolé", "Client", "Mesh"}, Fs.Select(Function(x) x.LibelleRole))
        ' Singular for one client, empty for the client role, "pairs" for mesh.
        Assert.Equal({"2 clients", "1 client", "", "2 pairs"}, Fs.Select(Function(x) x.LibelleAssoc))
        Assert.Equal({"WPA/WPA2-PSK", "Aucune", "Activé", "mixed a+n"}, {Fs(0).LibelleSecurity, Fs(3).LibelleSecurity, Fs(0).LibelleEnable, Fs(0).LibelleMode})
        Prn.Reseaux.GetReseaux(Snmp, 2, 2000, 1, N, "n")
        Prn.Reseaux(1).GetFonctionsReseaux(Snmp, 2, 2000, 1, N, "n")
        Assert.Equal({"Statique", "Dhcp"}, Prn.Reseaux.Select(Function(r) r.LibelleMode))
        ' Type and status labels for the interfaces of wan.
        Assert.Equal({"Ethernet Déconnecté", "Wi-Fi 802.11 Connecté"}, Prn.Reseaux(1).FonctionsReseaux.Select(Function(f) f.LibelleType & " " & f.LibelleStatus))
        Assert.Equal("mixed-b-g", Lu(G).GetElements(Snmp, 2, 2000, 1)(0).LibelleMode)
    End Sub

    ' P15 : tri des produits decouverts par UniqueID
    <Fact>
    Public Sub P15_Compare()
        Dim L = Decouvre()
        ' Reversing first means the sort has to reorder the list.
        L.Reverse()
        ' A fresh C_Flag serves only as the comparer; the result is ordered by UniqueID.
        L.Sort(AddressOf New C_Flag().Compare)
        Assert.Equal({"024700000001", "024E00000001"}, L.Select(Function(p) p.UniqueID))
    End Sub

    ' Arguments TLV : les relire ne change pas le code produit ; une reponse vide donne l'erreur 998 ;
    ' SET_IP sans reponse echoue
    <Fact>
    Public Sub TlvArgumentsAndNoReply()
        Dim Prg = Decouvre().Single(Function(p) p.IpAddress.ToString = G)
        ' Reprocessing the stored TLVs leaves ProductCode at 3.
        Prg.TraiteArguments()
        Assert.Equal(3, Prg.ProductCode)
        ' An empty TLV list sets ErrorCode 998.
        Prg.TraiteArguments(New C_Tlvs)
        Assert.Equal(998, Prg.ErrorCode)
        Dim Personne As New C_Produit With {.IpLocal = IPAddress.Loopback, .MacAddress = "02:00:00:00:00:99", .IpNewAddress = IPAddress.Parse("127.0.0.40"), .AdresseBroadcast = Diffusion}
        ' No product has this MAC, so SET_IP gets no reply and returns False.
        Assert.False(Personne.SetIPUdap("admin", "secret-g"))
    End Sub
End Class

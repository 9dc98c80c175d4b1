'----------------------------------------------------------------------------------------------------
'   D4-D8 : produits, elements et fonctions dans la base (stand-in SQL Server de BaseFixture), detection
'   et signal contre le stand-in Device ("g" en 127.0.0.2, "n" en 127.0.0.3). Produits propres a ces
'   essais : 0A..., et les MAC des produits du stand-in ; chaque essai efface ce qu'il a cree.
'----------------------------------------------------------------------------------------------------
<Collection("Device")>
Public Class ProduitsBaseTests
    ''' <summary>
    ''' The two device addresses used by the detection and signal tests. G goes with gamme "g" and N
    ''' with gamme "n".
    ''' </summary>
    Private Const G As String = "127.0.0.2"
    Private Const N As String = "127.0.0.3"
    ''' <summary>
    ''' The device fixture's product set. ProduitDetecte asks it for the value a device serves at a
    ''' given OID, so the expected description comes from the device and is not hard-coded here.
    ''' </summary>
    Private ReadOnly Produits As C_Device
    ''' <summary>
    ''' Every SNMP call in these tests uses this one instance and its read and write communities.
    ''' </summary>
    Private ReadOnly Snmp As New C_Snmp With {.Comunity_Read = "public", .Comunity_Write = "private"}

    Public Sub New(ByVal Base As BaseFixture, ByVal Device As DeviceFixture)
        Produits = Device.Produits
        Dim Groupe As New C_dbGroupe With {.Libelle = "Atelier", .DateCreation = Now}
        ' Nouveau gives every product GroupeID 1, and several assertions expect LibelleGroupe
        ' "Atelier". Group 1 is saved only when absent, so repeated construction per test does not
        ' duplicate it.
        If Not Groupe.Existe(1) Then Groupe.Sauve(1)
    End Sub

    ' Un produit tel que le front end l'enregistre a sa decouverte
    Private Shared Function Nouveau(Id As String, Ip As String, Gamme As String, Optional Detecte As Boolean = True) As C_dbProduit
        ' Detecte drives both Detected and CanUdap, so passing False gives an undetected product
        ' that UDAP cannot reach. bNew is always True here; tests that need otherwise change it
        ' after the call.
        Return New C_dbProduit With {.UniqueID = Id, .MacAddress = Id, .IpAddress = Ip, .IpGateway = "127.0.0.1", .IpMask = "255.0.0.0",
            .IpInterface = "127.0.0.1", .FirmwareName = "", .FirmwareId = "", .FirmwareVersion = "", .FirmwareExt = "", .Description = "",
            .Gamme = Gamme, .GroupeID = 1, .bNew = True, .Detected = Detecte, .CanUdap = Detecte, .DateDecouverte = Now, .DateLastDetected = Now}
    End Function

    ''' <summary>
    ''' Index is copied into IfIndex, Name and Libelle. Element(x, 3, 1) therefore yields Name "if3"
    ''' and Libelle "Interface 3", with Canal 6 and ReseauID 1, which later tests assert on.
    ''' </summary>
    Private Shared Function Element(ProduitID As String, Index As Integer, Type As Integer) As C_dbElementPhys
        Return New C_dbElementPhys With {.ProduitID = ProduitID, .Index = Index, .IfIndex = Index, .Type = Type, .Name = "if" & Index,
            .Libelle = "Interface " & Index, .Canal = 6, .Speed = 54000000, .ReseauID = 1}
    End Function

    Private Shared Function Ids(Liste As IEnumerable(Of C_dbProduit)) As String()
        ' Keeps only IDs starting with "0A" and sorts them. Rows left by the device fixture (MACs
        ' 02...) or other rows in the table then do not change the arrays compared.
        Return Liste.Select(Function(p) p.UniqueID).Where(Function(u) u.StartsWith("0A")).OrderBy(Function(u) u).ToArray()
    End Function

    ''' <summary>
    ''' Runs from every Finally block, so rows are removed even when an assertion fails. For each
    ''' ID, functions, elements and networks are deleted before the product row.
    ''' </summary>
    Private Shared Sub Efface(ParamArray Produits As String())
        For Each Id In Produits
            Call New C_dbFonctions().Delete(Id)
            Call New C_dbElementsPhys().Delete(Id)
            Call New C_dbReseaux().Delete(Id)
            Call New C_dbProduits().Delete(Id)
        Next
    End Sub

    ' D4 : creation puis mise a jour d'un produit, chargement avec son groupe, ses elements et ses
    ' reseaux, Existe, SetDetected, SetUdap, Clone du produit charge, Delete
    <Fact>
    Public Sub Produit()
        Try
            Dim p = Nouveau("0A0000000001", "127.0.0.21", "g")
            Assert.True(p.Sauve())
            Assert.True(Nouveau("0A0000000002", "127.0.0.22", "n").Sauve())
            p.Description = "Hall"
            ' Passing the existing UniqueID makes this save write over the row created above, and
            ' the Charge below expects Description "Hall".
            Assert.True(p.Sauve("0A0000000001"))
            Assert.True(Element("0A0000000001", 1, 1).Sauve())
            Assert.True(New C_dbReseau With {.ProduitID = "0A0000000001", .Name = "lan"}.Sauve())

            Dim l As New C_dbProduit
            Assert.True(l.Charge("0A0000000001"))
            Assert.Equal({"Hall", "127.0.0.21", "Atelier", "Interface 1", "lan"}, {l.Description, l.IpAddress, l.LibelleGroupe, l.Elements(0).Libelle, l.Reseaux(0).Name})
            ' The clone is expected to carry its own copy of Elements. It is also reused below as
            ' a second view whose Charge reloads what SetDetected and SetUdap wrote.
            Dim c = CType(l.Clone(), C_dbProduit)
            Assert.Equal("Interface 1", c.Elements(0).Libelle)
            Assert.True(l.Existe())

            l.Detected = False
            l.CanSnmp = True
            Assert.True(l.SetDetected())
            ' Charge without an argument reloads by the object's own UniqueID. This proves the
            ' flags reached the database rather than only the in-memory l.
            Assert.True(c.Charge())
            Assert.Equal({False, True}, {c.Detected, c.CanSnmp})
            l.IpAddress = "127.0.0.23"
            l.Detected = True
            Assert.True(l.SetUdap())
            Assert.True(c.Charge())
            ' Detected is turned into a string so that both array elements are String and
            ' Assert.Equal compares one array type.
            Assert.Equal({"127.0.0.23", "True"}, {c.IpAddress, c.Detected.ToString})

            Assert.True(l.Delete())
            Assert.False(l.Existe())
            ' Charge returns False for an ID with no row; later tests rely on the same behaviour
            ' for lists.
            Assert.False(New C_dbProduit().Charge("0A00000000FF"))
        Finally
            Efface("0A0000000001", "0A0000000002")
        End Try
    End Sub

    ' D4 : une ligne de produit sans dates (colonnes NULL) se charge, se sauve et passe par QuickUpdate
    <Fact>
    Public Sub ProduitSansDates()
        Try
            ' The raw insert fills only UniqueID and MacAddress, leaving the date columns NULL.
            ' This is a shape that Sauve never produces.
            Using Cn As New SqlClient.SqlConnection(MaConnectionString)
                Cn.Open()
                Dim Cmd As New SqlClient.SqlCommand("INSERT INTO Produits (UniqueID, MacAddress) VALUES (@UniqueID, @UniqueID)", Cn)
                Cmd.Parameters.AddWithValue("@UniqueID", "0A0000000009")
                Assert.True(MaBaseSQL.ExecuteNonQuery(Cmd))
            End Using
            Dim p As New C_dbProduit
            Assert.True(p.Charge("0A0000000009"))
            ' A NULL date column is expected to load as Date.MinValue rather than fail.
            Assert.Equal(Date.MinValue, p.DateLastDetected)
            p.Description = "Hall"
            Assert.True(p.Sauve())
            Dim l As New C_dbProduits
            Assert.True(l.QuickCharge())
            l.Find(Function(x) x.UniqueID = "0A0000000009").Description = "Quai"
            l.QuickUpdate()
            Assert.True(p.Charge())
            ' After Sauve and a QuickUpdate through the list, DateDecouverte must still read
            ' Date.MinValue. Neither write path is expected to turn the missing date into a real
            ' one.
            Assert.Equal(("Quai", Date.MinValue), (p.Description, p.DateDecouverte))
        Finally
            Efface("0A0000000009")
        End Try
    End Sub

    ' D4 : detection SNMP des deux gammes, synchrone puis asynchrone, et empreinte de configuration ;
    ' un autre produit a la meme adresse n'est pas detecte
    <Fact>
    Public Sub ProduitDetecte()
        Try
            ' Each tuple holds the UniqueID, address, gamme, expected FirmwareId and expected
            ' configuration hash. Gamme "g" expects an empty hash.
            For Each Cas In {("024700000001", G, "g", "1003", ""), ("024E00000001", N, "n", "5010", "3f2a9c0d5b7e41a88c6d2e0f1b3a5c7d")}
                ' Saved as undetected so that the asserts below show Detecte itself set CanSnmp
                ' and Detected.
                Assert.True(Nouveau(Cas.Item1, Cas.Item2, Cas.Item3, False).Sauve())
                Dim p As New C_dbProduit
                Assert.True(p.Charge(Cas.Item1))
                p.Detecte(Snmp, 2, 2000, 1)
                Assert.True(p.CanSnmp)
                Assert.True(p.Detected)
                ' The description must match what the device answers at the MIB-II sysLocation
                ' OID.
                Assert.Equal(Produits.Produit(Cas.Item2).Valeur("1.3.6.1.2.1.1.6.0").ToString, p.Description)
                Assert.Equal({Cas.Item4, Cas.Item5}, {p.FirmwareId, p.HashLu})
                Assert.Equal(Cas.Item5, p.GetHashConfig(Snmp, 2, 2000, 1))

                Dim a As New C_dbProduit
                Assert.True(a.Charge(Cas.Item1))
                a.DetecteAsync(Snmp, 2, 2000, 1)
                ' The loop polls Lock every 50 ms for at most 200 rounds, so the asynchronous
                ' detection gets up to 10 seconds before Assert.False(a.Lock) fails.
                For i = 1 To 200
                    If Not a.Lock Then Exit For
                    Threading.Thread.Sleep(50)
                Next
                Assert.False(a.Lock)
                ' HashLu may still be Nothing here, so it is coalesced to "" to match the empty
                ' expected hash of the "g" case.
                Assert.Equal({"True", Cas.Item4, Cas.Item5}, {a.CanSnmp.ToString, a.FirmwareId, If(a.HashLu, "")})
                Assert.Equal(Cas.Item4, CType(a.Clone(), C_dbProduit).FirmwareId)
            Next

            ' Autre is never saved, so Efface below leaves it out. Its ID differs from the
            ' device's at G, and detection is expected to leave both flags False.
            Dim Autre = Nouveau("0A0000000003", G, "g", False)
            Autre.Detecte(Snmp, 2, 2000, 1)
            Assert.False(Autre.CanSnmp)
            Assert.False(Autre.Detected)
        Finally
            Efface("024700000001", "024E00000001")
        End Try
    End Sub

    ' D5 : les chargements de listes, QuickCharge, QuickUpdate, GetUniqueID, Contains, Clone, Sauve
    <Fact>
    Public Sub ListeProduits()
        Try
            Dim a = Nouveau("0A0000000011", "127.0.0.31", "g")
            ' a, b and c get distinct flags so that each Charge overload below picks a different
            ' subset. a is detected, configured and not new; b and c are undetected and new.
            a.bConfigValide = True
            a.bNew = False
            Dim b = Nouveau("0A0000000012", "127.0.0.32", "n", False)
            b.bIpConflit = True
            b.IpInterface = "127.0.0.9"
            Dim c = Nouveau("0A0000000013", "127.0.0.33", "n", False)
            ' ProductCode -1 marks c as the only product ChargeInconnus should return.
            c.ProductCode = -1
            For Each p In {a, b, c}
                Assert.True(p.Sauve())
            Next
            Assert.True(Element("0A0000000011", 1, 1).Sauve())

            Dim l As New C_dbProduits
            Assert.True(l.Charge())
            Assert.Equal({"0A0000000011", "0A0000000012", "0A0000000013"}, Ids(l))
            Assert.True(l.Charge(True))
            Assert.Single(l.Find(Function(p) p.UniqueID = "0A0000000011").Elements)
            Assert.True(l.Charge("127.0.0.9"))
            Assert.Equal({"0A0000000012"}, Ids(l))
            Assert.True(l.Charge(1))
            Assert.Equal({"0A0000000011", "0A0000000012", "0A0000000013"}, Ids(l))
            Assert.True(l.Charge(True, True))
            Assert.Equal({"0A0000000011"}, Ids(l))
            Assert.True(l.Charge(False, False))
            Assert.Equal({"0A0000000012", "0A0000000013"}, Ids(l))
            Assert.True(l.Charge(True, "127.0.0.1"))
            Assert.Equal({"0A0000000011"}, Ids(l))
            Assert.True(l.Charge(False, 1))
            Assert.Equal({"0A0000000012", "0A0000000013"}, Ids(l))
            Assert.True(l.ChargeNouveau(True))
            Assert.Equal({"0A0000000012", "0A0000000013"}, Ids(l))
            Assert.True(l.ChargeConfigValide(True))
            Assert.Equal({"0A0000000011"}, Ids(l))
            Assert.True(l.ChargeInconnus())
            Assert.Equal({"0A0000000013"}, Ids(l))
            ' No product uses group 7, and Charge reports an empty result as False.
            Assert.False(l.Charge(7))

            Assert.True(l.QuickCharge())
            Assert.Equal({"0A0000000011", "0A0000000012", "0A0000000013"}, Ids(l))
            Assert.Equal("Atelier", l.Find(Function(p) p.UniqueID = "0A0000000012").LibelleGroupe)
            With l.Find(Function(p) p.UniqueID = "0A0000000013")
                .Description = "Rampe"
                .Detected = True
                .bNew = False
                .IpAddress = "127.0.0.34"
            End With
            ' QuickUpdate is expected to write the four fields edited through Find back to c's
            ' row. c.Charge rereads them from the database.
            l.QuickUpdate()
            Assert.Equal({"0A0000000011", "0A0000000012", "0A0000000013"}, Ids(l))
            Assert.True(c.Charge())
            Assert.Equal(("Rampe", True, False, "127.0.0.34"), (c.Description, c.Detected, c.bNew, c.IpAddress))
            ' xUnit's Assert.Subset takes the superset first, so this checks that GetUniqueID
            ' returns at least the three test IDs.
            Assert.Subset(New HashSet(Of String)(l.GetUniqueID()), New HashSet(Of String) From {"0A0000000011", "0A0000000012", "0A0000000013"})
            Assert.True(l.Contains("0A0000000012"))
            Assert.False(l.Contains("0A00000000FF"))

            Dim Copie = CType(l.Clone(), C_dbProduits)
            Copie.Find(Function(p) p.UniqueID = "0A0000000012").Description = "Quai"
            ' Only the clone is edited and saved, and b.Charge shows the change reached the
            ' database through the list's Sauve.
            Assert.True(Copie.Sauve())
            Assert.True(b.Charge())
            Assert.Equal("Quai", b.Description)
        Finally
            Efface("0A0000000011", "0A0000000012", "0A0000000013")
        End Try
    End Sub

    ' D5 : drapeaux en masse et suppressions
    <Fact>
    Public Sub DrapeauxEtSuppressions()
        Try
            Dim a = Nouveau("0A0000000021", "127.0.0.41", "g")
            a.bNew = False
            Dim b = Nouveau("0A0000000022", "127.0.0.42", "n")
            Dim c = Nouveau("0A0000000023", "127.0.0.43", "n", False)
            c.ProductCode = -1
            For Each p In {a, b, c}
                ' All three start with a 2020 date, so UpdateDateDetected's effect shows as a
                ' later year. a and b are detected and move past 2020; c stays at 2020.
                p.DateLastDetected = New Date(2020, 1, 1)
                Assert.True(p.Sauve())
            Next
            Assert.True(Element("0A0000000022", 1, 1).Sauve())
            Dim l As New C_dbProduits
            ' A lambda over l, so each call reorders whatever the latest Charge loaded.
            Dim Ordre = Function() l.Where(Function(p) p.UniqueID.StartsWith("0A")).OrderBy(Function(p) p.UniqueID)

            Assert.True(l.UpdateDateDetected())
            Assert.True(l.Charge())
            Assert.Equal({True, True, False}, Ordre().Select(Function(p) p.DateLastDetected.Year > 2020))
            ' After this call the Charge(True, False) result holds no test product.
            Assert.True(l.ClearUdapDetected())
            l.Charge(True, False)
            Assert.Empty(Ids(l))
            Assert.True(b.SetDetected())
            ' b was just marked detected again. Clearing CanUdap on every row first means the
            ' second ClearUdapDetected is expected to leave b detected.
            Assert.True(l.ClearCanUdap())
            Assert.True(l.Charge())
            Assert.All(Ordre(), Sub(p) Assert.False(p.CanUdap))
            Assert.True(l.ClearUdapDetected())
            Assert.True(l.Charge(True, False))
            Assert.Equal({"0A0000000022"}, Ids(l))
            Assert.True(l.ClearDetected())
            ' After ClearDetected the same query matches nothing, so Charge returns False.
            Assert.False(l.Charge(True, False))

            ' DeleteUnknown removes c (ProductCode -1) and the next line removes a, leaving b as
            ' the only undetected test product.
            Assert.True(l.DeleteUnknown())
            Assert.True(l.Delete("0A0000000021"))
            Assert.True(l.Charge(False, False))
            Assert.Equal({"0A0000000022"}, Ids(l))
            Assert.True(l.DeleteNewNonDetected())
            l.Charge()
            Assert.Empty(Ids(l))
            ' DeleteNewNonDetected removed b, and the element saved for b is expected to be gone
            ' with it.
            Assert.False(New C_dbElementsPhys().Charge("0A0000000022"))

            Assert.True(Nouveau("0A0000000024", "127.0.0.44", "g", False).Sauve())
            Assert.True(Nouveau("0A0000000025", "127.0.0.45", "g").Sauve())
            ' 24 is undetected and 25 detected, so only 25 is expected to remain.
            Assert.True(l.DeleteNonDetected())
            Assert.True(l.Charge())
            Assert.Equal({"0A0000000025"}, Ids(l))
            ' Delete without arguments is expected to empty the whole Produits table, which the
            ' False Charge confirms. Collection("Device") keeps these tests from running in
            ' parallel with each other.
            Assert.True(l.Delete())
            Assert.False(l.Charge())
        Finally
            Efface("0A0000000021", "0A0000000022", "0A0000000023", "0A0000000024", "0A0000000025")
        End Try
    End Sub

    ' D6 : elements physiques : Sauve (nouvel UniqueID, UniqueID donne, ProduitID et Index), Charge,
    ' Cherche, Existe, Clone ; la liste par produit, par reseau, sur une connexion ouverte, avec ses fonctions
    <Fact>
    Public Sub ElementsPhysiques()
        Try
            Assert.True(Nouveau("0A0000000031", "127.0.0.51", "n").Sauve())
            Dim e1 = Element("0A0000000031", 1, 1)
            Assert.True(e1.Sauve())
            Dim e2 = Element("0A0000000031", 2, 2)
            e2.ReseauID = 2
            Assert.True(e2.Sauve())
            e2.Name = "eth0"
            Assert.True(e2.Sauve(e2.UniqueID))
            Dim e3 = Element("", 0, 2)
            ' Saving with a ProduitID and Index fills both. e4 uses the same pair, so it updates
            ' e3's row instead of inserting a second one, as the UniqueID equality shows.
            Assert.True(e3.Sauve("0A0000000031", 3))
            Dim e4 = Element("", 0, 2)
            e4.Libelle = "Port 3"
            Assert.True(e4.Sauve("0A0000000031", 3))
            Assert.Equal(e3.UniqueID, e4.UniqueID)
            Assert.True(New C_dbFonction With {.ProduitID = "0A0000000031", .ElementID = e1.UniqueID, .Index = 1, .Role = 2, .SSID = "Quai"}.Sauve())

            Dim l As New C_dbElementPhys
            Assert.True(l.Charge(e2.UniqueID))
            Assert.Equal({"eth0", "Interface 2"}, {l.Name, l.Libelle})
            ' The two-argument Charge finds the element by product and index, here e1.
            Assert.True(l.Charge("0A0000000031", 1))
            Assert.Equal(e1.UniqueID, l.UniqueID)
            Assert.True(l.Cherche("0A0000000031", 3))
            Assert.Equal({"Port 3", e3.UniqueID.ToString}, {l.Libelle, l.UniqueID.ToString})
            Assert.Equal("Port 3", CType(l.Clone(), C_dbElementPhys).Libelle)
            Assert.True(l.Existe(e1.UniqueID))
            ' Adding 100 to an existing UniqueID gives an ID with no row, and Charge returns
            ' False.
            Assert.False(New C_dbElementPhys().Charge(e3.UniqueID + 100))
            Assert.False(l.Cherche("0A0000000031", 9))

            Dim Liste As New C_dbElementsPhys
            Assert.True(Liste.Charge("0A0000000031"))
            Assert.Equal({"Interface 1", "Interface 2", "Port 3"}, Liste.Select(Function(e) e.Libelle))
            Assert.Equal("Quai", Liste(0).Fonctions(0).SSID)
            ' Only e2 has ReseauID 2, so the second argument filters by network.
            Assert.True(Liste.Charge("0A0000000031", 2))
            Assert.Equal({"eth0"}, Liste.Select(Function(e) e.Name))
            Using Cn As New SqlClient.SqlConnection(MaConnectionString)
                Cn.Open()
                ' Checks that a product with no elements returns False without leaving the open
                ' connection unusable for the next Charge on it.
                Assert.False(Liste.Charge("0A0000000039", Cn))
                Assert.True(Liste.Charge("0A0000000031", Cn))
            End Using
            ' The list is ordered by index as asserted above, so Liste(2) is the Index 3 element
            ' "Port 3".
            Liste(2).Name = "eth1"
            Assert.True(Liste.Sauve())
            Assert.True(Liste.Charge())
            Assert.Contains("eth1", Liste.Select(Function(e) e.Name))
            ' An element saved with only ProduitID, Index and Name; the Delete below must remove
            ' it with the others.
            Assert.True(New C_dbElementPhys With {.ProduitID = "0A0000000031", .Index = 4, .Name = "eth2"}.Sauve())
            Assert.True(Liste.Delete("0A0000000031"))
            Assert.False(Liste.Charge("0A0000000031"))
        Finally
            Efface("0A0000000031")
        End Try
    End Sub

    ' D7 : les memes lignes d'Elements vues comme radio, cellulaire et element reseau
    <Fact>
    Public Sub VuesDesElements()
        Try
            Assert.True(Nouveau("0A0000000041", "127.0.0.61", "n").Sauve())
            Dim e = Element("0A0000000041", 1, 1)
            Assert.True(e.Sauve())
            Assert.True(Element("0A0000000041", 2, 1).Sauve())

            Dim Radios As New C_dbElementsRadio
            Assert.True(Radios.Charge("0A0000000041"))
            Assert.Equal({6, 6}, Radios.Select(Function(r) r.Canal))
            ' The radio, cellular and network views read and write the same Elements rows. Each
            ' change here is checked through e.Charge at the end.
            Radios(0).Canal = 11
            Assert.True(Radios.Sauve())
            Dim Radio As New C_dbElementRadio
            Assert.True(Radio.Charge(e.UniqueID))
            Assert.Equal(11, Radio.Canal)
            Radio.Mode = 3
            Assert.True(Radio.Sauve())

            Dim Cellules As New C_dbElementsCellulaire
            Assert.True(Cellules.Charge("0A0000000041", 1))
            ' Only the first element got Mode 3; the second reads 0.
            Assert.Equal({3, 0}, Cellules.Select(Function(c) c.Mode))
            Dim Cellule As New C_dbElementCellulaire
            Assert.True(Cellule.Charge("0A0000000041", 1))
            Cellule.PowerDBM = 17
            Assert.True(Cellule.Sauve())

            Dim Vues As New C_dbElementsReseau
            Assert.True(Vues.Charge("0A0000000041"))
            ' The second element never had PowerDBM set and is expected to read -1.
            Assert.Equal({17, -1}, Vues.Select(Function(v) v.PowerDBM))
            Dim Vue As New C_dbElementReseau
            Assert.True(Vue.Charge(e.UniqueID))
            Vue.Country = "FR"
            Assert.True(Vue.Sauve(e.UniqueID))

            ' Sur la connexion de l'appelant, un produit sans element ne la laisse pas occupee
            Using Cn As New SqlClient.SqlConnection(MaConnectionString)
                Cn.Open()
                Assert.Equal({False, True}, {Radios.Charge("0A0000000049", Cn), Radios.Charge("0A0000000041", Cn)})
                Assert.Equal({False, True}, {Cellules.Charge("0A0000000049", Cn), Cellules.Charge("0A0000000041", Cn)})
                Assert.Equal({False, True}, {Vues.Charge("0A0000000049", Cn), Vues.Charge("0A0000000041", Cn)})
            End Using
            Assert.True(e.Charge())
            ' Every view's write landed on e's row while Libelle, which no view touched, stays
            ' "Interface 1".
            Assert.Equal({"11", "3", "17", "FR", "Interface 1"}, {e.Canal.ToString, e.Mode.ToString, e.PowerDBM.ToString, e.Country, e.Libelle})
            Assert.False(New C_dbElementRadio().Charge(e.UniqueID + 100))
            Assert.False(New C_dbElementCellulaire().Charge("0A0000000041", 9))
            Assert.False(New C_dbElementReseau().Existe(e.UniqueID + 100))
            ' Deleting through the radio view removes every element of the product, so the network
            ' view then loads nothing.
            Assert.True(Radios.Delete("0A0000000041"))
            Assert.False(Vues.Charge("0A0000000041"))
        Finally
            Efface("0A0000000041")
        End Try
    End Sub

    ' D8 : fonctions : Sauve, QuickSauve, Charge, Cherche, Existe ; la liste et ses jointures, Delete
    <Fact>
    Public Sub Fonctions()
        Try
            Assert.True(Nouveau("0A0000000051", "127.0.0.71", "n").Sauve())
            Dim e1 = Element("0A0000000051", 1, 1)
            Dim e2 = Element("0A0000000051", 2, 1)
            ' VB's And does not short-circuit, so both elements are saved even if the first Sauve
            ' fails.
            Assert.True(e1.Sauve() And e2.Sauve())
            Dim f1 As New C_dbFonction With {.ProduitID = "0A0000000051", .ElementID = e1.UniqueID, .Index = 1, .Role = 2, .SSID = "Quai", .Gamme = "n", .ReseauID = 1, .ifIndex = 5}
            Assert.True(f1.Sauve())
            Dim f2 As New C_dbFonction With {.ProduitID = "0A0000000051", .ElementID = e2.UniqueID, .Index = 2, .Role = 1, .SSID = "Lien", .Gamme = "n", .ReseauID = 2, .ifIndex = 6}
            ' f2 is saved under the ID returned by f1.GetNext().
            Assert.True(f2.Sauve(f1.GetNext()))
            Dim f3 As New C_dbFonction With {.ElementID = e2.UniqueID, .Role = 1, .SSID = "Dorsale"}
            Assert.True(f3.Sauve("0A0000000051", 3))
            Dim f4 As New C_dbFonction With {.ElementID = e2.UniqueID, .Role = 1, .SSID = "Dorsale 2"}
            Assert.True(f4.Sauve("0A0000000051", 3))
            ' As with elements, saving by product and Index 3 updates f3's row rather than adding
            ' one.
            Assert.Equal(f3.UniqueID, f4.UniqueID)
            f1.Association = 4
            f1.BSSID = "02:4E:00:00:01:01"
            Assert.True(f1.QuickSauve())

            Dim l As New C_dbFonction
            Assert.True(l.Charge(f1.UniqueID))
            Assert.Equal({"4", "02:4E:00:00:01:01"}, {l.Association.ToString, l.BSSID})
            ' This Charge matches f2's ifIndex 6, while Cherche below matches f3's Index 3.
            Assert.True(l.Charge("0A0000000051", 6))
            Assert.Equal(f2.UniqueID, l.UniqueID)
            Assert.True(l.Cherche("0A0000000051", 3))
            Assert.Equal({"Dorsale 2", f3.UniqueID.ToString}, {l.SSID, l.UniqueID.ToString})
            Assert.True(l.Existe(f1.UniqueID))
            Assert.False(New C_dbFonction().Charge(f3.UniqueID + 100))
            Assert.False(l.Cherche("0A0000000051", 9))

            Dim Liste As New C_dbFonctions
            Assert.True(Liste.Charge())
            Assert.True(Liste.Contains("0A0000000051"))
            Assert.True(Liste.Charge("0A0000000051"))
            Assert.Equal({f1.UniqueID, f2.UniqueID, f3.UniqueID}, Liste.Select(Function(f) f.UniqueID))
            ' The list row carries joined values: the element's Libelle, the group label and the
            ' product's Detected flag.
            Assert.Equal({"Interface 1", "Atelier", "True"}, {Liste(0).ElementName, Liste(0).LibelleGroupe, Liste(0).bDetected.ToString})
            ' Loading by element returns f2 and f3, which both point at e2.
            Assert.True(Liste.Charge(e2.UniqueID))
            Assert.Equal({"Lien", "Dorsale 2"}, Liste.Select(Function(f) f.SSID))
            Assert.True(Liste.Charge(ProduitReseau.TypeRole.AccessPoint))
            Assert.Contains(f1.UniqueID, Liste.Select(Function(f) f.UniqueID))
            ' Only f2 has ReseauID 2.
            Assert.True(Liste.Charge("0A0000000051", 2))
            Assert.Equal({"Lien"}, Liste.Select(Function(f) f.SSID))
            Liste(0).SSID = "Lien 2"
            Assert.True(Liste.Sauve())
            Assert.True(l.Charge(f2.UniqueID))
            Assert.Equal("Lien 2", l.SSID)

            ' This removes f2 while leaving f3. The single-argument Delete then removes f3.
            Assert.True(Liste.Delete(e2.UniqueID, 2))
            Assert.False(l.Existe(f2.UniqueID))
            Assert.True(Liste.Delete(e2.UniqueID))
            Assert.False(l.Existe(f3.UniqueID))
            Assert.True(Liste.Delete("0A0000000051"))
            Assert.False(Liste.Charge("0A0000000051"))
            ' Delete without arguments removes all Fonctions rows.
            Assert.True(Liste.Delete())
        Finally
            Efface("0A0000000051")
        End Try
    End Sub

    ' D8 : signal lu sur le stand-in, fonction par fonction (GetSignal, GetQuickSignal) puis pour la liste
    ' d'un produit (GetQuickSignal sans socket laisse ouvert, GetQuickSignalAsync) ; QuickUpdate ecrit les
    ' valeurs lues dans la base, colonnes NULL comprises
    <Fact>
    Public Sub SignalDesFonctions()
        Try
            ' Each tuple holds the product, address, gamme, function indexes and the expected "dBm
            ' percent BSSID connected" string. For "g", GetSignal returns -58 and Lu reads "-58 72
            ' 02:47:00:00:00:01 False".
            For Each Cas In {("024700000001", G, "g", {1}, "-58 72 02:47:00:00:00:01 True"), ("024E00000001", N, "n", {1, 2}, "-45 0 02:4E:00:00:02:02 True")}
                Assert.True(Nouveau(Cas.Item1, Cas.Item2, Cas.Item3).Sauve())
                Assert.True(Element(Cas.Item1, 1, 1).Sauve())
                Dim p As New C_dbProduit
                Assert.True(p.Charge(Cas.Item1))
                For Each i In Cas.Item4
                    ' For gamme "n", function 1 gets Role 2 and function 2 Role 1. The last
                    ' function is the one read below.
                    Assert.True(New C_dbFonction With {.ProduitID = Cas.Item1, .ElementID = p.Elements(0).UniqueID, .Index = i, .Role = If(Cas.Item3 = "n" AndAlso i = 1, 2, 1), .Gamme = Cas.Item3}.Sauve())
                Next
                Assert.True(p.Fonctions.Charge(Cas.Item1))
                Dim Client = p.Fonctions.Last()
                Dim Lu = Function(f As C_dbFonction) String.Join(" ", f.SignaldBm, f.SignalPrct, f.BSSID, f.StateConnected)

                ' GetSignal returns the dBm figure and fills the signal fields, but StateConnected
                ' stays False. GetQuickSignal is expected to set it True.
                Assert.Equal(CInt(Cas.Item5.Split(" "c)(0)), Client.GetSignal(Snmp, 2, 2000, 1, Cas.Item2, Cas.Item3, p, p.Elements(0)))
                Assert.Equal(Cas.Item5.Replace(" True", " False"), Lu(Client))
                Assert.True(Client.GetQuickSignal(Snmp, 2, 2000, 1, Cas.Item2, Cas.Item3, p, p.Elements(0)))
                Assert.Equal(Cas.Item5, Lu(Client))

                Assert.True(p.Fonctions.Charge(Cas.Item1))
                ' Counts the process's open file descriptors through /proc/self/fd, which exists
                ' only on Linux.
                Dim Fd = IO.Directory.GetFileSystemEntries("/proc/self/fd").Length
                For i = 1 To 20
                    p.Fonctions.GetQuickSignal(Snmp, 2, 2000, 1, Cas.Item2, Cas.Item3, p)
                Next
                ' Twenty list reads may leave at most 5 more descriptors open, so each read must
                ' release its socket. The -100 lower bound tolerates descriptors closed meanwhile.
                Assert.InRange(IO.Directory.GetFileSystemEntries("/proc/self/fd").Length - Fd, -100, 5)
                Assert.Equal(Cas.Item5, Lu(p.Fonctions.Last()))
                Assert.True(p.Fonctions.Charge(Cas.Item1))
                p.Fonctions.GetQuickSignalAsync(Snmp, 2, 2000, 1, Cas.Item2, Cas.Item3, p)
                ' BSSID and Association are cleared in the database, so the reread below can show
                ' only values that QuickUpdate wrote from the signal reads.
                Dim Nul As New SqlClient.SqlCommand("UPDATE Fonctions SET BSSID = NULL, Association = NULL WHERE ProduitID = @ProduitID", MaBaseSQL.Connection)
                Nul.Parameters.AddWithValue("@ProduitID", Cas.Item1)
                Assert.True(MaBaseSQL.ExecuteNonQuery(Nul))
                Call New C_dbFonctions().QuickUpdate(New C_dbProduits From {p}, 10000, 0)
                Dim Relue As New C_dbFonctions
                Assert.True(Relue.Charge(Cas.Item1))
                Assert.Equal(Cas.Item5, Lu(Relue.Last()))
                ' For gamme "n", the first function (Role 2) is also expected to get Association 2
                ' and Canal 36 written.
                If Cas.Item3 = "n" Then Assert.Equal({"2", "36"}, {Relue(0).Association.ToString, Relue(0).Canal.ToString})
            Next
        Finally
            Efface("024700000001", "024E00000001")
        End Try
    End Sub
End Class

'----------------------------------------------------------------------------------------------------
'   D9-D24 : les autres tables, les statistiques et les comptes d'etat, par les classes d'AldaVia
'   comme le front end les appelle, contre le stand-in SQL Server demarre par BaseFixture.
'----------------------------------------------------------------------------------------------------
<Collection("Device")>
Public Class TablesBaseTests

    ''' <summary>
    ''' The fixture is taken only so the database is started before these tests run; nothing from it
    ''' is kept.
    ''' </summary>
    Public Sub New(ByVal Fixture As BaseFixture)
    End Sub

    ' Produit enregistre avec un element radio et une fonction par role (D23, D24)
    Private Shared Sub SauveProduit(Id As String, Groupe As Integer, Detecte As Boolean, Nouveau As Boolean, Valide As Boolean, ParamArray Roles As Integer())
        ' MacAddress is set to the id and most text fields are left empty; only GroupeID,
        ' Detected, bNew and bConfigValide matter to C_Stats and C_Status.
        Assert.True(New C_dbProduit With {.UniqueID = Id, .MacAddress = Id, .IpAddress = "127.0.0.2", .IpGateway = "", .IpMask = "", .IpInterface = "",
            .FirmwareName = "", .FirmwareId = "", .FirmwareVersion = "", .FirmwareExt = "", .Description = "", .GroupeID = Groupe,
            .Detected = Detecte, .bNew = Nouveau, .bConfigValide = Valide, .DateLastDetected = Now, .DateDecouverte = Now}.Sauve())
        Dim e As New C_dbElementPhys With {.ProduitID = Id, .Type = 1, .Name = "radio0", .Libelle = ""}
        Assert.True(e.Sauve())
        For i = 0 To Roles.Length - 1
            ' e.UniqueID is read after e.Sauve(), so the function rows depend on Sauve filling in
            ' the element's key; an empty Roles array saves no functions.
            Assert.True(New C_dbFonction With {.ProduitID = Id, .ElementID = e.UniqueID, .Index = i + 1, .Role = Roles(i)}.Sauve())
        Next
    End Sub

    ' Requete sur la connexion de MaBaseSQL, les valeurs passees en parametres @p0, @p1...
    Private Shared Function Requete(Sql As String, ParamArray Valeurs As Object()) As Boolean
        ' Values bind to @p0, @p1… in argument order; for example Requete("… IN (@p0, @p1)", 141,
        ' 142) binds 141 to @p0. This is used to write NULL columns the classes never leave empty
        ' and to delete rows that have no keyed Delete.
        Dim Cmd As New SqlClient.SqlCommand(Sql, MaBaseSQL.Connection)
        For i = 0 To Valeurs.Length - 1
            Cmd.Parameters.AddWithValue("@p" & i, Valeurs(i))
        Next
        Return MaBaseSQL.ExecuteNonQuery(Cmd)
    End Function

    Private Shared Sub VideProduits()
        ' Functions and elements that point to products are removed before the products, giving
        ' the counting tests an empty start.
        Assert.True(New C_dbFonctions().Delete())
        Assert.True(New C_dbElementsPhys().Delete())
        Assert.True(New C_dbProduits().Delete())
    End Sub

    ' D9 : groupes
    <Fact>
    Public Sub Groupes()
        For Each Id In {71, 72}
            ' Ids 71 and 72 are chosen so that UniqueID \ 10 = 7 picks them out of other groups;
            ' Referenciel comes out as 1 and 2.
            Assert.True(New C_dbGroupe With {.Libelle = "Groupe " & Id, .Referenciel = Id - 70, .Description = "Essai"}.Sauve(Id))
        Next
        Dim g As New C_dbGroupe
        Assert.True(g.Charge(72))
        Assert.Equal(("Groupe 72", 2, "Essai"), (g.Libelle, g.Referenciel, g.Description))
        g.Libelle = "Atelier"
        ' Sauve without a key updates the loaded row 72, which then appears renamed in the list.
        Assert.True(g.Sauve())
        Dim l As New C_dbGroupes
        Assert.True(l.Charge())
        Assert.Equal({"Groupe 71", "Atelier"}, l.Where(Function(x) x.UniqueID \ 10 = 7).Select(Function(x) x.Libelle))
        Assert.True(g.Delete(72))
        Assert.False(g.Existe(72))
        Assert.True(g.Existe(71))
        ' Existe(71) was the last call on g before this, and the parameterless Delete then removes
        ' group 71, as the failed Charge(71) shows.
        Assert.True(g.Delete())
        Assert.False(g.Charge(71))
    End Sub

    ' D10 : reseaux d'un produit, par cle, par produit et index
    <Fact>
    Public Sub Reseaux()
        ' The MAC is given with mixed separators and reads back colon-separated; Mode 2 reads back
        ' as "Dhcp", and Index comes back as 1.
        Dim r As New C_dbReseau With {.ProduitID = "4711", .Name = "lan", .Status = 1, .Mode = 2, .AdresseIP = "127.0.0.2", .Gateway = "127.0.0.1", .Mask = "255.0.0.0", .AdresseMac = "02-47 00:00:00:01"}
        Assert.True(r.Sauve())
        For Each Index In {2, 3}
            Assert.True(New C_dbReseau With {.Name = "wan" & Index, .ifIndex = 10 + Index}.Sauve("4711", Index))
        Next
        ' Saving again on product 4711 index 3 replaces that row: Cherche finds ifIndex 23, and
        ' the list still has three rows.
        Assert.True(New C_dbReseau With {.Name = "wan3", .ifIndex = 23}.Sauve("4711", 3))
        Dim c As New C_dbReseau
        Assert.True(c.Cherche("4711", 3))
        Assert.Equal(("wan3", 23), (c.Name, c.ifIndex))
        Assert.True(c.Charge(r.UniqueID))
        Assert.Equal(("4711", 1, "02:47:00:00:00:01", "Dhcp", "255.0.0.0"), (c.ProduitID, c.Index, c.AdresseMac, c.LibelleMode, c.Mask))
        c.Mask = "255.255.0.0"
        Assert.True(c.Sauve())
        Dim l As New C_dbReseaux
        Assert.True(l.Charge("4711"))
        ' Rows saved without a mask read back an empty Mask.
        Assert.Equal({("lan", "255.255.0.0"), ("wan2", ""), ("wan3", "")}, l.OrderBy(Function(x) x.Index).Select(Function(x) (x.Name, x.Mask)))
        Assert.True(l.Delete(4711, 2))
        Using Cn As New SqlClient.SqlConnection(MaConnectionString)
            Cn.Open()
            ' Charge on an explicit open connection fails for an unknown product and succeeds for
            ' 4711.
            Assert.False(l.Charge("4719", Cn))
            Assert.True(l.Charge("4711", Cn))
        End Using
        Assert.Equal({1, 3}, l.Select(Function(x) x.Index).OrderBy(Function(x) x))
        Assert.True(l.Delete("4711"))
        Assert.False(l.Charge("4711"))
        Assert.False(c.Cherche("4711", 1))
        Assert.False(c.Existe(r.UniqueID))
        ' A row for another product shows that the parameterless Charge and Delete cover the whole
        ' table.
        Assert.True(New C_dbReseau With {.ProduitID = "4712"}.Sauve())
        Assert.True(l.Charge())
        Assert.True(l.Delete())
        Assert.False(l.Charge())
    End Sub

    ' D11 : utilisateurs
    <Fact>
    Public Sub Utilisateurs()
        For Each Id In {81, 82}
            ' Ids 81 and 82 are picked out later by UniqueID \ 10 = 8.
            Assert.True(New C_dbUtilisateur With {.Login = "u" & Id, .Password = "mdp", .Nom = "Nom", .Prenom = "Prenom", .Mail = "u@essai", .DroitID = 2}.Sauve(Id))
        Next
        Dim u As New C_dbUtilisateur
        Assert.True(u.Charge(82))
        Assert.Equal(("u82", "mdp", 2), (u.Login, u.Password, u.DroitID))
        u.Mail = "autre@essai"
        Assert.True(u.Sauve())
        Dim l As New C_dbUtilisateurs
        Assert.True(l.Charge())
        Assert.Equal({"u@essai", "autre@essai"}, l.Where(Function(x) x.UniqueID \ 10 = 8).OrderBy(Function(x) x.UniqueID).Select(Function(x) x.Mail))
        Assert.True(u.Delete(81))
        Assert.True(u.Delete(82))
        Assert.False(u.Existe(82))
        Assert.False(u.Charge(81))
    End Sub

    ' D12 : droits, dont Cherche
    <Fact>
    Public Sub Droits()
        Dim l As New C_dbDroits
        ' The table is emptied first so that the key given to a row saved without one is
        ' predictable: 92 after the row saved as 91.
        Assert.True(l.Delete())
        Assert.True(New C_dbDroit With {.Nom = "Lecture", .Description = "Voir"}.Sauve(91))
        Dim d As New C_dbDroit With {.Nom = "Ecriture", .Description = "Modifier"}
        Assert.True(d.Sauve())
        Assert.Equal(92, d.UniqueId)
        d.Description = "Tout modifier"
        Assert.True(d.Sauve())
        Dim c As New C_dbDroit
        Assert.True(c.Cherche(92))
        Assert.Equal(("Ecriture", "Tout modifier"), (c.Nom, c.Description))
        Assert.True(c.Charge(91))
        Assert.Equal("Lecture", c.Nom)
        Assert.True(l.Charge())
        Assert.Equal({91, 92}, l.Select(Function(x) x.UniqueId).OrderBy(Function(x) x))
        Assert.False(c.Existe(93))
        Assert.False(c.Cherche(93))
        Assert.True(l.Delete())
        Assert.False(l.Charge())
    End Sub

    ' D13 : sessions
    <Fact>
    Public Sub Sessions()
        ' The end date is fixed to whole seconds, so it compares exactly after the round trip.
        Dim Fin As New Date(2026, 3, 4, 5, 6, 7)
        For Each Id In {101, 102}
            Assert.True(New C_dbSession With {.UtilisateurID = Id - 20, .DateFin = Fin}.Sauve(Id))
        Next
        Dim s As New C_dbSession
        Assert.True(s.Charge(102))
        Assert.Equal((82, Fin), (s.UtilisateurID, s.DateFin))
        s.DateFin = Fin.AddDays(1)
        Assert.True(s.Sauve())
        Dim l As New C_dbSessions
        Assert.True(l.Charge())
        Assert.Equal({(101, 81, Fin), (102, 82, Fin.AddDays(1))}, l.Where(Function(x) x.UniqueID \ 10 = 10).Select(Function(x) (x.UniqueID, x.UtilisateurID, x.DateFin)))
        Assert.True(s.Delete(101))
        Assert.True(s.Delete(102))
        Assert.False(s.Existe(102))
        Assert.False(s.Charge(101))
    End Sub

    ' D14 : notifications
    <Fact>
    Public Sub Notifications()
        Dim n1 As New C_dbNotification With {.ProductID = "NOTIF-A", .Notification = 3}
        Dim n2 As New C_dbNotification With {.ProductID = "NOTIF-B", .Notification = 4, .Etat = True}
        Assert.True(n1.Sauve())
        Assert.True(n2.Sauve())
        ' The two notifications are saved one after the other and get consecutive keys.
        Assert.Equal(n1.UniqueID + 1, n2.UniqueID)
        Dim c As New C_dbNotification
        Assert.True(c.Charge(n2.UniqueID))
        Assert.Equal((n2.UniqueID, "NOTIF-B", 4, True), (c.UniqueID, c.ProductID, c.Notification, c.Etat))
        c.Etat = False
        Assert.True(c.Sauve())
        Dim l As New C_dbNotifications
        Assert.True(l.Charge())
        Assert.Equal({("NOTIF-A", False), ("NOTIF-B", False)}, l.Where(Function(x) x.ProductID.StartsWith("NOTIF")).OrderBy(Function(x) x.UniqueID).Select(Function(x) (x.ProductID, x.Etat)))
        Assert.True(c.Delete(n1.UniqueID))
        Assert.True(c.Delete(n2.UniqueID))
        Assert.False(c.Existe(n2.UniqueID))
        Assert.False(c.Charge(n1.UniqueID))
    End Sub

    ' D15 : journaux d'un produit, le plus recent d'abord, et purge des journaux de plus de N jours
    <Fact>
    Public Sub LogsProduit()
        Dim p As New C_dbProduit With {.UniqueID = "LOG-A"}
        Assert.True(New C_dbLogProduit(p, TypeLog.Config, "ancien") With {.Date = Now.AddDays(-10)}.Sauve())
        Assert.True(New C_dbLogProduit(p, TypeLog.Trap, "hier") With {.Date = Now.AddDays(-1)}.Sauve())
        ' No Date is set here, unlike the two rows above, and the test's expectations treat this
        ' entry as the most recent.
        Dim Dernier As New C_dbLogProduit(p, TypeLog.Erreur, "maintenant")
        Assert.True(Dernier.Sauve())
        Assert.True(New C_dbLogProduit With {.Type = TypeLog.Alarme, .Libelle = "produit"}.Sauve("LOG-B"))
        ' Sauve(product, element) ties the log to element 2; Charge("LOG-B") returns both logs,
        ' newest first, and Charge("LOG-B", 2) returns only this one.
        Assert.True(New C_dbLogProduit With {.Type = TypeLog.Alarme, .Libelle = "element"}.Sauve("LOG-B", 2))
        Dim l As New C_dbLogProduits
        Assert.True(l.Charge("LOG-A"))
        ' The list is newest first, and the Erreur type reads back with the label "Err".
        Assert.Equal({("maintenant", "Err"), ("hier", "Trap"), ("ancien", "Config")}, l.Select(Function(x) (x.Libelle, x.LibelleType)))
        Assert.True(l.Charge("LOG-B"))
        Assert.Equal({"element", "produit"}, l.Select(Function(x) x.Libelle))
        Assert.True(l.Charge("LOG-B", 2))
        Assert.Equal("element", l.Single().Libelle)
        Dim c As New C_dbLogProduit
        Assert.True(c.Charge(Dernier.UniqueID))
        Assert.Equal(("LOG-A", "maintenant", CInt(TypeLog.Erreur)), (c.ProduitID, c.Libelle, c.Type))
        c.Libelle = "corrige"
        Assert.True(c.Sauve())

        ' Purging logs older than 7 days removes only "ancien", which is 10 days old.
        Assert.True(l.Delete(7))
        Assert.True(l.Charge("LOG-A"))
        Assert.Equal({"corrige", "hier"}, l.Select(Function(x) x.Libelle))
        Assert.True(l.Delete("LOG-B", 2))
        Assert.True(l.Charge("LOG-B"))
        Assert.Equal("produit", l.Single().Libelle)
        Assert.True(l.Delete("LOG-B"))
        Assert.False(l.Charge("LOG-B"))
        Assert.True(l.Delete())
        Assert.False(l.Charge())
        Assert.False(c.Existe(Dernier.UniqueID))
    End Sub

    ' D16 : configurations enregistrees, blobs de plusieurs kilo-octets relus a l'identique ; une sans produit ni blob
    <Fact>
    Public Sub ConfigsProduit()
        ' A fixed seed gives the same 6000- and 9000-byte blobs on every run.
        Dim Hasard As New Random(16)
        Dim Blobs = {New Byte(5999) {}, New Byte(8999) {}}
        Hasard.NextBytes(Blobs(0))
        Hasard.NextBytes(Blobs(1))
        Dim c1 As New C_dbConfigProduit With {.ProductID = "CFG-A", .Description = "veille", .DateDownload = Now.AddHours(-1), .Data = Blobs(0), .Taille = 6000, .Hash = "AB"}
        Dim c2 As New C_dbConfigProduit With {.ProductID = "CFG-A", .Description = "jour", .DateDownload = Now, .Data = Blobs(1), .Taille = 9000, .Hash = "CD"}
        Assert.True(c1.Sauve())
        Assert.True(c2.Sauve())
        Dim l As New C_dbConfigProduits
        Assert.True(l.Charge("CFG-A"))
        ' Configs come back newest DateDownload first, so c2 ("jour") is at index 0.
        Assert.Equal({"jour", "veille"}, l.Select(Function(x) x.Description))
        Assert.Equal(Blobs(1), l(0).Data)
        Assert.Equal(Blobs(0), l(1).Data)
        Dim c As New C_dbConfigProduit
        Assert.True(c.Charge(c1.UniqueID))
        Assert.Equal(("CFG-A", 6000, "AB"), (c.ProductID, c.Taille, c.Hash))
        Assert.Equal(Blobs(0), c.Data)
        c.Data = Blobs(1)
        Assert.True(c.Sauve())
        ' Charge without a key reloads the object's own row, which now holds the second blob.
        Assert.True(c.Charge())
        Assert.Equal(Blobs(1), c.Data)
        Dim c3 As New C_dbConfigProduit With {.DateDownload = Now}
        Assert.True(c3.Sauve())
        ' Saving the same object twice must succeed even with no product and no blob.
        Assert.True(c3.Sauve())
        Assert.True(c.Delete(c1.UniqueID))
        Assert.False(c.Existe(c1.UniqueID))
        ' Une configuration sans blob (colonne Data NULL) se charge avec Data a Nothing
        Assert.True(Requete("INSERT INTO ConfigProduit (UniqueID, ProduitID, Description) VALUES (@p0, @p1, @p2)", 165, "CFG-A", "vide"))
        Assert.True(l.Charge("CFG-A"))
        ' c1 was deleted and c3 has no product, so only "jour" and the raw row remain for CFG-A.
        Assert.Equal({"jour", "vide"}, l.OrderBy(Function(x) x.Description).Select(Function(x) x.Description))
        Assert.Null(l.Single(Function(x) x.UniqueID = 165).Data)
        Assert.True(l.Delete())
        Assert.False(l.Charge("CFG-A"))
    End Sub

    ' D17 : preferences, valeurs par defaut et modifiees enregistrees puis relues propriete a propriete
    <Fact>
    Public Sub Preferences()
        ' Reflection collects every public property, so the round-trip checks cover properties the
        ' test never sets, including ones added later.
        Dim Valeurs = Function(x As C_dbPreference) GetType(C_dbPreference).GetProperties().Select(Function(pr) pr.GetValue(x)).ToList()
        Dim p As New C_dbPreference With {.Header = "Essai", .SnmpTimeOut = 3000, .bUtilisateur = True, .IpConflitBackColor = "255", .Auth = 2}
        Assert.True(p.Sauve(111))
        Dim c As New C_dbPreference
        Assert.True(c.Charge(111))
        Assert.Equal(Valeurs(p), Valeurs(c))
        ' The properties left unset keep the class defaults after saving and reloading.
        Assert.Equal((30, "public", "http://localhost/", "Essai", 2), (c.Discover, c.SnmpPublic, c.WebHost, c.Header, c.Auth))
        c.bFicLog = True
        c.Footer = "Pied"
        Assert.True(c.Sauve())
        ' p reloads row 111 and must now match c's changes.
        Assert.True(p.Charge())
        Assert.Equal(Valeurs(c), Valeurs(p))
        Assert.True(p.Delete())
        Assert.False(p.Existe(111))
        Assert.False(New C_dbPreference().Charge(111))
    End Sub

    ' D18 : preferences de trace d'un groupe
    <Fact>
    Public Sub PrefTraces()
        Dim p As New C_dbPreftrace(0)
        Assert.True(p.Sauve(121))
        Dim c As New C_dbPreftrace
        Assert.True(c.Charge(121))
        Assert.True(p.Compare(c))
        c.ShowRoaming = True
        c.HighThresholdColor = "255"
        Assert.True(c.Sauve())
        Assert.True(p.Charge())
        Assert.True(p.Compare(c))
        Assert.True(p.Delete(121))
        ' After Delete(121), Existe without a key is False for the current row.
        Assert.False(p.Existe())
        Assert.False(p.Charge(121))
        Assert.True(New C_dbPreftrace().Sauve(122))
        Assert.True(p.Delete(122))
    End Sub

    ' D19 : reglages d'alarme, par groupe et par categorie
    <Fact>
    Public Sub ConfigAlarmes()
        ' The third row is saved with Checked True and Visible False, as the check below confirms;
        ' the Poll row gets no value, and groups 131 and 132 are picked out by \ 10 = 13.
        Dim a = {New C_dbConfigAlarme(CategorieAlarme.Trace, TypeAlarme.HighThreshold, 131, True, True, -40),
                 New C_dbConfigAlarme(CategorieAlarme.Poll, TypeAlarme.NoReachable, 131, False, True),
                 New C_dbConfigAlarme(CategorieAlarme.Trace, TypeAlarme.LowThreshold, 132, True, False, -80)}
        Assert.All(a, Sub(x) Assert.True(x.Sauve()))
        Dim l As New C_dbConfigAlarmes
        Assert.True(l.Charge(131))
        Assert.Equal({"HighThreshold", "NoReachable"}, l.Select(Function(x) x.Type.ToString))
        ' Charge takes a CategorieAlarme to filter by category and an Integer to filter by group;
        ' both together return a single row.
        Assert.True(l.Charge(CategorieAlarme.Trace))
        Assert.Equal({-40, -80}, l.Where(Function(x) x.GroupeID \ 10 = 13).Select(Function(x) x.Value))
        Assert.True(l.Charge())
        Assert.Equal(3, l.Where(Function(x) x.GroupeID \ 10 = 13).Count)
        Assert.True(l.Charge(CategorieAlarme.Trace, 132))
        Assert.Equal((TypeAlarme.LowThreshold, True, False), (l.Single().Type, l.Single().Checked, l.Single().Visible))
        Dim c As New C_dbConfigAlarme
        Assert.True(c.Charge(a(1).UniqueID))
        Assert.Equal((131, CategorieAlarme.Poll, False), (c.GroupeID, c.Categorie, c.Checked))
        c.Checked = True
        Assert.True(c.Sauve())
        Assert.True(l.Charge(CategorieAlarme.Poll, 131))
        Assert.True(l.Single().Checked)
        ' Each alarm deletes itself through the key Sauve gave it.
        Assert.All(a, Sub(x) Assert.True(x.Delete()))
        Assert.False(c.Existe(a(2).UniqueID))
        Assert.False(l.Charge(131))
    End Sub

    ' D20 : interfaces du PC utilisees pour la decouverte
    <Fact>
    Public Sub Interfaces()
        Dim l As New C_dbInterfaces
        ' The table is emptied so that the later Charge sees only these two interfaces.
        Assert.True(l.Delete())
        Dim i1 As New C_dbInterface With {.Nom = "lo", .AdresseIP = IPAddress.Loopback, .Description = "Boucle", .Checked = True}
        Dim i2 As New C_dbInterface With {.Nom = "eth0", .AdresseIP = IPAddress.Parse("127.0.0.9")}
        Assert.True(i1.Sauve())
        Assert.True(i2.Sauve())
        Dim c As New C_dbInterface
        Assert.True(c.Charge(i1.UniqueId))
        Assert.Equal("lo(127.0.0.1)", c.ToString)
        Assert.True(c.Checked)
        c.AdresseIP = IPAddress.Parse("127.0.0.8")
        Assert.True(c.Sauve())
        Assert.True(c.Cherche(i1.UniqueId))
        Assert.Equal("127.0.0.8", c.AdresseIP.ToString)
        Assert.True(l.Charge())
        Assert.Equal({"lo(127.0.0.8)", "eth0(127.0.0.9)"}, l.OrderBy(Function(x) x.UniqueId).Select(Function(x) x.ToString))
        ' A key one past the last one saved does not exist.
        Assert.False(c.Existe(i2.UniqueId + 1))
        Assert.True(l.Delete())
        Assert.False(l.Charge())
    End Sub

    ' D21 : referentiels
    <Fact>
    Public Sub Referentiels()
        Dim r As New C_dbReferenciel With {.Libelle = "Ref", .Description = "Essai"}
        Assert.True(r.Sauve(141))
        Dim r2 As New C_dbReferenciel With {.Libelle = "Ref 2"}
        Assert.True(r2.Sauve())
        Assert.Equal(142, r2.UniqueID)
        r.Description = "Autre"
        Assert.True(r.Sauve())
        Dim c As New C_dbReferenciel
        Assert.True(c.Charge(141))
        Assert.Equal(("Ref", "Autre"), (c.Libelle, c.Description))
        Assert.True(c.Existe(142))
        Assert.False(c.Existe(143))
        Assert.False(c.Charge(143))
        ' Referentiels have no table-wide Delete, so they are removed with raw SQL.
        Assert.True(Requete("DELETE Referenciels WHERE UniqueID IN (@p0, @p1)", 141, 142))
    End Sub

    ' D22 : trace de marche du service (demarrage, arret, derniere mise a jour)
    <Fact>
    Public Sub Infos()
        Dim i As New C_dbInfos(151, "127.0.0.1")
        Assert.True(i.Sauve(151))
        ' Sauve(True) marks the service as running: the reload shows State True, a recent
        ' StartDate and the stop date still at its fixed initial value.
        Assert.True(i.Sauve(True))
        Dim c As New C_dbInfos
        Assert.True(c.Charge(151))
        Assert.Equal(("127.0.0.1", True, #1/1/1980#), (c.IPAddress, c.State, c.StopDate))
        Assert.True(c.StartDate > #1/1/2000#)
        ' Sauve(id, False) records the stop and SauveUpdate records the last update; the times are
        ' compared within one second because the stored values may not match the in-memory ones to
        ' the tick.
        Assert.True(c.Sauve(151, False))
        Assert.True(c.SauveUpdate(151))
        Assert.True(i.Charge())
        Assert.False(i.State)
        Assert.Equal(c.StopDate, i.StopDate, TimeSpan.FromSeconds(1))
        Assert.Equal(c.LastUpdate, i.LastUpdate, TimeSpan.FromSeconds(1))
        i.IPAddress = "127.0.0.2"
        Assert.True(i.Sauve())
        Assert.True(c.Charge())
        Assert.Equal("127.0.0.2", c.IPAddress)
        Assert.False(c.Existe(152))
        Assert.True(Requete("DELETE Infos WHERE UniqueID = @p0", 151))
    End Sub

    ' D9, D13, D15, D22 : une date NULL (ligne ecrite sans elle par un autre programme) se lit comme Nothing (Date.MinValue)
    <Fact>
    Public Sub DatesNulles()
        ' The raw inserts leave every date column NULL; each class must read these back as
        ' Date.MinValue, both in list loads and in single Charge.
        Assert.True(Requete("INSERT INTO Groupes (UniqueID, Libelle) VALUES (@p0, @p1)", 75, "Sans date"))
        Assert.True(Requete("INSERT INTO Sessions (UniqueID, UtilisateurID) VALUES (@p0, @p1)", 105, 81))
        Assert.True(Requete("INSERT INTO LogProduits (UniqueID, ProduitID, TypeLog) VALUES (@p0, @p1, @p2)", 195, "LOG-N", 1))
        Assert.True(Requete("INSERT INTO Infos (UniqueID, Etat) VALUES (@p0, @p1)", 155, 1))
        Dim Groupes As New C_dbGroupes, Sessions As New C_dbSessions, Logs As New C_dbLogProduits
        Assert.True(Groupes.Charge())
        Assert.True(Sessions.Charge())
        Assert.True(Logs.Charge("LOG-N"))
        Assert.Equal(Date.MinValue, Groupes.Single(Function(x) x.UniqueID = 75).DateCreation)
        Assert.Equal((Date.MinValue, Date.MinValue), (Sessions.Single(Function(x) x.UniqueID = 105).DateDebut, Logs.Single().Date))
        Assert.True(New C_dbGroupe().Charge(75))
        Assert.True(New C_dbSession().Charge(105))
        Assert.True(New C_dbLogProduit().Charge(195))
        Dim i As New C_dbInfos
        Assert.True(i.Charge(155))
        Assert.Equal((True, Date.MinValue, Date.MinValue), (i.State, i.StartDate, i.LastUpdate))
        ' One batch deletes all four rows.
        Assert.True(Requete("DELETE Groupes WHERE UniqueID = @p0; DELETE Sessions WHERE UniqueID = @p1; DELETE LogProduits WHERE UniqueID = @p2; DELETE Infos WHERE UniqueID = @p3", 75, 105, 195, 155))
    End Sub

    ' Chemins d'erreur : cles nulles refusees sans requete, groupe sans libelle, purge de 0 jour,
    ' configuration sans date, comptes d'etat sur une connexion fermee
    <Fact>
    Public Sub ErreursTables()
        Assert.False(New C_dbReseau().Charge(0))
        Assert.False(New C_dbLogProduit().Charge(0))
        Assert.False(New C_dbSession().Delete(0))
        Assert.False(New C_dbReseaux().Delete(""))
        Assert.False(New C_dbReseaux().Delete(0, 1))
        Assert.False(New C_dbLogProduits().Delete(0))
        Dim g As New C_dbGroupe With {.Libelle = "Groupe 76"}
        ' Group 76 still matches UniqueID \ 10 = 7; it is deleted at the end of this test.
        Assert.True(g.Sauve(76))
        g.Libelle = ""
        ' An empty Libelle is refused, and reloading shows the stored name unchanged.
        Assert.False(g.Sauve())
        Assert.True(g.Charge())
        Assert.Equal("Groupe 76", g.Libelle)
        Assert.True(g.Delete())
        ' A config without a download date is refused, so nothing is stored for CFG-E.
        Assert.False(New C_dbConfigProduit With {.ProductID = "CFG-E", .Data = {1}}.Sauve())
        Assert.False(New C_dbConfigProduits().Charge("CFG-E"))
        ' The shared connection is closed to make Refresh fail; the Finally block reopens it even
        ' if the assert fails, because later tests use the same connection.
        MaBaseSQL.Close()
        Try
            Assert.False(New C_Status().Refresh())
        Finally
            Assert.True(MaBaseSQL.Open())
        End Try
    End Sub

    ' D23 : statistiques sur les produits et fonctions enregistres, toutes et par groupe
    <Fact>
    Public Sub Statistiques()
        VideProduits()
        For Each Id In {161, 162}
            Assert.True(New C_dbGroupe With {.Libelle = "Stats " & Id}.Sauve(Id))
        Next
        ' Each flag combination falls into exactly one product count: STAT-1 is online, STAT-2
        ' new, STAT-3 has a changed config, and STAT-4, not detected, is unavailable.
        SauveProduit("STAT-1", 161, True, False, True, 2)
        SauveProduit("STAT-2", 161, True, True, True, 8, 1)
        SauveProduit("STAT-3", 161, True, False, False)
        SauveProduit("STAT-4", 162, False, False, True, 6, 3, 2)
        Dim s As New C_Stats
        s.Charge()
        Assert.Equal((1, 1, 1, 1), (s.Produit_EnLigne, s.Produit_Nouveau, s.Produit_ModifConfig, s.Produit_NonDispo))
        ' The all-groups totals are the sums of the two group results below, for example PA 3 = 2
        ' in group 161 + 1 in group 162.
        Assert.Equal((3, 1, 1, 1), (s.Fonction_PA, s.Fonction_Client, s.Fonction_Mesh, s.Fonction_AdHoc))
        s.Charge(161)
        Assert.Equal((1, 1, 1, 0), (s.Produit_EnLigne, s.Produit_Nouveau, s.Produit_ModifConfig, s.Produit_NonDispo))
        Assert.Equal((2, 1, 0, 0), (s.Fonction_PA, s.Fonction_Client, s.Fonction_Mesh, s.Fonction_AdHoc))
        s.Charge(162)
        Assert.Equal((0, 0, 0, 1), (s.Produit_EnLigne, s.Produit_Nouveau, s.Produit_ModifConfig, s.Produit_NonDispo))
        Assert.Equal((1, 0, 1, 1), (s.Fonction_PA, s.Fonction_Client, s.Fonction_Mesh, s.Fonction_AdHoc))
        VideProduits()
        s.Charge()
        ' After emptying, every count is zero.
        Assert.Equal((0, 0, 0, 0), (s.Produit_EnLigne, s.Produit_NonDispo, s.Fonction_PA, s.Fonction_Client))
        Assert.True(New C_dbGroupe().Delete(161))
        Assert.True(New C_dbGroupe().Delete(162))
    End Sub

    ' D24 : comptes d'etat sur la connexion de MaBaseSQL
    <Fact>
    Public Sub Status()
        VideProduits()
        SauveProduit("STATUS-1", 171, True, False, True)
        SauveProduit("STATUS-2", 171, False, False, True)
        SauveProduit("STATUS-3", 172, True, True, True)
        Dim s As New C_Status
        Assert.True(s.Refresh())
        ' Total counts every product and Detected only those saved with Detected True; group 171
        ' holds two products, one detected.
        Assert.Equal((3, 2), (s.Total, s.Detected))
        Assert.True(s.Refresh(171))
        Assert.Equal((2, 1), (s.Total, s.Detected))
        ' A group with no products gives zeros while Refresh still returns True.
        Assert.True(s.Refresh(179))
        Assert.Equal((0, 0), (s.Total, s.Detected))
        VideProduits()
    End Sub
End Class

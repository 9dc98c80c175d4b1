'----------------------------------------------------------------------------------------------------
'   Travaux d'AldaVia sans base : copies (Clone), comparaisons (Compare) et libelles des ressources
'----------------------------------------------------------------------------------------------------
Public Class AldaViaMemoireTests

    ''' <summary>
    ''' Builds a product with one element, one Wi-Fi function and one network, each child carrying
    ''' the product's UniqueID as ProduitID, so the clone tests can check that every level is
    ''' copied.
    ''' </summary>
    Private Shared Function ProduitRempli(UniqueID As String) As C_dbProduit
        Dim p As New C_dbProduit With {.UniqueID = UniqueID, .MacAddress = "02:47:00:00:00:01", .IpAddress = "127.0.0.2", .GroupeID = 1}
        p.Groupe.Libelle = "Atelier"
        Dim e As New C_dbElementPhys With {.UniqueID = 1, .ProduitID = UniqueID, .Index = 1, .Type = 1, .Name = "radio0"}
        e.Fonctions.Add(New C_dbFonction With {.UniqueID = 1, .ProduitID = UniqueID, .SSID = "Atelier", .Role = 2})
        p.Elements.Add(e)
        ' The product's function list holds the same instance as the element's list, so the graph
        ' that Clone walks has a shared node.
        p.Fonctions.Add(e.Fonctions(0))
        p.Reseaux.Add(New C_dbReseau With {.UniqueID = 1, .ProduitID = UniqueID, .Name = "lan", .AdresseIP = "127.0.0.2"})
        Return p
    End Function

    ' D4 : Clone d'un produit rempli en memoire, graphe separe ; libelle d'un produit sans description
    <Fact>
    Public Sub ClonerProduit()
        Dim p = ProduitRempli("024700000001")
        Dim c = CType(p.Clone(), C_dbProduit)
        Assert.Equal("024700000001", c.UniqueID)
        Assert.Equal("Atelier", c.Groupe.Libelle)
        Assert.Equal("radio0", c.Elements(0).Name)
        Assert.Equal("Atelier", c.Elements(0).Fonctions(0).SSID)
        Assert.Equal("127.0.0.2", c.Reseaux(0).AdresseIP)
        ' With no description set, ToString gives the bracketed IP followed by a space.
        Assert.Equal("[127.0.0.2] ", c.ToString())
        ' The clone's SSID is changed and the original's is then read: this proves the function
        ' objects were copied, not shared.
        c.Elements(0).Fonctions(0).SSID = "Autre"
        Assert.Equal("Atelier", p.Elements(0).Fonctions(0).SSID)
    End Sub

    ' D5 : Clone d'une liste de produits
    <Fact>
    Public Sub ClonerProduits()
        Dim l As New C_dbProduits From {ProduitRempli("024700000001"), ProduitRempli("024E00000001")}
        Dim c = CType(l.Clone(), C_dbProduits)
        Assert.Equal({"024700000001", "024E00000001"}, c.Select(Function(x) x.UniqueID))
        ' The same check at list level: the second clone's element is a separate object from the
        ' one in the source list.
        c(1).Elements(0).Name = "radio1"
        Assert.Equal("radio0", l(1).Elements(0).Name)
    End Sub

    ' D6/D7 : Clone des listes d'elements et de leurs vues
    <Fact>
    Public Sub ClonerListesElements()
        Dim Radios As New C_dbElementsRadio From {New C_dbElementRadio With {.Canal = 6}}
        Dim Copie = CType(Radios.Clone(), C_dbElementsRadio)
        ' Canal 6 in the source must stay 6 after the copy is set to 11.
        Copie(0).Canal = 11
        Assert.Equal(6, Radios(0).Canal)
        Assert.Single(CType(New C_dbElementsReseau From {New C_dbElementReseau}.Clone(), C_dbElementsReseau))
        Assert.Single(CType(New C_dbElementsCellulaire From {New C_dbElementCellulaire}.Clone(), C_dbElementsCellulaire))
    End Sub

    ' D17 : preferences, copie et comparaison champ a champ
    <Fact>
    Public Sub PreferenceCloneCompare()
        Dim p As New C_dbPreference
        Dim c = CType(p.Clone(), C_dbPreference)
        ' A fresh clone compares equal field by field; a change to one field such as Header makes
        ' Compare return False.
        Assert.True(p.Compare(c))
        c.Header = "Autre"
        Assert.False(p.Compare(c))
        ' Header's default value, set with no database read.
        Assert.Equal("Supervision des produits réseau", p.Header)
    End Sub

    ' D18 : preferences de trace, copie profonde et comparaison
    <Fact>
    Public Sub PreftraceCloneCompare()
        Dim p As New C_dbPreftrace With {.GroupeID = 2, .ChartBackColor = "Black", .ShowAlarmes = True}
        Dim c = CType(p.Clone(), C_dbPreftrace)
        Assert.True(p.Compare(c))
        c.GroupeID = 3
        Assert.False(p.Compare(c))
        ' Comparing with an object of the other preference type returns False rather than
        ' throwing.
        Assert.False(p.Compare(New C_dbPreference))
    End Sub

    ' Libelles lus dans DalRM (AldaVia) et LocRM (ProduitReseau)
    <Fact>
    Public Sub Libelles()
        ' Role codes 2, 8, 6 and 1 map to their labels; an unknown code such as 99 gives an empty
        ' string.
        Assert.Equal({"Point d'accès", "Point d'accès isolé", "Mesh", "Client", ""},
                     {2, 8, 6, 1, 99}.Select(Function(r) New C_dbFonction With {.Role = r}.LibelleRole))
        ' Role 2 with bIsolating set takes the same label as role 8.
        Assert.Equal("Point d'accès isolé", New C_dbFonction With {.Role = 2, .bIsolating = True}.LibelleRole)
        Assert.Equal("Aucune", New C_dbFonction With {.Securite = 1}.LibelleSecurity)
        ' The association label follows the role: singular for one client, plural for three,
        ' "pairs" for role 6, and empty for role 1.
        Assert.Equal({"1 client", "3 clients", "2 pairs", ""},
                     {(2, 1), (8, 3), (6, 2), (1, 3)}.Select(Function(t) New C_dbFonction With {.Role = t.Item1, .Association = t.Item2}.LibelleAssociation))
        ' The status label depends on Type: type 1 reads as disabled or enabled, type 2 as
        ' disconnected or connected, for Status 0 and 1.
        Assert.Equal({"Désactivé", "Activé", "Déconnecté", "Connecté"},
                     {(1, 0), (1, 1), (2, 0), (2, 1)}.Select(Function(t) New C_dbElementPhys With {.Type = t.Item1, .Status = t.Item2}.LibelleStatus))
        Assert.Equal({"Activé", "Désactivé"}, {1, 0}.Select(Function(s) New C_dbReseau With {.Status = s}.LibelleStatus))
        ' Mode 0 is not a known mode and gives an empty label.
        Assert.Equal({"Statique", "Dhcp", ""}, {1, 2, 0}.Select(Function(m) New C_dbReseau With {.Mode = m}.LibelleMode))
    End Sub
End Class

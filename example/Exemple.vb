'----------------------------------------------------------------------------------------------------
'   Exemple : le back end appele comme le ferait le frontal. Connexion a la base, decouverte UDAP,
'   lecture SNMP de chaque produit, enregistrement, puis relecture de la base et statistiques.
'   Example.exe <serveur SQL> <base> <utilisateur> <mot de passe> <adresse de diffusion> [IP locale]
'----------------------------------------------------------------------------------------------------
Module Exemple

    ''' <summary>
    ''' Main runs the whole chain in a fixed order: connect, make sure group 1 exists, discover,
    ''' read and save each product, then reload from the database and print statistics. Exit code 2
    ''' means fewer than five arguments, and exit code 1 means the connection did not reach the Open
    ''' state.
    ''' </summary>
    Sub Main(ByVal Args As String())
        If Args.Length < 5 Then
            Console.WriteLine("Example.exe <serveur SQL> <base> <utilisateur> <mot de passe> <adresse de diffusion> [IP locale]")
            Environment.Exit(2)
        End If
        ' The handler is attached before GetExpressDB is called, so a Connected event raised
        ' during that call is printed.
        AddHandler MaBaseSQL.Connected, Sub(Ok, Msg) Console.WriteLine("Base {0} : connectee = {1} {2}", Args(1), Ok, Msg)
        If MaBaseSQL.GetExpressDB(Args(0), Args(1), Args(2), Args(3)).State <> ConnectionState.Open Then Environment.Exit(1)
        ' Les produits sont ranges dans le groupe 1
        Dim Groupe As New C_dbGroupe With {.Libelle = "Defaut", .DateCreation = Now}
        ' Group 1 is created only if it is missing, because every product saved below gets
        ' GroupeID 1. Running the program again keeps the existing group.
        If Not Groupe.Existe(1) Then Groupe.Sauve(1)

        Dim Produits As New C_Produits With {.AdresseBroadcast = Net.IPAddress.Parse(Args(4)), .TimeOutDiscover = 1000}
        Console.WriteLine("Decouverte : {0} produit(s)", Produits.Discover(Net.IPAddress.Parse(If(Args.Length > 5, Args(5), "127.0.0.1"))))
        Dim UnSnmp As New C_Snmp With {.Comunity_Read = "public", .Comunity_Write = "private"}
        For Each p As C_Produit In Produits
            ' All three reads run before Sauve, which copies the product, its elements and its
            ' functions into database records.
            p.GetAllInfos(UnSnmp, 2, 2000, 1)
            p.GetElements(UnSnmp, 2, 2000, 1)
            p.GetFonctions(UnSnmp, 2, 2000, 1, p.IpAddress.ToString, p.Gamme)
            Sauve(p)
        Next

        Dim Base As New C_dbProduits
        Base.Charge(True)
        ' The loops walk product, then elements, then functions, following the links that Sauve
        ' created through UniqueID and ElementID.
        For Each p As C_dbProduit In Base
            Console.WriteLine("{0} {1} {2} {3}_{4}_{5} gamme {6} code {7} groupe {8}", p.UniqueID, p.IpAddress, p.Description, p.FirmwareName, p.FirmwareId, p.FirmwareVersion, p.Gamme, p.ProductCode, p.LibelleGroupe)
            For Each e As C_dbElementPhys In p.Elements
                Console.WriteLine("  element {0} {1} {2} {3} {4}", e.Index, e.Name, e.LibelleType, e.AdresseMAC, e.LibelleStatus)
                For Each f As C_dbFonction In e.Fonctions
                    Console.WriteLine("    fonction {0} {1} {2} canal {3} {4} {5}", f.Index, f.SSID, f.LibelleRole, f.Canal, f.BSSID, f.LibelleAssociation)
                Next
            Next
        Next
        Dim Stats As New C_Stats
        Stats.Charge()
        Console.WriteLine("Produits en ligne {0}, non disponibles {1}, nouveaux {2} ; fonctions PA {3}, clients {4}, mesh {5}",
                          Stats.Produit_EnLigne, Stats.Produit_NonDispo, Stats.Produit_Nouveau, Stats.Fonction_PA, Stats.Fonction_Client, Stats.Fonction_Mesh)
    End Sub

    ' Enregistre un produit lu, ses elements puis ses fonctions (rattachees a l'element de leur index)
    Private Sub Sauve(ByVal p As C_Produit)
        ' A Serial or Hash of Nothing is saved as an empty string. Every saved product is marked
        ' detected and new, and its discovery and last-detection dates are both set to now.
        Dim dbp As New C_dbProduit With {.UniqueID = p.UniqueID, .MacAddress = p.MacAddress, .Serial = If(p.Serial, ""),
            .IpAddress = p.IpAddress.ToString, .IpGateway = p.IpGateway.ToString, .IpMask = p.IpMask.ToString, .IsDhcpEnable = p.IsDhcpEnable,
            .IpInterface = p.IpLocal.ToString, .FirmwareName = p.FirmwareName, .FirmwareId = p.FirmwareId, .FirmwareVersion = p.FirmwareVersion,
            .FirmwareExt = p.Extension, .Description = p.Location, .ProductCode = p.ProductCode, .StandardNdm = p.StandardNdm,
            .CanUdap = p.CanUdap, .CanSnmp = p.CanSnmp, .Gamme = p.Gamme, .Detected = True, .bNew = True, .GroupeID = 1,
            .ConfigHash = If(p.Hash, ""), .DateDecouverte = Now, .DateLastDetected = Now}
        dbp.Sauve(p.UniqueID)
        For Each e As C_ElementPhys In p.Elements
            Dim dbe As New C_dbElementPhys With {.Type = e.Type, .Name = e.Name, .Libelle = If(e.Label, ""), .Status = e.Status, .Canal = e.Canal,
                .Mode = e.Mode, .Speed = e.Speed, .Mtu = e.Mtu, .AdresseMAC = If(e.AdresseMAC, ""), .IfIndex = e.IfIndex}
            ' This save must come before the functions are built, since each function takes
            ' dbe.UniqueID as its ElementID.
            dbe.Sauve(p.UniqueID, e.Index)
            ' A function is attached to the element whose Index equals its EltPhy, so element 2
            ' receives the functions with EltPhy = 2. A function whose EltPhy matches no element
            ' is not saved.
            For Each f As C_Fonction In p.Fonctions.Where(Function(x) x.EltPhy = e.Index)
                Dim dbf As New C_dbFonction With {.ElementID = dbe.UniqueID, .Gamme = p.Gamme, .Role = f.Role, .bIsolating = f.bIsolating,
                    .SSID = f.SSID, .BSSID = f.BSSID, .Canal = f.Canal, .Securite = f.SecurityMode, .Band = f.Band, .Association = f.Association,
                    .SignaldBm = f.SignaldBm, .SignalPrct = f.SignalPrct, .ifIndex = f.ifIndex}
                dbf.Sauve(p.UniqueID, f.Index)
            Next
        Next
    End Sub

End Module

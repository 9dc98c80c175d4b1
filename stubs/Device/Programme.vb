'----------------------------------------------------------------------------------------------------
'   Stand-in des produits reseau (Device) : lance un agent par fichier de donnees.
'   Ligne de commande : Device.exe [fichier|dossier ...]  (par defaut le dossier data/ du programme)
'----------------------------------------------------------------------------------------------------
Module Programme
    Sub Main(ByVal Args As String())
        Dim Chemins As String() = If(Args.Length > 0, Args, {IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")})
        Dim Produits As New C_Device
        Produits.Start(Chemins)
        For Each p In Produits.Produits
            Console.WriteLine("{0} : SNMP v1/v2c sur {1}:161 (lecture {2}, ecriture {3})", p.Champ("nom"), p.Adresse, p.Lecture, p.Ecriture)
        Next
        Console.WriteLine("UDAP sur 0.0.0.0:17784 pour tous")
        Console.WriteLine("Ctrl+C pour arreter")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

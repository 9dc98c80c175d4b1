'----------------------------------------------------------------------------------------------------
'   Stand-in des produits reseau (Device) : l'ensemble des produits simules, chacun sur sa propre
'   adresse de bouclage, avec leur repondeur UDAP commun (0.0.0.0:17784). Demarrable dans le
'   processus des tests (Start / Stop).
'----------------------------------------------------------------------------------------------------
Public Class C_Device
    Private ReadOnly _produits As New List(Of C_ProduitSimule)
    Private _udap As C_RepondeurUdap

    Public ReadOnly Property Produits As List(Of C_ProduitSimule)
        Get
            Return _produits
        End Get
    End Property

    ' Produit servi a l'adresse donnee ("127.0.0.2"), Nothing sinon
    Public Function Produit(ByVal Adresse As String) As C_ProduitSimule
        Return _produits.FirstOrDefault(Function(p) p.Adresse.ToString = Adresse)
    End Function

    ' Charge chaque fichier de donnees (un dossier vaut tous ses *.txt) et demarre les agents
    Public Sub Start(ByVal ParamArray Chemins As String())
        For Each Chemin In Chemins
            Dim Fichiers As String() = If(IO.Directory.Exists(Chemin), IO.Directory.GetFiles(Chemin, "*.txt"), {Chemin})
            For Each f In Fichiers.OrderBy(Function(x) x)
                Dim p As New C_ProduitSimule(f)
                p.Start()
                _produits.Add(p)
            Next
        Next
        If _udap Is Nothing Then _udap = New C_RepondeurUdap(_produits) : _udap.Start()
    End Sub

    Public Sub [Stop]()
        If _udap IsNot Nothing Then _udap.Stop() : _udap = Nothing
        For Each p In _produits
            p.Stop()
        Next
        _produits.Clear()
    End Sub
End Class

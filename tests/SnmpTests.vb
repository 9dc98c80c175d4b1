'----------------------------------------------------------------------------------------------------
'   Travaux S1-S8 de C_Snmp contre le stand-in Device ("g" en 127.0.0.2, "n" en 127.0.0.3), puis les
'   regles et chemins d'erreur dont ils dependent.
'----------------------------------------------------------------------------------------------------
<Collection("Device")>
Public Class SnmpTests
    Private Const G As String = "127.0.0.2"
    Private Const N As String = "127.0.0.3"
    Private Const E As String = "1.3.6.1.4.1.28097."
    Private ReadOnly Produits As C_Device
    Private ReadOnly Snmp As New C_Snmp With {.Comunity_Read = "public", .Comunity_Write = "private"}

    Public Sub New(ByVal Fixture As DeviceFixture)
        Produits = Fixture.Produits
    End Sub

    ' Attend (sans jamais mesurer le temps) que le rappel asynchrone ait pose Status
    Private Sub Attend(ByVal Status As Boolean)
        For i = 1 To 200
            If Snmp.Erreur.Status = Status Then Exit For
            Threading.Thread.Sleep(50)
        Next
    End Sub

    ' S1 : un OID, en v1 puis en v2c (octets non imprimables en hexa, entier negatif)
    <Fact>
    Public Sub GetSnmp_OneOid()
        Assert.True(Snmp.GetSnmp(N, E & "2.1.0", 1, 2000, 1))
        Assert.Equal("02 4E 00 00 00 01", Snmp.Result(0).Value.ToString)
        Assert.True(Snmp.GetSnmp(G, E & "1.1.2.4", 2, 2000, 1))
        Assert.Equal("-58", Snmp.Result(0).Value.ToString)
    End Sub

    ' S2 : plusieurs OID dans une requete, rendus dans l'ordre demande
    <Fact>
    Public Sub GetMultipleSnmp_SeveralOids()
        Dim r = Snmp.GetMultipleSnmp(G, {"1.3.6.1.2.1.1.1.0", E & "3.0", E & "1.5.3.0", "1.3.6.1.2.1.2.2.1.3.1"}, 2, 2000, 1)
        Assert.Equal({"StandG_1003_2.4.1_UTL2", "3", "255.0.0.0", "188"}, r.Select(Function(v) v.Value.ToString))
        Assert.Same(r, Snmp.Result)
    End Sub

    ' S3 : lecture asynchrone, le rappel remplit Result et efface Erreur.Status
    <Fact>
    Public Sub GetSmnpAsync_CallbackFillsResult()
        Snmp.Erreur.Status = True
        Snmp.GetSmnpAsync(N, E & "12.0", 1, 2000, 1)
        Attend(False)
        Assert.False(Snmp.Erreur.Status)
        Assert.Equal("51024017", Snmp.Result(0).Value.ToString)
        Assert.Equal(N, Snmp.HostAddress)
    End Sub

    ' S4 : SET v2c avec la communaute d'ecriture, puis relecture
    <Fact>
    Public Sub SetSnmp_WritesValue()
        Assert.True(Snmp.SetSnmp(N, New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(E & "1.2.9.0"), New SnmpSharpNet.Integer32(45)), 2, 2000, 1))
        Assert.Equal("45", Produits.Produit(N).Valeur(E & "1.2.9.0").ToString)
        Assert.True(Snmp.GetSnmp(N, E & "1.2.9.0", 2, 2000, 1))
        Assert.Equal("45", Snmp.Result(0).Value.ToString)
    End Sub

    ' S5 : commandes ; "g" enchaine sauvegarde, application et reset, "n" pas de reset
    <Fact>
    Public Sub Commands_SeenInDevice()
        Dim pg = Produits.Produit(G)
        Dim pn = Produits.Produit(N)
        For Each Id In {"1.2.1.0", "1.2.5.0", "1.2.6.0"}
            pg.Valeur(E & Id) = New SnmpSharpNet.Integer32(0)
            pn.Valeur(E & Id) = New SnmpSharpNet.Integer32(0)
        Next
        Assert.True(Snmp.SetSysLocation(G, "Hall B", 2, 2000, 1, "g"))
        Assert.Equal({"Hall B", "1", "1", "2"}, {"1.3.6.1.2.1.1.6.0", E & "1.2.1.0", E & "1.2.5.0", E & "1.2.6.0"}.Select(Function(o) pg.Valeur(o).ToString))
        Assert.True(Snmp.SetSSID(G, "Atelier-Neuf", 2, 2000, 1, "g"))
        Assert.Equal("Atelier-Neuf", pg.Valeur(E & "1.1.1.1").ToString)
        Assert.True(Snmp.SaveConfig(N, 2, 2000, 1, "n"))
        Assert.Equal({"0", "1", "0"}, {"1.2.1.0", "1.2.5.0", "1.2.6.0"}.Select(Function(o) pn.Valeur(E & o).ToString))
        Assert.True(Snmp.ApplyConfig(N, 2, 2000, 1, "n"))
        Assert.Equal({"0", "1", "2"}, {"1.2.1.0", "1.2.5.0", "1.2.6.0"}.Select(Function(o) pn.Valeur(E & o).ToString))
        pn.Valeur(E & "1.2.5.0") = New SnmpSharpNet.Integer32(0)
        pn.Valeur(E & "1.2.6.0") = New SnmpSharpNet.Integer32(0)
        Assert.True(Snmp.SaveAndApplyConfig(N, 2, 2000, 1, "n"))
        Assert.Equal({"0", "1", "2"}, {"1.2.1.0", "1.2.5.0", "1.2.6.0"}.Select(Function(o) pn.Valeur(E & o).ToString))
    End Sub

    ' S6 : table par GetBulk (plusieurs passes), lignes cle d'instance, colonnes par numero
    <Fact>
    Public Sub GetTable_BulkWalk()
        Dim Cols As New List(Of UInteger)
        Dim Lignes As New Dictionary(Of String, Dictionary(Of UInteger, SnmpSharpNet.AsnType))
        Assert.True(Snmp.GetTable(N, E & "7.9.1", Cols, Lignes, 5))
        Assert.Equal(Enumerable.Range(1, 8).Select(Function(c) CUInt(c)), Cols)
        Assert.Equal({"1", "2", "3"}, Lignes.Keys)
        Assert.Equal("02 10 00 00 02 01", Lignes("3")(2).ToString)
        Assert.Equal("-67", Lignes("2")(6).ToString)
    End Sub

    ' S7 : table colonne par colonne (GetNext), tab(colonne, ligne)
    <Fact>
    Public Sub GetAllTable_ColumnWalk()
        Dim Tab As String(,) = Nothing
        Dim Lignes As Integer
        Assert.True(Snmp.GetAllTable(G, E & "1.1.3.1.1.1", Tab, Lignes, 4))
        Assert.Equal(3, Lignes)
        Assert.Equal({"02 10 00 00 00 01", "02 10 00 00 00 02", "02 10 00 00 00 03"}, {Tab(1, 1), Tab(1, 2), Tab(1, 3)})
        Assert.Equal({"80", "65", "38"}, {Tab(4, 1), Tab(4, 2), Tab(4, 3)})
    End Sub

    ' S8 : tables lues par leur colonne d'index puis un seul GET
    <Fact>
    Public Sub QuickTables_ByIndexColumn()
        Dim Tab As String(,) = Nothing
        Dim Lignes As Integer
        Assert.True(Snmp.GetQuickTable(N, E & "7.2.1", Tab, Lignes, 21, 2000, 1))
        Assert.Equal(4, Lignes)
        Assert.Equal({"3", "Dorsale", "02 4E 00 00 07 01", "-61", "6"}, {Tab(1, 3), Tab(2, 3), Tab(13, 3), Tab(16, 3), Tab(21, 3)})
        Assert.Equal("Null", Tab(21, 4))
        Assert.True(Snmp.GetAssocTable(N, E & "8.3.5.1", Tab, Lignes, 15, 2000, 1))
        Assert.Equal({"Maille-Ligne", "Maille-Test"}, {Tab(4, 1), Tab(4, 2)})
        Dim Cellules As TableSnmp(,) = Nothing
        Assert.True(Snmp.GetOidTable(N, E & "8.2.1.1", Cellules, Lignes, 8, 2000, 1, "2"))
        Assert.Equal(2, Lignes)
        Assert.Equal(E & "8.2.1.1.8.2", Cellules(8, 2).Oid)
        Assert.Equal("11", Cellules(8, 2).Valeur)

        ' Le GET des cellules reste sans reponse a temps : echec, pas un succes
        Dim Lente As New SnmpSharpNet.Oid(E & "7.9.1.5.2")
        Produits.Produit(N).Lectures(Lente) = Function(Id, v)
                                                  Threading.Thread.Sleep(600)
                                                  Return v
                                              End Function
        Try
            Assert.False(Snmp.GetQuickTable(N, E & "7.9.1", Tab, Lignes, 8, 300, 0))
            Assert.False(Snmp.GetAssocTable(N, E & "7.9.1", Tab, Lignes, 8, 300, 0))
            Assert.False(Snmp.GetOidTable(N, E & "7.9.1", Cellules, Lignes, 8, 300, 0))
        Finally
            Produits.Produit(N).Lectures.Remove(Lente)
        End Try
    End Sub

    ' Index de ligne texte : la valeur "lan" de la colonne d'index devient l'instance 3.108.97.110
    <Fact>
    Public Sub StringRowIndex()
        Dim Tab As String(,) = Nothing
        Dim Lignes As Integer
        Assert.True(Snmp.GetQuickTable(N, E & "8.1.1.1", Tab, Lignes, 11, 2000, 1))
        Assert.Equal({"lan", "127.0.0.3", "255.0.0.0", "wan", "2"}, {Tab(1, 1), Tab(4, 1), Tab(5, 1), Tab(1, 2), Tab(3, 2)})
        Dim Cols As New List(Of UInteger)
        Dim Par As New Dictionary(Of String, Dictionary(Of UInteger, SnmpSharpNet.AsnType))
        Assert.True(Snmp.GetTable(N, E & "8.1.1.1", Cols, Par, 10))
        Assert.Equal({"3.108.97.110", "3.119.97.110"}, Par.Keys)
    End Sub

    ' Statut d'erreur et instance ou objet absent : noSuchName en v1, noSuchInstance/noSuchObject en v2c, mauvais type au SET
    <Fact>
    Public Sub ErrorStatusAndMissingInstance()
        Assert.False(Snmp.GetSnmp(N, E & "2.1.1", 1, 2000, 1))
        Assert.Equal("Error in SNMP reply. Error 2 index 1", Snmp.Erreur.Description)
        Assert.False(Snmp.GetSnmp(N, E & "2.1.1", 2, 2000, 1))
        Assert.Equal("SNMP No-Such-Instance", Snmp.Erreur.Description)
        Assert.False(Snmp.GetSnmp(N, E & "98.0", 2, 2000, 1))
        Assert.Equal("SNMP No-Such-Object", Snmp.Erreur.Description)
        Assert.Null(Snmp.GetMultipleSnmp(N, {E & "98.0", E & "3.0"}, 2, 2000, 1))
        Assert.Null(Snmp.GetMultipleSnmp(N, {E & "3.0", E & "3.1"}, 1, 2000, 1))
        Assert.False(Snmp.SetSnmp(N, New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(E & "3.0"), New SnmpSharpNet.OctetString("50")), 2, 2000, 1))
        Assert.Equal("SNMP agent returned ErrorStatus 7 on index 1", Snmp.Erreur.Description)
    End Sub

    ' Aucun agent a l'adresse : delai depasse, en synchrone comme en asynchrone
    <Fact>
    Public Sub Timeout_NoAgent()
        Assert.False(Snmp.GetSnmp("127.0.0.9", "1.3.6.1.2.1.1.1.0", 2, 300, 0))
        Assert.Contains("timed out", Snmp.Erreur.Description)
        Snmp.Erreur.Status = False
        Snmp.GetSmnpAsync("127.0.0.9", "1.3.6.1.2.1.1.1.0", 2, 300, 0)
        Attend(True)
        Assert.Equal("No response received from SNMP agent", Snmp.Erreur.Description)
    End Sub
End Class

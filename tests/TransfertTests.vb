'----------------------------------------------------------------------------------------------------
'   Travail S9 de C_Snmp : transfert de configuration (Upload, Download et leurs evenements) avec le
'   produit "n" du stand-in Device (127.0.0.3, blocs de 512 octets), aussi quand la taille de bloc ne se
'   lit pas, puis l'echec sur empreinte fausse.
'----------------------------------------------------------------------------------------------------
<Collection("Device")>
Public Class TransfertTests
    Private Const N As String = "127.0.0.3"
    Private ReadOnly Snmp As New C_Snmp With {.Comunity_Read = "public", .Comunity_Write = "private"}
    Private ReadOnly Evenements As New List(Of String)
    Private ReadOnly Produits As C_Device

    Public Sub New(ByVal Fixture As DeviceFixture)
        Produits = Fixture.Produits
        AddHandler Snmp.Connected, Sub(Total) Evenements.Add("Connected " & Total)
        AddHandler Snmp.Transferring, Sub(Fait, Total) Evenements.Add(Fait & "/" & Total)
        AddHandler Snmp.TransferFailed, Sub(Message) Evenements.Add("Failed " & Message)
        AddHandler Snmp.TransferFinished, Sub() Evenements.Add("Finished")
    End Sub

    ' Evenements leves depuis le dernier appel
    Private Function Vus() As String()
        Dim r As String() = Evenements.ToArray
        Evenements.Clear()
        Return r
    End Function

    ' S9 : un fichier de 3 blocs envoye puis relu a l'identique ; puis 1024 octets (2 blocs pleins et un vide)
    <Fact>
    Public Sub UploadDownload_RoundTrip()
        Dim Donnees(1299) As Byte
        Dim Hasard As New Random(9)
        Hasard.NextBytes(Donnees)
        Dim Fichier As String = IO.Path.GetTempFileName
        IO.File.WriteAllBytes(Fichier, Donnees)
        Assert.True(Snmp.Upload(N, Fichier, 2, 2000, 1))
        IO.File.Delete(Fichier)
        Assert.Equal({"Connected 1300", "512/1300", "1024/1300", "Finished"}, Vus())
        Dim Lu As Byte() = Nothing
        Dim Empreinte As String = Nothing
        Assert.True(Snmp.Download(N, Lu, Empreinte, 2, 2000, 1))
        Assert.Equal(Donnees, Lu)
        Assert.Equal({"Connected 14000", "512/14000", "1024/14000", "1536/14000", "Finished"}, Vus())

        Assert.True(Snmp.Upload(N, Donnees, 1024, 2, 2000, 1))
        Assert.Equal({"Connected 1024", "512/1024", "1024/1024", "Finished"}, Vus())
        Assert.True(Snmp.Download(N, Lu, Empreinte, 2, 2000, 1))
        Assert.Equal(Donnees.Take(1024), Lu)
        Assert.Equal(Snmp.PrintByteArray(Security.Cryptography.MD5.Create().ComputeHash(Lu)), Empreinte)

        ' Taille de bloc illisible : les blocs gardent la taille BlockSize
        Dim Taille As New SnmpSharpNet.Oid(C_Snmp.OID_TRANSFERT_SIZE)
        Produits.Produit(N).Lectures(Taille) = Function(Id, v) Nothing
        Snmp.BlockSize = 512
        Vus()
        Try
            Assert.True(Snmp.Upload(N, Donnees, 1300, 2, 2000, 1))
            Assert.True(Snmp.Download(N, Lu, Empreinte, 2, 2000, 1))
            Assert.Equal(Donnees, Lu)
            Assert.Equal({"Connected 1300", "512/1300", "1024/1300", "Finished", "Connected 14000", "512/14000", "1024/14000", "1536/14000", "Finished"}, Vus())
        Finally
            Produits.Produit(N).Lectures.Remove(Taille)
        End Try
    End Sub

    ' Empreinte fausse : un autre client la reecrit apres le premier bloc, le produit refuse le dernier
    <Fact>
    Public Sub Upload_WrongHash_Fails()
        Dim Autre As New C_Snmp With {.Comunity_Write = "private"}
        AddHandler Snmp.Transferring, Sub(Fait, Total) Autre.SetSnmp(N, New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(C_Snmp.OID_TRANSFERT_HASH), New SnmpSharpNet.OctetString(New String("0"c, 32))), 2, 2000, 1)
        Assert.False(Snmp.Upload(N, New Byte(599) {}, 600, 2, 2000, 1))
        Assert.Equal({"Connected 600", "512/600", "Failed SNMP agent returned ErrorStatus 5 on index 1"}, Vus())
    End Sub
End Class

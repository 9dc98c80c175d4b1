'----------------------------------------------------------------------------------------------------
'   D1-D3 : ouverture ou creation de la base (C_dbLocal), schema, aides SQL de MaBaseSQL, contre le
'   stand-in SQL Server demarre par BaseFixture.
'----------------------------------------------------------------------------------------------------
<Collection("Device")>
Public Class BaseTests
    Private ReadOnly Base As BaseFixture
    ''' <summary>
    ''' The 18 tables expected after creation; the same list checks that CreateAllTables restores
    ''' every table.
    ''' </summary>
    Private Shared ReadOnly Tables As String() = {"Produits", "Elements", "Fonctions", "Groupes", "Referenciels", "LogProduits", "ConfigProduit",
        "Notification", "Interfaces", "Preferences", "PrefTraces", "ConfigAlarmes", "Utilisateurs", "Droits", "Sessions", "Reseaux", "Traps", "Infos"}

    ''' <summary>
    ''' xUnit passes the collection-wide fixture, so BaseTests and ProduitTests share one server and
    ''' one Backend database.
    ''' </summary>
    Public Sub New(ByVal Fixture As BaseFixture)
        Base = Fixture
    End Sub

    ' D1 : la premiere connexion a cree la base et ses 18 tables ; la seconde ouvre sans rien creer ;
    ' un mauvais mot de passe donne Connected(False, message)
    <Fact>
    Public Sub OuvrirOuCreerLaBase()
        ' Distinct keeps the first occurrence of each event, so events repeated during creation
        ' still match this order.
        Assert.Equal({"CreatingDatabase", "CreatingTables", "Connected True"}, Base.Evenements.Distinct())
        Assert.Contains("Initial Catalog=Backend;", MaConnectionString)
        Assert.Equal(ConnectionState.Open, MaBaseSQL.GetConnectionState())
        ' The table name is passed as the failure message, so a failure names the missing table.
        Assert.All(Tables, Sub(t) Assert.True(MaBaseSQL.TableExist(t), t))

        Dim Evenements As New List(Of String)
        Dim Seconde As New C_dbLocal
        AddHandler Seconde.CreatingDatabase, Sub() Evenements.Add("CreatingDatabase")
        AddHandler Seconde.Connected, Sub(Ok, Msg) Evenements.Add(Ok & " " & Msg)
        Assert.Equal(ConnectionState.Open, Seconde.GetExpressDB(Base.NomServeur, "Backend", BaseFixture.Utilisateur, BaseFixture.MotDePasse).State)
        ' The database already exists, so only Connected fires, with success and an empty message.
        Assert.Equal({"True "}, Evenements)
        Assert.False(Seconde.bNew)
        Seconde.Close()
        Assert.Equal(ConnectionState.Closed, Seconde.GetConnectionState())

        Evenements.Clear()
        Dim Refusee As New C_dbLocal
        AddHandler Refusee.Connected, Sub(Ok, Msg) Evenements.Add(Ok & " " & Msg)
        ' There is no Catch: the test expects a refused login to come back through Connected, not
        ' as an exception.
        Try
            Refusee.GetExpressDB(Base.NomServeur, "Backend", BaseFixture.Utilisateur, "mauvais")
        Finally
            ' C_dbLocal instances write the shared MaConnectionString (see ConnexionParChaine), so
            ' a correct connection is made again to leave a working string for the tests that
            ' follow.
            Seconde.GetExpressDB(Base.NomServeur, "Backend", BaseFixture.Utilisateur, BaseFixture.MotDePasse)
        End Try
        ' The test expects the refused login to be the second event recorded.
        Assert.StartsWith("False Login failed", Evenements(1))
    End Sub

    ' D1 : connexion de bas niveau par sa chaine, puis Open, VerifConnection, Close
    <Fact>
    Public Sub ConnexionParChaine()
        Dim Local As New C_dbLocal
        Dim Chaine = MaConnectionString
        ' The changed timeout shows up in MaConnectionString, which CreateConnection rewrites.
        Local.CreateConnection(Chaine.Replace("Connection Timeout=30", "Connection Timeout=20"))
        Assert.EndsWith("Connection Timeout=20", MaConnectionString)
        Assert.True(Local.VerifConnection())
        Assert.True(Local.Open())
        Assert.Equal(ConnectionState.Open, Local.GetConnectionState())
        Local.Close()
        Assert.Equal(ConnectionState.Closed, Local.GetConnectionState())
        ' Puts the original string back for later tests.
        Local.CreateConnection(Chaine)
        ' For the overload taking database, server and timeout, only the resulting DataSource and
        ' Database are checked.
        Local.CreateConnection("Backend", "127.0.0.1,1", 5)
        Assert.Equal("127.0.0.1,1", Local.Connection.DataSource)
        Assert.Equal("Backend", Local.Connection.Database)
    End Sub

    ' D2 : CreateAllTables sur une base complete n'ajoute rien ; ModifieTable* ajoutent leurs colonnes
    ' une seule fois a une table ancienne ; SupprimeTable* suppriment
    <Fact>
    Public Sub CreerEtModifierLeSchema()
        Assert.True(MaBaseSQL.CreateAllTables())
        ' On a complete schema the Modifie* calls add nothing and return False, and UpdateReseau
        ' stays False.
        Assert.False(MaBaseSQL.ModifieTableFonction())
        Assert.False(MaBaseSQL.ModifieTablePreference())
        Assert.False(MaBaseSQL.UpdateReseau)

        ' Fonctions is dropped and recreated with the older column set, which lacks the columns
        ' that ModifieTableFonction adds.
        Assert.True(MaBaseSQL.SupprimeTableFonction())
        Assert.False(MaBaseSQL.TableExist("Fonctions"))
        Assert.True(MaBaseSQL.ExecuteNonQuery("CREATE TABLE [dbo].[Fonctions] ([UniqueID] Int NOT NULL PRIMARY KEY,[ElementID] Int NOT NULL,[ProduitID] NVARCHAR(50) NOT NULL,[IndexFct] Int NOT NULL,[Gamme] NVARCHAR(2) NULL,[Role] Int NOT NULL,[SSID] NVARCHAR(50) NULL,[BSSID] NVARCHAR(50) NULL,[Canal] Int NULL,[CanalAuto] BIT NOT NULL,[Securite] Int NULL,[Bande] Int NULL,[Association] Int NULL,[SignalDbm] Int NULL,[SignalPrct] Int NULL)"))
        ' Adding the missing columns returns True and sets UpdateReseau; a second call finds them
        ' already there and returns False.
        Assert.True(MaBaseSQL.ModifieTableFonction())
        Assert.True(MaBaseSQL.UpdateReseau)
        Assert.False(MaBaseSQL.ModifieTableFonction())
        ' This query succeeds only if the four added columns exist.
        Assert.True(MaBaseSQL.ExecuteNonQuery("SELECT ReseauID, ifIndex, Isolating, Connected FROM Fonctions"))
        ' UpdateReseau is shared state on MaBaseSQL, so it is reset to the value seen on a
        ' complete schema.
        MaBaseSQL.UpdateReseau = False

        Assert.True(MaBaseSQL.SupprimeTableElement())
        ' With Elements dropped, CreateAllTables recreates it and all 18 tables exist again.
        Assert.True(MaBaseSQL.CreateAllTables())
        Assert.All(Tables, Sub(t) Assert.True(MaBaseSQL.TableExist(t), t))
        Assert.False(MaBaseSQL.TableExist("Inconnue"))
    End Sub

    ' D3 : ExecuteNonQuery, ExecuteScalar et GetDataReader avec parametres ; table inconnue
    <Fact>
    Public Sub AidesSql()
        Using Cn As New SqlClient.SqlConnection(MaConnectionString)
            Cn.Open()
            For Each Id In {901, 902, 903}
                Dim Cmd As New SqlClient.SqlCommand("INSERT INTO Referenciels (UniqueID, Libelle, DateCreation) VALUES (@UniqueID, @Libelle, @DateCreation)", Cn)
                Cmd.Parameters.AddWithValue("@UniqueID", Id)
                Cmd.Parameters.AddWithValue("@Libelle", "Ref " & Id)
                ' Ids 901, 902 and 903 get dates one, two and three days after the base date.
                Cmd.Parameters.AddWithValue("@DateCreation", New Date(2026, 12, 1).AddDays(Id - 900))
                Assert.True(MaBaseSQL.ExecuteNonQuery(Cmd))
            Next
            Dim Max As Integer
            Dim CmdMax As New SqlClient.SqlCommand("SELECT MAX(UniqueID) FROM Referenciels WHERE Libelle <> @Libelle", Cn)
            ' "REF 903" differs from the stored "Ref 903" only in case. The test expects row 903
            ' to be excluded, so MAX over 901 and 902 gives 902.
            CmdMax.Parameters.AddWithValue("@Libelle", "REF 903")
            Assert.True(MaBaseSQL.ExecuteScalar(CmdMax, Max))
            Assert.Equal(902, Max)

            Dim CmdLit As New SqlClient.SqlCommand("SELECT * FROM Referenciels WHERE DateCreation > @Date ORDER BY DateCreation DESC", Cn)
            ' All three dates are later than the base date, so the descending sort yields 903,
            ' 902, 901.
            CmdLit.Parameters.AddWithValue("@Date", New Date(2026, 12, 1))
            Dim Libelles As New List(Of String)
            Using Dr = MaBaseSQL.GetDataReader(CmdLit)
                While Dr.Read()
                    Libelles.Add(Dr("Libelle"))
                End While
            End Using
            Assert.Equal({"Ref 903", "Ref 902", "Ref 901"}, Libelles)
            ' Removes the three rows so Referenciels is left as it was found.
            Dim CmdEfface As New SqlClient.SqlCommand("DELETE Referenciels WHERE UniqueID > @UniqueID", Cn)
            CmdEfface.Parameters.AddWithValue("@UniqueID", 900)
            Assert.True(MaBaseSQL.ExecuteNonQuery(CmdEfface))

            ' An unknown table yields Nothing rather than an exception, and the server's message,
            ' which names the table, lands in MaBaseSQL.Erreur.
            Assert.Null(MaBaseSQL.GetDataReader(New SqlClient.SqlCommand("SELECT * FROM Inconnue", Cn)))
            Assert.True(MaBaseSQL.Erreur.Status)
            Assert.Contains("Inconnue", MaBaseSQL.Erreur.Description)
            ' On failure ExecuteScalar returns False and resets its output to 0, overwriting the
            ' 902 left from above.
            Assert.False(MaBaseSQL.ExecuteScalar(New SqlClient.SqlCommand("SELECT MAX(UniqueID) FROM Inconnue", Cn), Max))
            Assert.Equal(0, Max)
        End Using
    End Sub
End Class

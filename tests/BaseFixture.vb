'----------------------------------------------------------------------------------------------------
'   Demarre le stand-in SQL Server (stubs/SqlServer) sur 127.0.0.1 et un port libre, puis connecte
'   MaBaseSQL comme le front end : GetExpressDB cree la base "Backend" et ses tables.
'----------------------------------------------------------------------------------------------------
Public Class BaseFixture
    Implements IDisposable
    Public Const Utilisateur As String = "sa"
    Public Const MotDePasse As String = "Essai-2026"
    Public ReadOnly Serveur As SqlServer.C_SqlServer
    Public ReadOnly Evenements As New List(Of String)

    Public Sub New()
        ' A new folder under the temp path for each run, so no Backend file exists yet and the
        ' first connection goes through database and table creation.
        Dim Dossier = IO.Path.Combine(IO.Path.GetTempPath(), "backend-sql-" & Guid.NewGuid().ToString("N"))
        ' With port 0 the server picks a free port; NomServeur reads it only after Start.
        Serveur = New SqlServer.C_SqlServer(0, Dossier, Utilisateur, MotDePasse)
        Serveur.Start()
        ' The handlers are attached before GetExpressDB so that BaseTests can check the creation
        ' events.
        AddHandler MaBaseSQL.CreatingDatabase, Sub() Evenements.Add("CreatingDatabase")
        AddHandler MaBaseSQL.CreatingTables, Sub() Evenements.Add("CreatingTables")
        AddHandler MaBaseSQL.Connected, Sub(Ok, Msg) Evenements.Add("Connected " & Ok)
        MaBaseSQL.GetExpressDB(NomServeur, "Backend", Utilisateur, MotDePasse)
    End Sub

    Public ReadOnly Property NomServeur As String
        Get
            ' The "host,port" data-source form that SqlClient accepts.
            Return "127.0.0.1," & Serveur.Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        MaBaseSQL.Close()
        ' Pooled client connections are dropped before the server closes its sockets.
        Data.SqlClient.SqlConnection.ClearAllPools()
        Serveur.Stop()
    End Sub
End Class

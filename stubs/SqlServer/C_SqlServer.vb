' Remplaçant (stand-in) de Microsoft SQL Server, pour les essais seulement.
' Il écoute sur 127.0.0.1, parle TDS 7.4 au System.Data.SqlClient de Mono (chiffrement non géré, pas de MARS),
' accepte la seule connexion SQL (utilisateur, mot de passe) donnée au démarrage, et range chaque base dans un
' fichier SQLite du dossier des bases, par Mono.Data.Sqlite. Il ne traduit que le T-SQL qu'envoie AldaVia
' (C_Session.vb). Ligne de commande : SqlServer.exe <port> <dossier des bases> <utilisateur> <mot de passe>

''' <summary>
''' Le serveur : l'écoute TCP, une C_Session (un thread) par connexion, et les bases SQLite ouvertes.
''' Tout le travail SQLite passe sous un seul verrou.
''' </summary>
Public Class C_SqlServer
    Private _Port As Integer
    Private ReadOnly _Dossier As String
    Private ReadOnly _User As String
    Private ReadOnly _Password As String
    Private _Ecoute As TcpListener
    Private ReadOnly _Clients As New List(Of TcpClient)
    Private ReadOnly _Bases As New Dictionary(Of String, SqliteConnection)
    Friend ReadOnly Verrou As New Object

    ''' <summary>
    ''' Port 0 : un port libre, lu dans Port après Start.
    ''' </summary>
    Public Sub New(Port As Integer, Dossier As String, User As String, Password As String)
        _Port = Port
        _Dossier = Dossier
        _User = User
        _Password = Password
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return _Port
        End Get
    End Property

    Public Sub Start()
        Directory.CreateDirectory(_Dossier)
        SyncLock Verrou
            Base("master")
        End SyncLock
        _Ecoute = New TcpListener(IPAddress.Loopback, _Port)
        _Ecoute.Start()
        _Port = CType(_Ecoute.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf Accepte) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        _Ecoute.Stop()
        SyncLock _Clients
            For Each c In _Clients
                c.Close()
            Next
            _Clients.Clear()
        End SyncLock
        SyncLock Verrou
            For Each b In _Bases.Values
                b.Close()
            Next
            _Bases.Clear()
        End SyncLock
    End Sub

    Private Sub Accepte()
        Try
            Do
                Dim c = _Ecoute.AcceptTcpClient()
                SyncLock _Clients
                    _Clients.Add(c)
                End SyncLock
                Dim s As New C_Session(Me, c)
                Dim t As New Thread(AddressOf s.Traite) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException ' Stop
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Friend Sub Termine(Client As TcpClient)
        SyncLock _Clients
            _Clients.Remove(Client)
        End SyncLock
        Client.Close()
    End Sub

    ''' <summary>
    ''' Connexion SQL : le nom sans égard à la casse, le mot de passe exact.
    ''' </summary>
    Friend Function LoginValide(User As String, Password As String) As Boolean
        Return String.Equals(User, _User, StringComparison.OrdinalIgnoreCase) AndAlso Password = _Password
    End Function

#Region "Bases (sous Verrou)"
    Private Function Fichier(Nom As String) As String
        Return Path.Combine(_Dossier, Nom.ToLowerInvariant() & ".sqlite")
    End Function

    Friend Function BaseExiste(Nom As String) As Boolean
        Return File.Exists(Fichier(Nom))
    End Function

    ''' <summary>
    ''' La connexion SQLite de la base, ouverte une fois ; l'ouvrir crée le fichier.
    ''' </summary>
    Friend Function Base(Nom As String) As SqliteConnection
        Dim c As SqliteConnection = Nothing
        If Not _Bases.TryGetValue(Nom.ToLowerInvariant(), c) Then
            c = New SqliteConnection($"Data Source={Fichier(Nom)};Version=3;Synchronous=Off")
            c.Open()
            _Bases(Nom.ToLowerInvariant()) = c
        End If
        Return c
    End Function

    Friend Sub CreeBase(Nom As String)
        If BaseExiste(Nom) Then Throw New C_ErreurSql(1801, 16, $"Database '{Nom}' already exists. Choose a different database name.")
        Base(Nom)
    End Sub

    ''' <summary>
    ''' sp_detach_db : le serveur oublie la base ; son fichier reste, renommé en .detached.
    ''' </summary>
    Friend Sub DetacheBase(Nom As String)
        If Not BaseExiste(Nom) Then Throw New C_ErreurSql(15010, 16, $"The database '{Nom}' does not exist. Supply a valid database name.")
        Dim c As SqliteConnection = Nothing
        If _Bases.TryGetValue(Nom.ToLowerInvariant(), c) Then
            c.Close()
            _Bases.Remove(Nom.ToLowerInvariant())
        End If
        File.Delete(Fichier(Nom) & ".detached")
        File.Move(Fichier(Nom), Fichier(Nom) & ".detached")
    End Sub
#End Region
End Class

''' <summary>
''' Une erreur rendue au client en jeton ERROR, avec le numéro de SQL Server.
''' </summary>
Friend Class C_ErreurSql
    Inherits Exception
    Public ReadOnly Numero As Integer
    Public ReadOnly Classe As Byte

    Public Sub New(Numero As Integer, Classe As Byte, Message As String)
        MyBase.New(Message)
        Me.Numero = Numero
        Me.Classe = Classe
    End Sub
End Class

Module Programme
    Sub Main(Args As String())
        If Args.Length < 4 Then
            Console.Error.WriteLine("SqlServer.exe <port> <dossier des bases> <utilisateur> <mot de passe>")
            Environment.Exit(2)
        End If
        Dim s As New C_SqlServer(CInt(Args(0)), Args(1), Args(2), Args(3))
        s.Start()
        Console.WriteLine($"SqlServer (remplaçant) : 127.0.0.1:{s.Port}, bases dans {Args(1)}")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

' Wraps one SQL Server connection together with the schema of the application database. It builds
' connection strings for a LocalDB .mdf file, Azure SQL or a SQL Express server, creates the
' database when needed, then creates whichever of its tables are absent. The connection-building
' methods store their string in MaConnectionString, and TableExist and the private create, alter
' and drop helpers read it to open their own short-lived connections. The query methods instead
' run on the held _Connection, which the caller must have opened first. Most failures are caught
' and recorded in the Erreur object's Status, Description and Source, so callers check the Boolean
' or Nothing result and then Erreur.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports AllanorErreur

''' <summary>
''' Holds two pieces of connection state. _Connection is used by the query methods and by Open and
''' Close. MaConnectionString is used by the schema helpers. The Get*DB methods and
''' CreateConnection(String) set both, while the parameterless _CreateConnection rebuilds only
''' _Connection from Machine, Base and TimeOut.
''' </summary>
Public Class C_dbLocal
    ''' <summary>
    ''' Connected is True with an empty Msg on success. On failure Msg carries the exception
    ''' message, or is empty when GetExpressDB could not create the missing database and give it its
    ''' tables.
    ''' </summary>
    Public Delegate Sub ConnectedHandler(Connected As Boolean, Msg As String)
    Public Delegate Sub CreatingDatabaseHandler()
    Public Delegate Sub CreatingTablesHandler()
    Public Delegate Sub OpeningHandler()

    ''' <summary>
    ''' Raised at the start of every _CreateDatabase call, before anything is attempted, so handlers
    ''' also see it for attempts that then fail.
    ''' </summary>
    Public Event CreatingDatabase As CreatingDatabaseHandler
    ''' <summary>
    ''' Raised by CreateAllTables only when the Produits table was absent, right after the attempt
    ''' to create it, whether or not that attempt succeeded.
    ''' </summary>
    Public Event CreatingTables As CreatingTablesHandler
    ''' <summary>
    ''' Raised by Open both when it opens the connection and when it finds an existing connection
    ''' not in the Closed state.
    ''' </summary>
    Public Event OpenDataBase As OpeningHandler
    ''' <summary>
    ''' Raised by GetLocalDB, GetAzureDB and GetExpressDB to report the outcome. GetExpressDB can
    ''' raise it more than once in a single call.
    ''' </summary>
    Public Event Connected As ConnectedHandler

    Public Const LOG_DIRECTORY As String = "Log"
    ''' <summary>
    ''' _CreateDatabase has a Case for Local and for Express only; passed Azure, it matches no Case
    ''' and returns False without contacting any server.
    ''' </summary>
    Public Enum TypeBase
        Local = 1 '(localdb)\MSSQLLocalDB
        Azure = 2
        Express = 3
    End Enum
#Region "Déclarations Local"
    Private _Base As String
    Private _Machine As String
    ''' <summary>
    ''' Seconds. Used as the Connect Timeout by _CreateConnection and in the LocalDB strings of
    ''' GetLocalDB; the Azure and Express strings carry their own value of 30.
    ''' </summary>
    Private _TimeOut As Int32 = 30
    ''' <summary>
    ''' SQL login name; GetExpressDB stores its dbUser here so that the Express branch of
    ''' _CreateDatabase can log in to master with the same credentials.
    ''' </summary>
    Private _Login As String
    ''' <summary>
    ''' Password paired with _Login; written by GetExpressDB and read only by the Express branch of
    ''' _CreateDatabase.
    ''' </summary>
    Private _Password As String
    Private _Encrypt As Boolean = False ' Paramètre dans la chaine de connexion
    ''' <summary>
    ''' Shared error record. Failures set Status to True with the exception's Message and Source.
    ''' Status goes back to False only in Open and in the GetDataReader(String),
    ''' GetDataReader(SqlCommand), ExecuteNonQuery and ExecuteScalar overloads. After a table helper
    ''' succeeds, Status may therefore still show an earlier failure.
    ''' </summary>
    Private _Erreur As New C_Erreur
    ''' <summary>
    ''' Written only by CreateConnection(String), alongside MaConnectionString.
    ''' </summary>
    Private _ConnectionString As String
    Private _bNew As Boolean ' La base Allanor vient d'être créee
    Private _UpdateReseau As Boolean = False ' Analyse des fonctions et élements pour mise à jour réseau
    ''' <summary>
    ''' Connection used by the query methods. Each CreateConnection overload, the two-argument
    ''' constructor and each Get*DB method assigns a new instance here.
    ''' </summary>
    Private _Connection As SqlConnection
    Private _Param As SqlParameter
#End Region

#Region "Déclaration Publiques"
    ''' <summary>
    ''' Read by _CreateConnection as the Data Source. Setting it does not rebuild _Connection, so
    ''' call CreateConnection afterwards for it to take effect.
    ''' </summary>
    Public Property Machine As String
        Get
            Return _Machine
        End Get
        Set(ByVal value As String)
            _Machine = value
        End Set
    End Property

    ''' <summary>
    ''' Read by _CreateConnection as the Initial Catalog. Like Machine, it takes effect only at the
    ''' next CreateConnection or Open that has to build a connection.
    ''' </summary>
    Public Property Base As String
        Get
            Return _Base
        End Get
        Set(ByVal value As String)
            _Base = value
        End Set
    End Property

    ''' <summary>
    ''' Applied only when a connection string is next built; an existing _Connection keeps the
    ''' timeout it was created with.
    ''' </summary>
    Public Property TimeOut As Int32
        Get
            Return _TimeOut
        End Get
        Set(ByVal value As Int32)
            _TimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' Overwritten by GetExpressDB with its dbUser; GetAzureDB does not touch it.
    ''' </summary>
    Public Property Login As String
        Get
            Return _Login
        End Get
        Set(ByVal value As String)
            _Login = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' Set to True by ModifieTableElement and ModifieTableFonction when their ReseauID and ifIndex
    ''' columns were added. It is never reset to False in this class.
    ''' </summary>
    Public Property UpdateReseau As Boolean
        Get
            Return _UpdateReseau
        End Get
        Set(ByVal value As Boolean)
            _UpdateReseau = value
        End Set
    End Property
    ''' <summary>
    ''' Reset to False at the start of each Get*DB call, and set to True by CreateAllTables when it
    ''' found Produits absent. After GetLocalDB or GetExpressDB it therefore tells whether that call
    ''' had to build the schema.
    ''' </summary>
    Public ReadOnly Property bNew As Boolean
        Get
            Return _bNew
        End Get
    End Property
    Public Property Encrypt As Boolean
        Get
            Return _Encrypt
        End Get
        Set(ByVal value As Boolean)
            _Encrypt = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until a CreateConnection overload, the two-argument constructor, Open or a Get*DB
    ''' method has run. The Get*DB methods return it even when opening failed, so check its State.
    ''' </summary>
    Public ReadOnly Property Connection As SqlConnection
        Get
            Return _Connection
        End Get
    End Property
    ''' <summary>
    ''' Replacing this object redirects where all later failures are recorded.
    ''' </summary>
    Public Property Erreur As C_Erreur
        Get
            Return _Erreur
        End Get
        Set(ByVal value As C_Erreur)
            _Erreur = value
        End Set
    End Property
#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' Leaves _Connection as Nothing. Open will then build one from Machine, Base and TimeOut the
    ''' first time it is called.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Builds a Windows-authentication connection from the two values but does not open it, and
    ''' leaves MaConnectionString untouched.
    ''' </summary>
    Public Sub New(Base As String, Machine As String)
        _Base = Base
        _Machine = Machine
        _CreateConnection()
    End Sub

#End Region
#Region "Accesseurs"

    ''' <summary>
    ''' Rebuilds _Connection from the current Machine, Base and TimeOut with Windows authentication.
    ''' It does not open the connection or change MaConnectionString.
    ''' </summary>
    Public Sub CreateConnection()
        _CreateConnection()
    End Sub
    ''' <summary>
    ''' Unlike the other overloads, this one also makes the string the one that TableExist and the
    ''' table helpers use.
    ''' </summary>
    Public Sub CreateConnection(ConnectionString As String)
        _CreateConnection(ConnectionString)
    End Sub
    ''' <summary>
    ''' Stores all three values so that a later parameterless CreateConnection or Open rebuilds with
    ''' them.
    ''' </summary>
    Public Sub CreateConnection(Base As String, Machine As String, TimeOut As Int32)
        _Base = Base
        _Machine = Machine
        _TimeOut = TimeOut
        _CreateConnection()
    End Sub

    Public Function VerifConnection() As Boolean
        ' Reachability probe that opens and closes _Connection. Any exception gives False and
        ' leaves Erreur untouched: an unreachable server, a Nothing _Connection, or a connection
        ' already open, since SqlConnection.Open throws in that case.
        Try
            _Connection.Open()
            _Connection.Close()
            Return True
        Catch
            Return False
        End Try

    End Function

    Public Function Open() As Boolean
        ' Result when the connection object has to be built here. The existing-connection path
        ' returns through the function name instead.
        Dim Rvb As Boolean = False
        Try
            If _Connection IsNot Nothing Then
                ' Opens only from Closed. A connection that is already Open still yields True
                ' below, so callers cannot tell whether this call opened it.
                If _Connection.State = ConnectionState.Closed Then
                    _Connection.Open()
                    _Erreur.Status = False
                End If
                ' Fires even when the connection was already open, so handlers run on every
                ' successful call.
                RaiseEvent OpenDataBase()
                Open = True
                Exit Function
            End If
            ' Reached only when no connection object exists yet; it is built from Machine, Base
            ' and TimeOut.
            _CreateConnection()
            If _Connection.State <> ConnectionState.Open Then
                _Connection.Open()
                _Erreur.Status = False
                Rvb = True
                RaiseEvent OpenDataBase()
            End If
        Catch ex As Exception
            ' Failures surface only through this record and the False result; Open never lets the
            ' exception escape.
            _Erreur.Status = True
            _Erreur.Description = ex.Message
            _Erreur.Source = ex.Source
        End Try
        Return Rvb
    End Function

    Public Function GetDataReader(Sql As String, Optional Behavior As CommandBehavior = CommandBehavior.Default) As SqlDataReader
        ' Sends Sql unchanged on _Connection, which must already be open; values embedded in it
        ' need PrepareSqlString. The caller owns the returned reader and must close it. With
        ' CommandBehavior.CloseConnection, closing the reader also closes _Connection.
        Try
            Dim Cmd As New SqlCommand(Sql, _Connection)
            GetDataReader = Cmd.ExecuteReader(Behavior)
            ' Disposing the command does not close the reader it produced, so the reader stays
            ' usable.
            Cmd.Dispose()
            _Erreur.Status = False
        Catch ex As Exception
            ' Nothing tells the caller to read Erreur.Description for the cause.
            GetDataReader = Nothing
            _Erreur.Status = True
            _Erreur.Description = ex.Message
            _Erreur.Source = ex.Source
        End Try
    End Function
    Public Function GetDataReader(Cmd As SqlCommand, Optional Behavior As CommandBehavior = CommandBehavior.Default) As SqlDataReader
        ' Runs a command the caller prepared, using whatever connection it was given. The command
        ' is disposed here on success, even though the caller created it.
        Try
            GetDataReader = Cmd.ExecuteReader(Behavior)
            Cmd.Dispose()
            _Erreur.Status = False
        Catch ex As Exception
            _Erreur.Status = True
            _Erreur.Description = ex.Message
            _Erreur.Source = ex.Source
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retourne un Reader avec les valeurs du paramétrage
    ''' </summary>
    ''' <param name="storedProcedureName">Le nom de la requete</param>
    ''' <param name="Parameters">Les parametres de la commande</param>
    ''' <returns>Retourne un reader sur les resultats</returns>
    ''' <remarks></remarks>
    Public Function GetDataReader(storedProcedureName As String, Parameters As SqlParameterCollection) As SqlDataReader
        ' The command is built outside the Try. Each parameter is cloned into it, so the caller's
        ' collection keeps its own parameters and can be reused for another call.
        Dim command As New SqlCommand()

        Try
            command.Connection = _Connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = storedProcedureName
            ' A Nothing collection runs the procedure without parameters, which only succeeds if
            ' the procedure needs none.
            If Parameters IsNot Nothing Then
                ' Each parameter already belongs to the caller's collection, so a copy is added.
                For Each p As SqlParameter In Parameters
                    command.Parameters.Add(CType(p, System.ICloneable).Clone())
                Next
            End If
            ' Always CloseConnection here: closing the returned reader also closes _Connection, so
            ' the next query needs Open again. This overload never resets Erreur.Status to False
            ' on success.
            GetDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
            command.Dispose()
        Catch ex As Exception
            _Erreur.Status = True
            _Erreur.Description = ex.Message
            _Erreur.Source = ex.Source
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Methode de validation d'une requete
    ''' </summary>
    ''' <param name="Sql">La chaine sql</param>
    ''' <returns>True si OK</returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(Sql As String) As Boolean
        ' The affected-row count is discarded. True only means no exception occurred, so an UPDATE
        ' that matches zero rows still returns True.
        Try
            Dim Cmd As New SqlCommand(Sql, _Connection)
            Cmd.ExecuteNonQuery()
            Cmd.Dispose()
            _Erreur.Status = False
            ExecuteNonQuery = True
        Catch ex As Exception
            _Erreur.Status = True
            _Erreur.Description = ex.Message
            _Erreur.Source = ex.Source
            ExecuteNonQuery = False
        End Try

    End Function
    ''' <summary>
    ''' Valide la requete de la commande passée en parametres
    ''' </summary>
    ''' <param name="Cmd">La commande preparée</param>
    ''' <returns>True si OK</returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(Cmd As SqlCommand) As Boolean
        ' Same contract as the string overload. The caller's command is disposed on success and
        ' left undisposed on failure.
        Try
            Cmd.ExecuteNonQuery()
            Cmd.Dispose()
            _Erreur.Status = False
            ExecuteNonQuery = True
        Catch ex As Exception
            _Erreur.Status = True
            _Erreur.Description = ex.Message
            _Erreur.Source = ex.Source
            ExecuteNonQuery = False
        End Try
    End Function

    ''' <summary>
    ''' Execute la requete Sql et retourne la premiere valeur 
    ''' </summary>
    ''' <param name="Sql">La requete</param>
    ''' <param name="Value">La valeur de retour</param>
    ''' <returns>True si ok</returns>
    ''' <remarks></remarks>
    Public Function ExecuteScalar(Sql As String, ByRef Value As Int32) As Boolean
        ' CInt converts the first column of the first row. With no rows ExecuteScalar gives
        ' Nothing, which CInt turns into 0, and the call returns True. A DBNull or non-numeric
        ' value throws, giving False with Value unchanged. For example, SELECT COUNT(*) over 3
        ' rows yields Value = 3.
        Try
            Dim Cmd As New SqlCommand(Sql, _Connection)
            Value = CInt(Cmd.ExecuteScalar())
            Cmd.Dispose()
            _Erreur.Status = False
            ExecuteScalar = True
        Catch ex As Exception
            _Erreur.Status = True
            _Erreur.Description = ex.Message
            _Erreur.Source = ex.Source
            ExecuteScalar = False
        End Try
    End Function

    ''' <summary>
    ''' Execute la requete de la commande et retourne la premiere valeur 
    ''' </summary>
    ''' <param name="Cmd">La commande</param>
    ''' <param name="Value">La valeur de retour</param>
    ''' <returns>True si ok</returns>
    ''' <remarks></remarks>
    Public Function ExecuteScalar(Cmd As SqlCommand, ByRef Value As Int32) As Boolean
        Try
            ' Conversion rules are the same as in the string overload. This overload additionally
            ' zeroes Value on failure.
            Value = CInt(Cmd.ExecuteScalar())
            Cmd.Dispose()
            _Erreur.Status = False
            ExecuteScalar = True
        Catch ex As Exception
            _Erreur.Status = True
            _Erreur.Description = ex.Message
            _Erreur.Source = ex.Source
            ' A caller that reads Value after a failed call sees 0, not the value it had before.
            Value = 0
            ExecuteScalar = False
        End Try
    End Function

    ''' <summary>
    ''' Ferme la connexion
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        ' Acts only when the state is exactly Open. A Nothing connection, or one in any other
        ' state, is left alone, so repeated calls do nothing after the first.
        If _Connection IsNot Nothing AndAlso _Connection.State = ConnectionState.Open Then _Connection.Close()
    End Sub

    ''' <summary>
    ''' Protege la chaine avec des '' car 'xx'yy' => Erreur Sql='xx''yy'
    ''' </summary>
    ''' <param name="strValue">String à Protéger</param>
    ''' <returns>String protegée</returns>
    ''' <remarks></remarks>
    Public Function PrepareSqlString(strValue As String) As String
        ' Doubles every single quote so the value can sit inside a '...' SQL literal: l'eau
        ' becomes l''eau. Nothing else is escaped, and a Nothing argument throws.
        Return strValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Retourne l'etat de connexion
    ''' </summary>
    ''' <returns>Closed si connection nothing</returns>
    ''' <remarks></remarks>
    Public Function GetConnectionState() As ConnectionState
        ' Lets callers test the state without first checking _Connection for Nothing.
        If _Connection IsNot Nothing Then
            Return _Connection.State
        End If
        Return ConnectionState.Closed
    End Function

#End Region

#Region "Ouverture de la base en Local"
    ''' <summary>
    ''' Prepare la connexion d'une base sql
    ''' </summary>
    ''' <param name="dbServeur">Le nom du serveur Ex:(LocalDB)\MSSQLLocalDB</param>
    ''' <param name="dbRepertoire">Le répertoire de la base de données</param>
    ''' <param name="dbName">Le nom de la base</param>
    ''' <param name="bDeleteIfExist">Efface si elle existe</param>
    ''' <returns>L'objet connection</returns>
    ''' <remarks></remarks>
    Public Function GetLocalDB(dbServeur As String, dbRepertoire As String, dbName As String, bDeleteIfExist As Boolean, Optional bPref As Boolean = False) As SqlConnection
        Try
            ' Both files sit in dbRepertoire. For a folder D and a dbName N, the paths are D\N.mdf
            ' and D\N_log.ldf.
            Dim Rep As String = dbRepertoire
            Dim Fn As String = dbName & ".mdf"
            Dim sPath As String = IO.Path.Combine(Rep, Fn)
            Dim sPathLog As String = IO.Path.Combine(Rep, $"{dbName}_log.ldf")
            ' Reset so that bNew afterwards reports only whether this call created Produits.
            _bNew = False
            ' CreateDirectory also creates any missing parent folders.
            If Not IO.Directory.Exists(Rep) Then IO.Directory.CreateDirectory(Rep)
            ' Rebuild path, taken only when the .mdf exists and bDeleteIfExist is True. The
            ' database is detached first because the server holds an attached database's files
            ' open, and the deletes below would fail otherwise.
            If IO.File.Exists(sPath) And bDeleteIfExist Then ' Pour le developpeur
                ' DetachDatabase swallows its own failures, so a database that was not attached
                ' does not stop the file deletion.
                DetachDatabase(dbName)
                If IO.File.Exists(sPathLog) Then
                    IO.File.Delete(sPathLog)
                End If
                IO.File.Delete(sPath)
                ' _CreateDatabase leaves MaConnectionString pointing at master. It must be set to
                ' the new file's string before CreateAllTables, which reads it.
                _CreateDatabase(dbName, sPath, TypeBase.Local)
                MaConnectionString = $"Data Source={dbServeur};AttachDBFileName={sPath};Initial Catalog={dbName};Integrated Security=True;MultipleActiveResultSets=True;Connection Timeout={_TimeOut}"
                ' Tables are created only if CREATE DATABASE actually produced the .mdf file.
                If IO.File.Exists(sPath) Then
                    CreateAllTables()
                End If
            ElseIf Not IO.File.Exists(sPath) Then ' Pour le client : Au 1er lancement création de la base
                _CreateDatabase(dbName, sPath, TypeBase.Local)
                MaConnectionString = $"Data Source={dbServeur};AttachDBFileName={sPath};Initial Catalog={dbName};Integrated Security=True;MultipleActiveResultSets=True;Connection Timeout={_TimeOut}"
                If IO.File.Exists(sPath) Then
                    CreateAllTables()
                End If
            Else
                ' Existing file: CreateAllTables still runs, so tables added to the schema are
                ' created in an older file while existing tables are left as they are.
                MaConnectionString = $"Data Source={dbServeur};AttachDBFileName={sPath};Initial Catalog={dbName};Integrated Security=True;MultipleActiveResultSets=True;Connection Timeout={_TimeOut}"
                CreateAllTables()
            End If
            ' AttachDBFileName makes LocalDB attach the .mdf under dbName if it is not attached
            ' yet. MultipleActiveResultSets lets several readers stay open on _Connection at the
            ' same time.
            Dim sCon As String = $"Data Source={dbServeur};AttachDBFileName={sPath};Initial Catalog={dbName};Integrated Security=True;MultipleActiveResultSets=True;Connection Timeout={_TimeOut}"
            MaConnectionString = sCon
            _Connection = New SqlClient.SqlConnection(sCon)
            ' _Connection is returned already open, unlike after the CreateConnection overloads.
            _Connection.Open()
            RaiseEvent Connected(True, "")
            Return _Connection
        Catch ex As Exception
            ' On failure the returned _Connection may be Nothing, the previous instance, or the
            ' new unopened one, depending on where the exception occurred.
            RaiseEvent Connected(False, ex.Message)
            Return _Connection
        End Try

    End Function
#End Region

#Region "Public Function GetAzureDB(Host, User, Pass As String) As SqlConnection"
    ''' <summary>
    ''' Connexion à une base SQL AZURE
    ''' </summary>
    ''' <param name="Serveur">La machine qui sert la base SQL</param>
    ''' <param name="dbRepertoire">Le répertoire de stockage de la base</param>
    ''' <param name="dbUser">L'utilisateur de cette base</param>
    ''' <param name="dbPassword">Le mot de passe correspondant</param>
    ''' <returns>La connexion ouverte ou non</returns>
    ''' <remarks></remarks>
    Public Function GetAzureDB(Serveur As String, dbRepertoire As String, dbUser As String, dbPassword As String) As SqlConnection
        Try
            ' dbRepertoire is used as the Initial Catalog, that is, as the database name on the
            ' server. Encrypt=True with TrustServerCertificate=False requires the server's
            ' certificate to validate. This method never creates the database or tables, so bNew
            ' stays False.
            Dim sCon As String = $"Server={Serveur};Initial Catalog={dbRepertoire};Persist Security Info=False;User ID={dbUser};Password={dbPassword};MultipleActiveResultSets=True;Encrypt=True;TrustServerCertificate=False;Connection Timeout=30"
            _bNew = False
            MaConnectionString = sCon
            _Connection = New SqlClient.SqlConnection(sCon)
            _Connection.Open()
            RaiseEvent Connected(True, "")
            Return _Connection
        Catch ex As Exception
            RaiseEvent Connected(False, ex.Message)
            Return _Connection
        End Try
    End Function
#End Region

#Region "Public Function GetExpressDB(Host, User, Pass As String) As SqlConnection"
    ''' <summary>
    ''' Connexion à une base SQL Express
    ''' </summary>
    ''' <param name="Serveur">La machine qui sert la base SQL</param>
    ''' <param name="dbRepertoire">Le répertoire de stockage de la base</param>
    ''' <param name="dbUser">L'utilisateur de cette base</param>
    ''' <param name="dbPassword">Le mot de passe correspondant</param>
    ''' <returns>La connexion ouverte ou non</returns>
    ''' <remarks></remarks>
    Public Function GetExpressDB(Serveur As String, dbRepertoire As String, dbUser As String, dbPassword As String) As SqlConnection
        ' Bounds the time spent waiting for a newly created database to accept connections.
        Dim Timer As New Stopwatch()
        Try
            ' Uses SQL authentication without encryption. dbRepertoire is the database name, as in
            ' GetAzureDB.
            Dim sCon As String = $"Server={Serveur};Initial Catalog={dbRepertoire};Persist Security Info=False;User ID={dbUser};Password={dbPassword};MultipleActiveResultSets=True;Encrypt=False;TrustServerCertificate=False;Connection Timeout=30"
            ' Kept so that the Express branch of _CreateDatabase can log in to master with the
            ' same account.
            _Login = dbUser
            _Password = dbPassword
            _bNew = False
            MaConnectionString = sCon
            ' Only a SqlException, such as the database not existing yet, leads to the creation
            ' attempt. Other exceptions go to the outer Catch.
            Try
                _Connection = New SqlClient.SqlConnection(sCon)
                _Connection.Open()
                RaiseEvent Connected(True, "")
            Catch ex As SqlException
                Console.WriteLine(ex.Message)
                ' The arguments go in as (server, database name). The Express branch of
                ' _CreateDatabase uses its first parameter as the Data Source and its second as
                ' the name in CREATE DATABASE.
                If _CreateDatabase(Serveur, dbRepertoire, TypeBase.Express) Then
                    Timer.Reset()
                    Timer.Start()
                    ' Retries opening MaConnectionString, the new database's string, until it
                    ' succeeds or 10000 ms have elapsed, with no pause between attempts. The first
                    ' successful open builds the tables and ends the loop.
                    Do
                        If _OpenDataBase() Then
                            CreateAllTables()
                            Exit Do
                        End If
                    Loop Until Timer.ElapsedMilliseconds >= 10000
                    Timer.Stop()
                End If
                ' _bNew becomes True only when CreateAllTables created the Produits table, so
                ' Connected(True) here means the database was created and given its schema, and
                ' _Connection is then opened on it.
                If _bNew Then
                    _Connection.Open()
                    RaiseEvent Connected(True, "")
                Else
                    RaiseEvent Connected(False, "")
                End If
            End Try
            ' Runs on every path that reaches this point, including a normal connect, so missing
            ' tables are added to an existing database. Each of its checks opens its own
            ' connection from MaConnectionString.
            CreateAllTables()
        Catch ex As Exception
            ' Catches exceptions from outside the inner block, including those thrown by
            ' CreateAllTables, and reports them with their message.
            RaiseEvent Connected(False, ex.Message)
        End Try
        ' Returned in whatever state the steps above left it; the Connected event carries the
        ' outcome.
        Return _Connection
    End Function
#End Region

#Region "Creation des tables"
    ''' <summary>
    ''' Creation de toutes les tables
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateAllTables() As Boolean
        'Produit
        Dim Rvb As Boolean = True
        ' Each table is checked by name and created only if absent, so this can run on every start
        ' against an existing database; existing tables are never altered. No table declares a
        ' foreign key, so the order of creation does not matter. The result reflects only
        ' Produits: True if it existed or was created, False only if creating it failed. Failures
        ' on the other tables show only in Erreur.
        If Not TableExist("Produits") Then
            Rvb = CreateTableProduits()
            ' Raised once per call, and only when Produits had to be created.
            RaiseEvent CreatingTables()
            ' Set when Produits was found absent, whatever the outcome of its CREATE. GetExpressDB
            ' reads this flag to decide whether the new database was set up.
            _bNew = True
        End If
        'Element
        If Not TableExist("Elements") Then CreateTableElements()
        'Fonction
        If Not TableExist("Fonctions") Then CreateTableFonctions()

        'Groupe
        If Not TableExist("Groupes") Then CreateTableGroupes()
        'Referentiel
        If Not TableExist("Referenciels") Then CreateTableReferentiels()
        'Logs
        If Not TableExist("LogProduits") Then CreateTableLogProduits()
        'Config
        If Not TableExist("ConfigProduit") Then CreateTableConfigProduit()
        'Notifications
        If Not TableExist("Notification") Then CreateTableNotifications()
        'Interface
        If Not TableExist("Interfaces") Then CreateTableInterfaces()
        'Preferences
        If Not TableExist("Preferences") Then
            CreateTablePreferences()
            ' bNewPreferences, bNewPrefTraces, bNewConfigAlarmes and bNewInfos are set only when
            ' their table had to be created. None of them is reset in this class.
            bNewPreferences = True
        End If
        'PrefTraces
        If Not TableExist("PrefTraces") Then
            CreateTablePrefTraces()
            bNewPrefTraces = True
        End If
        'ConfigAlarmes
        If Not TableExist("ConfigAlarmes") Then
            CreateTableConfigAlarmes()
            bNewConfigAlarmes = True
        End If
        'Utilisateurs
        If Not TableExist("Utilisateurs") Then CreateTableUtilisateurs()
        'Droits 
        If Not TableExist("Droits") Then CreateTableDroits()
        'Session
        If Not TableExist("Sessions") Then CreateTableSessions()
        'Reseaux
        If Not TableExist("Reseaux") Then CreateTableReseaux()
        'Traps 
        If Not TableExist("Traps") Then CreateTableTraps()
        'Infos 
        If Not TableExist("Infos") Then
            CreateTableInfos()
            bNewInfos = True
        End If
        Return Rvb
    End Function

    ''' <summary>
    ''' Création de la table de la base de donnée
    ''' </summary>
    ''' <returns>True si OK</returns>
    ''' <remarks></remarks>
    Public Function CreateTableProduits() As Boolean
        ' UniqueID is an NVARCHAR(50) key; the ProduitID columns of the other tables use the same
        ' type. Groupe defaults to 1 when an insert omits it. The statement already includes
        ' bModif, so calling ModifieTableProduit on a database created here fails and records the
        ' error in Erreur.
        Dim strSql As String = "CREATE TABLE [dbo].[Produits] (" &
                                    "[UniqueID] NVARCHAR(50) NOT NULL PRIMARY KEY," &
                                    "[Serial] NVARCHAR(50) NULL," &
                                    "[MacAddress] NVARCHAR(50) NOT NULL," &
                                    "[IpAddress] NVARCHAR(50) NULL," &
                                    "[IpGateway] NVARCHAR(50) NULL," &
                                    "[IpMask] NVARCHAR(50) NULL," &
                                    "[IsDhcpEnable] BIT NULL," &
                                    "[IpInterface] NVARCHAR(50) NULL," &
                                    "[FirmwareName] NVARCHAR(50) NULL," &
                                    "[FirmwareId] NVARCHAR(50) NULL," &
                                    "[FirmwareVersion] NVARCHAR(50) NULL," &
                                    "[FirmwareExt] NVARCHAR(50) NULL," &
                                    "[ProductCode] Int NULL," &
                                    "[StandardNdm] BIT NULL," &
                                    "[CanUdap] BIT NULL," &
                                    "[CanSnmp] BIT NULL," &
                                    "[Gamme] NVARCHAR(2) NULL," &
                                    "[Description] NVARCHAR(50) NULL," &
                                    "[bDetected] BIT NULL," &
                                    "[DateDetected] DATETIME NULL," &
                                    "[bNew] BIT NULL," &
                                    "[DateDecouverte] DATETIME NULL," &
                                    "[bProblem] BIT NULL," &
                                    "[bIpConflit] BIT NULL," &
                                    "[Groupe] Int NOT NULL DEFAULT 1," &
                                    "[Latitude] NVARCHAR(15) NULL," &
                                    "[Longitude] NVARCHAR(15) NULL," &
                                    "[ConfigHash] NVARCHAR(50) NULL," &
                                    "[bHashValide] BIT NULL," &
                                    "[bModif] BIT NULL)"
        ' Returns False when the table already exists, because CREATE TABLE then fails; the reason
        ' is recorded in Erreur.
        Return _CreateTable(strSql)
    End Function

    ''' <summary>
    ''' Création de la table Element
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateTableElements() As Boolean
        ' UniqueID is a plain int with no IDENTITY, as in every table here, so inserting code must
        ' supply unique values itself. Speed is DECIMAL with no precision, which SQL Server treats
        ' as decimal(18,0), so fractional speeds are rounded. ReseauID and ifIndex are already
        ' present, so ModifieTableElement fails on these databases.
        Dim strSql As String = "CREATE TABLE [dbo].[Elements] (" &
                               "[UniqueID] Int NOT NULL PRIMARY KEY," &
                               "[ProduitID] NVARCHAR(50) NOT NULL," &
                               "[IndexElt] Int NOT NULL," &
                               "[TypeElt] Int NOT NULL," &
                               "[Name] NVARCHAR(50) NULL," &
                               "[Label] NVARCHAR(50) NULL," &
                               "[Status] Int NULL," &
                               "[Canal] Int NULL," &
                               "[CanalAuto] BIT NOT NULL," &
                               "[Mode] Int NULL," &
                               "[Country] NVARCHAR(10) NULL," &
                               "[PowerDBM] Int NULL," &
                               "[Distance] Int NULL," &
                               "[HtMode] Int NULL," &
                               "[Speed] Decimal NULL," &
                               "[AdresseMAC] NVARCHAR(50) NULL," &
                               "[Mtu] Int NULL," &
                               "[ReseauID] Int NULL," &
                               "[ifIndex] Int NULL)"
        Return _CreateTable(strSql)
    End Function

    ''' <summary>
    ''' Creation de la table Fonction
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateTableFonctions() As Boolean
        ' Already contains ReseauID, ifIndex, Isolating and Connected. On a database created here,
        ' each ALTER statement in ModifieTableFonction therefore fails and returns False.
        Dim strSql As String = "CREATE TABLE [dbo].[Fonctions] (" &
                               "[UniqueID] Int NOT NULL PRIMARY KEY," &
                               "[ElementID] Int NOT NULL," &
                               "[ProduitID] NVARCHAR(50) NOT NULL," &
                               "[IndexFct] Int NOT NULL," &
                               "[Gamme] NVARCHAR(2) NULL," &
                               "[Role] Int NOT NULL," &
                               "[SSID] NVARCHAR(50) NULL," &
                               "[BSSID] NVARCHAR(50) NULL," &
                               "[Canal] Int NULL," &
                               "[CanalAuto] BIT NOT NULL," &
                               "[Securite] Int NULL," &
                               "[Bande] Int NULL," &
                               "[Association] Int NULL," &
                               "[SignalDbm] Int NULL," &
                               "[SignalPrct] Int NULL," &
                               "[ReseauID] Int NULL," &
                               "[ifIndex] Int NULL," &
                               "[Isolating] BIT NULL," &
                               "[Connected] BIT NULL)"
        Return _CreateTable(strSql)
    End Function

    Public Function CreateTableTraps() As Boolean
        ' DateReception is NOT NULL, so every insert must supply a reception date.
        Dim strSql As String = "CREATE TABLE [dbo].[Traps] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[ProduitID] NVARCHAR(50) NOT NULL," &
                               "[Libelle] NVARCHAR(50) NULL," &
                               "[DateReception] DATETIME NOT NULL)"
        Return _CreateTable(strSql)
    End Function

    ''' <summary>
    ''' Creation de la table Groupe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateTableGroupes() As Boolean
        ' Referenciel is a bare int with no constraint tying it to Referenciels.
        Dim strSql As String = "CREATE TABLE [dbo].[Groupes] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[Libelle] NVARCHAR(50) NOT NULL," &
                               "[Referenciel] int NULL," &
                               "[Description] NVARCHAR(512) NULL," &
                               "[DateCreation] DATETIME NULL)"
        Return _CreateTable(strSql)
    End Function

    ''' <summary>
    ''' Creation de la table Referenciel
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateTableReferentiels() As Boolean
        ' The table name is spelled Referenciels, which matches the name CreateAllTables checks
        ' with TableExist. Renaming one without the other would recreate the table on every run.
        Dim strSql As String = "CREATE TABLE [dbo].[Referenciels] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[Libelle] NVARCHAR(50) NULL," &
                               "[Description] NVARCHAR(512) NULL," &
                               "[DateCreation] DATETIME NULL)"
        Return _CreateTable(strSql)
    End Function

    ''' <summary>
    ''' Creation de la table LogProduit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateTableLogProduits() As Boolean
        ' Libelle is NVARCHAR(MAX), so log texts have no practical length limit.
        Dim strSql As String = "CREATE TABLE [dbo].[LogProduits] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[ProduitID] NVARCHAR(50) NOT NULL," &
                               "[ElementID] Int NULL," &
                               "[DateLog] DATETIME NULL," &
                               "[TypeLog] Int NOT NULL," &
                               "[Libelle] NVARCHAR(MAX) NULL)"
        Return _CreateTable(strSql)
    End Function

    ''' <summary>
    ''' Créer la table ConfigProduit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateTableConfigProduit() As Boolean
        ' Data is VARBINARY(MAX) and holds raw bytes, alongside Taille and Hash columns stored
        ' with the download date.
        Dim strSql As String = "CREATE TABLE [dbo].[ConfigProduit] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[ProduitID] NVARCHAR(50) NOT NULL," &
                               "[Description] NVARCHAR(MAX) NULL," &
                               "[DateDownload] DATETIME NULL," &
                               "[Taille] int NULL," &
                               "[Hash] NVARCHAR(50) NULL," &
                               "[Data] VARBINARY(MAX) NULL)"
        Return _CreateTable(strSql)
    End Function

    Public Function CreateTableNotifications() As Boolean
        ' The table is created as Notification in the singular, the same name CreateAllTables
        ' checks.
        Dim strSql As String = "CREATE TABLE [dbo].[Notification] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[ProduitID] NVARCHAR(50) NOT NULL," &
                               "[Notification] int NULL," &
                               "[Etat] BIT NULL," &
                               "[DateNotification] DATETIME NULL)"
        Return _CreateTable(strSql)
    End Function

    ''' <summary>
    ''' Creation d'une table Dal préference
    ''' </summary>
    ''' <returns>True si OK</returns>
    ''' <remarks></remarks>
    Public Function CreateTablePreferences() As Boolean
        ' The vbTab after [UniqueID] is only whitespace to SQL Server. bUtilisateur is already
        ' part of this statement, so ModifieTablePreference fails on databases created here.
        Dim strSql As String = "CREATE TABLE [dbo].[Preferences] (" &
                               "[UniqueID]" & vbTab & "int NOT NULL PRIMARY KEY," &
                               "[bDiscover] BIT NULL," &
                               "[Discover] int NULL," &
                               "[DiscoverTimeOut] int NULL," &
                               "[bPoll] BIT NULL," &
                               "[Poll] int NULL," &
                               "[bAssociation] BIT NULL," &
                               "[Association] int NULL," &
                               "[bGroupe] BIT NULL," &
                               "[bUtilisateur] BIT NULL," &
                               "[bAllInterface] BIT NULL," &
                               "[bBroadcast] BIT NULL," &
                               "[bUnicast] BIT NULL," &
                               "[bAutoValidate] BIT NULL," &
                               "[bAutoSnmp] BIT NULL," &
                               "[VersionSnmp] int NULL," &
                               "[SnmpPublic] NVARCHAR(50) NULL," &
                               "[SnmpPrivate] NVARCHAR(50) NULL," &
                               "[Usm] NVARCHAR(50) NULL," &
                               "[Security] int NULL," &
                               "[Auth] NVARCHAR(10) NULL," &
                               "[MdpAuth] NVARCHAR(50) NULL," &
                               "[Privacy] NVARCHAR(10) NULL," &
                               "[MdpPrivacy] NVARCHAR(50) NULL," &
                               "[SnmpTimeOut] int NULL," &
                               "[SnmpRetry] int NULL," &
                               "[bFicLog] BIT NULL," &
                               "[NomFicLog] NVARCHAR(50) NULL," &
                               "[UniteSignal] int NULL," &
                               "[WebHost] NVARCHAR(250) NULL," &
                               "[Tracking] int NULL," &
                               "[MapKey] NVARCHAR(100) NULL," &
                               "[Header] NVARCHAR(100) NULL," &
                               "[Footer] NVARCHAR(100) NULL," &
                               "[Watermark] NVARCHAR(100) NULL," &
                               "[bHeaderOnEachPage] BIT NULL," &
                               "[bIncludeHeader] BIT NULL," &
                               "[bIncludeHidden] BIT NULL," &
                               "[FormatExport] int NULL," &
                               "[BackColor] NVARCHAR(15) NULL," &
                               "[BackColorName] NVARCHAR(30) NULL," &
                               "[ForeColor] NVARCHAR(15) NULL," &
                               "[ForeColorName] NVARCHAR(30) NULL," &
                               "[NormalBackColor] NVARCHAR(15) NULL," &
                               "[NormalForeColor] NVARCHAR(15) NULL," &
                               "[NewBackColor] NVARCHAR(15) NULL," &
                               "[NewForeColor] NVARCHAR(15) NULL," &
                               "[ConfigBackColor] NVARCHAR(15) NULL," &
                               "[ConfigForeColor] NVARCHAR(15) NULL," &
                               "[NotConnectedBackColor] NVARCHAR(15) NULL," &
                               "[NotConnectedForeColor] NVARCHAR(15) NULL," &
                               "[IpConflitBackColor] NVARCHAR(15) NULL," &
                               "[IpConflitForeColor] NVARCHAR(15) NULL)"

        Return _CreateTable(strSql)
    End Function
    Public Function CreateTableInterfaces() As Boolean
        ' AdresseIP is limited to 25 characters.
        Dim strSql As String = "CREATE TABLE [dbo].[Interfaces] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[AdresseIP] NVARCHAR(25) NULL," &
                               "[Nom] NVARCHAR(50) NULL," &
                               "[Description] NVARCHAR(100) NULL," &
                               "[Checked] BIT NULL)"
        Return _CreateTable(strSql)
    End Function
    Public Function CreateTableUtilisateurs() As Boolean
        ' DroitID is an int like Droits.UniqueID, but no constraint links the two tables.
        Dim strSql As String = "CREATE TABLE [dbo].[Utilisateurs] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[DroitID] int NULL," &
                               "[Login] NVARCHAR(50) NULL," &
                               "[Password] NVARCHAR(100) NULL," &
                               "[Nom] NVARCHAR(50) NULL," &
                               "[Prenom] NVARCHAR(50) NULL," &
                               "[Mail] NVARCHAR(100) NULL," &
                               "[DateCreation] DATETIME NULL)"
        Return _CreateTable(strSql)
    End Function
    Public Function CreateTableDroits() As Boolean
        Dim strSql As String = "CREATE TABLE [dbo].[Droits] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[Nom] NVARCHAR(50) NULL," &
                               "[Description] NVARCHAR(50) NULL)"
        Return _CreateTable(strSql)
    End Function
    Public Function CreateTableSessions() As Boolean
        ' Rows are keyed by UniqueID, with DateDebut and DateFin both allowed to be NULL.
        Dim strSql As String = "CREATE TABLE [dbo].[Sessions] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[UtilisateurID] NVARCHAR(50) NULL," &
                               "[DateDebut] DATETIME NULL," &
                               "[DateFin] DATETIME NULL)"
        Return _CreateTable(strSql)
    End Function
    Public Function CreateTableReseaux() As Boolean
        ' Each row is tied to a product through ProduitID, and IndexRes is required.
        Dim strSql As String = "CREATE TABLE [dbo].[Reseaux] (" &
                               "[UniqueID] int NOT NULL PRIMARY KEY," &
                               "[ProduitID] NVARCHAR(50) NOT NULL," &
                               "[IndexRes] int NOT NULL," &
                               "[Name] NVARCHAR(50) NULL," &
                               "[Label] NVARCHAR(50) NULL," &
                               "[Status] int NULL," &
                               "[IfIndex] int NULL," &
                               "[Mode] int NULL," &
                               "[IpAddress] NVARCHAR(50) NULL," &
                               "[IpGateway] NVARCHAR(50) NULL," &
                               "[IpMask] NVARCHAR(50) NULL," &
                               "[AdresseMAC] NVARCHAR(50) NULL)"
        Return _CreateTable(strSql)
    End Function
    Public Function CreateTablePrefTraces() As Boolean
        ' Keyed by GroupeID rather than UniqueID, so a group has at most one row. Columns declared
        ' without NULL or NOT NULL take the server's default nullability.
        Dim strSql As String = "CREATE TABLE [dbo].[PrefTraces] (" &
                               "[GroupeID] int NOT NULL PRIMARY KEY," &
                               "[ReferentielID] int," &
                               "[DisplayDuration] int," &
                               "[TraceSize] int," &
                               "[ChartBackColor] NVARCHAR(15) NULL," &
                               "[Yinterval] int," &
                               "[ThresholdSize] int NULL," &
                               "[SampleTime] int NULL," &
                               "[ShowLowTreshold] BIT NULL," &
                               "[ShowHighTreshold] BIT NULL," &
                               "[LowThresholdColor] NVARCHAR(15) NULL," &
                               "[HighThresholdColor] NVARCHAR(15) NULL," &
                               "[ShowAlarmes] BIT NULL," &
                               "[ShowRoaming] BIT NULL)"
        Return _CreateTable(strSql)
    End Function
    Public Function CreateTableConfigAlarmes() As Boolean
        ' Categorie and Type are NOT NULL; GroupeID and ReferentielID are plain ints with no
        ' constraint.
        Dim strSql As String = "CREATE TABLE [dbo].[ConfigAlarmes] (" &
                               "[UniqueID]" & vbTab & "int NOT NULL PRIMARY KEY," &
                               "[GroupeID] int," &
                               "[ReferentielID] int," &
                               "[Categorie] int NOT NULL," &
                               "[Type] int NOT NULL," &
                               "[Checked] BIT NULL," &
                               "[Visible] BIT NULL," &
                               "[Value] int NULL)"


        Return _CreateTable(strSql)
    End Function
    Public Function CreateTableInfos() As Boolean
        ' Etat is NOT NULL, so each row must state it explicitly.
        Dim strSql As String = "CREATE TABLE [dbo].[Infos] (" &
                               "[UniqueID]" & vbTab & "int NOT NULL PRIMARY KEY," &
                               "[IPAddress] NVARCHAR(50) NULL," &
                               "[Etat] BIT NOT NULL," &
                               "[StartDate] DATETIME NULL," &
                               "[StopDate] DATETIME NULL," &
                               "[LastUpdate] DATETIME NULL)"
        Return _CreateTable(strSql)
    End Function

#End Region

#Region "Modification des tables"
    ''' <summary>
    ''' Ajout du champ bUtilisateur dans la table Preferences
    ''' </summary>
    Public Function ModifieTablePreference() As Boolean
        ' Fails when the column already exists, which includes any Preferences table created by
        ' CreateTablePreferences. The error goes to Erreur and False is returned.
        Dim strSql As String = "ALTER TABLE [dbo].[Preferences] ADD [bUtilisateur] bit NULL"
        Return _ModifieTable(strSql)
    End Function


    ''' <summary>
    ''' Ajout du champ bmodif
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModifieTableProduit() As Boolean
        ' True only if the column was added. If bModif already exists, the ALTER fails and the
        ' error is recorded in Erreur.
        Dim strSql As String
        Dim Rvb As Boolean = False
        strSql = "ALTER TABLE [dbo].[Produits] ADD [bModif] bit NULL"
        If _ModifieTable(strSql) Then Rvb = True
        Return Rvb
    End Function

    Public Function ModifieTableElement() As Boolean
        Dim strSql As String
        Dim Rvb As Boolean = False
        ' One ALTER statement adds both columns, so either both are added or neither is.
        ' _UpdateReseau is raised only when they were.
        strSql = "ALTER TABLE [dbo].[Elements] ADD [ReseauID] Int NULL, [ifIndex] Int NULL"
        If _ModifieTable(strSql) Then
            _UpdateReseau = True
            Rvb = True
        End If
        Return Rvb
    End Function
    ''' <summary>
    ''' Ajout des champs ReseauID, ifIndex, Isolating et Connected 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModifieTableFonction() As Boolean
        ' Three independent statements, each tried whatever the outcome of the others. The result
        ' is True if any of them added a column, and only the first sets _UpdateReseau. For
        ' example, with ReseauID and ifIndex present but Isolating absent, the first fails into
        ' Erreur and the second succeeds, so the call returns True with _UpdateReseau unchanged.
        Dim strSql As String
        Dim Rvb As Boolean = False
        strSql = "ALTER TABLE [dbo].[Fonctions] ADD [ReseauID] Int NULL, [ifIndex] Int NULL"
        If _ModifieTable(strSql) Then
            _UpdateReseau = True
            Rvb = True
        End If
        strSql = "ALTER TABLE [dbo].[Fonctions] ADD [Isolating] Bit NULL"
        If _ModifieTable(strSql) Then Rvb = True
        strSql = "ALTER TABLE [dbo].[Fonctions] ADD [Connected] Bit NULL"
        If _ModifieTable(strSql) Then Rvb = True

        Return Rvb
    End Function
#End Region


#Region "Test Existance de table"
    ''' <summary>
    ''' Table existe ?
    ''' </summary>
    ''' <param name="TableName">Le nom de la table</param>
    ''' <returns>True si la table existe</returns>
    ''' <remarks></remarks>
    Public Function TableExist(ByVal TableName As String) As Boolean
        ' Opens its own connection from MaConnectionString rather than using _Connection, so it
        ' works while _Connection is closed. That Open sits outside the Try and throws to the
        ' caller. The count covers views and tables in every schema, and LIKE treats _ and % in
        ' the name as wildcards. A query error returns False, which makes CreateAllTables attempt
        ' the creation.
        TableExist = False
        Dim sSql As String
        Dim ConnexionSql As New SqlConnection(MaConnectionString)
        Using (ConnexionSql)
            ConnexionSql.Open()
            Dim command As SqlCommand = ConnexionSql.CreateCommand()
            sSql = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES T WHERE T.TABLE_NAME LIKE @LookupTable"
            command = New SqlCommand(sSql, ConnexionSql)
            command.Parameters.AddWithValue("@LookupTable", TableName)
            Try
                Dim result As Int32 = CInt(command.ExecuteScalar())
                If result <> 0 Then
                    TableExist = True
                Else
                    TableExist = False
                End If
            Catch ex As Exception
                _Erreur.Status = True
                _Erreur.Description = ex.Message
                _Erreur.Source = ex.Source
            End Try
            ConnexionSql.Close()
        End Using
    End Function
#End Region

#Region "Supprime une table"
    ''' <summary>
    ''' Suppression de la table preference
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SupprimeTablePreference() As Boolean
        ' DROP TABLE deletes every row. The next CreateAllTables recreates an empty Preferences
        ' table and sets bNewPreferences. If the table is absent the drop fails, and the call
        ' returns False with Erreur set.
        Dim strSql As String = "DROP TABLE [dbo].[Preferences]"
        Return _DeleteTable(strSql)
    End Function
    Public Function SupprimeTableElement() As Boolean
        ' All Elements rows are lost. CreateAllTables recreates the table empty on its next run,
        ' with the current column set.
        Dim strSql As String = "DROP TABLE [dbo].[Elements]"
        Return _DeleteTable(strSql)
    End Function
    Public Function SupprimeTableFonction() As Boolean
        ' Same pattern for Fonctions: dropped here, recreated empty with the current columns by
        ' the next CreateAllTables.
        Dim strSql As String = "DROP TABLE [dbo].[Fonctions]"
        Return _DeleteTable(strSql)
    End Function
#End Region
#Region "Fonctions privées"


    ''' <summary>
    ''' Creation de la connexion avec le serveur SQL
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _CreateConnection()
        ' SqlConnectionStringBuilder quotes values that contain separators, so a Machine or Base
        ' with ; or = still produces a valid string. Any exception from the SqlConnection
        ' constructor is swallowed, and _Connection then keeps its previous value.
        Dim sCon As New SqlClient.SqlConnectionStringBuilder()

        sCon.DataSource = _Machine
        sCon.InitialCatalog = _Base
        sCon.IntegratedSecurity = True
        sCon.ConnectTimeout = _TimeOut
        Try
            _Connection = New SqlClient.SqlConnection(sCon.ConnectionString)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' No Try here: an invalid connection string throws straight to the caller of
    ''' CreateConnection(String).
    ''' </summary>
    Private Sub _CreateConnection(ConnectionString As String)
        ' MaConnectionString, which TableExist, the table helpers and every class use, follows.
        _ConnectionString = ConnectionString
        MaConnectionString = ConnectionString
        _Connection = New SqlClient.SqlConnection(ConnectionString)
    End Sub

    ''' <summary>
    ''' Prepare la base de données en local
    ''' </summary>
    ''' <param name="dbName">Le nom de la base</param>
    ''' <param name="dbFileName">Le nom du fichier mdf</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function _CreateDatabase(dbName As String, dbFileName As String, TypeDb As TypeBase) As Boolean
        ' Returns True only after CREATE DATABASE ran without an exception. For Azure it matches
        ' no Case and returns False.
        _CreateDatabase = False
        RaiseEvent CreatingDatabase()
        Select Case TypeDb
            Case TypeBase.Local
                ' Leaves MaConnectionString pointing at master on return. Callers must set it to
                ' the target database before CreateAllTables, as GetLocalDB does.
                MaConnectionString = "Data Source=(LocalDB)\MSSQLLocalDB;Initial Catalog=master;Integrated Security=True"
                Dim ConnexionSql As New SqlConnection(MaConnectionString)
                Try
                    Using (ConnexionSql)
                        ConnexionSql.Open()
                        Dim command As SqlCommand = ConnexionSql.CreateCommand()
                        ' Uses a second connection of its own to free the name; failures are
                        ' ignored, so creation goes ahead even when nothing was attached.
                        DetachDatabase(dbName)
                        'Creation de la nouvelle base
                        command.CommandText = $"CREATE DATABASE [{dbName.Replace("]", "]]")}] ON (NAME = N'{PrepareSqlString(dbName)}', FILENAME = '{PrepareSqlString(dbFileName)}')"
                        command.ExecuteNonQuery()
                        _CreateDatabase = True
                        ' Leaving the Select also leaves the Using block, which disposes the
                        ' master connection.
                        Exit Select
                    End Using
                Catch ex As Exception
                    ' Local failures are recorded in Erreur, and the result stays False.
                    _Erreur.Status = True
                    _Erreur.Description = ex.Message
                    _Erreur.Source = ex.Source
                End Try

            Case TypeBase.Express
                ' Here dbName carries the server name and dbFileName the new database's name, as
                ' GetExpressDB passes them. The login uses the credentials GetExpressDB stored in
                ' _Login and _Password.
                Dim sCon As String = $"Data Source= {dbName} ;Initial Catalog=master; Integrated Security=False; User ID={_Login};Password={_Password}; Connection Timeout=30"
                Dim ConnexionSql As New SqlConnection(sCon)
                Try

                    Using (ConnexionSql)
                        ConnexionSql.Open()
                        Dim command As SqlCommand = ConnexionSql.CreateCommand()
                        command.CommandText = $"CREATE DATABASE [{dbFileName.Replace("]", "]]")}]"
                        command.ExecuteNonQuery()
                        _CreateDatabase = True
                        Exit Select
                    End Using
                Catch ex As Exception
                    ' Express failures go only to the console and leave Erreur unchanged; the
                    ' caller sees only False.
                    Console.WriteLine(ex.Message)
                End Try
        End Select
    End Function


    ''' <summary>
    ''' Always targets LocalDB's master, whatever server is used elsewhere. sp_detach_db fails if
    ''' the database is not attached or still has open connections; that failure is swallowed and
    ''' gives False.
    ''' </summary>
    Private Function DetachDatabase(dbName As String) As Boolean
        Try
            Dim ConnexionSql As New SqlConnection("Data Source=(LocalDB)\MSSQLLocalDB;Initial Catalog=master;Integrated Security=True")
            Using (ConnexionSql)
                ConnexionSql.Open()
                Dim command As SqlCommand = ConnexionSql.CreateCommand()
                'Dis-Attacher la base existante 
                command.CommandText = "exec sp_detach_db @dbname"
                command.Parameters.AddWithValue("@dbname", dbName)
                command.ExecuteNonQuery()
                Return True
            End Using
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creation d'une table
    ''' </summary>
    ''' <param name="strSql"></param>
    ''' <returns>True si OK</returns>
    ''' <remarks></remarks>
    Private Function _CreateTable(strSql As String) As Boolean
        ' Opens a fresh connection on MaConnectionString for each statement. Connection errors are
        ' thrown because Open is outside the Try. Statement errors, such as a table that already
        ' exists, are recorded in Erreur and give False.
        _CreateTable = False
        Dim ConnexionSql As New SqlConnection(MaConnectionString)
        Using (ConnexionSql)
            ConnexionSql.Open()
            Dim command As SqlCommand = ConnexionSql.CreateCommand()
            command.CommandText = strSql
            Try
                command.ExecuteNonQuery()
                _CreateTable = True
            Catch ex As Exception
                _Erreur.Status = True
                _Erreur.Description = ex.Message
                _Erreur.Source = ex.Source
            End Try
            ConnexionSql.Close()
        End Using

    End Function
    Private Function _ModifieTable(strSql As String) As Boolean
        ' Same pattern as _CreateTable: its own connection, a thrown error if it cannot connect,
        ' and False with Erreur set if the ALTER fails.
        _ModifieTable = False
        Dim ConnexionSql As New SqlConnection(MaConnectionString)
        Using (ConnexionSql)
            ConnexionSql.Open()
            Dim command As SqlCommand = ConnexionSql.CreateCommand()
            command.CommandText = strSql
            Try
                command.ExecuteNonQuery()
                _ModifieTable = True
            Catch ex As Exception
                _Erreur.Status = True
                _Erreur.Description = ex.Message
                _Erreur.Source = ex.Source
            End Try
            ConnexionSql.Close()
        End Using


    End Function
    Private Function _DeleteTable(strSql As String) As Boolean
        ' Same pattern as _CreateTable, applied to the DROP statements of the Supprime methods.
        _DeleteTable = False
        Dim ConnexionSql As New SqlConnection(MaConnectionString)
        Using (ConnexionSql)
            ConnexionSql.Open()
            Dim command As SqlCommand = ConnexionSql.CreateCommand()
            command.CommandText = strSql
            Try
                command.ExecuteNonQuery()
                _DeleteTable = True
            Catch ex As Exception
                _Erreur.Status = True
                _Erreur.Description = ex.Message
                _Erreur.Source = ex.Source
            End Try
            ConnexionSql.Close()
        End Using
    End Function
    Private Function _OpenDataBase() As Boolean
        ' Probe only: returns True if MaConnectionString can be opened, otherwise writes the error
        ' to the console and returns False. Nothing is left open either way.
        Dim ConnexionSql As New SqlConnection(MaConnectionString)
        Using (ConnexionSql)
            Try
                ConnexionSql.Open()
                ConnexionSql.Close()
                Return True
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End Using
        Return False
    End Function
#End Region
End Class

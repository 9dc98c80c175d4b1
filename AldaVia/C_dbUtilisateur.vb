Option Strict Off
Imports System.Data.SqlClient

''' <summary>Classe d'accès aux données de la table Utilisateurs.</summary>
Public Class C_dbUtilisateur

#Region " Déclaration des variables membres et des propriétés "

    ''' <summary>Unique identifiant en clé primaire.</summary>
    Private _uniqueID As Integer = 0
    ''' <summary>Unique identifiant en clé primaire.</summary>
    Public Property UniqueID() As Integer
        Get
            Return _uniqueID
        End Get
        Set(value As Integer)
            _uniqueID = value
        End Set
    End Property

    ''' <summary>Numéro du droit associé.</summary>
    Private _droitID As Integer = 0
    ''' <summary>Numéro du droit associé.</summary>
    Public Property DroitID() As Integer
        Get
            Return _droitID
        End Get
        Set(value As Integer)
            _droitID = value
        End Set
    End Property

    ''' <summary>Login d'accès à l'application.</summary>
    Private _login As String = ""
    ''' <summary>Login d'accès à l'application.</summary>
    Public Property Login() As String
        Get
            Return _login
        End Get
        Set(value As String)
            _login = value
        End Set
    End Property

    ''' <summary>Mot de passe d'accès à l'application.</summary>
    Private _password As String = ""
    ''' <summary>Mot de passe d'accès à l'application.</summary>
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property

    ''' <summary>Nom de l'utilisateur.</summary>
    Private _nom As String = ""
    ''' <summary>Nom de l'utilisateur.</summary>
    Public Property Nom() As String
        Get
            Return _nom
        End Get
        Set(value As String)
            _nom = value
        End Set
    End Property

    ''' <summary>Prénom de l'utilisateur.</summary>
    Private _prenom As String = ""
    ''' <summary>Prénom de l'utilisateur.</summary>
    Public Property Prenom() As String
        Get
            Return _prenom
        End Get
        Set(value As String)
            _prenom = value
        End Set
    End Property

    ''' <summary>Adresse mail de l'utilisateur.</summary>
    Private _mail As String = ""
    ''' <summary>Adresse mail de l'utilisateur.</summary>
    Public Property Mail() As String
        Get
            Return _mail
        End Get
        Set(value As String)
            _mail = value
        End Set
    End Property

    ''' <summary>Date de création de l'enregistrement (date auto).</summary>
    Private _datecreation As Date = Date.Now
    ''' <summary>Date de création de l'enregistrement (date auto).</summary>
    Public Property DateCreation() As Date
        Get
            Return _datecreation
        End Get
        Set(value As Date)
            _datecreation = value
        End Set
    End Property

#End Region

    ''' <summary>Charge en mémoire la fiche courante.</summary>
    Public Function Charge() As Boolean
        ' Loads the row by the key already in _uniqueID. On a miss, the other fields keep their
        ' previous values.
        Return _Charge()
    End Function

    ''' <summary>Charge en mémoire la fiche correspondant au critère.</summary>
    Public Function Charge(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    ''' <summary>Teste l'existence de la fiche courante.</summary>
    Public Function Existe() As Boolean
        Return _Existe()
    End Function

    ''' <summary>Teste l'existence de la fiche correspondant au critère.</summary>
    Public Function Existe(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>Sauve en base la fiche courante.</summary>
    Public Function Sauve() As Boolean
        ' Any False from _Existe leads to an insert, whether the row is absent or the lookup
        ' failed. MaBaseSQL.Erreur.Status is not checked here.
        If _Existe() Then
            Return _Update()
        Else
            ' New rows take the current time as their creation date.
            _datecreation = DateTime.Now
            Return _Insert()
        End If
    End Function

    ''' <summary>Sauve en base la fiche correspondant au critère.</summary>
    Public Function Sauve(UniqueID As Integer) As Boolean
        ' Replaces the key, then updates the row with this id if present, or inserts it under this
        ' id otherwise.
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            _datecreation = DateTime.Now
            Return _Insert()
        End If
    End Function

    ''' <summary>Recherche l'identifiant max de la table (tous sites confondus).</summary>
    Public Function GetMax() As Integer
        ' Max is passed to MaBaseSQL.ExecuteScalar, and 1 is returned if that call leaves it
        ' unchanged. The query covers the whole Utilisateurs table.
        Dim Max As Integer = 1
        Using DbConnexion As New SqlConnection(MaConnectionString)
            DbConnexion.Open()
            Dim cmd As New SqlCommand("SELECT MAX(UniqueID) FROM Utilisateurs", DbConnexion)
            MaBaseSQL.ExecuteScalar(cmd, Max)
            DbConnexion.Close()
        End Using
        Return Max
    End Function

    ''' <summary>Indique le prochain identifiant non utilisé de la table.</summary>
    Public Function GetNext() As Integer
        ' Example: if the largest key is 12, this returns 12 + 1 = 13.
        Return GetMax() + 1
    End Function

    ''' <summary>Supprime la fiche courante.</summary>
    Public Function Delete() As Boolean
        Return _Delete()
    End Function

    ''' <summary>Supprime la fiche correspondant au critère.</summary>
    Public Function Delete(UniqueID As Integer) As Boolean
        ' After the call, the key stays set to this id.
        _uniqueID = UniqueID
        Return _Delete()
    End Function

#Region " Méthodes privées de traitement en base de données "
    ''' <summary>Charge une fiche en mémoire.</summary>
    Private Function _Charge() As Boolean
        Dim ReaderSQL As SqlDataReader
        Dim TrouveLig As Boolean = False
        Dim cmd As SqlCommand
        Dim sql As String

        ' The connection is scoped to this method. The reader is consumed before the Using block
        ' disposes it.
        Using DbConnexion As New SqlConnection(MaConnectionString)
            Try
                DbConnexion.Open()
                sql = "SELECT * FROM Utilisateurs WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sql, DbConnexion)
                ' AddWithValue infers the SQL type from the Integer value. The SqlDbType given to
                ' the new parameter is not applied.
                cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
                Try
                    ' Only SqlException is caught around the read; any other exception leaves the
                    ' method.
                    ReaderSQL = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    If Not ReaderSQL Is Nothing Then
                        If Not MaBaseSQL.Erreur.Status Then
                            ' Only the first matching row is read.
                            If ReaderSQL.HasRows Then
                                ReaderSQL.Read()
                                ' DBNull falls back to 0 for DroitID, an empty string for the text
                                ' columns, and Nothing for DateCreation, which becomes
                                ' Date.MinValue. IIf evaluates both branches, so each column is
                                ' read twice.
                                _droitID = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("DroitID")), 0, ReaderSQL.Item("DroitID")), Integer)
                                _login = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Login")), String.Empty, ReaderSQL.Item("Login")), String)
                                _password = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Password")), String.Empty, ReaderSQL.Item("Password")), String)
                                _nom = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Nom")), String.Empty, ReaderSQL.Item("Nom")), String)
                                _prenom = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Prenom")), String.Empty, ReaderSQL.Item("Prenom")), String)
                                _mail = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Mail")), String.Empty, ReaderSQL.Item("Mail")), String)
                                _datecreation = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("DateCreation")), Nothing, ReaderSQL.Item("DateCreation")), Date)
                                ReaderSQL.Close()
                                TrouveLig = True
                            End If
                        End If
                    End If
                Catch SqlEx As SqlException
                End Try
                DbConnexion.Close()
            Finally

            End Try
        End Using

        ' True only when a row was found and all its columns were copied.
        Return TrouveLig
    End Function

    ''' <summary>[_Existe] indique si l'enregistrement existe ou non dans la base.</summary>
    Private Function _Existe() As Boolean
        Dim ReaderSQL As SqlDataReader
        Dim trouve As Boolean = False
        Dim cmd As SqlCommand
        Dim sql As String

        Using DbConnexion As New SqlConnection(MaConnectionString)
            Try
                DbConnexion.Open()
                ' Runs the same lookup as _Charge; only HasRows is kept and no field changes.
                sql = "SELECT * FROM Utilisateurs WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sql, DbConnexion)
                cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
                Try
                    ReaderSQL = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    ' When MaBaseSQL.Erreur.Status is set, HasRows is not consulted and trouve
                    ' stays False.
                    If Not MaBaseSQL.Erreur.Status Then
                        trouve = ReaderSQL.HasRows
                        ReaderSQL.Close()
                    End If
                Catch SqlEx As SqlException
                End Try
                DbConnexion.Close()
            Finally

            End Try
        End Using

        ' False covers both an absent row and a failed query.
        Return trouve
    End Function

    ''' <summary>Ajout d'un enregistrement dans la base de donnée.</summary>
    Private Function _Insert() As Boolean
        Dim cmd As SqlCommand
        Dim sql As String
        Dim ret As Boolean = False

        Using DbConnexion As New SqlConnection(MaConnectionString)
            Try
                DbConnexion.Open()
                ' The key comes from _uniqueID rather than being generated here. With the default
                ' of 0, the row is stored under key 0.
                sql = "INSERT INTO Utilisateurs (UniqueId, DroitID, Login, Password, Nom, Prenom, Mail, DateCreation)" & _
                      " VALUES (@UniqueId, @DroitID, @Login, @Password, @Nom, @Prenom, @Mail, @DateCreation)"
                cmd = New SqlCommand(sql, DbConnexion)
                _MajParametres(cmd)
                Try
                    ' ret takes the result of MaBaseSQL.ExecuteNonQuery. It stays False when a
                    ' SqlException is caught; other exceptions leave the method.
                    ret = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch SqlEx As SqlException
                End Try
                DbConnexion.Close()
            Finally

            End Try
        End Using

        Return ret
    End Function

    ''' <summary>Mise à jour d'un enregistrement dans la base de donnée.</summary>
    Private Function _Update() As Boolean
        Dim cmd As SqlCommand
        Dim sql As String
        Dim ret As Boolean = False

        Using DbConnexion As New SqlConnection(MaConnectionString)
            Try
                DbConnexion.Open()
                ' Unlike C_dbGroupe._Update, no field is checked before this update runs. Every
                ' column, Password and DateCreation included, is overwritten with the in-memory
                ' values.
                sql = "UPDATE Utilisateurs SET DroitID = @DroitID" & _
                      ",Login = @Login" & _
                      ",Password = @Password" & _
                      ",Nom = @Nom" & _
                      ",Prenom = @Prenom" & _
                      ",Mail = @Mail" & _
                      ",DateCreation = @DateCreation" & _
                      " WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sql, DbConnexion)
                ' The same eight values as for the insert are bound, and @UniqueID serves the
                ' WHERE clause.
                _MajParametres(cmd)
                Try
                    ret = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch SqlEx As SqlException
                End Try
                DbConnexion.Close()
            Finally
            End Try
        End Using

        Return ret
    End Function

    ''' <summary>Supprime la fiche en cours dans la base de donnée.</summary>
    Private Function _Delete() As Boolean
        Dim cmd As SqlCommand
        Dim sql As String
        Dim ret As Boolean = False

        Using DbConnexion As New SqlConnection(MaConnectionString)
            Try
                DbConnexion.Open()
                ' Runs for any key value, zero and negatives included. The result is whatever
                ' MaBaseSQL.ExecuteNonQuery reports.
                sql = "DELETE Utilisateurs WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sql, DbConnexion)
                cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
                Try
                    ret = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch SqlEx As SqlException
                End Try
                DbConnexion.Close()
            Finally

            End Try
        End Using

        Return ret
    End Function

    ''' <summary>Mise en place des paramètres de la commande SQL de mise à jour.</summary>
    Private Sub _MajParametres(Cmd As SqlCommand)
        ' Each SqlParameter only supplies its name. The type and size given to it (such as 100 for
        ' @Password) are not applied, because AddWithValue infers the type from the field value.
        Cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue((New SqlParameter("@DroitID", SqlDbType.Int)).ParameterName, _droitID)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Login", SqlDbType.NVarChar, 50)).ParameterName, _login)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Password", SqlDbType.NVarChar, 100)).ParameterName, _password)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Nom", SqlDbType.NVarChar, 50)).ParameterName, _nom)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Prenom", SqlDbType.NVarChar, 50)).ParameterName, _prenom)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Mail", SqlDbType.NVarChar, 50)).ParameterName, _mail)
        Cmd.Parameters.AddWithValue((New SqlParameter("@DateCreation", SqlDbType.DateTime)).ParameterName, _datecreation)
    End Sub

#End Region

End Class

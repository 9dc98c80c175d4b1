Option Strict Off
Imports System.Data.SqlClient

''' <summary>Classe d'accès aux données de la table Groupes.</summary>
<Serializable>
Public Class C_dbGroupe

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

    ''' <summary>Libellé du groupe.</summary>
    Private _libelle As String = ""
    ''' <summary>Libellé du groupe.</summary>
    Public Property Libelle() As String
        Get
            Return _libelle
        End Get
        Set(value As String)
            _libelle = value
        End Set
    End Property

    ''' <summary>Indique si le groupe est un réferenciel.</summary>
    Private _referenciel As Integer = 0
    ''' <summary>Indique si le groupe est un réferenciel.</summary>
    Public Property Referenciel() As Integer
        Get
            Return _referenciel
        End Get
        Set(value As Integer)
            _referenciel = value
        End Set
    End Property

    ''' <summary>Description sur les conditions du groupement.</summary>
    Private _description As String = ""
    ''' <summary>Description sur les conditions du groupement.</summary>
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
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
        ' Loads the row whose key is already in _uniqueID. When no row matches or the read fails,
        ' False is returned and the other fields keep their previous values.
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
        ' Whether the row exists decides between UPDATE and INSERT. When _Existe returns False and
        ' MaBaseSQL.Erreur.Status is set, nothing is inserted and False is returned.
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            ' A new row gets the current time as its creation date, replacing whatever the field
            ' held.
            _datecreation = DateTime.Now
            Return _Insert()
        End If
    End Function

    ''' <summary>Sauve en base la fiche correspondant au critère.</summary>
    Public Function Sauve(UniqueID As Integer) As Boolean
        ' Follows the same flow as Sauve() after the key is replaced. A row with this id is
        ' updated if present and is otherwise inserted under this id.
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            _datecreation = DateTime.Now
            Return _Insert()
        End If
    End Function

    ''' <summary>Recherche l'identifiant max de la table (tous sites confondus).</summary>
    Public Function GetMax() As Integer
        ' Max is passed to MaBaseSQL.ExecuteScalar as its second argument, and 1 is returned if
        ' that call leaves it unchanged. The query covers the whole Groupes table, with no filter.
        Dim Max As Integer = 1
        Using DbConnexion As New SqlConnection(MaConnectionString)
            DbConnexion.Open()
            Dim cmd As New SqlCommand("SELECT MAX(UniqueID) FROM Groupes", DbConnexion)
            MaBaseSQL.ExecuteScalar(cmd, Max)
            DbConnexion.Close()
        End Using
        Return Max
    End Function

    ''' <summary>Indique le prochain identifiant non utilisé de la table.</summary>
    Public Function GetNext() As Integer
        ' Example: if the largest UniqueID is 7, this returns 7 + 1 = 8.
        Return GetMax() + 1
    End Function

    ''' <summary>Supprime la fiche courante.</summary>
    Public Function Delete() As Boolean
        Return _Delete()
    End Function

    ''' <summary>Supprime la fiche correspondant au critère.</summary>
    Public Function Delete(UniqueID As Integer) As Boolean
        ' The key is set first, so afterwards _uniqueID holds this id whether or not a row was
        ' removed.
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

        ' The connection is opened and disposed within this method. The reader from
        ' MaBaseSQL.GetDataReader is consumed before the Using block ends.
        Using DbConnexion As New SqlConnection(MaConnectionString)
            Try
                DbConnexion.Open()
                sql = "SELECT * FROM Groupes WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sql, DbConnexion)
                ' Only the name of the new SqlParameter is used. AddWithValue infers the SQL type
                ' from the Integer value of _uniqueID.
                cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
                Try
                    ReaderSQL = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    If Not ReaderSQL Is Nothing Then
                        If Not MaBaseSQL.Erreur.Status Then
                            ' Only the first row is read, even if several match.
                            If ReaderSQL.HasRows Then
                                ReaderSQL.Read()
                                ' Each column falls back to a default when it is DBNull: an empty
                                ' string for text, 0 for Referenciel, and Nothing for
                                ' DateCreation, which converts to Date.MinValue. IIf evaluates
                                ' both branches, so each column is read twice per assignment.
                                _libelle = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Libelle")), String.Empty, ReaderSQL.Item("Libelle")), String)
                                _referenciel = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Referenciel")), 0, ReaderSQL.Item("Referenciel")), Integer)
                                _description = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Description")), String.Empty, ReaderSQL.Item("Description")), String)
                                _datecreation = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("DateCreation")), Nothing, ReaderSQL.Item("DateCreation")), Date)
                                ReaderSQL.Close()
                                TrouveLig = True
                            End If
                        End If
                    End If
                Catch SqlEx As SqlException
                Catch ex As Exception
                End Try
                DbConnexion.Close()
            Finally

            End Try
        End Using

        ' True only when a row was found and copied. A null reader, a set MaBaseSQL.Erreur.Status,
        ' an empty result or any caught exception all leave it False.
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
                ' Runs the same lookup as _Charge, but only HasRows is kept and no field is
                ' changed.
                sql = "SELECT * FROM Groupes WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sql, DbConnexion)
                cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
                Try
                    ReaderSQL = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    If Not MaBaseSQL.Erreur.Status Then
                        trouve = ReaderSQL.HasRows
                        ReaderSQL.Close()
                    End If
                Catch SqlEx As SqlException
                Catch ex As Exception
                End Try
                DbConnexion.Close()
            Finally

            End Try
        End Using

        ' False covers both a missing row and a failed query. Sauve tells them apart through
        ' MaBaseSQL.Erreur.Status.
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
                ' The key is taken from _uniqueID, not generated here. A new group saved with the
                ' default 0 is stored under key 0, which is the id that C_dbGroupes.Charge leaves
                ' out.
                sql = "INSERT INTO Groupes (UniqueId, Libelle, Referenciel, Description, DateCreation)" & _
                      " VALUES (@UniqueId, @Libelle, @Referenciel, @Description, @DateCreation)"
                cmd = New SqlCommand(sql, DbConnexion)
                ' Binds all five values. _Update reuses this same routine.
                _MajParametres(cmd)
                Try
                    ' ret takes whatever MaBaseSQL.ExecuteNonQuery returns. If that call throws,
                    ' ret stays False.
                    ret = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch SqlEx As SqlException
                Catch ex As Exception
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
                ' An empty label skips the UPDATE and returns False without touching the row.
                ' Because Sauve comes here whenever the row exists, an existing group is only
                ' rewritten when Libelle is non-empty.
                If _libelle <> String.Empty Then
                    ' Every column except the key is overwritten, DateCreation included, with the
                    ' in-memory values.
                    sql = "UPDATE Groupes SET Libelle = @Libelle,Referenciel = @Referenciel,Description = @Description,DateCreation = @DateCreation" & _
                          " WHERE UniqueID = @UniqueID"
                    cmd = New SqlCommand(sql, DbConnexion)
                    _MajParametres(cmd)
                    Try
                        ret = MaBaseSQL.ExecuteNonQuery(cmd)
                    Catch SqlEx As SqlException
                    Catch ex As Exception
                    End Try
                End If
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
                ' Keys of zero or below are never deleted: the method returns False without
                ' running a query.
                If _uniqueID > 0 Then
                    sql = "DELETE Groupes WHERE UniqueID = @UniqueID"
                    cmd = New SqlCommand(sql, DbConnexion)
                    cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
                    Try
                        ret = MaBaseSQL.ExecuteNonQuery(cmd)
                    Catch SqlEx As SqlException
                    Catch ex As Exception
                    End Try
                End If
                DbConnexion.Close()
            Finally

            End Try
        End Using

        Return ret
    End Function

    ''' <summary>Mise en place des paramètres de la commande SQL de mise à jour.</summary>
    Private Sub _MajParametres(Cmd As SqlCommand)
        ' Each SqlParameter only supplies its name. The type and size given to it (such as 50 for
        ' @Libelle) are not applied, because AddWithValue infers the SQL type from the field
        ' value. Both _Insert and _Update use this routine, which is why @UniqueID is always
        ' bound.
        Cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Libelle", SqlDbType.NVarChar, 50)).ParameterName, _libelle)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Referenciel", SqlDbType.Int)).ParameterName, _referenciel)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Description", SqlDbType.NVarChar)).ParameterName, _description)
        Cmd.Parameters.AddWithValue((New SqlParameter("@DateCreation", SqlDbType.DateTime)).ParameterName, _datecreation)
    End Sub

#End Region

End Class

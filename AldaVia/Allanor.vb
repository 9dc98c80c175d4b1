Imports System.Data.SqlClient

''' <summary>
'''     Définition d'un objet droit
''' </summary>
Public Class C_dbDroit
    Private _uniqueID As Integer
    Private _nom As String
    Private _description As String

    ''' <summary>
    '''     Identifiant unique du droit
    ''' </summary>
    ''' <returns></returns>
    Public Property UniqueId() As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal Value As Integer)
            _uniqueID = Value
        End Set
    End Property

    ''' <summary>
    '''     Nom du droit
    ''' </summary>
    ''' <returns></returns>
    Public Property Nom() As String
        Get
            Return _nom
        End Get
        Set(ByVal Value As String)
            _nom = Value
        End Set
    End Property

    ''' <summary>
    '''     Description du droit (peut contenir les droits hérités)
    ''' </summary>
    ''' <returns></returns>
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    ''' <summary>
    '''     Constructeur par défaut
    ''' </summary>
    Public Sub New()
        ' Id 0 means the right has no stored row yet. _Charge and _Update refuse ids of 0 or
        ' below.
        _uniqueID = 0
        _nom = ""
        _description = ""
    End Sub

    ''' <summary>
    '''     Charge un droit depuis la base
    ''' </summary>
    ''' <returns>Vrai si l'élément à été trouvé</returns>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function

    ''' <summary>
    '''     Charge un droit depuis la base
    ''' </summary>
    ''' <param name="UniqueID">L'identifiant du droit à charger</param>
    ''' <returns>Vrai si l'élément à été trouvé</returns>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        ' The given id is kept in the object even when no row is found, so a later Sauve()
        ' uses it.
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    ''' <summary>
    '''     Teste l'existence du droit
    ''' </summary>
    ''' <returns>Vrai si l'élément existe</returns>
    Public Function Existe() As Boolean
        Return _Existe()
    End Function

    ''' <summary>
    '''     Teste l'existence du droit
    ''' </summary>
    ''' <param name="UniqueID">L'identifiant du droit a tester</param>
    ''' <returns>Vrai si l'élément existe</returns>
    Public Function Existe(ByVal UniqueID As Integer) As Boolean
        ' The given id stays in the object after the test and decides what a later Sauve()
        ' does.
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    '''     Sauvegarde le droit dans la base. Si le droit existe déjà, il est mis à jour,
    ''' sinon il est créé et son identifiant unique est généré automatiquement
    ''' </summary>
    ''' <returns>Vrai si la sauvegarde s'est bien déroulée</returns>
    Public Function Sauve() As Boolean
        ' _Existe tests the current _uniqueID, so the id in the object decides whether the row
        ' is updated or inserted.
        If _Existe() Then
            Return _Update()
        End If
        ' A new right always gets GetNext as its id, so any id set before this call is
        ' replaced when no row matches it. For example, with a highest stored id of 7, the
        ' right is inserted as 8.
        _uniqueID = GetNext()
        Return _Insert()
    End Function

    ''' <summary>
    '''     Sauvegarde le droit dans la base. Si le droit existe déjà, il est mis à jour,
    ''' sinon il est créé
    ''' </summary>
    ''' <param name="UniqueID">L'identifiant du droit à sauvegarder</param>
    ''' <returns>Vrai si la sauvegarde s'est bien déroulée</returns>
    Public Function Sauve(ByVal UniqueID As Integer) As Boolean
        ' Unlike Sauve(), this overload never calls GetNext. When no row matches, the caller's
        ' id is inserted as given.
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        End If
        Return _Insert()
    End Function

    ''' <summary>
    '''     Cherche un droit dans la base
    ''' </summary>
    ''' <returns>Vrai si la recherche s'est bien déroulée</returns>
    Public Function Cherche(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Cherche()
    End Function

    ''' <summary>
    '''     Recherche la valeur la plusgrande de l'ID unique
    ''' </summary>
    ''' <returns>la valeur la plus grande de l'ID, 1 si la table est vide</returns>
    Public Function GetMax() As Integer
        ' Id starts at 1, so 1 is returned whenever ExecuteScalar leaves Id unchanged.
        Dim Id As Integer = 1
        Using myConnection = New SqlConnection(MaConnectionString)
            myConnection.Open()
            Dim Cmd As New SqlCommand("Select MAX(UniqueID) FROM Droits", myConnection)
            MaBaseSQL.ExecuteScalar(Cmd, Id)
            myConnection.Close()
        End Using
        Return Id
    End Function

    ''' <summary>
    '''     Retourne l'identifiant unique disponible pour l'ajout d'un droit
    ''' </summary>
    ''' <returns>le prochain identifiat non utilisé</returns>
    Public Function GetNext() As Integer
        ' This is the highest stored id plus one. For example, a highest id of 12 gives 13.
        Return GetMax() + 1
    End Function

#Region "Acces BD"

    ''' <summary>
    '''     Charge un droit depuis la base
    ''' </summary>
    ''' <returns>Vrai si l'élément à été trouvé</returns>
    Private Function _Charge() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            ' An id of 0 or below returns False without querying, and the current fields stay
            ' as they are.
            If _uniqueID > 0 Then
                Const SqlString As String = "Select * FROM Droits WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(SqlString, myConnection)
                ' AddWithValue only takes the name from this SqlParameter, and its SqlDbType
                ' is dropped. The parameter type is inferred from the Integer value, which
                ' gives Int.
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                ' Every exception is caught and ignored, so a failure shows up only as a False
                ' return with the fields unchanged.
                Try
                    Dim Resultat = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                    ' The reader is used only when it exists and MaBaseSQL.Erreur.Status is
                    ' False. A True Status is treated as a failure.
                    If Resultat IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                        ' Only the first row is read, because UniqueID is looked up as a
                        ' single record.
                        If Resultat.HasRows Then
                            Resultat.Read()
                            ' DBNull columns become 0 or an empty string, so the fields never
                            ' hold Nothing after a successful load.
                            _uniqueID = If(Convert.IsDBNull(Resultat("UniqueID")), 0, Resultat("UniqueID"))
                            _nom = If(Convert.IsDBNull(Resultat("Nom")), String.Empty, Resultat("Nom"))
                            _description = If(Convert.IsDBNull(Resultat("Description")), String.Empty, Resultat("Description"))
                            Resultat.Close()
                            retour = True
                        End If
                    End If
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Teste l'existence d'un droit
    ''' </summary>
    ''' <returns>Vrai si l'élément existe</returns>
    Private Function _Existe() As Boolean
        ' No id > 0 guard here. Any value, including 0, is queried, so a stored row with
        ' UniqueID 0 makes this True.
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            Const SqlString As String = "Select * FROM Droits WHERE UniqueID = @UniqueID"
            Dim Cmd As New SqlCommand(SqlString, myConnection)
            Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                Dim Resultat = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                If Resultat IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                    ' HasRows is True as soon as one row matches. The row content is not read.
                    retour = Resultat.HasRows
                    Resultat.Close()
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Ajoute un droit dans la base
    ''' </summary>
    ''' <returns>Vrai si l'ajout s'est bien déroulé</returns>
    Private Function _Insert() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            Const SqlString As String = _
                    "INSERT INTO Droits (UniqueID, Nom, Description) VALUES (@UniqueID, @Nom, @Description)"
            Dim Cmd As New SqlCommand(SqlString, myConnection)
            ' Named parameters are used, so the order they are added in does not matter to the
            ' INSERT.
            _MajParametres(Cmd)
            Try
                ' The result is whatever Boolean MaBaseSQL.ExecuteNonQuery gives. Any
                ' exception leaves it False.
                retour = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Met àà jour les données d'un droit
    ''' </summary>
    ''' <returns>Vrai si la mise à jour c'est bien déroulée</returns>
    Private Function _Update() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            ' An id of 0 or below is never updated and gives False. Sauve() reaches this with
            ' id 0 only when a row with UniqueID 0 exists.
            If _uniqueID > 0 Then
                Const SqlString As String = _
                        "UPDATE Droits Set Nom = @Nom,Description = @Description WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(SqlString, myConnection)
                _MajParametres(Cmd)
                Try
                    retour = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Cherche le droit actuel dans la base
    ''' </summary>
    ''' <returns>Vrai si la recherche s'est bien déroulée</returns>
    Private Function _Cherche() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            If _uniqueID > 0 Then
                Const SqlString As String = "Select * FROM Droits WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(SqlString, myConnection)
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Cmd.Parameters.AddWithValue(New SqlParameter("@Nom", SqlDbType.NVarChar, 50).ParameterName, _nom)
                Cmd.Parameters.AddWithValue(New SqlParameter("@Description", SqlDbType.NVarChar, 100).ParameterName, _
                                            _description)
                Try
                    Dim Resultat = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                    If Resultat IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                        If Resultat.HasRows Then
                            Resultat.Read()
                            _uniqueID = If(Convert.IsDBNull(Resultat("UniqueID")), 0, Resultat("UniqueID"))
                            _nom = If(Convert.IsDBNull(Resultat("Nom")), String.Empty, Resultat("Nom"))
                            _description = If(Convert.IsDBNull(Resultat("Description")), String.Empty, _
                                              Resultat("Description"))
                            Resultat.Close()
                            retour = True
                        End If
                    End If
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Supprime le droit aclué de la base
    ''' </summary>
    ''' <returns></returns>
    Private Function _Delete() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            If _uniqueID > 0 Then
                Const SqlString As String = "DELETE Droits WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(SqlString, myConnection)
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    retour = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Procédure utilitaire de mise à jour des parammètres d'une commande SQL
    ''' </summary>
    ''' <param name="Cmd">Commande SQL à mettre à jour</param>
    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        ' These names must match the placeholders in both the INSERT and UPDATE texts. The
        ' UPDATE uses @UniqueID only in its WHERE clause, so the stored id never changes
        ' there.
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Nom", SqlDbType.NVarChar, 50).ParameterName, _nom)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Description", SqlDbType.NVarChar, 100).ParameterName, _
                                    _description)
    End Sub

#End Region

End Class

''' <summary>
'''     Liste d'objets C_dbDroit
''' </summary>
Public Class C_dbDroits
    Inherits List(Of C_dbDroit)

    ''' <summary>
    '''     Charge la liste des droits
    ''' </summary>
    ''' <returns>Vrai si la chargement s'est bien déroulée</returns>
    Public Function Charge() As Boolean
        Dim retour As Boolean = False
        ' The list is emptied first, so it holds only the rows of this load. If an exception
        ' stops the read partway, the rows already added stay in the list and False is
        ' returned.
        Clear()
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            Const SQLString As String = "Select * FROM Droits"
            Dim Cmd As New SqlCommand(SQLString, myConnection)
            ' _Charge runs on the connection opened just above and adds rows to the list
            ' cleared by Clear.
            retour = _Charge(Cmd)
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Supprime tout le contenu de la table de facon définitve
    ''' </summary>
    ''' <returns>Vrai si la suppression s'est bien déroulée</returns>
    Public Function Delete() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            ' There is no WHERE clause, so every row of Droits is removed. This list object is
            ' not cleared by this call.
            Const SqlString As String = "DELETE FROM Droits"
            Dim Cmd As New SqlCommand(SqlString, myConnection)
            Try
                retour = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Procédure utilitaire de chargement des données de la table droits
    ''' </summary>
    ''' <param name="Cmd">Requete SQL a transmettre à la base 
    '''     (La liste doit avoir été initialisée avant l'appel à cette procédure)</param>
    Private Function _Charge(ByVal Cmd As SqlCommand) As Boolean
        Dim retour As Boolean = False
        Try
            Dim Resultat = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            ' The same rule as the single load applies: no reader, or a True Erreur.Status,
            ' leaves the list empty and returns False.
            If Resultat IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                ' A query that succeeds but returns no rows gives False, the same as an error,
                ' while the list stays empty.
                If Resultat.HasRows Then
                    While Resultat.Read()
                        Dim Element = New C_dbDroit()
                        Element.UniqueId = If(Convert.IsDBNull(Resultat("UniqueID")), 0, Resultat("UniqueID"))
                        Element.Nom = If(Convert.IsDBNull(Resultat("Nom")), String.Empty, Resultat("Nom"))
                        Element.Description = If(Convert.IsDBNull(Resultat("Description")), String.Empty, _
                                                 Resultat("Description"))
                        Add(Element)
                    End While
                    ' The reader is closed only after the last row has been read.
                    Resultat.Close()
                    ' True means the query ran and at least one row was added.
                    retour = True
                End If
            End If
        Catch ex As SqlException
        Catch ex As Exception
        End Try
        Return retour
    End Function
End Class

''' <summary>
'''     Définition d'un objet session
''' </summary>
Public Class C_dbSession
    Private _uniqueID As Integer
    Private _utilisateurID As Integer
    Private _datedebut As Date
    Private _datefin As Date

    ''' <summary>
    '''     Identifiant unique de la session
    ''' </summary>
    ''' <returns></returns>
    Public Property UniqueID() As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal Value As Integer)
            _uniqueID = Value
        End Set
    End Property

    ''' <summary>
    '''     Identifiant unique de l'utilisateur
    ''' </summary>
    ''' <returns></returns>
    Public Property UtilisateurID() As Integer
        Get
            Return _utilisateurID
        End Get
        Set(ByVal Value As Integer)
            _utilisateurID = Value
        End Set
    End Property

    ''' <summary>
    '''     Date de début de la session
    ''' </summary>
    ''' <returns></returns>
    Public Property DateDebut() As Date
        Get
            Return _datedebut
        End Get
        Set(ByVal Value As Date)
            _datedebut = Value
        End Set
    End Property

    ''' <summary>
    '''     Date de fin de la session
    ''' </summary>
    ''' <returns></returns>
    Public Property DateFin() As Date
        Get
            Return _datefin
        End Get
        Set(ByVal Value As Date)
            _datefin = Value
        End Set
    End Property

    ''' <summary>
    '''     Constructeur par défaut
    ''' </summary>
    Public Sub New()
        ' Both dates start at the current time, so a new session holds valid dates before any
        ' load.
        _uniqueID = 0
        _utilisateurID = 0
        _datedebut = Date.Now
        _datefin = Date.Now
    End Sub

    ''' <summary>
    '''     Charge un session depuis la base
    ''' </summary>
    ''' <returns>Vrai si l'élément à été trouvé</returns>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function

    ''' <summary>
    '''     Charge un session depuis la base
    ''' </summary>
    ''' <param name="UniqueID">L'identifiant de la session à charger</param>
    ''' <returns>Vrai si l'élément à été trouvé</returns>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    ''' <summary>
    '''     Teste l'existence de la session
    ''' </summary>
    ''' <returns>Vrai si l'élément existe</returns>
    Public Function Existe() As Boolean
        Return _Existe()
    End Function

    ''' <summary>
    '''     Teste l'existence de la session
    ''' </summary>
    ''' <param name="UniqueID">L'identifiant de la session a tester</param>
    ''' <returns>Vrai si l'élément existe</returns>
    Public Function Existe(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    '''     Sauvegarde la session dans la base. Si la session existe déjà, elle est mise à jour,
    ''' sinon elle est créée
    ''' </summary>
    ''' <returns>Vrai si la sauvegarde s'est bien déroulée</returns>
    Public Function Sauve() As Boolean
        ' Session saves never generate an id. A session not found is inserted with its current
        ' _uniqueID, which is 0 after the default constructor.
        If _Existe() Then
            Return _Update()
        End If
        ' DateDebut is set to the current time only on insert. An update writes back whatever
        ' DateDebut the object holds.
        _datedebut = Date.Now()
        Return _Insert()
    End Function

    ''' <summary>
    '''     Sauvegarde la session dans la base. Si la session existe déjà, elle est mise à jour,
    ''' sinon elle est créée
    ''' </summary>
    ''' <param name="UniqueID">L'identifiant de la session à sauvegarder</param>
    ''' <returns>Vrai si la sauvegarde s'est bien déroulée</returns>
    Public Function Sauve(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        ' The id given here replaces the current one before the existence test, so it decides
        ' between update and insert.
        If _Existe() Then
            Return _Update()
        End If
        _datedebut = Date.Now()
        Return _Insert()
    End Function

    ''' <summary>
    '''     Recherche la valeur la plusgrande de l'ID unique
    ''' </summary>
    ''' <returns>la valeur la plus grande de l'ID, 1 si la table est vide</returns>
    Public Function GetMax() As Integer
        Dim Id As Integer = 1
        Using myConnection = New SqlConnection(MaConnectionString)
            myConnection.Open()
            Dim Cmd As New SqlCommand("SELECT MAX(UniqueID) FROM Sessions", myConnection)
            MaBaseSQL.ExecuteScalar(Cmd, Id)
            myConnection.Close()
        End Using
        Return Id
    End Function

    ''' <summary>
    '''     Retourne l'identifiant unique disponible pour l'ajout d'une session
    ''' </summary>
    ''' <returns>le prochain identifiat non utilisé</returns>
    Public Function GetNext() As Integer
        ' This is the highest session id plus one. Sauve never calls it, so callers must set
        ' UniqueID from it themselves.
        Return GetMax() + 1
    End Function

    ''' <summary>
    '''     Supprime la session actuelle de la base
    ''' </summary>
    ''' <returns>Vrai si la suppression s'est bien deroulée, faux en cas d'erreur SQL</returns>
    Public Function Delete() As Boolean
        Return _Delete()
    End Function

    ''' <summary>
    '''     Supprime la sessionk UniqueID de la base
    ''' </summary>
    ''' <param name="UniqueID">L'identifiant de la session à supprimer</param>
    ''' <returns>Vrai si la suppression s'est bien deroulée, faux en cas d'erreur SQL</returns>
    Public Function Delete(ByVal UniqueID As Integer) As Boolean
        ' The given id stays in the object after the delete.
        _uniqueID = UniqueID
        Return _Delete()
    End Function

#Region "Acces BD"

    ''' <summary>
    '''     Charge un session depuis la base
    ''' </summary>
    ''' <returns>Vrai si l'élément à été trouvé</returns>
    Private Function _Charge() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            ' There is no id > 0 guard here. Any id, including 0, is looked up.
            Const SqlString As String = "SELECT * FROM Sessions WHERE UniqueID = @UniqueID"
            Dim Cmd As New SqlCommand(SqlString, myConnection)
            Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                Dim Resultat = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                If Resultat IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                    If Resultat.HasRows Then
                        Resultat.Read()
                        ' _uniqueID is not read back from the row, so it keeps the value used
                        ' for the lookup.
                        _utilisateurID = If(Convert.IsDBNull(Resultat("UtilisateurID")), 0, Resultat("UtilisateurID"))
                        _datedebut = If(Convert.IsDBNull(Resultat("DateDebut")), Nothing, Resultat("DateDebut"))
                        _datefin = If(Convert.IsDBNull(Resultat("DateFin")), Nothing, Resultat("DateFin"))
                        Resultat.Close()
                        retour = True
                    End If
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Teste l'existence session en base
    ''' </summary>
    ''' <returns>Vrai si l'élément existe</returns>
    Private Function _Existe() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            Const SqlString As String = "SELECT * FROM Sessions WHERE UniqueID = @UniqueID"
            Dim Cmd As New SqlCommand(SqlString, myConnection)
            ' The same parameter naming as the other queries applies: the type is inferred
            ' from the Integer value.
            Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                Dim Resultat = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                If Not MaBaseSQL.Erreur.Status Then
                    retour = Resultat.HasRows
                    Resultat.Close()
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Ajoute une session dans la base
    ''' </summary>
    ''' <returns>Vrai si l'ajout s'est bien déroulé</returns>
    Private Function _Insert() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            Const SqlString As String =
                "INSERT INTO Sessions (UniqueId, UtilisateurID, DateDebut, DateFin) VALUES (@UniqueId, @UtilisateurID, @DateDebut, @DateFin)"
            Dim Cmd As New SqlCommand(SqlString, myConnection)
            ' The INSERT text spells @UniqueId. SQL Server parameter names are matched without
            ' regard to case under the usual collations, so it binds to @UniqueID.
            _MajParametres(Cmd)
            Try
                retour = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Met àà jour les données d'une session
    ''' </summary>
    ''' <returns>Vrai si la mise à jour c'est bien déroulée</returns>
    Private Function _Update() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            Const SqlString As String =
                "UPDATE Sessions SET UtilisateurID = @UtilisateurID,DateDebut = @DateDebut,DateFin = @DateFin WHERE UniqueID = @UniqueID"
            Dim Cmd As New SqlCommand(SqlString, myConnection)
            ' Every column is rewritten from the object, so fields not loaded first overwrite
            ' the stored values.
            _MajParametres(Cmd)
            Try
                retour = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Supprime la session actuelle de la base
    ''' </summary>
    ''' <returns>Vrai si la suppression s'est bien deroulée, faux en cas d'erreur SQL</returns>
    Private Function _Delete() As Boolean
        Dim retour As Boolean = False
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            ' Ids of 0 or below are never deleted and return False without a query.
            If _uniqueID > 0 Then
                Const SqlString As String = "DELETE Sessions WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(SqlString, myConnection)
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    retour = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Procédure utilitaire de mise à jour des parammètres d'une commande SQL
    ''' </summary>
    ''' <param name="Cmd">Commande SQL à mettre à jour</param>
    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UtilisateurID", SqlDbType.Int).ParameterName, _utilisateurID)
        ' The DateTime type is inferred from the Date values. A Date outside the SQL datetime
        ' range, which starts in 1753, fails when the command runs, and the catch turns that
        ' into False.
        Cmd.Parameters.AddWithValue(New SqlParameter("@DateDebut", SqlDbType.DateTime).ParameterName, _datedebut)
        Cmd.Parameters.AddWithValue(New SqlParameter("@DateFin", SqlDbType.DateTime).ParameterName, _datefin)
    End Sub

#End Region

End Class

''' <summary>
'''     Liste d'objets C_dbSession
''' </summary>
Public Class C_dbSessions
    Inherits List(Of C_dbSession)

    ''' <summary>
    '''     Charge la liste de session
    ''' </summary>
    ''' <returns>Vrai si la chargement s'est bien déroulée</returns>
    Public Function Charge() As Boolean
        Dim retour As Boolean = False
        ' The list is emptied before loading, as in C_dbDroits.Charge.
        Clear()
        Using myConnection As New SqlConnection(MaConnectionString)
            myConnection.Open()
            ' Rows with UniqueID 0 are left out. The rest come in ascending id order, which is
            ' the order of the list.
            Const SQLString As String = "Select * FROM Sessions WHERE UniqueID <> 0 ORDER BY UniqueID"
            Dim Cmd As New SqlCommand(SQLString, myConnection)
            retour = _Charge(Cmd)
            myConnection.Close()
        End Using
        Return retour
    End Function

    ''' <summary>
    '''     Procédure utilitaire de chargement des données de la table session
    ''' </summary>
    ''' <param name="Cmd">Requete SQL a transmettre à la base 
    '''     (La liste doit avoir été initialisée avant l'appel à cette procédure)</param>
    Private Function _Charge(ByVal Cmd As SqlCommand) As Boolean
        Dim retour As Boolean = False
        Try
            Dim Resultat = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If Resultat IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                If Resultat.HasRows Then
                    ' Each row becomes a new C_dbSession filled through its properties. No
                    ' database call is made per row.
                    While Resultat.Read()
                        Dim Element = New C_dbSession()
                        Element.UniqueID = If(Convert.IsDBNull(Resultat("UniqueID")), 0, Resultat("UniqueID"))
                        Element.UtilisateurID = If(Convert.IsDBNull(Resultat("UtilisateurID")), 0,
                                                   Resultat("UtilisateurID"))
                        Element.DateDebut = If(Convert.IsDBNull(Resultat("DateDebut")), Nothing, Resultat("DateDebut"))
                        Element.DateFin = If(Convert.IsDBNull(Resultat("DateFin")), Nothing, Resultat("DateFin"))
                        Add(Element)
                    End While
                    Resultat.Close()
                    ' An empty Sessions table, or one holding only id 0, gives False.
                    retour = True
                End If
            End If
        Catch ex As SqlException
        Catch ex As Exception
        End Try
        Return retour
    End Function

End Class

''' <summary>
''' Maps one row of the Notification table to an object and reads, checks, saves and deletes that
''' row by UniqueID. Each public overload that takes a UniqueID stores it in _uniqueID before
''' calling the matching private helper, so the helpers always work on the field rather than on an
''' argument. Each method that touches the database opens its own connection from MaConnectionString
''' and runs a parameterized command through MaBaseSQL. Read errors are recorded in
''' MaBaseSQL.Erreur, which is shared between calls. Sauve ties the parts together: _Existe chooses
''' between _Update and _Insert, and GetNext supplies the key for a new row.
''' </summary>
Public Class C_dbNotification
    Private _uniqueID As Integer
    ''' <summary>
    ''' Stored in and read from the ProduitID column, not a column named ProductID.
    ''' </summary>
    Private _productID As String
    Private _notification As Integer
    Private _etat As Boolean
    ''' <summary>
    ''' Set to Date.Now by New and by both Sauve overloads before an insert; an update writes back
    ''' whatever value the object holds.
    ''' </summary>
    Private _datenotification As Date

#Region "Properties"
    Public Property UniqueID As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal value As Integer)
            _uniqueID = value
        End Set
    End Property

    Public Property ProductID As String
        Get
            Return _productID
        End Get
        Set(ByVal value As String)
            _productID = value
        End Set
    End Property

    Public Property Notification As Integer
        Get
            Return _notification
        End Get
        Set(ByVal value As Integer)
            _notification = value
        End Set
    End Property

    Public Property Etat As Boolean
        Get
            Return _etat
        End Get
        Set(ByVal value As Boolean)
            _etat = value
        End Set
    End Property

    Public Property DateNotification As Date
        Get
            Return _datenotification
        End Get
        Set(ByVal value As Date)
            _datenotification = value
        End Set
    End Property

#End Region

#Region "New"

    ''' <summary>
    ''' New objects start with UniqueID 0 and the current time, so Sauve gives them the next UniqueID.
    ''' </summary>
    Public Sub New()
        _uniqueID = 0
        _productID = ""
        _notification = 0
        _etat = False
        _datenotification = Date.Now
    End Sub

#End Region

#Region "Methodes"
    ''' <summary>
    ''' Loads the row for the UniqueID the object already holds, for example one set by an earlier
    ''' Charge, Existe or Sauve.
    ''' </summary>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function

    ''' <summary>
    ''' The ID is stored before the read, so when no row is found the object keeps this UniqueID
    ''' while its other fields stay as they were.
    ''' </summary>
    Public Function Charge(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    Public Function Existe() As Boolean
        Return _Existe()
    End Function

    ''' <summary>
    ''' This also changes the object's UniqueID, so a later Sauve or Delete without an argument
    ''' targets this ID.
    ''' </summary>
    Public Function Existe(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' An existing row keeps the DateNotification held in the object. A new row gets the current
    ''' time and the next UniqueID from GetNext, overwriting whatever UniqueID was set. When the
    ''' existence check fails, nothing is saved and False is returned.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            _datenotification = Date.Now
            _uniqueID = GetNext()
            Return _Insert()
        End If
    End Function

    ''' <summary>
    ''' Unlike Sauve(), an insert keeps the UniqueID given here instead of replacing it with
    ''' GetNext, so the caller chooses the key.
    ''' </summary>
    Public Function Sauve(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            _datenotification = Date.Now
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' Max starts at 1, and the value returned is whatever MaBaseSQL.ExecuteScalar leaves in it
    ''' after reading MAX(UniqueID).
    ''' </summary>
    Public Function GetMax() As Integer
        Dim Max As Integer = 1
        Using MaConnection As New SqlClient.SqlConnection(MaConnectionString)
            MaConnection.Open()
            Dim Cmd As New SqlClient.SqlCommand("SELECT MAX(UniqueID) FROM Notification", MaConnection)
            MaBaseSQL.ExecuteScalar(Cmd, Max)
            MaConnection.Close()
        End Using
        Return Max
    End Function
    ''' <summary>
    ''' For example, a largest UniqueID of 41 gives 42. The maximum is read on its own connection,
    ''' separate from the later insert.
    ''' </summary>
    Public Function GetNext() As Integer
        Return GetMax() + 1
    End Function
    Public Function Delete() As Boolean
        Return _Delete()
    End Function
    ''' <summary>
    ''' Storing the ID first means the object now refers to the deleted row. A later Sauve on it
    ''' would find no row and insert a new one.
    ''' </summary>
    Public Function Delete(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Delete()
    End Function

#End Region

#Region "Fonctions Private "
    ''' <summary>
    ''' Reads the row with the current UniqueID.
    ''' Returns False when no row comes back, when MaBaseSQL flags an error, or on any exception,
    ''' which is recorded in MaBaseSQL.Erreur. Fields assigned before an exception keep their new
    ''' values.
    ''' </summary>
    Private Function _Charge() As Boolean
        Dim Reader As SqlClient.SqlDataReader
        _Charge = False
        Using MaConnection As New SqlClient.SqlConnection(MaConnectionString)
            MaConnection.Open()
            Dim Sql As String = "SELECT * FROM Notification WHERE UniqueID = @UniqueID ORDER BY DateNotification ASC"
            Dim Cmd As New SqlClient.SqlCommand(Sql, MaConnection)
            ' Only the ParameterName of the new SqlParameter is used. AddWithValue types the
            ' parameter from the Integer value itself.
            Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                Reader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                ' All three conditions must hold. With HasRows true, the single Read always lands
                ' on a row, and only that first row is copied.
                If Reader IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status AndAlso Reader.HasRows Then
                    Reader.Read()
                    ' DBNull columns fall back to 0, an empty string, False or Nothing.
                    _uniqueID = If(Convert.IsDBNull(Reader("UniqueID")), 0, Reader("UniqueID"))
                    _productID = If(Convert.IsDBNull(Reader("ProduitID")), String.Empty, Reader("ProduitID"))
                    _notification = If(Convert.IsDBNull(Reader("Notification")), 0, Reader("Notification"))
                    _etat = If(Convert.IsDBNull(Reader("Etat")), False, Reader("Etat"))
                    _datenotification = If(Convert.IsDBNull(Reader("DateNotification")), Nothing, Reader("DateNotification"))
                    Reader.Close()
                    ' True is set only after every field has been copied and the reader closed.
                    _Charge = True
                End If
            Catch ex As SqlClient.SqlException
                MaBaseSQL.Erreur.Status = True
                MaBaseSQL.Erreur.Description = ex.Message
                MaBaseSQL.Erreur.Source = ex.Source
            Catch ex As Exception
                MaBaseSQL.Erreur.Status = True
                MaBaseSQL.Erreur.Description = ex.Message
                MaBaseSQL.Erreur.Source = ex.Source
            End Try
            MaConnection.Close()
        End Using
    End Function
    Private Function _Existe() As Boolean
        Dim Reader As SqlClient.SqlDataReader
        ' False is also the result when the query fails. MaBaseSQL.Erreur.Status is then True, so
        ' Sauve does not take the error for "no such row".
        _Existe = False
        Using MaConnection As New SqlClient.SqlConnection(MaConnectionString)
            MaConnection.Open()
            Dim Sql As String = "SELECT * FROM Notification WHERE UniqueID = @UniqueID"
            Dim Cmd As New SqlClient.SqlCommand(Sql, MaConnection)
            Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                Reader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                ' When MaBaseSQL flags an error, the reader is not touched and the result stays
                ' False.
                If Not MaBaseSQL.Erreur.Status Then
                    _Existe = Reader.HasRows
                    Reader.Close()
                End If
            Catch ex As SqlClient.SqlException
                MaBaseSQL.Erreur.Status = True
                MaBaseSQL.Erreur.Description = ex.Message
                MaBaseSQL.Erreur.Source = ex.Source
            Catch ex As Exception
                MaBaseSQL.Erreur.Status = True
                MaBaseSQL.Erreur.Description = ex.Message
                MaBaseSQL.Erreur.Source = ex.Source
            End Try
            MaConnection.Close()
        End Using
    End Function
    Private Function _Insert() As Boolean
        _Insert = False
        Using MaConnection As New SqlClient.SqlConnection(MaConnectionString)
            MaConnection.Open()
            ' UniqueId is supplied explicitly, so the key chosen in Sauve (GetNext or the caller's
            ' value) is the one stored.
            Dim Sql As String = "INSERT INTO Notification (UniqueId, ProduitID, Notification, Etat, DateNotification) VALUES (@UniqueId, @ProduitID, @Notification, @Etat, @DateNotification)"
            Dim Cmd As New SqlClient.SqlCommand(Sql, MaConnection)
            _MajParametres(Cmd)
            Try
                ' The result comes from MaBaseSQL.ExecuteNonQuery. An exception leaves it False,
                ' and the empty handlers record nothing in MaBaseSQL.Erreur.
                _Insert = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlClient.SqlException

            Catch ex As Exception

            End Try
            MaConnection.Close()
        End Using
    End Function
    Private Function _Update() As Boolean
        _Update = False
        Using MaConnection As New SqlClient.SqlConnection(MaConnectionString)
            MaConnection.Open()
            ' An Integer used as a condition is True for any non-zero value. UniqueID 0 therefore
            ' skips the UPDATE and returns False, while negative IDs are still sent.
            If _uniqueID Then
                Dim Sql As String = "UPDATE Notification SET ProduitID = @ProduitID," & _
                                                      "Notification = @Notification," & _
                                                      "Etat = @Etat," & _
                                                     "DateNotification = @DateNotification WHERE UniqueId = @UniqueID"
                Dim Cmd As New SqlClient.SqlCommand(Sql, MaConnection)
                _MajParametres(Cmd)
                Try
                    _Update = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlClient.SqlException

                Catch ex As Exception

                End Try
            End If
            MaConnection.Close()
        End Using
    End Function
    Private Function _Delete() As Boolean
        _Delete = False
        Using MaConnection As New SqlClient.SqlConnection(MaConnectionString)
            MaConnection.Open()
            ' This test is stricter than the one in _Update. Zero and negative IDs both return
            ' False without a query, for example on a fresh object from New.
            If _uniqueID > 0 Then
                Dim Sql As String = "DELETE Notification WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlClient.SqlCommand(Sql, MaConnection)
                Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    _Delete = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlClient.SqlException

                Catch ex As Exception

                End Try
            End If
            MaConnection.Close()
        End Using
    End Function
    Private Sub _MajParametres(ByVal Cmd As SqlClient.SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, _productID)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Notification", SqlDbType.Int).ParameterName, _notification)
        ' As elsewhere, only the name comes from the SqlParameter. AddWithValue infers the type
        ' from the Boolean _etat, so the NVarChar given here does not apply.
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Etat", SqlDbType.NVarChar).ParameterName, _etat)
        Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@DateNotification", SqlDbType.DateTime).ParameterName, _datenotification)
    End Sub

#End Region

End Class

' Maps one row of the SQL Server table Infos, keyed by UniqueID, onto an object whose fields
' mirror the table's columns. The public methods set the key or state and then delegate to private
' query methods. Each query method opens its own connection from MaConnectionString and runs its
' command through the MaBaseSQL helper. Sauve picks UPDATE or INSERT by first asking _Existe, and
' the Boolean overloads of Sauve and SauveUpdate touch only a few columns of an existing row. Call
' Charge before reading the properties if the object should reflect the database.
Imports System.Data.SqlClient

Public Class C_dbInfos

#Region "Declaration des propriétés"
    Private _UniqueID As Integer
    ''' <summary>
    ''' Stored in the Etat column and exposed as State.
    ''' </summary>
    Private _Etat As Boolean
    Private _IPAddress As String
    Private _StartDate As Date
    Private _StopDate As Date
    Private _LastUpdate As Date

    Public Property UniqueId As Integer
        Get
            Return _UniqueID
        End Get
        Set(ByVal Value As Integer)
            _UniqueID = Value
        End Set
    End Property

    Public Property IPAddress As String
        Get
            Return _IPAddress
        End Get
        Set(ByVal Value As String)
            _IPAddress = Value
        End Set
    End Property

    Public Property State As Boolean
        Get
            Return _Etat
        End Get
        Set(ByVal Value As Boolean)
            _Etat = Value
        End Set
    End Property
    Public Property StartDate As Date
        Get
            Return _StartDate
        End Get
        Set(ByVal Value As Date)
            _StartDate = Value
        End Set
    End Property

    Public Property StopDate As Date
        Get
            Return _StopDate
        End Get
        Set(ByVal Value As Date)
            _StopDate = Value
        End Set
    End Property

    Public Property LastUpdate As Date
        Get
            Return _LastUpdate
        End Get
        Set(ByVal Value As Date)
            _LastUpdate = Value
        End Set
    End Property

#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' Every constructor gives the three dates the same fixed literal and leaves Etat False and
    ''' IPAddress empty, so an unsaved object still binds non-null values for every DateTime
    ''' parameter.
    ''' </summary>
    Public Sub New()
        _IPAddress = ""
        _Etat = False
        _StartDate = #1/1/1980#
        _StopDate = #1/1/1980#
        _LastUpdate = #1/1/1980#
    End Sub
    Public Sub New(ByVal UniqueID As Integer)
        _UniqueID = UniqueID
        _Etat = False
        _IPAddress = ""
        _StartDate = #1/1/1980#
        _StopDate = #1/1/1980#
        _LastUpdate = #1/1/1980#
    End Sub

    Public Sub New(ByVal UniqueID As Integer, ByVal IPAddress As String)
        _UniqueID = UniqueID
        _IPAddress = IPAddress
        _Etat = False
        _StartDate = #1/1/1980#
        _StopDate = #1/1/1980#
        _LastUpdate = #1/1/1980#
    End Sub
#End Region


#Region "Methodes Publiques"

    ''' <summary>
    ''' Returns True only when a row with the current _UniqueID was found and copied into the
    ''' fields; otherwise the fields keep their previous values.
    ''' </summary>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function
    ''' <summary>
    ''' Overwrites the key before loading, so the object keeps the new key even when no row matches.
    ''' </summary>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        _UniqueID = UniqueID
        Return _Charge()
    End Function

    ''' <summary>
    ''' Reports whether a row with the current key exists without changing any other field.
    ''' </summary>
    Public Function Existe() As Boolean
        Return _Existe()
    End Function
    Public Function Existe(ByVal UniqueID As Integer) As Boolean
        _UniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' Update when the key exists; otherwise a fresh key is taken from GetNext before inserting.
    ''' Example: if MAX(UniqueID) is 41, the new row gets 42 and _UniqueID becomes 42 on the object.
    ''' </summary>
    Public Function Sauve() As Boolean
        ' Si l'enregistrement existe, update, sinon insert
        If _Existe() Then
            ' _Update refuses keys of zero or less and then returns False without running a query.
            Return _Update()
        Else
            _UniqueID = GetNext()
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' Unlike the parameterless overload, a missing row is inserted under the caller's key rather
    ''' than a generated one.
    ''' </summary>
    Public Function Sauve(ByVal UniqueID As Integer) As Boolean
        ' Si l'enregistrement existe, update, sinon insert
        _UniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' True stamps StartDate with Now and writes only Etat and StartDate, and False stamps StopDate
    ''' instead. Only an existing row can change: these UPDATEs never insert.
    ''' </summary>
    Public Function Sauve(ByVal State As Boolean) As Boolean
        _Etat = State
        If State = True Then
            _StartDate = Now
            Return _SauveStart()
        Else
            _StopDate = Now
            Return _SauveStop()
        End If
    End Function
    ''' <summary>
    ''' Same as the overload above, but first retargets the object to the given key.
    ''' </summary>
    Public Function Sauve(ByVal UniqueID As Integer, ByVal State As Boolean) As Boolean
        _UniqueID = UniqueID
        _Etat = State
        If State = True Then
            _StartDate = Now
            Return _SauveStart()
        Else
            _StopDate = Now
            Return _SauveStop()
        End If
    End Function

    ''' <summary>
    ''' Writes only the LastUpdate column, set to Now, for the given key; the other fields are
    ''' neither read nor written.
    ''' </summary>
    Public Function SauveUpdate(ByVal UniqueID As Integer) As Boolean
        _UniqueID = UniqueID
        _LastUpdate = Now
        Return _SauveUpdate()
    End Function
    ''' <summary>
    ''' Returns whatever lId holds after the helper call; it starts at 1, which is also the value
    ''' returned if the helper leaves it untouched.
    ''' </summary>
    Public Function GetMax() As Integer
        'Recupere l'indentifiant unique max
        Dim lId As Integer = 1
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        ' The Using block disposes the connection even if Open or the query throws; exceptions
        ' here are not caught and reach the caller.
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            Dim Cmd As New SqlCommand("Select MAX(UniqueID) FROM Infos", MaConnectionSQL)
            MaBaseSQL.ExecuteScalar(Cmd, lId)
            MaConnectionSQL.Close()
        End Using
        Return lId
    End Function

    ''' <summary>
    ''' The number is derived from the current maximum and is not reserved until _Insert actually
    ''' writes a row with it.
    ''' </summary>
    Public Function GetNext() As Integer
        'Recupere l'indentifiant unique max + 1
        Return GetMax() + 1
    End Function

#End Region

#Region "Methodes Privees"

#Region "Requetes SQL"

    ''' <summary>
    ''' Open sits outside the Try, so a connection failure propagates, while any exception raised
    ''' inside the Try is swallowed and leaves Retour False.
    ''' </summary>
    Private Function _Charge() As Boolean
        'Retourne True si Ok, False si erreur.
        Dim LeDR As SqlDataReader
        Dim Retour As Boolean = False
        Dim sSQL As String
        Dim cmd As SqlCommand
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            sSQL = "Select * FROM Infos WHERE UniqueID = @UniqueID"
            cmd = New SqlCommand(sSQL, MaConnectionSQL)
            ' The SqlParameter object only supplies the name; AddWithValue infers the type from
            ' _UniqueID, so SqlDbType.Int is not applied to the command.
            cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _UniqueID)
            Try
                LeDR = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                If Not LeDR Is Nothing Then
                    ' A helper error status or an empty result both skip the copy, leaving every
                    ' field as it was.
                    If Not MaBaseSQL.Erreur.Status AndAlso LeDR.HasRows Then
                        LeDR.Read()
                        ' DBNull maps to a neutral default per column: 0, an empty string, False,
                        ' or the default Date value for the three dates.
                        _UniqueID = If(Convert.IsDBNull(LeDR("UniqueID")), 0, LeDR("UniqueID"))
                        _IPAddress = If(Convert.IsDBNull(LeDR("IPAddress")), String.Empty, LeDR("IPAddress"))
                        _Etat = If(Convert.IsDBNull(LeDR("Etat")), False, LeDR("Etat"))
                        _StartDate = If(Convert.IsDBNull(LeDR("StartDate")), Nothing, LeDR("StartDate"))
                        _StopDate = If(Convert.IsDBNull(LeDR("StopDate")), Nothing, LeDR("StopDate"))
                        _LastUpdate = If(Convert.IsDBNull(LeDR("LastUpdate")), Nothing, LeDR("LastUpdate"))
                        ' The reader is closed only on this path; in the other paths it is left to
                        ' the disposal of the connection.
                        LeDR.Close()
                        Retour = True
                    End If
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            MaConnectionSQL.Close()
        End Using
        Return Retour
    End Function


    ''' <summary>
    ''' Selects the full row but only uses HasRows, so True means at least one row with this key;
    ''' any failure gives False.
    ''' </summary>
    Private Function _Existe() As Boolean
        'Retourne True si l'enregistrement existe déjà, False si non existant
        Dim LeDR As SqlDataReader
        Dim Retour As Boolean = False
        Dim sSQL As String
        Dim cmd As SqlCommand
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            sSQL = "Select * FROM Infos WHERE UniqueID = @UniqueID"
            cmd = New SqlCommand(sSQL, MaConnectionSQL)
            cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _UniqueID)
            Try
                LeDR = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                If Not LeDR Is Nothing Then
                    If Not MaBaseSQL.Erreur.Status Then
                        Retour = LeDR.HasRows
                        LeDR.Close()
                    End If
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            MaConnectionSQL.Close()
        End Using
        Return Retour
    End Function

    ''' <summary>
    ''' All six columns come from the current fields via _MajParametres, so the key must already be
    ''' assigned; an empty string or the fixed default dates are stored as they are.
    ''' </summary>
    Private Function _Insert() As Boolean
        'Retourne True si OK, False si erreur.
        Dim sSQL As String
        Dim cmd As SqlCommand
        Dim Retour As Boolean = False
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            ' The parameter names in the VALUES list must match the names that _MajParametres
            ' adds.
            sSQL = "INSERT INTO Infos (UniqueID, IPAddress, Etat, StartDate, StopDate, LastUpdate) " _
                      & "VALUES (@UniqueID, @IPAddress, @Etat, @StartDate, @StopDate, @LastUpdate)"
            cmd = New SqlCommand(sSQL, MaConnectionSQL)
            _MajParametres(cmd)
            Try
                Retour = MaBaseSQL.ExecuteNonQuery(cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            MaConnectionSQL.Close()
        End Using
        Return Retour
    End Function


    ''' <summary>
    ''' Rewrites every non-key column from the current fields, so a field never loaded or set
    ''' overwrites the stored value with its default.
    ''' </summary>
    Private Function _Update() As Boolean
        Dim sSQL As String
        Dim cmd As SqlCommand
        Dim Retour As Boolean = False
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            ' Keys of zero or less are never updated and the method returns False.
            If _UniqueID > 0 Then
                sSQL = "UPDATE Infos Set IPAddress = @IPAddress,Etat = @Etat,StartDate = @StartDate,StopDate = @StopDate,LastUpdate = @LastUpdate WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sSQL, MaConnectionSQL)
                _MajParametres(cmd)
                Try
                    Retour = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            MaConnectionSQL.Close()
        End Using
        Return Retour

    End Function

    ''' <summary>
    ''' Writes only Etat and StartDate, so StopDate and LastUpdate in the row are preserved.
    ''' </summary>
    Private Function _SauveStart() As Boolean
        Dim sSQL As String
        Dim cmd As SqlCommand
        Dim Retour As Boolean = False
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            sSQL = "UPDATE Infos Set Etat = @Etat,StartDate = @StartDate WHERE UniqueID = @UniqueID"
            cmd = New SqlCommand(sSQL, MaConnectionSQL)
            cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _UniqueID)
            cmd.Parameters.AddWithValue(New SqlParameter("@Etat", SqlDbType.Bit).ParameterName, _Etat)
            cmd.Parameters.AddWithValue(New SqlParameter("@StartDate", SqlDbType.DateTime).ParameterName, _StartDate)
            Try
                Retour = MaBaseSQL.ExecuteNonQuery(cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            MaConnectionSQL.Close()
        End Using
        Return Retour
    End Function

    ''' <summary>
    ''' Mirror of _SauveStart for the stop timestamp; StartDate is left untouched.
    ''' </summary>
    Private Function _SauveStop() As Boolean
        Dim sSQL As String
        Dim cmd As SqlCommand
        Dim Retour As Boolean = False
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            sSQL = "UPDATE Infos Set Etat = @Etat,StopDate = @StopDate WHERE UniqueID = @UniqueID"
            cmd = New SqlCommand(sSQL, MaConnectionSQL)
            cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _UniqueID)
            cmd.Parameters.AddWithValue(New SqlParameter("@Etat", SqlDbType.Bit).ParameterName, _Etat)
            cmd.Parameters.AddWithValue(New SqlParameter("@StopDate", SqlDbType.DateTime).ParameterName, _StopDate)
            Try
                Retour = MaBaseSQL.ExecuteNonQuery(cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            MaConnectionSQL.Close()
        End Using
        Return Retour
    End Function

    ''' <summary>
    ''' Refreshes only LastUpdate for the current key.
    ''' </summary>
    Private Function _SauveUpdate() As Boolean
        Dim sSQL As String
        Dim cmd As SqlCommand
        Dim Retour As Boolean = False
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            sSQL = "UPDATE Infos Set LastUpdate = @LastUpdate WHERE UniqueID = @UniqueID"
            cmd = New SqlCommand(sSQL, MaConnectionSQL)
            cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _UniqueID)
            cmd.Parameters.AddWithValue(New SqlParameter("@LastUpdate", SqlDbType.DateTime).ParameterName, _LastUpdate)
            Try
                Retour = MaBaseSQL.ExecuteNonQuery(cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            MaConnectionSQL.Close()
        End Using
        Return Retour
    End Function

    ''' <summary>
    ''' Deletes the row for the current key; as in _Update, keys of zero or less skip the query and
    ''' return False.
    ''' </summary>
    Private Function _Delete() As Boolean
        Dim sSQL As String
        Dim cmd As SqlCommand
        Dim Retour As Boolean = False
        Dim MaConnectionSQL As New SqlConnection(MaConnectionString)
        Using MaConnectionSQL
            MaConnectionSQL.Open()
            If _UniqueID > 0 Then
                sSQL = "DELETE Infos WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sSQL, MaConnectionSQL)
                cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _UniqueID)
                Try
                    Retour = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            MaConnectionSQL.Close()
        End Using
        Return Retour
    End Function

#End Region

    ''' <summary>
    ''' Binds all six fields by name for _Insert and _Update. As with the other parameters,
    ''' AddWithValue infers types from the values, so the declared types and the length 25 for
    ''' IPAddress are not applied to the command.
    ''' </summary>
    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _UniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@IPAddress", SqlDbType.NVarChar, 25).ParameterName, _IPAddress)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Etat", SqlDbType.Bit).ParameterName, _Etat)
        Cmd.Parameters.AddWithValue(New SqlParameter("@StartDate", SqlDbType.DateTime).ParameterName, _StartDate)
        Cmd.Parameters.AddWithValue(New SqlParameter("@StopDate", SqlDbType.DateTime).ParameterName, _StopDate)
        Cmd.Parameters.AddWithValue(New SqlParameter("@LastUpdate", SqlDbType.DateTime).ParameterName, _LastUpdate)
    End Sub

#End Region

End Class

' Maps one row of the Elements table to an object that holds radio settings: channel,
' automatic-channel flag, band mode, country, power, distance, HT mode, speed and MTU. Callers
' fill it by UniqueID or by product and interface index through Charge, test for the row with
' Existe, and persist it with Sauve, which asks _Existe and then runs an update or an insert. Each
' database method opens its own connection from MaConnectionString. The load methods record caught
' exceptions in the shared MaBaseSQL.Erreur object, while existence, insert and update catch
' theirs and return False. _MajParametres builds the parameters for both insert and update, so
' those two statements must use the same parameter names.
Imports System.Data.SqlClient


''' <summary>
''' Clone relies on this attribute, because BinaryFormatter refuses types that are not marked
''' serializable.
''' </summary>
<Serializable()> _
Public Class C_dbElementCellulaire
       Implements ICloneable

    Private _uniqueID As Integer
    Private _speed As Long
    Private _mtu As Integer
    Private _canal As Integer
    Private _canalAuto As Boolean
    Private _mode As Integer
    Private _country As String
    Private _powerDBM As Integer
    Private _distance As Integer
    Private _htmode As Integer
    ''' <summary>
    ''' Created in the constructor, but none of the database methods here read or write it, so it
    ''' survives only in memory and through Clone.
    ''' </summary>
    Private _fonctions As C_dbFonctions

    Public Property UniqueID() As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal Value As Integer)
            _uniqueID = Value
        End Set
    End Property

    Public Property Speed() As Long
        Get
            Return _speed
        End Get
        Set(ByVal Value As Long)
            _speed = Value
        End Set
    End Property
    Public Property Mtu() As Integer
        Get
            Return _mtu
        End Get
        Set(ByVal Value As Integer)
            _mtu = Value
        End Set
    End Property

    Public Property Canal() As Integer
        Get
            Return _canal
        End Get
        Set(ByVal Value As Integer)
            _canal = Value
        End Set
    End Property

    Public Property CanalAuto() As Boolean
        Get
            Return _canalAuto
        End Get
        Set(ByVal Value As Boolean)
            _canalAuto = Value
        End Set
    End Property

    Public Property Mode() As Integer
        Get
            Return _mode
        End Get
        Set(ByVal Value As Integer)
            _mode = Value
        End Set
    End Property

    ''' <summary>
    ''' Turns the numeric _mode into a display label through the ProduitReseau.TypeWifiBand members;
    ''' any value that matches none of them gives an empty string.
    ''' </summary>
    Public ReadOnly Property LibelleMode() As String
        Get
            Select Case _mode
                Case ProduitReseau.TypeWifiBand.a_only
                    Return "a-only"
                Case ProduitReseau.TypeWifiBand.b_only
                    Return "b-only"
                Case ProduitReseau.TypeWifiBand.g_only
                    Return "g-only"
                Case ProduitReseau.TypeWifiBand.mixed_b_g
                    Return "mixed b+g"
                Case ProduitReseau.TypeWifiBand.n_a
                    Return "mixed a+n"
                Case ProduitReseau.TypeWifiBand.n_bg
                    Return "mixed b+g+n"
                Case ProduitReseau.TypeWifiBand.n_g
                    Return "mixed g+n"
                Case ProduitReseau.TypeWifiBand.ac
                    Return "ac"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public Property Country() As String
        Get
            Return _country
        End Get
        Set(ByVal Value As String)
            _country = Value
        End Set
    End Property

    Public Property PowerDBM() As Integer
        Get
            Return _powerDBM
        End Get
        Set(ByVal Value As Integer)
            _powerDBM = Value
        End Set
    End Property

    Public Property Distance() As Integer
        Get
            Return _distance
        End Get
        Set(ByVal Value As Integer)
            _distance = Value
        End Set
    End Property

    Public Property HTmode() As Integer
        Get
            Return _htmode
        End Get
        Set(ByVal Value As Integer)
            _htmode = Value
        End Set
    End Property
    Public Property Fonctions() As C_dbFonctions
        Get
            Return _fonctions
        End Get
        Set(ByVal value As C_dbFonctions)
            _fonctions = value
        End Set
    End Property

    ''' <summary>
    ''' Starting values used until a load succeeds; a failed or skipped load leaves them as they
    ''' are.
    ''' </summary>
    Public Sub New()
        _fonctions = New C_dbFonctions
        _canal = 0
        _canalAuto = False
        _mode = 0
        _country = ""
        ' Power and distance start at -1, but a loaded row with NULL in those columns sets them to
        ' 0, so -1 appears only on objects that were never loaded.
        _powerDBM = -1
        _distance = -1
        _htmode = 0
        _speed = 0
        _mtu = 0

    End Sub

    Public Function Charge() As Boolean
        Return _Charge()
    End Function
    ''' <summary>
    ''' The new ID is stored before the query runs, so it stays on the object even when the load
    ''' returns False.
    ''' </summary>
    Public Function Charge(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    ''' <summary>
    ''' Looks up the row by product and interface index instead of UniqueID; on success it also sets
    ''' _uniqueID from the row.
    ''' </summary>
    Public Function Charge(ProductID As String, ifIndex As Integer) As Boolean
        Return _Charge(ProductID, ifIndex)
    End Function

    Public Function Existe() As Boolean
        Return _Existe()
    End Function
    ''' <summary>
    ''' Like Charge(UniqueID), this overwrites _uniqueID whatever the result.
    ''' </summary>
    Public Function Existe(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' Updates the row when UniqueID already exists, and otherwise inserts it under a fresh ID
    ''' taken from GetNext.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then
            Return _Update()
        End If
        ' When the existence check itself failed, it is not known whether the row exists, so no
        ' insert is attempted.
        If MaBaseSQL.Erreur.Status Then Return False
        _uniqueID = GetNext()
        Return _Insert()

    End Function
    ''' <summary>
    ''' Saves under the given ID. Unlike Sauve(), it never asks GetNext and does not check
    ''' MaBaseSQL.Erreur before inserting.
    ''' </summary>
    Public Function Sauve(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        End If
        Return _Insert()

    End Function

    ''' <summary>
    ''' The result starts at 1 and is handed to MaBaseSQL.ExecuteScalar together with the MAX query;
    ''' the table-wide maximum ignores product and interface.
    ''' </summary>
    Public Function GetMax() As Integer
        Dim result As Integer = 1
        Dim conn As New SqlConnection(MaConnectionString)

        Using conn
            conn.Open()
            ' creer la cmd
            Dim cmd As New SqlCommand("SELECT MAX(UniqueID) FROM Elements", conn)

            MaBaseSQL.ExecuteScalar(cmd, result)
            conn.Close()
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Example: if the largest UniqueID in Elements is 41, this gives 42. The value is read, not
    ''' reserved, so it is only as fresh as the moment of the query.
    ''' </summary>
    Public Function GetNext() As Integer
        Return GetMax() + 1

    End Function

    ''' <summary>
    ''' Makes a deep copy by serializing the whole object into memory and reading it back, so the
    ''' copy shares no reference with the original, _fonctions included.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim binfmt As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()

        Dim obj As Object = New Object

        Dim memstr As New IO.MemoryStream
        Using memstr
            binfmt.Serialize(memstr, Me)
            ' The stream must be rewound after writing, or Deserialize would start reading at its
            ' end.
            memstr.Position = 0

            obj = binfmt.Deserialize(memstr)
        End Using
        Return obj
    End Function

    ''' <summary>
    ''' Loads the row whose UniqueID equals _uniqueID into the fields. It returns True only when a
    ''' row was read.
    ''' </summary>
    Private Function _Charge() As Boolean
        Dim sqlRecord As SqlDataReader
        Dim result As Boolean = False
        Dim cmd As SqlCommand
        Dim strSql As String

        Dim conn As New SqlConnection(MaConnectionString)
        Using conn
            conn.Open()
            ' IDs of zero or below skip the query entirely and return False without touching
            ' MaBaseSQL.Erreur.
            If (_uniqueID > 0) Then
                strSql = "SELECT * FROM Elements WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(strSql, conn)
                ' creer les parametres
                cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)

                ' An exception gives False, with its cause left in MaBaseSQL.Erreur.
                Try
                    sqlRecord = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    If (Not sqlRecord Is Nothing) AndAlso Not MaBaseSQL.Erreur.Status AndAlso sqlRecord.HasRows Then
                        ' Only the first row is read; UniqueID is expected to match at most one.
                        sqlRecord.Read()
                        ' Each NULL column falls back to 0, False or an empty string. Any other
                        ' value is converted on assignment to the field's type.
                        _canal = If(Convert.IsDBNull(sqlRecord.Item("Canal")), 0, sqlRecord.Item("Canal"))
                        _canalAuto = If(Convert.IsDBNull(sqlRecord.Item("CanalAuto")), False, sqlRecord.Item("CanalAuto"))
                        _mode = If(Convert.IsDBNull(sqlRecord.Item("Mode")), 0, sqlRecord.Item("Mode"))
                        _speed = If(Convert.IsDBNull(sqlRecord.Item("Speed")), 0, sqlRecord.Item("Speed"))
                        _mtu = If(Convert.IsDBNull(sqlRecord.Item("Mtu")), 0, sqlRecord.Item("Mtu"))
                        _country = If(Convert.IsDBNull(sqlRecord.Item("Country")), String.Empty, sqlRecord.Item("Country"))
                        _powerDBM = If(Convert.IsDBNull(sqlRecord.Item("PowerDBM")), 0, sqlRecord.Item("PowerDBM"))
                        _distance = If(Convert.IsDBNull(sqlRecord.Item("Distance")), 0, sqlRecord.Item("Distance"))
                        _htmode = If(Convert.IsDBNull(sqlRecord.Item("HtMode")), 0, sqlRecord.Item("HtMode"))

                        ' The reader is closed only on the success path; in the other cases the
                        ' Using block's disposal of the connection ends it.
                        sqlRecord.Close()
                        result = True
                    End If
                Catch sqlex As SqlException
                    MaBaseSQL.Erreur.Status = True
                    MaBaseSQL.Erreur.Description = sqlex.Message
                    MaBaseSQL.Erreur.Source = sqlex.Source
                Catch ex As Exception
                    MaBaseSQL.Erreur.Status = True
                    MaBaseSQL.Erreur.Description = ex.Message
                    MaBaseSQL.Erreur.Source = ex.Source
                End Try
            End If

            conn.Close()
        End Using
        Return result

    End Function

    ''' <summary>
    ''' Same loading steps as _Charge(), but it selects by ProduitID and IfIndex and also copies
    ''' UniqueID from the row.
    ''' </summary>
    Private Function _Charge(ProductID As String, ByVal ifIndex As Integer) As Boolean
        Dim sqlRecord As SqlDataReader
        Dim result As Boolean = False
        Dim cmd As SqlCommand
        Dim strSql As String


        Dim conn As New SqlConnection(MaConnectionString)
        Using conn
            conn.Open()
            ' An empty product ID returns False without a query.
            If ProductID <> "" Then
                strSql = "SELECT * FROM Elements WHERE ProduitID = @ProduitID AND IfIndex = @IfIndex"
                cmd = New SqlCommand(strSql, conn)
                ' creer les parametres
                cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProductID)
                ' Only the parameter names are taken from these SqlParameter objects; AddWithValue
                ' infers each SQL type from the value passed.
                cmd.Parameters.AddWithValue(New SqlParameter("@IfIndex", SqlDbType.Int).ParameterName, ifIndex)

                Try
                    sqlRecord = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    If (Not sqlRecord Is Nothing) AndAlso Not MaBaseSQL.Erreur.Status AndAlso sqlRecord.HasRows Then
                        sqlRecord.Read()
                        ' Filling _uniqueID here lets a later Sauve() find the row and update it
                        ' instead of inserting.
                        _uniqueID = If(Convert.IsDBNull(sqlRecord.Item("UniqueID")), 0, sqlRecord.Item("UniqueID"))
                        _canal = If(Convert.IsDBNull(sqlRecord.Item("Canal")), 0, sqlRecord.Item("Canal"))
                        _canalAuto = If(Convert.IsDBNull(sqlRecord.Item("CanalAuto")), False, sqlRecord.Item("CanalAuto"))
                        _mode = If(Convert.IsDBNull(sqlRecord.Item("Mode")), 0, sqlRecord.Item("Mode"))
                        _speed = If(Convert.IsDBNull(sqlRecord.Item("Speed")), 0, sqlRecord.Item("Speed"))
                        _mtu = If(Convert.IsDBNull(sqlRecord.Item("Mtu")), 0, sqlRecord.Item("Mtu"))
                        _country = If(Convert.IsDBNull(sqlRecord.Item("Country")), String.Empty, sqlRecord.Item("Country"))
                        _powerDBM = If(Convert.IsDBNull(sqlRecord.Item("PowerDBM")), 0, sqlRecord.Item("PowerDBM"))
                        _distance = If(Convert.IsDBNull(sqlRecord.Item("Distance")), 0, sqlRecord.Item("Distance"))
                        _htmode = If(Convert.IsDBNull(sqlRecord.Item("HtMode")), 0, sqlRecord.Item("HtMode"))

                        sqlRecord.Close()
                        result = True
                    End If
                Catch sqlex As SqlException
                    MaBaseSQL.Erreur.Status = True
                    MaBaseSQL.Erreur.Description = sqlex.Message
                    MaBaseSQL.Erreur.Source = sqlex.Source
                Catch ex As Exception
                    MaBaseSQL.Erreur.Status = True
                    MaBaseSQL.Erreur.Description = ex.Message
                    MaBaseSQL.Erreur.Source = ex.Source
                End Try
            End If

            conn.Close()
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Reports whether a row with the current _uniqueID exists. Any exception is caught and gives
    ''' False without setting MaBaseSQL.Erreur.
    ''' </summary>
    Private Function _Existe() As Boolean
        Dim sqlRecord As SqlDataReader
        Dim result As Boolean = False
        Dim cmd As SqlCommand
        Dim strSql As String


        Dim conn As New SqlConnection(MaConnectionString)
        Using conn
            conn.Open()
                ' There is no guard on the ID here, so an ID of 0 is still queried.
                strSql = "SELECT * FROM Elements WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(strSql, conn)
                ' creer les parametres
                cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)

                Try
                    sqlRecord = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    ' An error or a null reader gives False with MaBaseSQL.Erreur.Status set.
                    If (Not sqlRecord Is Nothing) AndAlso Not MaBaseSQL.Erreur.Status Then
                        result = sqlRecord.HasRows
                        sqlRecord.Close()
                    End If
                Catch sqlex As SqlException
                Catch ex As Exception

                End Try

            conn.Close()
        End Using

        Return result


    End Function
    ''' <summary>
    ''' Inserts the ten mapped columns under the current _uniqueID. Product and interface columns
    ''' are not part of this statement.
    ''' </summary>
    Private Function _Insert() As Boolean
        Dim strSql As String
        Dim result As Boolean = False
        Dim cmd As SqlCommand


        Dim conn As New SqlConnection(MaConnectionString)
        Using conn
            conn.Open()
            ' creer la cmd

            strSql = "INSERT INTO Elements (UniqueID, Canal, CanalAuto, Mode, Country, PowerDBM, Distance, HtMode, Speed, Mtu) " & _
                                 "VALUES (@UniqueID, @Canal, @CanalAuto, @Mode, @Country, @PowerDBM, @Distance, @HtMode, @Speed, @Mtu)"

            cmd = New SqlCommand(strSql, conn)
            ' On met a jour les parametres
            _MajParametres(cmd)
            Try
                ' The result comes from MaBaseSQL.ExecuteNonQuery; an exception leaves it False.
                result = MaBaseSQL.ExecuteNonQuery(cmd)
            Catch sqlex As SqlException
            Catch ex As Exception

            End Try

            conn.Close()
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Rewrites every mapped column of the row keyed by _uniqueID.
    ''' </summary>
    Private Function _Update() As Boolean
        Dim strSql As String
        Dim result As Boolean = False
        Dim cmd As SqlCommand


        Dim conn As New SqlConnection(MaConnectionString)
        Using conn
            conn.Open()
            ' IDs of zero or below return False without running the statement.
            If (_uniqueID > 0) Then
                ' creer la cmd

                strSql = "UPDATE Elements SET Canal = @Canal,CanalAuto = @CanalAuto,Mode = @Mode,Country = @Country,PowerDBM = @PowerDBM,Distance = @Distance,HtMode = @HtMode,Speed = @Speed,Mtu = @Mtu " & _
                                         "WHERE UniqueID = @UniqueID"


                cmd = New SqlCommand(strSql, conn)
                ' On met a jour les parametres
                _MajParametres(cmd)
                Try
                    result = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch sqlex As SqlException
                Catch ex As Exception

                End Try
            End If
            conn.Close()
        End Using
        Return result
    End Function

    Private Sub _MajParametres(Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Canal", SqlDbType.Int).ParameterName, _canal)
        Cmd.Parameters.AddWithValue(New SqlParameter("@CanalAuto", SqlDbType.Bit).ParameterName, _canalAuto)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Mode", SqlDbType.Int).ParameterName, _mode)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Country", SqlDbType.NVarChar, 10).ParameterName, _country)
        Cmd.Parameters.AddWithValue(New SqlParameter("@PowerDBM", SqlDbType.Int).ParameterName, _powerDBM)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Distance", SqlDbType.Int).ParameterName, _distance)
        Cmd.Parameters.AddWithValue(New SqlParameter("@HtMode", SqlDbType.Int).ParameterName, _htmode)
        ' _speed is a Long, so AddWithValue sends it as a 64-bit integer; the Decimal type given
        ' here is not used, because only the parameter name is taken.
        Cmd.Parameters.AddWithValue(New SqlParameter("@Speed", SqlDbType.Decimal).ParameterName, _speed)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Mtu", SqlDbType.Int).ParameterName, _mtu)
    End Sub
End Class

' Holds chart-trace display preferences kept in the PrefTraces table, one row per GroupeID, and
' moves them between that row and the object's properties. Each public Charge, Existe, Sauve and
' Delete overload may first assign GroupeID, then calls a private routine that opens its own
' SqlConnection from DalGlobal.MaConnectionString and runs one parameterised statement through
' DalGlobal.MaBaseSQL. Sauve picks UPDATE or INSERT by first querying for the row, and both writes
' bind their values through _MajParametres. Clone and Compare work on the binary serialization of
' the whole object, so every field takes part, including one the queries never read or write.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' The Serializable attribute is required by Clone and Compare, which pass Me to BinaryFormatter; a
''' field whose type is not serializable would make both throw.
''' </summary>
<Serializable()> Public Class C_dbPreftrace
    Implements ICloneable, IComparable

#Region "Propriétés"
    ''' <summary>
    ''' Set only by the parameterised constructor and absent from every query, so it survives Clone
    ''' and counts in Compare but is lost on a Charge/Sauve round trip.
    ''' </summary>
    Private _Unitesignal As Integer

    Public Property GroupeID As Integer
    Public Property ReferentielID As Integer
    Public Property DisplayDuration As Integer
    Public Property TraceSize As Integer
    Public Property ChartBackColor As String
    Public Property Yinterval As Integer
    Public Property ThresholdSize As Integer
    Public Property SampleTime As Integer
    Public Property ShowLowTreshold As Boolean
    Public Property ShowHighTreshold As Boolean
    Public Property LowThresholdColor As String
    Public Property HighThresholdColor As String
    Public Property ShowAlarmes As Boolean
    Public Property ShowRoaming As Boolean
#End Region

#Region "Methodes"

    ''' <summary>
    ''' Leaves every property at its type default: integers 0, booleans False and the colour strings
    ''' Nothing, which _MajParametres writes as "".
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fills the defaults used for a group with no stored row; note that _Charge uses different
    ''' fallbacks for NULL columns (TraceSize 1 instead of 2, Yinterval 0 instead of 20, SampleTime
    ''' 0 instead of 1000).
    ''' </summary>
    Public Sub New(ByVal UniteSignal As Integer)
        GroupeID = 0
        ReferentielID = 0
        _Unitesignal = UniteSignal
        DisplayDuration = 1
        TraceSize = 2
        ChartBackColor = "16777215"
        Yinterval = 20
        ThresholdSize = 2
        SampleTime = 1000
        ShowLowTreshold = True
        ShowHighTreshold = True
        LowThresholdColor = "-16744320"
        HighThresholdColor = "-3276800"
        ShowAlarmes = True
        ShowRoaming = False
    End Sub

    ''' <summary>
    ''' Loads the row for the current GroupeID; on False the properties keep whatever values they
    ''' had before the call.
    ''' </summary>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function

    ''' <summary>
    ''' The overloads taking GroupeID overwrite the property before running, so the id stays changed
    ''' even when the call fails.
    ''' </summary>
    Public Function Charge(ByVal GroupeID As Integer) As Boolean
        Me.GroupeID = GroupeID
        Return _Charge()
    End Function

    Public Function Existe() As Boolean
        Return _Existe()
    End Function

    Public Function Existe(ByVal GroupeID As Integer) As Boolean
        Me.GroupeID = GroupeID
        Return _Existe()
    End Function

    ''' <summary>
    ''' Two round trips on separate connections: the existence check, then the write, with no
    ''' transaction between them.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then Return _Update() Else Return _Insert()
    End Function

    Public Function Sauve(ByVal GroupeID As Integer) As Boolean
        Me.GroupeID = GroupeID
        If _Existe() Then Return _Update() Else Return _Insert()
    End Function

    Public Function Delete() As Boolean
        Return _Delete()
    End Function

    Public Function Delete(ByVal GroupeID As Integer) As Boolean
        Me.GroupeID = GroupeID
        Return _Delete()
    End Function

    ''' <summary>
    ''' Deep copy by serializing to memory and reading back; Position must be reset to 0 or
    ''' Deserialize would start at the end of the stream.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim ObjBinaryFormatter As New BinaryFormatter
        Dim RetObject As New Object
        Dim MemStream As New MemoryStream
        Using MemStream
            ObjBinaryFormatter.Serialize(MemStream, Me)
            MemStream.Position = 0
            RetObject = ObjBinaryFormatter.Deserialize(MemStream)
        End Using
        Return RetObject
    End Function

    ''' <summary>
    ''' Equality means identical serialized bytes, so obj must be serializable, of the same type and
    ''' hold equal values in every field, including _Unitesignal.
    ''' </summary>
    Public Function Compare(ByVal obj As Object) As Boolean Implements IComparable.Compare
        Dim cf1 As New BinaryFormatter
        Dim cf2 As New BinaryFormatter
        Dim Ms1 As New MemoryStream
        Dim ms2 As New MemoryStream
        cf1.Serialize(Ms1, Me)
        cf2.Serialize(ms2, obj)
        Dim SerializedObj1 As Byte() = Ms1.ToArray
        Dim SerializedObj2 As Byte() = ms2.ToArray
        Return CompareArrays(SerializedObj1, SerializedObj2)
    End Function

#End Region

#Region "Methodes privées"

    ''' <summary>
    ''' Byte-by-byte equality; for example arrays {1,2,3} and {1,2,4} differ at index 2 and give
    ''' False.
    ''' </summary>
    Private Function CompareArrays(ByVal Arr1 As Byte(), ByVal Arr2 As Byte()) As Boolean
        ' Different Lengths, they cannot be equal.
        If Arr1.Length <> Arr2.Length Then Return False

        ' Same lengths, check each byte.
        If Arr1.Length > 0 Then
            For I As Integer = 0 To Arr1.Length - 1
                ' Check each byte.
                If Arr1(I) <> Arr2(I) Then
                    ' Unequal bytes found, arrays are not equal.
                    Return False
                End If
            Next
            ' No unequal bytes. Arrays are equal.
            Return True
        Else
            ' No bytes in either array, cannot be equal.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Open runs outside the Try, so a connection failure reaches the caller instead of returning
    ''' False.
    ''' </summary>
    Private Function _Charge() As Boolean
        Dim MyDataReader As SqlDataReader
        Dim RetourneVal As Boolean = False
        Using MySQLConnection As New SqlConnection(DalGlobal.MaConnectionString)
            ' On ouvre la connexion
            MySQLConnection.Open()
            ' On prépare la requete
            Dim MaQuery As String = "SELECT * FROM PrefTraces WHERE GroupeID = @GroupeID"
            Dim MySQLCommand As New SqlCommand(MaQuery, MySQLConnection)
            ' Only the name of the new SqlParameter is used; AddWithValue infers the database type
            ' from the Integer value, not from SqlDbType.Int.
            MySQLCommand.Parameters.AddWithValue(New SqlParameter("@GroupeID", SqlDbType.Int).ParameterName, GroupeID)
            ' On lance la recherche
            Try
                MyDataReader = DalGlobal.MaBaseSQL.GetDataReader(MySQLCommand, CommandBehavior.Default)
                ' Fields are read only when the reader exists, the helper reports no error and at
                ' least one row came back; otherwise the result stays False.
                If MyDataReader IsNot Nothing AndAlso Not DalGlobal.MaBaseSQL.Erreur.Status AndAlso MyDataReader.HasRows Then
                    ' Only the first row is read; further rows with the same GroupeID are ignored.
                    MyDataReader.Read()
                    ' Each column falls back when NULL: integers to 0 (1 for DisplayDuration and
                    ' TraceSize), strings to "" and booleans to False.
                    GroupeID = If(IsDBNull(MyDataReader("GroupeID")), 0, CInt(MyDataReader("GroupeID")))
                    ReferentielID = If(IsDBNull(MyDataReader("ReferentielID")), 0, CInt(MyDataReader("ReferentielID")))
                    DisplayDuration = If(IsDBNull(MyDataReader("DisplayDuration")), 1, CInt(MyDataReader("DisplayDuration")))
                    TraceSize = If(IsDBNull(MyDataReader("TraceSize")), 1, CInt(MyDataReader("TraceSize")))
                    ChartBackColor = If(IsDBNull(MyDataReader("ChartBackColor")), "", CStr(MyDataReader("ChartBackColor")))
                    Yinterval = If(IsDBNull(MyDataReader("Yinterval")), 0, CInt(MyDataReader("Yinterval")))
                    ThresholdSize = If(IsDBNull(MyDataReader("ThresholdSize")), 0, CInt(MyDataReader("ThresholdSize")))
                    SampleTime = If(IsDBNull(MyDataReader("SampleTime")), 0, CInt(MyDataReader("SampleTime")))
                    ShowLowTreshold = If(IsDBNull(MyDataReader("ShowLowTreshold")), False, CBool(MyDataReader("ShowLowTreshold")))
                    ShowHighTreshold = If(IsDBNull(MyDataReader("ShowHighTreshold")), False, CBool(MyDataReader("ShowHighTreshold")))
                    LowThresholdColor = If(IsDBNull(MyDataReader("LowThresholdColor")), "", CStr(MyDataReader("LowThresholdColor")))
                    HighThresholdColor = If(IsDBNull(MyDataReader("HighThresholdColor")), "", CStr(MyDataReader("HighThresholdColor")))
                    ShowAlarmes = If(IsDBNull(MyDataReader("ShowAlarmes")), False, CBool(MyDataReader("ShowAlarmes")))
                    ShowRoaming = If(IsDBNull(MyDataReader("ShowRoaming")), False, CBool(MyDataReader("ShowRoaming")))
                    ' Reached only on a successful read; if an exception is thrown mid-row, the
                    ' properties already assigned keep their new values and the result is False.
                    MyDataReader.Close()
                    RetourneVal = True
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            ' On ferme la connexion Sql
            MySQLConnection.Close()
        End Using
        Return RetourneVal
    End Function

    ''' <summary>
    ''' Runs the same SELECT as _Charge but only reports whether any row matches GroupeID.
    ''' </summary>
    Private Function _Existe() As Boolean
        Dim MyDataReader As SqlDataReader
        Dim RetourneVal As Boolean = False
        Using MySQLConnection As New SqlConnection(DalGlobal.MaConnectionString)
            ' On ouvre la connexion
            MySQLConnection.Open()
            ' On prépare la requete
            Dim MaQuery As String = "SELECT * FROM PrefTraces WHERE GroupeID = @GroupeID"
            Dim MySQLCommand As New SqlCommand(MaQuery, MySQLConnection)
            MySQLCommand.Parameters.AddWithValue(New SqlParameter("@GroupeID", SqlDbType.Int).ParameterName, GroupeID)
            Try
                ' Only SqlException is caught here, unlike _Charge, so other exceptions propagate
                ' to the caller.
                MyDataReader = DalGlobal.MaBaseSQL.GetDataReader(MySQLCommand, CommandBehavior.Default)
                If Not DalGlobal.MaBaseSQL.Erreur.Status Then
                    RetourneVal = MyDataReader.HasRows
                    MyDataReader.Close()
                End If
            Catch ex As SqlException
            End Try
            ' On ferme la connexion Sql
            MySQLConnection.Close()
        End Using
        Return RetourneVal
    End Function

    ''' <summary>
    ''' Writes every property as a new row; the result is whatever MaBaseSQL.ExecuteNonQuery
    ''' returns, and False if a SqlException is thrown.
    ''' </summary>
    Private Function _Insert() As Boolean
        Dim RetourneVal As Boolean = False
        Using MySQLConnection As New SqlConnection(DalGlobal.MaConnectionString)
            ' On ouvre la connexion
            MySQLConnection.Open()
            Dim strSQL As String = "INSERT INTO PrefTraces (GroupeID, ReferentielID, DisplayDuration, TraceSize, ChartBackColor, Yinterval, ThresholdSize, SampleTime, ShowLowTreshold, ShowHighTreshold, LowThresholdColor, HighThresholdColor, ShowAlarmes, ShowRoaming) VALUES (@GroupeID, @ReferentielID, @DisplayDuration, @TraceSize, @ChartBackColor, @Yinterval, @ThresholdSize, @SampleTime, @ShowLowTreshold, @ShowHighTreshold, @LowThresholdColor, @HighThresholdColor, @ShowAlarmes, @ShowRoaming)"
            Dim MySQLCommand As New SqlCommand(strSQL, MySQLConnection)
            _MajParametres(MySQLCommand)
            Try
                RetourneVal = DalGlobal.MaBaseSQL.ExecuteNonQuery(MySQLCommand)
            Catch ex As SqlException
            End Try
            ' On ferme la connexion Sql
            MySQLConnection.Close()
        End Using
        Return RetourneVal
    End Function

    ''' <summary>
    ''' GroupeID acts only as the key in WHERE and is never changed by this statement.
    ''' </summary>
    Private Function _Update() As Boolean
        Dim RetourneVal As Boolean = False
        Using MySQLConnection As New SqlConnection(DalGlobal.MaConnectionString)
            ' On ouvre la connexion
            MySQLConnection.Open()
            ' The SET items are joined with commas and no spaces, which SQL Server accepts; the
            ' leading spaces before ReferentielID and WHERE are needed to separate keywords.
            Dim strSQL As String = "UPDATE PrefTraces SET" &
                                   " ReferentielID = @ReferentielID," &
                                   "DisplayDuration = @DisplayDuration," &
                                   "TraceSize = @TraceSize," &
                                   "ChartBackColor = @ChartBackColor," &
                                   "Yinterval = @Yinterval," &
                                   "ThresholdSize = @ThresholdSize," &
                                   "SampleTime = @SampleTime," &
                                   "ShowLowTreshold = @ShowLowTreshold," &
                                   "ShowHighTreshold = @ShowHighTreshold," &
                                   "LowThresholdColor = @LowThresholdColor," &
                                   "HighThresholdColor = @HighThresholdColor," &
                                   "ShowAlarmes = @ShowAlarmes," &
                                   "ShowRoaming = @ShowRoaming" &
                                   " WHERE GroupeID = @GroupeID"
            Dim MySQLCommand As New SqlCommand(strSQL, MySQLConnection)
            _MajParametres(MySQLCommand)
            Try
                RetourneVal = DalGlobal.MaBaseSQL.ExecuteNonQuery(MySQLCommand)
            Catch ex As SqlException
            End Try
            ' On ferme la connexion Sql
            MySQLConnection.Close()
        End Using
        Return RetourneVal
    End Function

    ''' <summary>
    ''' Removes the row for the current GroupeID; the in-memory properties are left untouched.
    ''' </summary>
    Private Function _Delete() As Boolean
        Dim RetourneVal As Boolean = False
        Using MySQLConnection As New SqlConnection(DalGlobal.MaConnectionString)
            ' On ouvre la connexion
            MySQLConnection.Open()
            ' T-SQL allows DELETE without FROM, so this targets PrefTraces directly.
            Dim MySQLCommand As New SqlCommand("DELETE PrefTraces WHERE GroupeID = @GroupeID", MySQLConnection)
            MySQLCommand.Parameters.AddWithValue(New SqlParameter("@GroupeID", SqlDbType.Int).ParameterName, GroupeID)
            Try
                RetourneVal = DalGlobal.MaBaseSQL.ExecuteNonQuery(MySQLCommand)
            Catch ex As SqlException
            End Try
            MySQLConnection.Close()
        End Using
        Return RetourneVal
    End Function

    ''' <summary>
    ''' Binds all fourteen parameters shared by the INSERT and UPDATE texts; a property added to one
    ''' statement must be added here too, or the query fails for a missing parameter.
    ''' </summary>
    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@GroupeID", SqlDbType.Int).ParameterName, GroupeID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ReferentielID", SqlDbType.Int).ParameterName, ReferentielID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@DisplayDuration", SqlDbType.Int).ParameterName, DisplayDuration)
        Cmd.Parameters.AddWithValue(New SqlParameter("@TraceSize", SqlDbType.Int).ParameterName, TraceSize)
        ' Nothing strings, as left by the parameterless constructor, are sent as "", because
        ' AddWithValue with a Nothing value would leave the parameter without a value.
        Cmd.Parameters.AddWithValue(New SqlParameter("@ChartBackColor", SqlDbType.NVarChar).ParameterName, If(ChartBackColor, ""))
        Cmd.Parameters.AddWithValue(New SqlParameter("@Yinterval", SqlDbType.Int).ParameterName, Yinterval)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ThresholdSize", SqlDbType.Int).ParameterName, ThresholdSize)
        Cmd.Parameters.AddWithValue(New SqlParameter("@SampleTime", SqlDbType.Int).ParameterName, SampleTime)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ShowLowTreshold", SqlDbType.Bit).ParameterName, ShowLowTreshold)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ShowHighTreshold", SqlDbType.Bit).ParameterName, ShowHighTreshold)
        Cmd.Parameters.AddWithValue(New SqlParameter("@LowThresholdColor", SqlDbType.NVarChar).ParameterName, If(LowThresholdColor, ""))
        Cmd.Parameters.AddWithValue(New SqlParameter("@HighThresholdColor", SqlDbType.NVarChar).ParameterName, If(HighThresholdColor, ""))
        Cmd.Parameters.AddWithValue(New SqlParameter("@ShowAlarmes", SqlDbType.Bit).ParameterName, ShowAlarmes)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ShowRoaming", SqlDbType.Bit).ParameterName, ShowRoaming)
    End Sub
#End Region

End Class

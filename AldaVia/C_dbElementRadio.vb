' Maps one wireless radio settings row of the Elements table onto an object: channel, auto-channel
' flag, band mode, country, power, distance, HT mode, speed and MTU. Charge loads a row either by
' UniqueID or by product and interface index. Existe tests whether the UniqueID is present, and
' Sauve uses that test to choose between update and insert, taking a new ID from MAX(UniqueID)+1
' when it inserts. Each database method opens its own connection, catches every exception and
' reports only a Boolean, checking MaBaseSQL.Erreur.Status after reader calls. Clone returns a
' deep copy by serializing the whole object.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient

''' <summary>
''' Clone depends on this attribute, because BinaryFormatter serializes every instance field,
''' including _fonctions. The types of all fields must therefore be serializable too.
''' </summary>
<Serializable()>
Public Class C_dbElementRadio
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

    Private _fonctions As New C_dbFonctions

#Region "Propriétés"

    ''' <summary>
    ''' The parameterless Charge, Existe and Sauve, and _Update, all read this key. Setting it and
    ''' then calling Charge() does the same thing as Charge(id).
    ''' </summary>
    Public Property UniqueID As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal value As Integer)
            _uniqueID = value
        End Set
    End Property
    Public Property Speed As Long
        Get
            Return _speed
        End Get
        Set(ByVal value As Long)
            _speed = value
        End Set
    End Property
    Public Property Mtu As Integer
        Get
            Return _mtu
        End Get
        Set(ByVal value As Integer)
            _mtu = value
        End Set
    End Property
    Public Property Canal As Integer
        Get
            Return _canal
        End Get
        Set(ByVal value As Integer)
            _canal = value
        End Set
    End Property
    Public Property CanalAuto As Boolean
        Get
            Return _canalAuto
        End Get
        Set(ByVal value As Boolean)
            _canalAuto = value
        End Set
    End Property
    Public Property Mode As Integer
        Get
            Return _mode
        End Get
        Set(ByVal value As Integer)
            _mode = value
        End Set
    End Property
    ''' <summary>
    ''' Converts the stored band code into a display label. Any code not listed, including one that
    ''' matches no TypeWifiBand member, gives an empty string.
    ''' </summary>
    Public ReadOnly Property LibelleMode As String
        Get
            Select Case _mode
                Case ProduitReseau.TypeWifiBand.a_only : Return "a-only"
                Case ProduitReseau.TypeWifiBand.b_only : Return "b-only"
                Case ProduitReseau.TypeWifiBand.g_only : Return "g-only"
                Case ProduitReseau.TypeWifiBand.mixed_b_g : Return "mixed b+g"
                Case ProduitReseau.TypeWifiBand.n_a : Return "mixed a+n"
                Case ProduitReseau.TypeWifiBand.n_bg : Return "mixed b+g+n"
                Case ProduitReseau.TypeWifiBand.n_g : Return "mixed g+n"
                Case ProduitReseau.TypeWifiBand.ac : Return "ac"
                Case Else
            End Select
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' A NULL Country column is loaded as String.Empty, so after a successful load this property is
    ''' never Nothing.
    ''' </summary>
    Public Property Country As String
        Get
            Return _country
        End Get
        Set(ByVal value As String)
            _country = value
        End Set
    End Property
    ''' <summary>
    ''' A new object holds -1 here. A loaded row whose PowerDBM is NULL gives 0, so the two cases
    ''' can be told apart.
    ''' </summary>
    Public Property PowerDBM As Integer
        Get
            Return _powerDBM
        End Get
        Set(ByVal value As Integer)
            _powerDBM = value
        End Set
    End Property
    ''' <summary>
    ''' As with PowerDBM, the constructor sets -1 and a NULL column loads as 0.
    ''' </summary>
    Public Property Distance As Integer
        Get
            Return _distance
        End Get
        Set(ByVal value As Integer)
            _distance = value
        End Set
    End Property
    Public Property HTmode As Integer
        Get
            Return _htmode
        End Get
        Set(ByVal value As Integer)
            _htmode = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' UniqueID is left at 0, so until an ID is set the parameterless Charge finds no row and
    ''' _Update writes nothing.
    ''' </summary>
    Public Sub New()

        ' Valeurs par défaut
        _canal = 0
        _canalAuto = False
        _mode = 0
        _country = ""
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
    ''' The ID stays assigned even if no row is found. A following Sauve() will then insert a row
    ''' under that ID rather than take one from GetNext.
    ''' </summary>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean

        _uniqueID = UniqueID
        Return _Charge()

    End Function
    ''' <summary>
    ''' On success this also replaces UniqueID with the matched row's ID, so a later Sauve() updates
    ''' that same row.
    ''' </summary>
    Public Function Charge(ByVal ProductID As String, ByVal ifIndex As Integer) As Boolean

        Return _Charge(ProductID, ifIndex)

    End Function
    Public Function Existe() As Boolean

        Return _Existe()

    End Function
    ''' <summary>
    ''' As a side effect this overwrites the object's UniqueID, which later Charge and Sauve calls
    ''' will then use.
    ''' </summary>
    Public Function Existe(ByVal UniqueID As Integer) As Boolean

        _uniqueID = UniqueID
        Return _Existe()

    End Function
    Public Function Sauve() As Boolean

        ' An error inside _Existe also returns False, but then nothing is inserted.
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            ' Example: with a highest existing UniqueID of 41, the new row gets 42. The ID is
            ' computed by a separate query before the insert runs.
            _uniqueID = GetNext()
            Return _Insert()
        End If

    End Function
    ''' <summary>
    ''' Unlike Sauve(), this does not check the error flag and does not call GetNext. When the ID is
    ''' missing or the lookup fails, it inserts using exactly the ID it was given.
    ''' </summary>
    Public Function Sauve(ByVal UniqueID As Integer) As Boolean

        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If

    End Function
    ''' <summary>
    ''' _maxID starts at 1 and is passed together with the command to MaBaseSQL.ExecuteScalar. If
    ''' that call leaves it unchanged, the method returns 1 and GetNext gives 2.
    ''' </summary>
    Public Function GetMax() As Integer

        Dim MyCommand As SqlCommand
        Dim MaConnection As New SqlConnection(MaConnectionString)
        Dim _maxID As Integer = 1

        Using MaConnection
            MaConnection.Open()
            MyCommand = New SqlCommand("SELECT MAX(UniqueID) FROM Elements", MaConnection)
            MaBaseSQL.ExecuteScalar(MyCommand, _maxID)
            MaConnection.Close()
        End Using
        Return _maxID

    End Function
    Public Function GetNext() As Integer

        Return GetMax() + 1

    End Function
    ''' <summary>
    ''' Serializing to memory and reading back yields an independent copy of all fields. Changing
    ''' the clone never changes the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone

        Dim formatter As New BinaryFormatter
        Dim ClonedObj As New Object
        Dim ms As New MemoryStream()
        Using ms
            formatter.Serialize(ms, Me)
            ' The stream must be rewound after writing, or Deserialize would start reading at the
            ' end of the data.
            ms.Position = 0
            ClonedObj = formatter.Deserialize(ms)
        End Using
        Return ClonedObj

    End Function

#Region "Fonction Public privée"

    ''' <summary>
    ''' Fills every field except UniqueID from the row whose key is _uniqueID. It returns True only
    ''' when a row was read.
    ''' </summary>
    Private Function _Charge() As Boolean

        Dim _retour As Boolean = False
        Dim MyCommand As SqlCommand
        Dim MySqlString As String
        Dim MaConnection As New SqlConnection(MaConnectionString)
        Dim MyReader As SqlDataReader

        Using MaConnection
            MaConnection.Open()
            ' An ID of zero or below skips the query entirely. The result is False and the fields
            ' keep their current values.
            If _uniqueID > 0 Then
                MySqlString = "SELECT * FROM Elements WHERE UniqueID = @UniqueID"
                MyCommand = New SqlCommand(MySqlString, MaConnection)
                ' The SqlParameter is built only to supply its name. AddWithValue then infers the
                ' SQL type from _uniqueID, so the SqlDbType given here has no effect.
                MyCommand.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)

                Try
                    MyReader = MaBaseSQL.GetDataReader(MyCommand)
                    ' A row is read only when a reader came back and MaBaseSQL raised no error.
                    If MyReader IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                        If MyReader.HasRows Then
                            ' Only the first row is read. Any further rows with the same key are
                            ' ignored.
                            MyReader.Read()
                            ' Each column is converted to its field type. If one conversion
                            ' throws, the handlers below catch it. Fields assigned before that
                            ' point keep their new values, but the result stays False.
                            _canal = If(Convert.IsDBNull(MyReader("Canal")), 0, MyReader("Canal"))
                            _canalAuto = If(Convert.IsDBNull(MyReader("CanalAuto")), False, MyReader("CanalAuto"))
                            _mode = If(Convert.IsDBNull(MyReader("Mode")), 0, MyReader("Mode"))
                            _speed = If(Convert.IsDBNull(MyReader("Speed")), 0, MyReader("Speed"))
                            _mtu = If(Convert.IsDBNull(MyReader("Mtu")), 0, MyReader("Mtu"))
                            _country = If(Convert.IsDBNull(MyReader("Country")), String.Empty, MyReader("Country"))
                            _powerDBM = If(Convert.IsDBNull(MyReader("PowerDBM")), 0, MyReader("PowerDBM"))
                            _distance = If(Convert.IsDBNull(MyReader("Distance")), 0, MyReader("Distance"))
                            _htmode = If(Convert.IsDBNull(MyReader("HtMode")), 0, MyReader("HtMode"))
                            MyReader.Close()
                            _retour = True
                        End If
                    End If
                Catch ex As SqlException
                Catch ex As Exception
                End Try

            End If
            MaConnection.Close()
        End Using

        Return _retour

    End Function
    ''' <summary>
    ''' Looks a row up by product and interface index instead of by UniqueID. It also loads UniqueID
    ''' so that the object then refers to that row.
    ''' </summary>
    Private Function _Charge(ByVal ProductID As String, ByVal ifIndex As Integer) As Boolean

        Dim _retour As Boolean = False
        Dim MyCommand As SqlCommand
        Dim MySqlString As String
        Dim MaConnection As New SqlConnection(MaConnectionString)
        Dim MyReader As SqlDataReader

        Using MaConnection
            MaConnection.Open()
            ' An empty ProductID returns False without querying.
            If ProductID <> "" Then
                MySqlString = "SELECT * FROM Elements " &
                "WHERE ProduitID = @ProduitID AND IfIndex = @IfIndex"
                MyCommand = New SqlCommand(MySqlString, MaConnection)
                ' ProductID is a String, so the parameter is inferred from that string value. The
                ' Int type named in the SqlParameter is not applied.
                MyCommand.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProductID)
                MyCommand.Parameters.AddWithValue(New SqlParameter("@IfIndex", SqlDbType.Int).ParameterName, ifIndex)

                Try
                    MyReader = MaBaseSQL.GetDataReader(MyCommand)
                    If MyReader IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                        If MyReader.HasRows Then
                            MyReader.Read()
                            ' A NULL key loads as 0. That would make a later Sauve() treat the
                            ' object as new.
                            _uniqueID = If(Convert.IsDBNull(MyReader("UniqueID")), 0, MyReader("UniqueID"))
                            _canal = If(Convert.IsDBNull(MyReader("Canal")), 0, MyReader("Canal"))
                            _canalAuto = If(Convert.IsDBNull(MyReader("CanalAuto")), False, MyReader("CanalAuto"))
                            _mode = If(Convert.IsDBNull(MyReader("Mode")), 0, MyReader("Mode"))
                            _speed = If(Convert.IsDBNull(MyReader("Speed")), 0, MyReader("Speed"))
                            _mtu = If(Convert.IsDBNull(MyReader("Mtu")), 0, MyReader("Mtu"))
                            _country = If(Convert.IsDBNull(MyReader("Country")), String.Empty, MyReader("Country"))
                            _powerDBM = If(Convert.IsDBNull(MyReader("PowerDBM")), 0, MyReader("PowerDBM"))
                            _distance = If(Convert.IsDBNull(MyReader("Distance")), 0, MyReader("Distance"))
                            _htmode = If(Convert.IsDBNull(MyReader("HtMode")), 0, MyReader("HtMode"))
                            MyReader.Close()
                            _retour = True
                        End If
                    End If
                Catch ex As SqlException
                Catch ex As Exception
                End Try

            End If
            MaConnection.Close()
        End Using

        Return _retour

    End Function
    ''' <summary>
    ''' Reports whether a row with _uniqueID exists. There is no check for a positive ID, so ID 0 is
    ''' queried like any other value. Any error leaves the result False.
    ''' </summary>
    Private Function _Existe() As Boolean

        Dim _retour As Boolean = False
        Dim MyCommand As SqlCommand
        Dim MySqlString As String
        Dim MaConnection As New SqlConnection(MaConnectionString)
        Dim MyReader As SqlDataReader

        Using MaConnection
            MaConnection.Open()
            MySqlString = "SELECT * FROM Elements WHERE UniqueID = @UniqueID"
            MyCommand = New SqlCommand(MySqlString, MaConnection)
            MyCommand.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)

            Try
                MyReader = MaBaseSQL.GetDataReader(MyCommand)
                If MyReader IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                    ' Only the presence of a row matters here. No column values are read.
                    _retour = MyReader.HasRows
                    MyReader.Close()
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try

            MaConnection.Close()
        End Using

        Return _retour

    End Function
    ''' <summary>
    ''' Inserts using whatever _uniqueID holds. Generating the ID is left to the caller, as Sauve()
    ''' does with GetNext.
    ''' </summary>
    Private Function _Insert() As Boolean

        Dim _retour As Boolean = False
        Dim MyCommand As SqlCommand
        Dim MySqlString As String
        Dim MaConnection As New SqlConnection(MaConnectionString)

        Using MaConnection
            MaConnection.Open()
            MySqlString = "INSERT INTO Elements " &
            "(UniqueID, Canal, CanalAuto, Mode, Country, PowerDBM, Distance, HtMode, Speed, Mtu) " &
            "VALUES (@UniqueID, @Canal, @CanalAuto, @Mode, @Country, @PowerDBM, @Distance, @HtMode, @Speed, @Mtu)"
            MyCommand = New SqlCommand(MySqlString, MaConnection)
            ' Insert and update share this parameter set. A new column therefore needs a parameter
            ' there as well as changes to both SQL texts.
            _MajParametres(MyCommand)

            Try
                ' The value returned by MaBaseSQL.ExecuteNonQuery becomes the result. An exception
                ' leaves it False.
                _retour = MaBaseSQL.ExecuteNonQuery(MyCommand)
            Catch ex As SqlException
            Catch ex As Exception
            End Try

            MaConnection.Close()
        End Using

        Return _retour

    End Function
    Private Function _Update() As Boolean

        Dim _retour As Boolean = False
        Dim MyCommand As SqlCommand
        Dim MySqlString As String
        Dim MaConnection As New SqlConnection(MaConnectionString)

        Using MaConnection
            MaConnection.Open()
            ' With an ID of zero or below, no statement is sent and the method returns False. In
            ' that case Sauve() does not insert either, because _Existe has already reported that
            ' a row exists.
            If _uniqueID > 0 Then
                MySqlString = "UPDATE Elements " &
                "SET Canal = @Canal," &
                "CanalAuto = @CanalAuto," &
                "Mode = @Mode," &
                "Country = @Country," &
                "PowerDBM = @PowerDBM," &
                "Distance = @Distance," &
                "HtMode = @HtMode," &
                "Speed = @Speed," &
                "Mtu = @Mtu " &
                "WHERE UniqueID = @UniqueID"
                MyCommand = New SqlCommand(MySqlString, MaConnection)
                _MajParametres(MyCommand)
                Try
                    _retour = MaBaseSQL.ExecuteNonQuery(MyCommand)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If

            MaConnection.Close()
        End Using

        Return _retour

    End Function
    ''' <summary>
    ''' Adds all ten named parameters. Because they are bound by name, their order does not have to
    ''' match the SQL column list, and the UPDATE text uses every one of them.
    ''' </summary>
    Private Sub _MajParametres(ByVal Cmd As SqlCommand)

        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Canal", SqlDbType.Int).ParameterName, _canal)
        Cmd.Parameters.AddWithValue(New SqlParameter("@CanalAuto", SqlDbType.Bit).ParameterName, _canalAuto)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Mode", SqlDbType.Int).ParameterName, _mode)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Country", SqlDbType.NVarChar, 10).ParameterName, _country)
        Cmd.Parameters.AddWithValue(New SqlParameter("@PowerDBM", SqlDbType.Int).ParameterName, _powerDBM)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Distance", SqlDbType.Int).ParameterName, _distance)
        Cmd.Parameters.AddWithValue(New SqlParameter("@HtMode", SqlDbType.Int).ParameterName, _htmode)
        ' _speed is a Long, so AddWithValue infers BigInt. The Decimal type named here is used
        ' only to build the parameter name.
        Cmd.Parameters.AddWithValue(New SqlParameter("@Speed", SqlDbType.Decimal).ParameterName, _speed)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Mtu", SqlDbType.Int).ParameterName, _mtu)

    End Sub

#End Region

End Class

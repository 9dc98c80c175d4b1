' Maps rows of the Referenciels and ConfigAlarmes SQL Server tables to objects, and loads filtered
' lists of ConfigAlarmes rows. Each database call opens its own connection from MaConnectionString
' and hands a parameterised command to the shared MaBaseSQL helper, whose Erreur.Status flag is
' checked after a reader comes back. Saving goes through Sauve: _Existe looks up the current
' UniqueID, then either _Update runs or a key is chosen and _Insert runs, and both fill their
' parameters through _MajParametres. Exceptions inside these methods are caught and reported only
' as a False result.
Imports System.Data.SqlClient

''' <summary>
''' One Referenciels row. Public methods either use the UniqueID already set or first overwrite it
''' with their argument, so Charge(5) leaves the object on key 5 even when loading fails.
''' </summary>
Public Class C_dbReferenciel
    ''' <summary>
    ''' The private methods use _uniqueid, _libelle and so on, which are these properties' backing
    ''' fields because Visual Basic names are case-insensitive.
    ''' </summary>
    Property UniqueID As Integer
    Property Libelle As String = ""
    Property Description As String = ""
    ''' <summary>
    ''' Stamped with Now only on insert; until then it holds the Date default unless loaded.
    ''' </summary>
    Property DateCreation As Date

    Public Function Charge() As Boolean
        Return _Charge()
    End Function
    ''' <summary>
    ''' On failure the other properties keep their previous values while UniqueID has already
    ''' changed.
    ''' </summary>
    Public Function Charge(UniqueID As Integer) As Boolean
        _uniqueid = UniqueID
        Return _Charge()
    End Function
    Public Function Existe() As Boolean
        Return _Existe()
    End Function
    Public Function Existe(UniqueID As Integer) As Boolean
        _uniqueid = UniqueID
        Return _Existe()
    End Function
    ''' <summary>
    ''' A key not found is given a new one from GetNext, replacing any UniqueID the caller set: with
    ''' MAX(UniqueID) at 7 the row is inserted as 8 and DateCreation is stamped Now.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            _uniqueid = GetNext()
            _dateCreation = Now
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' With an explicit key nothing is allocated: a key not found is inserted exactly as given, and
    ''' only that insert path stamps DateCreation.
    ''' </summary>
    Public Function Sauve(UniqueID As Integer) As Boolean
        _uniqueid = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            _dateCreation = Now
            Return _Insert()
        End If
    End Function

    Public Function GetMax() As Integer
        ' The result starts at 1 and this variable is handed to MaBaseSQL.ExecuteScalar, so 1 is
        ' returned unless that call stores the scalar in it.
        GetMax = 1
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            Dim CmdSql As New SqlCommand("SELECT MAX(UniqueID) FROM Referenciels", Cnx)

            MaBaseSQL.ExecuteScalar(CmdSql, GetMax)
            Cnx.Close()
        End Using
    End Function
    ''' <summary>
    ''' GetNext adds one to that maximum, so a stored maximum of 12 gives 13.
    ''' </summary>
    Public Function GetNext() As Integer
        Return GetMax() + 1
    End Function

    ''' <summary>
    ''' Loads only for a positive UniqueID; zero or a negative key returns False without querying.
    ''' Only the first matching row is read, and any exception ends as False.
    ''' </summary>
    Private Function _Charge() As Boolean
        Dim Dr As SqlDataReader
        Dim CmdSql As SqlCommand
        Dim req As String

        _Charge = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If _uniqueid > 0 Then
                req = "SELECT * FROM Referenciels WHERE UniqueID = @UniqueID"
                CmdSql = New SqlCommand(req, Cnx)
                CmdSql.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueid)
                Try
                    Dr = MaBaseSQL.GetDataReader(CmdSql)
                    If Not MaBaseSQL.Erreur.Status And Dr.HasRows Then
                        Dr.Read()
                        ' NULL text columns become empty strings, matching the properties' initial
                        ' values.
                        _libelle = If(Convert.IsDBNull(Dr("Libelle")), String.Empty, Dr("Libelle"))
                        _description = If(Convert.IsDBNull(Dr("Description")), String.Empty, Dr("Description"))
                        ' A NULL date becomes Nothing, which for a Date is its minimum value
                        ' rather than a null.
                        _datecreation = If(Convert.IsDBNull(Dr("DateCreation")), Nothing, Dr("DateCreation"))

                        Dr.Close()
                        _Charge = True
                    End If

                Catch ex As SqlException

                Catch ex As Exception

                End Try
            End If

        End Using
    End Function
    ''' <summary>
    ''' A failed lookup returns False with MaBaseSQL.Erreur.Status set, and Sauve() then inserts
    ''' nothing.
    ''' </summary>
    Private Function _Existe() As Boolean
        ' Same key lookup as _Charge but only HasRows is kept. There is no guard on the key here,
        ' so a UniqueID of 0 is still queried.
        Dim Dr As SqlDataReader
        Dim CmdSql As SqlCommand
        Dim req As String

        _Existe = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            req = "SELECT * FROM Referenciels WHERE UniqueID = @UniqueID"

            CmdSql = New SqlCommand(req, Cnx)
            ' The NVarChar given here has no effect: only ParameterName of the new SqlParameter is
            ' used, and AddWithValue types the parameter from the Integer value.
            CmdSql.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.NVarChar).ParameterName, _uniqueid)

            Try
                Dr = MaBaseSQL.GetDataReader(CmdSql)
                If Not MaBaseSQL.Erreur.Status Then
                    _Existe = Dr.HasRows
                    Dr.Close()
                End If

            Catch ex As SqlException

            Catch ex As Exception

            End Try

        End Using
    End Function
    ''' <summary>
    ''' Writes the current properties under the current UniqueID, which the caller has already
    ''' chosen. Returns what MaBaseSQL.ExecuteNonQuery reports, or False if it throws; the Using
    ''' block closes the connection on the Return path as well.
    ''' </summary>
    Private Function _Insert() As Boolean
        Dim req As String
        Dim CmdSql As SqlCommand

        _Insert = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            req = "INSERT INTO Referenciels (UniqueID, Libelle, Description, DateCreation) VALUES (@UniqueID, @Libelle, @Description, @DateCreation)"

            CmdSql = New SqlCommand(req, Cnx)
            _MajParametres(CmdSql)

            Try
                Return MaBaseSQL.ExecuteNonQuery(CmdSql)
            Catch ex As SqlException

            Catch ex As Exception

            End Try
        End Using
    End Function
    ''' <summary>
    ''' Updates only for a positive key. DateCreation is written from the property along with the
    ''' text columns, so an object not loaded with Charge first replaces the stored date with its
    ''' own value.
    ''' </summary>
    Private Function _Update() As Boolean
        Dim req As String
        Dim CmdSql As SqlCommand

        _Update = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If _uniqueid > 0 Then

                req = "UPDATE Referenciels SET" _
                    & " Libelle = @Libelle" _
                    & ",Description = @Description" _
                    & ",DateCreation = @DateCreation" _
                    & " WHERE UniqueID = @UniqueID"

                CmdSql = New SqlCommand(req, Cnx)
                _MajParametres(CmdSql)

                Try
                    Return MaBaseSQL.ExecuteNonQuery(CmdSql)
                Catch ex As SqlException

                Catch ex As Exception

                End Try
            End If
        End Using
    End Function
    ''' <summary>
    ''' Used by both _Insert and _Update, whose statements each name all four parameters. Each
    ''' temporary SqlParameter supplies only its name; AddWithValue infers the type from the value,
    ''' so the DateTime and NVarChar(50) given here are not applied to the command.
    ''' </summary>
    Private Sub _MajParametres(Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueid)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Libelle", SqlDbType.NVarChar, 50).ParameterName, _libelle)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Description", SqlDbType.NVarChar).ParameterName, _description)
        Cmd.Parameters.AddWithValue(New SqlParameter("@DateCreation", SqlDbType.DateTime).ParameterName, _datecreation)
    End Sub
End Class

''' <summary>
''' One ConfigAlarmes row, with the same load, lookup and save pattern plus Delete and no creation
''' date. Key guards here test for nonzero rather than positive, so negative keys are loaded,
''' updated and deleted.
''' </summary>
Public Class C_dbConfigAlarme
    Property UniqueID As Integer
    Property GroupeID As Integer = 0
    Property ReferentielID As Integer
    ''' <summary>
    ''' When a column is NULL, loading sets Categorie and Type to the enum's zero value and Checked
    ''' and Visible to False, not to these initialisers.
    ''' </summary>
    Property Categorie As CategorieAlarme = CategorieAlarme.Trace
    Property Type As TypeAlarme = TypeAlarme.NoReachable
    Property Checked As Boolean = True
    Property Visible As Boolean = True
    Property Value As Integer = 0

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Builds an unsaved entry; UniqueID and ReferentielID stay 0, so Sauve() will allocate the
    ''' key.
    ''' </summary>
    Public Sub New(Categorie As CategorieAlarme, Type As TypeAlarme, GroupeID As Integer, [Checked] As Boolean, Visible As Boolean, Optional Value As Integer = 0)
        _GroupeID = GroupeID
        _categorie = Categorie
        _type = Type
        _checked = [Checked]
        _visible = Visible
        _value = Value
    End Sub
    Public Function Charge() As Boolean
        Return _Charge()
    End Function
    Public Function Charge(UniqueID As Integer) As Boolean
        _uniqueid = UniqueID
        Return _Charge()
    End Function
    Public Function Existe() As Boolean
        Return _Existe()
    End Function
    Public Function Existe(UniqueID As Integer) As Boolean
        _uniqueid = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' A missing row gets GetMax()+1 as its key, replacing any UniqueID already set; no date is
    ''' stamped for this table.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            _uniqueid = GetNext()
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' The given key is inserted as is when the lookup does not find it.
    ''' </summary>
    Public Function Sauve(UniqueID As Integer) As Boolean
        _uniqueid = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' Uses the current UniqueID; the overload overwrites it first. The object's other properties
    ''' are left unchanged after the row is removed.
    ''' </summary>
    Public Function Delete() As Boolean
        Return _Delete()
    End Function
    Public Function Delete(UniqueID As Integer) As Boolean
        _uniqueid = UniqueID
        Return _Delete()
    End Function

    Public Function GetMax() As Integer
        GetMax = 1
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            Dim CmdSql As New SqlCommand("SELECT MAX(UniqueID) FROM ConfigAlarmes", Cnx)

            MaBaseSQL.ExecuteScalar(CmdSql, GetMax)
            Cnx.Close()
        End Using
    End Function
    Public Function GetNext() As Integer
        Return GetMax() + 1
    End Function

    ''' <summary>
    ''' Reads the first matching row only. Dr IsNot Nothing is tested first with AndAlso, so a
    ''' reader not returned by MaBaseSQL yields False without touching HasRows.
    ''' </summary>
    Private Function _Charge() As Boolean
        Dim Dr As SqlDataReader
        Dim CmdSql As SqlCommand
        Dim req As String

        _Charge = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If _uniqueid <> 0 Then
                req = "SELECT * FROM ConfigAlarmes WHERE UniqueID = @UniqueID"
                CmdSql = New SqlCommand(req, Cnx)
                CmdSql.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueid)
                Try
                    Dr = MaBaseSQL.GetDataReader(CmdSql)
                    If Dr IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status AndAlso Dr.HasRows Then
                        Dr.Read()
                        _GroupeID = If(Convert.IsDBNull(Dr("GroupeID")), 0, Dr("GroupeID"))
                        _ReferentielID = If(Convert.IsDBNull(Dr("ReferentielID")), 0, Dr("ReferentielID"))
                        ' The stored integer is converted implicitly to the enum, so a stored 2
                        ' becomes the member whose value is 2.
                        _categorie = If(Convert.IsDBNull(Dr("Categorie")), 0, Dr("Categorie"))
                        _type = If(Convert.IsDBNull(Dr("Type")), 0, Dr("Type"))
                        _checked = If(Convert.IsDBNull(Dr("Checked")), False, Dr("Checked"))
                        _visible = If(Convert.IsDBNull(Dr("Visible")), False, Dr("Visible"))
                        _value = If(Convert.IsDBNull(Dr("Value")), 0, Dr("Value"))
                        Dr.Close()
                        Return True
                    End If

                Catch ex As SqlException

                Catch ex As Exception

                End Try
            End If
            ' Reached only when nothing was loaded; a successful Return leaves through the Using
            ' block, which disposes the connection.
            Cnx.Close()
        End Using
    End Function
    ''' <summary>
    ''' A failed lookup returns False with MaBaseSQL.Erreur.Status set, and Sauve() then inserts
    ''' nothing.
    ''' </summary>
    Private Function _Existe() As Boolean
        ' Only presence is tested, so just the key column is selected.
        Dim Dr As SqlDataReader
        Dim CmdSql As SqlCommand
        Dim req As String

        _Existe = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            req = "SELECT UniqueID FROM ConfigAlarmes WHERE UniqueID = @UniqueID"

            CmdSql = New SqlCommand(req, Cnx)
            CmdSql.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.NVarChar).ParameterName, _uniqueid)

            Try
                Dr = MaBaseSQL.GetDataReader(CmdSql)
                If Dr IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                    _Existe = Dr.HasRows
                    Dr.Close()
                End If
            Catch ex As SqlException

            Catch ex As Exception

            End Try
            Cnx.Close()
        End Using
    End Function
    ''' <summary>
    ''' Inserts all eight columns under the current UniqueID and returns MaBaseSQL.ExecuteNonQuery's
    ''' result, or False on an exception.
    ''' </summary>
    Private Function _Insert() As Boolean
        Dim req As String
        Dim CmdSql As SqlCommand

        _Insert = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            req = "INSERT INTO ConfigAlarmes" _
                & " (UniqueID, GroupeID, ReferentielID, Categorie, Type, Checked, Visible, Value)" _
                & " VALUES" _
                & " (@UniqueID, @GroupeID, @ReferentielID, @Categorie, @Type, @Checked, @Visible, @Value)"
            CmdSql = New SqlCommand(req, Cnx)
            _MajParametres(CmdSql)

            Try
                Return MaBaseSQL.ExecuteNonQuery(CmdSql)

            Catch ex As SqlException

            Catch ex As Exception

            End Try
            Cnx.Close()
        End Using
    End Function
    ''' <summary>
    ''' Rewrites every column except the key, and only for a nonzero UniqueID.
    ''' </summary>
    Private Function _Update() As Boolean
        Dim req As String
        Dim CmdSql As SqlCommand

        _Update = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If _uniqueid <> 0 Then

                req = "UPDATE ConfigAlarmes SET" _
                & " GroupeID = @GroupeID" _
                & ",ReferentielID = @ReferentielID" _
                & ",Categorie = @Categorie" _
                & ",Type = @Type" _
                & ",Checked = @Checked" _
                & ",Visible = @Visible" _
                & ",Value = @Value" _
                & " WHERE UniqueID = @UniqueID"

                CmdSql = New SqlCommand(req, Cnx)
                _MajParametres(CmdSql)
                Try
                    Return MaBaseSQL.ExecuteNonQuery(CmdSql)

                Catch ex As SqlException

                Catch ex As Exception

                End Try
            End If
            Cnx.Close()
        End Using
    End Function
    ''' <summary>
    ''' A key of 0 is never sent and returns False; otherwise the result is what
    ''' MaBaseSQL.ExecuteNonQuery reports.
    ''' </summary>
    Private Function _Delete() As Boolean
        Dim req As String
        Dim CmdSql As SqlCommand

        _Delete = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If _uniqueid <> 0 Then

                req = "DELETE ConfigAlarmes WHERE UniqueID = @UniqueID"

                CmdSql = New SqlCommand(req, Cnx)
                CmdSql.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueid)
                Try
                    Return MaBaseSQL.ExecuteNonQuery(CmdSql)

                Catch ex As SqlException

                Catch ex As Exception

                End Try
            End If
            Cnx.Close()
        End Using
    End Function
    ''' <summary>
    ''' Used by _Insert and _Update, whose statements both reference all eight names; the enum
    ''' properties are passed as their underlying values.
    ''' </summary>
    Private Sub _MajParametres(Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueid)
        Cmd.Parameters.AddWithValue(New SqlParameter("@GroupeID", SqlDbType.Int).ParameterName, _GroupeID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ReferentielID", SqlDbType.Int).ParameterName, _ReferentielID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Categorie", SqlDbType.Int).ParameterName, _categorie)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Type", SqlDbType.Int).ParameterName, _type)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Checked", SqlDbType.Bit).ParameterName, _checked)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Visible", SqlDbType.Bit).ParameterName, _visible)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Value", SqlDbType.Int).ParameterName, _value)
    End Sub
End Class

''' <summary>
''' List of ConfigAlarmes entries in UniqueID order. Each Charge overload clears the list, builds
''' one SELECT with its filter and hands it to _Charge, so the list holds only the last call's rows.
''' </summary>
Public Class C_dbConfigAlarmes
    Inherits List(Of C_dbConfigAlarme)

    Public Function Charge() As Boolean

        Dim CmdSql As SqlCommand
        Dim req As String

        Charge = False
        Me.Clear()
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()

            req = "Select * FROM ConfigAlarmes ORDER BY UniqueID"
            CmdSql = New SqlCommand(req, Cnx)
            Charge = _Charge(CmdSql)
            Cnx.Close()
        End Using
    End Function
    Public Function Charge(GroupeID As Integer) As Boolean

        Dim CmdSql As SqlCommand
        Dim req As String

        Charge = False
        Me.Clear()
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            req = "Select * FROM ConfigAlarmes WHERE GroupeID = @GroupeID ORDER BY UniqueID"
            CmdSql = New SqlCommand(req, Cnx)
            CmdSql.Parameters.AddWithValue(New SqlParameter("@GroupeID", SqlDbType.Int).ParameterName, GroupeID)
            Charge = _Charge(CmdSql)
            Cnx.Close()
        End Using
    End Function
    Public Function Charge(Categorie As CategorieAlarme) As Boolean

        Dim CmdSql As SqlCommand
        Dim req As String

        Charge = False
        Me.Clear()
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            req = "Select * FROM ConfigAlarmes WHERE Categorie = @Categorie ORDER BY UniqueID"
            CmdSql = New SqlCommand(req, Cnx)
            CmdSql.Parameters.AddWithValue(New SqlParameter("@Categorie", SqlDbType.Int).ParameterName, Categorie)
            Charge = _Charge(CmdSql)
            Cnx.Close()
        End Using
    End Function
    Public Function Charge(Categorie As CategorieAlarme, GroupeID As Integer) As Boolean

        Dim CmdSql As SqlCommand
        Dim req As String

        Charge = False
        Me.Clear()
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            req = "Select * FROM ConfigAlarmes WHERE GroupeID = @GroupeID AND Categorie = @Categorie ORDER BY UniqueID"
            CmdSql = New SqlCommand(req, Cnx)
            ' SqlClient binds parameters by name, so adding @Categorie before @GroupeID does not
            ' have to follow their order in the query.
            CmdSql.Parameters.AddWithValue(New SqlParameter("@Categorie", SqlDbType.Int).ParameterName, Categorie)
            CmdSql.Parameters.AddWithValue(New SqlParameter("@GroupeID", SqlDbType.Int).ParameterName, GroupeID)
            Charge = _Charge(CmdSql)
            Cnx.Close()
        End Using
    End Function
    ''' <summary>
    ''' Reads every row into a new entry. Returns True only when at least one row came back; an
    ''' empty result or a failed read returns False with the list empty, while an exception mid-read
    ''' keeps the entries already added.
    ''' </summary>
    Private Function _Charge(Cmd As SqlCommand) As Boolean

        Dim Dr As SqlDataReader
        Dim Item As C_dbConfigAlarme

        _Charge = False
        Try
            Dr = MaBaseSQL.GetDataReader(Cmd)
            If Dr IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status AndAlso Dr.HasRows Then
                While Dr.Read()
                    Item = New C_dbConfigAlarme
                    ' Each entry keeps its own key here so a later Sauve or Delete on it targets
                    ' the same row; a NULL key would become 0.
                    Item.UniqueID = If(Convert.IsDBNull(Dr("UniqueID")), 0, Dr("UniqueID"))
                    Item.GroupeID = If(Convert.IsDBNull(Dr("GroupeID")), 0, Dr("GroupeID"))
                    Item.ReferentielID = If(Convert.IsDBNull(Dr("ReferentielID")), 0, Dr("ReferentielID"))
                    Item.Categorie = If(Convert.IsDBNull(Dr("Categorie")), 0, Dr("Categorie"))
                    Item.Type = If(Convert.IsDBNull(Dr("Type")), 0, Dr("Type"))
                    Item.Checked = If(Convert.IsDBNull(Dr("Checked")), False, Dr("Checked"))
                    Item.Visible = If(Convert.IsDBNull(Dr("Visible")), False, Dr("Visible"))
                    Item.Value = If(Convert.IsDBNull(Dr("Value")), 0, Dr("Value"))
                    Me.Add(Item)
                End While
                Dr.Close()
                Return True
            End If

        Catch ex As SqlException

        Catch ex As Exception

        End Try
    End Function

End Class

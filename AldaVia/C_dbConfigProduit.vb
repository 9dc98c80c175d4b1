' Maps one row of the ConfigProduit table, keyed by an integer UniqueID, onto an object holding a
' product identifier, a download date, a description, a size, a hash and a binary blob. The public
' Charge, Existe, Sauve and Delete calls optionally set UniqueID first, then hand off to private
' routines. Each routine opens its own connection, runs one parameterized command through
' MaBaseSQL and reports success as a Boolean. Sauve chooses between update and insert by first
' checking whether the row exists, and _Insert and _Update share _MajParametres so both send the
' same column values. Exceptions raised while a command runs are caught and dropped, so failure
' shows only as a False result.
Imports System.Data.SqlClient

Public Class C_dbConfigProduit
    ''' <summary>
    ''' Row key used by each row-level routine; the no-argument methods act on whatever value it
    ''' already holds, and the overloads taking UniqueID overwrite it before acting.
    ''' </summary>
    Private _uniqueID As Integer
    Private _productID As String
    ''' <summary>
    ''' Stays Date.MinValue, the Visual Basic default for Nothing, when never set or when the
    ''' DateDownload column is NULL.
    ''' </summary>
    Private _date As Date
    Private _description As String = ""
    Private _taille As Integer
    Private _hash As String = ""
    Private _data As Byte()

    Public Property UniqueID() As Integer
        Get
            Return (_uniqueID)
        End Get
        Set(value As Integer)
            _uniqueID = value
        End Set
    End Property

    Public Property ProductID() As String
        Get
            Return (_productID)
        End Get
        Set(value As String)
            _productID = value
        End Set
    End Property

    Public Property DateDownload() As Date
        Get
            Return (_date)
        End Get
        Set(value As Date)
            _date = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return (_description)
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

    Public Property Taille() As Integer
        Get
            Return (_taille)
        End Get
        Set(value As Integer)
            _taille = value
        End Set
    End Property

    Public Property Hash() As String
        Get
            Return _hash
        End Get
        Set(value As String)
            _hash = value
        End Set
    End Property

    Public Property Data() As Byte()
        Get
            Return _data
        End Get
        Set(value As Byte())
            _data = value
        End Set
    End Property

    ''' <summary>
    ''' ToLocalTime treats a date of Unspecified kind as UTC, so a value read back from the database
    ''' is shifted by the machine's offset before it is shown.
    ''' </summary>
    Public ReadOnly Property Libelle() As String
        Get
            Return _date.ToLocalTime & " : " & _description
        End Get
    End Property

    Public Function Charge() As Boolean
        Return (_Charge())
    End Function
    Public Function Charge(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return (_Charge())
    End Function
    Public Function Existe() As Boolean
        Return (_Existe())
    End Function

    Public Function Existe(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return (_Existe())
    End Function

    ''' <summary>
    ''' A missing row is only trusted after the shared error flag is checked, so a failed existence
    ''' query is not taken for an absent row. Only then is a fresh key taken from GetNext and
    ''' inserted; for example, with rows up to UniqueID 7, a new object is saved as 8.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            _uniqueID = GetNext()
            Return _Insert()
        End If
    End Function

    ''' <summary>
    ''' Uses the caller's key as given: an existing row is updated, otherwise a row is inserted
    ''' under that key, with no error-flag check and no call to GetNext.
    ''' </summary>
    Public Function Sauve(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function

    Public Function Delete() As Boolean
        Return (_Delete())
    End Function

    Public Function Delete(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return (_Delete())
    End Function

    Public Function GetMax() As Integer
        ' max starts at 1 and is passed with the command to MaBaseSQL.ExecuteScalar; the value it
        ' holds afterwards is returned, so it stays 1 unless that call changes it.
        Dim max As Integer = 1

        Using mySQLConnect = New SqlConnection(MaConnectionString)
            mySQLConnect.Open()
            Dim cmd As SqlCommand
            cmd = New SqlCommand("SELECT MAX(UniqueID) FROM ConfigProduit", mySQLConnect)
            MaBaseSQL.ExecuteScalar(cmd, max)
            mySQLConnect.Close()
        End Using
        Return (max)
    End Function

    Public Function GetNext() As Integer
        ' One above the current maximum key; for example, a maximum of 12 gives 13.
        Return (GetMax() + 1)
    End Function

#Region "Routines privées"

    Private Function _Charge() As Boolean
        Dim dr As SqlDataReader
        Dim cmd As SqlCommand
        Dim sqlstr As String
        Dim rc As Boolean = False

        Using mySQLConnect = New SqlConnection(MaConnectionString)
            mySQLConnect.Open()

            ' An Integer used as a condition is True for any non-zero value, so a UniqueID of 0
            ' skips the query and _Charge returns False, while negative keys are still queried.
            If (_uniqueID) Then
                sqlstr = "SELECT * FROM ConfigProduit WHERE UniqueID = @UniqueID"
                cmd = New SqlCommand(sqlstr, mySQLConnect)
                Dim param = New SqlParameter("@UniqueID", SqlDbType.Int)
                param.ParameterName = "@UniqueID"
                param.Value = _uniqueID
                cmd.Parameters.AddWithValue(param.ParameterName, param.Value)
                Try
                    dr = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    ' Only the first row is read. Fields are overwritten only when a row is found,
                    ' so on a missing row or an error the object keeps its previous values and
                    ' False is returned.
                    If (dr IsNot Nothing) AndAlso (Not MaBaseSQL.Erreur.Status) AndAlso (dr.HasRows) Then
                        dr.Read()
                        ' Null columns fall back to an empty string, 0 or Nothing.
                        _productID = If(Convert.IsDBNull(dr("ProduitID")), String.Empty, dr("ProduitID"))
                        _description = If(Convert.IsDBNull(dr("Description")), String.Empty, dr("Description"))
                        _date = If(Convert.IsDBNull(dr("DateDownload")), Nothing, dr("DateDownload"))
                        _taille = If(Convert.IsDBNull(dr("Taille")), 0, dr("Taille"))
                        _hash = If(Convert.IsDBNull(dr("Hash")), String.Empty, dr("Hash"))
                        _data = If(Convert.IsDBNull(dr("Data")), Nothing, dr("Data"))
                        dr.Close()
                        rc = True
                    End If
                Catch ex As SqlException

                Catch ex As Exception

                End Try
            End If
            mySQLConnect.Close()
        End Using

        Return (rc)
    End Function

    Private Function _Existe() As Boolean
        Dim dr As SqlDataReader
        Dim cmd As SqlCommand
        Dim sqlstr As String
        Dim rc As Boolean = False

        Using mySQLConnect = New SqlConnection(MaConnectionString)
            mySQLConnect.Open()
            sqlstr = "SELECT UniqueID FROM ConfigProduit WHERE UniqueID = @UniqueID"
            cmd = New SqlCommand(sqlstr, mySQLConnect)
            ' Although param is declared NVarChar, AddWithValue receives only its Integer value,
            ' so the key is sent as an integer.
            Dim param = New SqlParameter("@UniqueID", SqlDbType.NVarChar)
            param.ParameterName = "@UniqueID"
            param.Value = _uniqueID
            cmd.Parameters.AddWithValue(param.ParameterName, param.Value)
            Try
                dr = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                If (dr IsNot Nothing) AndAlso (Not MaBaseSQL.Erreur.Status) Then
                    ' HasRows alone decides the result; no column is read and the object's fields
                    ' are left untouched.
                    rc = dr.HasRows
                    dr.Close()
                End If
            Catch ex As SqlException

            Catch ex As Exception

            End Try
            mySQLConnect.Close()
        End Using

        Return (rc)
    End Function

    Private Function _Insert() As Boolean
        Dim sqlstr As String
        Dim rc As Boolean = False

        Using mySQLConnect = New SqlConnection(MaConnectionString)
            mySQLConnect.Open()
            ' The key is inserted as held in _uniqueID; this routine does not generate one, Sauve
            ' does before calling it.
            sqlstr = "INSERT INTO ConfigProduit (UniqueID, ProduitID, Description, DateDownload, Taille, Hash, Data) VALUES (@UniqueID, @ProduitID, @Description, @DateDownload, @Taille, @Hash, @Data)"
            Dim cmd As New SqlCommand(sqlstr, mySQLConnect)
            _MajParametres(cmd)
            Try
                ' rc takes the result of MaBaseSQL.ExecuteNonQuery as a Boolean; an exception
                ' leaves it False.
                rc = MaBaseSQL.ExecuteNonQuery(cmd)
            Catch ex As SqlException

            Catch ex As Exception

            End Try
            mySQLConnect.Close()
        End Using
        Return (rc)
    End Function

    Private Function _Update() As Boolean
        Dim Sqlstr As String
        Dim Rc As Boolean = False

        Using mySQLConnect = New SqlConnection(MaConnectionString)
            mySQLConnect.Open()
            ' As in _Charge, a zero key skips the update and returns False.
            If (_uniqueID) Then
                ' ProduitID is among the updated columns, so a row keeps its UniqueID but can be
                ' moved to another product identifier.
                Sqlstr = "UPDATE ConfigProduit SET ProduitID = @ProduitID," & _
                         "Description = @Description," & _
                         "DateDownload = @DateDownload," & _
                         "Taille = @Taille," & _
                         "Hash = @Hash," & _
                         "Data = @Data" & _
                         " WHERE " &
                         "UniqueID = @UniqueID"
                Dim cmd As New SqlCommand(Sqlstr, mySQLConnect)
                _MajParametres(cmd)
                Try
                    Rc = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch ex As SqlException

                Catch ex As Exception

                End Try
            End If
            mySQLConnect.Close()
        End Using
        Return (Rc)
    End Function

    Private Function _Delete() As Boolean
        Dim sqlstr As String
        Dim rc As Boolean = False

        Using mySQLConnect = New SqlConnection(MaConnectionString)
            mySQLConnect.Open()
            ' A zero key deletes nothing and returns False.
            If (_uniqueID) Then
                ' Removes at most the single row with this key; the object's own fields are left
                ' as they were.
                sqlstr = "DELETE ConfigProduit WHERE UniqueID = @UniqueID"
                Dim cmd As New SqlCommand(sqlstr, mySQLConnect)
                Dim param = New SqlParameter("@UniqueID", SqlDbType.Int)
                param.ParameterName = "@UniqueID"
                param.Value = _uniqueID
                cmd.Parameters.AddWithValue(param.ParameterName, param.Value)
                Try
                    rc = MaBaseSQL.ExecuteNonQuery(cmd)
                Catch ex As SqlException

                Catch ex As Exception

                End Try
            End If
            mySQLConnect.Close()
        End Using
        Return (rc)
    End Function

    Private Sub _MajParametres(ByVal Cmd As SqlClient.SqlCommand)
        Dim Param As New SqlParameter("@UniqueID", SqlDbType.Int)
        Param.ParameterName = "@UniqueID"
        Param.Value = _uniqueID
        ' Only the name and value reach Cmd. The types and sizes set on Param, such as the 50 on
        ' Description and Hash, are not carried over, except for @Data, added whole so that a
        ' Nothing blob goes as a VarBinary NULL. A Nothing ProductID goes as an empty string.
        Cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)

        Param = New SqlParameter("@ProduitID", SqlDbType.NVarChar)
        Param.ParameterName = "@ProduitID"
        Param.Value = If(_productID, String.Empty)
        Cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)

        Param = New SqlParameter("@Description", SqlDbType.NVarChar, 50)
        Param.ParameterName = "@Description"
        Param.Value = _description
        Cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)

        Param = New SqlParameter("@DateDownload", SqlDbType.DateTime)
        Param.ParameterName = "@DateDownload"
        ' An unset date is sent as Date.MinValue rather than as NULL.
        Param.Value = _date
        Cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)

        Param = New SqlParameter("@Taille", SqlDbType.Int)
        Param.ParameterName = "@Taille"
        Param.Value = _taille
        Cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)

        Param = New SqlParameter("@Hash", SqlDbType.NVarChar, 50)
        Param.ParameterName = "@Hash"
        Param.Value = _hash
        Cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)

        Param = New SqlParameter("@Data", SqlDbType.VarBinary)
        Param.ParameterName = "@Data"
        Param.Value = If(_data, DBNull.Value)
        Cmd.Parameters.Add(Param)
    End Sub

#End Region

End Class

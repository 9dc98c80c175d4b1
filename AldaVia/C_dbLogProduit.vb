' Maps one row of the LogProduits table to an object holding a product ID, an element ID, a
' timestamp, a numeric log type and a text. Charge and Existe overloads can set _uniqueID first
' and then query by it. Sauve overloads check existence by _uniqueID and route to _Update or
' _Insert, taking a fresh ID from GetNext when inserting without an explicit ID. Each database
' method opens its own connection for one command and goes through the MaBaseSQL helper. Errors
' thrown by the commands are caught and show up only as a False return.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Public Class C_dbLogProduit
    ''' <summary>
    ''' Row key shared by every database method; _Charge, _Update and _Delete do nothing when it is
    ''' zero or negative.
    ''' </summary>
    Private _uniqueID As Integer
    Private _produitID As String
    Private _elementID As Integer
    Private _date As Date
    Private _type As Integer
    Private _libelle As String
    'Getters/Setters
    Property UniqueID() As Integer
        Get
            Return _uniqueID
        End Get
        Set(value As Integer)
            _uniqueID = value
        End Set
    End Property

    Property ProduitID() As String
        Get
            Return _produitID
        End Get
        Set(value As String)
            _produitID = value
        End Set
    End Property
    Property ElementID() As Integer
        Get
            Return _elementID
        End Get
        Set(value As Integer)
            _elementID = value
        End Set
    End Property

    Property [Date]() As Date
        Get
            Return _date
        End Get
        Set(value As Date)
            _date = value
        End Set
    End Property
    Property Type() As Integer
        Get
            Return _type
        End Get
        Set(value As Integer)
            _type = value
        End Set
    End Property

    ''' <summary>
    ''' Short label for _type from the TypeLog values; any other value, including the 0 that a NULL
    ''' column loads as, gives an empty string.
    ''' </summary>
    ReadOnly Property LibelleType() As String
        Get
            Select Case _type
                Case CInt(TypeLog.Config)
                    Return "Config"
                Case CInt(TypeLog.Trap)
                    Return "Trap"
                Case CInt(TypeLog.Erreur)
                    Return "Err"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Property Libelle() As String
        Get
            Return _libelle
        End Get
        Set(value As String)
            _libelle = value
        End Set
    End Property

    'Constructeur 
    Public Sub New()
        ' Starts with the current time and an empty text so that neither is written as NULL;
        ' _uniqueID stays 0 until Charge, Existe or Sauve sets it.
        _date = Date.Now
        Libelle = ""
    End Sub
    ''' <summary>
    ''' Builds an entry ready for Sauve: the product key comes from Produit.UniqueID, the time is
    ''' now, the log type is stored as its Integer value and the element is 0.
    ''' </summary>
    Sub New(Produit As C_dbProduit, TLog As TypeLog, LibelleLog As String)
        _produitID = Produit.UniqueID
        _date = Date.Now
        _libelle = LibelleLog
        _type = CInt(TLog)
        _elementID = 0
    End Sub
    Function Charge() As Boolean
        Return _Charge()
    End Function
    ''' <summary>
    ''' Sets the key first, so the object keeps this ID even when no row is found and the call
    ''' returns False.
    ''' </summary>
    Function Charge(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Charge()
    End Function
    Function Existe() As Boolean
        Return _Existe()
    End Function
    ''' <summary>
    ''' Also changes the key the object holds, which later parameterless Charge and Sauve calls will
    ''' use.
    ''' </summary>
    Function Existe(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function
    ''' <summary>
    ''' An ID with no row gets replaced by the highest stored UniqueID plus one before the insert.
    ''' Sauve(UniqueID) inserts with the ID given.
    ''' </summary>
    Function Sauve() As Boolean
        If _Existe() Then
            Return _Update()
        Else
            _uniqueID = GetNext()
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' Unlike Sauve(), a missing row is inserted under exactly this ID, and an existing row with
    ''' this ID is overwritten by the current fields.
    ''' </summary>
    Function Sauve(UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' Existence is still decided by _uniqueID. ProduitID only replaces the field that gets
    ''' written. A missing row takes a new ID, as in Sauve().
    ''' </summary>
    Function Sauve(ProduitID As String) As Boolean
        _produitID = ProduitID
        If _Existe() Then
            Return _Update()
        Else
            _uniqueID = GetNext()
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' Same flow as Sauve(ProduitID), with the element ID also replaced before the write.
    ''' </summary>
    Function Sauve(ProduitID As String, ElementID As Integer) As Boolean
        _produitID = ProduitID
        _elementID = ElementID
        If _Existe() Then
            Return _Update()
        Else
            _uniqueID = GetNext()
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' Max starts at 1 and is returned as whatever MaBaseSQL.ExecuteScalar leaves in it after
    ''' reading MAX(UniqueID) from the table.
    ''' </summary>
    Function GetMax() As Integer
        Dim Max As Integer = 1
        Dim Cnx As New SqlConnection(MaConnectionString)
        Using Cnx
            Cnx.Open()
            Dim Cmd As New SqlCommand("SELECT MAX(UniqueID) FROM LogProduits", Cnx)
            MaBaseSQL.ExecuteScalar(Cmd, Max)
            Cnx.Close()
        End Using
        Return Max
    End Function
    Function GetNext() As Integer
        ' With a stored maximum of 41, the next insert made through Sauve() uses 42.
        Return GetMax() + 1
    End Function
    ''' <summary>
    ''' Loads the row for _uniqueID into the fields. Returns True only when a row was read. The
    ''' fields keep their old values when the key is not positive, when no row exists or when an
    ''' error is caught.
    ''' </summary>
    Private Function _Charge() As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If _uniqueID > 0 Then
                Dim Sql As String = "SELECT * FROM LogProduits WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    Dim Dr As SqlDataReader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                    If Dr IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                        If Dr.HasRows Then
                            Dr.Read()
                            ' NULL columns are read as an empty string, 0 or Nothing.
                            _produitID = CStr(If(Convert.IsDBNull(Dr("ProduitID")), String.Empty, Dr("ProduitID")))
                            _elementID = CInt(If(Convert.IsDBNull(Dr("ElementID")), 0, Dr("ElementID")))
                            ' CDate of Nothing gives Date's default value, so a NULL DateLog loads
                            ' as that value rather than failing.
                            _date = CDate(If(Convert.IsDBNull(Dr("DateLog")), Nothing, Dr("DateLog")))
                            _type = CInt(If(Convert.IsDBNull(Dr("TypeLog")), 0, Dr("TypeLog")))
                            _libelle = CStr(If(Convert.IsDBNull(Dr("Libelle")), String.Empty, Dr("Libelle")))
                            Dr.Close()
                            ResultOK = True
                        End If
                    End If
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    ''' <summary>
    ''' True when a row with _uniqueID exists. Unlike the other queries it also runs for keys of 0
    ''' or less. A caught error returns False, which Sauve treats as a missing row and answers with
    ''' an insert.
    ''' </summary>
    Private Function _Existe() As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            Dim Sql As String = "SELECT * FROM LogProduits WHERE UniqueID = @UniqueID"
            Dim Cmd As New SqlCommand(Sql, Cnx)
            Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                Dim Dr As SqlDataReader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                If Dr IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                    ResultOK = Dr.HasRows
                    Dr.Close()
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    ''' <summary>
    ''' Writes all six fields including the key, so the caller must set _uniqueID first, as each
    ''' Sauve overload does.
    ''' </summary>
    Private Function _Insert() As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            Dim Sql As String = "INSERT INTO LogProduits (UniqueID, ProduitID, ElementID, DateLog, TypeLog, Libelle) VALUES (@UniqueID, @ProduitID, @ElementID, @DateLog, @TypeLog, @Libelle)"
            Dim Cmd As New SqlCommand(Sql, Cnx)
            _MajParametres(Cmd)
            Try
                ResultOK = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    ''' <summary>
    ''' Rewrites every column except UniqueID for the current key; with a key that is not positive
    ''' it returns False without touching the table.
    ''' </summary>
    Private Function _Update() As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If _uniqueID > 0 Then
                Dim Sql As String = "UPDATE LogProduits SET ProduitID = @ProduitID,ElementID = @ElementID,DateLog = @DateLog,TypeLog = @TypeLog,Libelle = @Libelle WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(Sql, Cnx)
                _MajParametres(Cmd)
                Try
                    ResultOK = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    ''' <summary>
    ''' Removes the row for the current key when that key is positive; the result is whatever
    ''' MaBaseSQL.ExecuteNonQuery reports.
    ''' </summary>
    Private Function _Delete() As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If _uniqueID > 0 Then
                Dim Sql As String = "DELETE LogProduits WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    ResultOK = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    Private Sub _MajParametres(Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, _produitID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ElementID", SqlDbType.Int).ParameterName, _elementID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@DateLog", SqlDbType.DateTime).ParameterName, _date)
        Cmd.Parameters.AddWithValue(New SqlParameter("@TypeLog", SqlDbType.Int).ParameterName, _type)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Libelle", SqlDbType.NVarChar).ParameterName, _libelle)
    End Sub
End Class

' Holds a list of log entries loaded from LogProduits and deletes rows in bulk. Each Charge
' overload clears the list, builds a query on a fresh connection and hands it to _Charge, which
' turns each returned row into a C_dbLogProduit and adds it. The Delete overloads run one DELETE
' directly and leave the list untouched. Caught SQL errors show up only as a False result. A
' failure to open the connection happens outside any Try and reaches the caller.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Public Class C_dbLogProduits
    Inherits List(Of C_dbLogProduit)

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Loads every row with no ORDER BY, so the list takes whatever order the server returns.
    ''' </summary>
    Public Function Charge() As Boolean
        Dim ResultOK As Boolean = False
        Clear()
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            Dim Sql As String = "Select * FROM LogProduits"
            Dim Cmd As New SqlCommand(Sql, Cnx)
            ResultOK = _Charge(Cmd)
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    Public Function Charge(ProduitID As String) As Boolean
        Dim ResultOK As Boolean = False
        Clear()
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            ' Newest entries come first; when two entries share the same DateLog, the higher
            ' UniqueID comes first.
            Dim Sql As String = "SELECT * FROM LogProduits WHERE ProduitID = @ProduitID ORDER BY DateLog DESC, UniqueID DESC"
            Dim Cmd As New SqlCommand(Sql, Cnx)
            Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            ResultOK = _Charge(Cmd)
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    ''' <summary>
    ''' Filters on both keys with no ordering; when nothing matches, the list stays empty and the
    ''' call returns False.
    ''' </summary>
    Public Function Charge(ProduitID As String, ElementID As Integer) As Boolean
        Dim ResultOK As Boolean = False
        Clear()
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            Dim Sql As String = "SELECT * FROM LogProduits WHERE ProduitID = @ProduitID AND ElementID = @ElementID"
            Dim Cmd As New SqlCommand(Sql, Cnx)
            Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            Cmd.Parameters.AddWithValue(New SqlParameter("@ElementID", SqlDbType.Int).ParameterName, ElementID)
            ResultOK = _Charge(Cmd)
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    ''' <summary>
    ''' Removes every log row in the table, regardless of what is loaded in this list.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            Dim Sql As String = "DELETE FROM LogProduits"
            Dim Cmd As New SqlCommand(Sql, Cnx)
            Try
                ResultOK = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    Public Function Delete(ProduitID As String) As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            ' An empty product ID skips the delete and returns False instead of matching rows
            ' whose ID is empty.
            If ProduitID <> String.Empty Then
                Dim Sql As String = "DELETE FROM LogProduits WHERE ProduitID = @ProduitID"
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProduitID)
                Try
                    ResultOK = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                End Try
            End If
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    Public Function Delete(ProduitID As String, ElementID As Integer) As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            Dim Sql As String = "DELETE FROM LogProduits WHERE ProduitID = @ProduitID AND ElementID = @ElementID"
            Dim Cmd As New SqlCommand(Sql, Cnx)
            Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            Cmd.Parameters.AddWithValue(New SqlParameter("@ElementID", SqlDbType.Int).ParameterName, ElementID)
            Try
                ResultOK = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    ''' <summary>
    ''' A Jours value of 0 or less deletes nothing and returns False.
    ''' </summary>
    Public Function Delete(Jours As Integer) As Boolean
        Dim ResultOK As Boolean = False
        Using Cnx As New SqlConnection(MaConnectionString)
            Cnx.Open()
            If Jours > 0 Then
                Dim DateDernier As Date = Date.Today
                ' The cutoff is midnight of the day Jours days before today. With Jours = 30, a
                ' row logged at 09:00 on that day is kept and anything earlier is deleted.
                Dim DateProche As Date = DateDernier.AddDays(-Jours)
                Dim Sql As String = "DELETE FROM LogProduits WHERE DateLog < @DateLog"
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue(New SqlParameter("@DateLog", SqlDbType.Date).ParameterName, DateProche)
                Try
                    ResultOK = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                End Try
            End If
            Cnx.Close()
        End Using
        Return ResultOK
    End Function
    ''' <summary>
    ''' Reads every row of Cmd into new entries, mapping NULL columns to 0, empty text or Date's
    ''' default value. Returns True only when at least one row was read. Any exception ends in
    ''' False, and entries already added stay in the list.
    ''' </summary>
    Private Function _Charge(Cmd As SqlCommand) As Boolean
        Dim ResultOK As Boolean = False
        Try
            Dim Dr As SqlDataReader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If Not MaBaseSQL.Erreur.Status And Dr.HasRows Then
                Do While Dr.Read()
                    Dim Log As New C_dbLogProduit
                    ' The key is read here because the parameterless constructor sets only the
                    ' time and the text.
                    Log.UniqueID = CInt(If(Convert.IsDBNull(Dr("UniqueID")), 0, Dr("UniqueID")))
                    Log.ProduitID = CStr(If(Convert.IsDBNull(Dr("ProduitID")), String.Empty, Dr("ProduitID")))
                    Log.ElementID = CInt(If(Convert.IsDBNull(Dr("ElementID")), 0, Dr("ElementID")))
                    Log.Date = CDate(If(Convert.IsDBNull(Dr("DateLog")), Nothing, Dr("DateLog")))
                    Log.Type = CInt(If(Convert.IsDBNull(Dr("TypeLog")), 0, Dr("TypeLog")))
                    Log.Libelle = CStr(If(Convert.IsDBNull(Dr("Libelle")), String.Empty, Dr("Libelle")))
                    Add(Log)
                Loop
                Dr.Close()
                ResultOK = True
            End If
        Catch ex As SqlException
        Catch ex As Exception
        End Try
        Return ResultOK
    End Function

End Class

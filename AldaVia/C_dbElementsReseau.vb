' Loads, deletes and saves rows of the Elements table, holding them as a list of
' C_dbElementReseau. Each Charge overload clears the list, builds a SELECT with its filters and
' passes the command to _Charge, which reads the rows through MaBaseSQL.GetDataReader and maps
' each column to an item. Load errors are not thrown; they are written into MaBaseSQL.Erreur and
' the load returns False. Most methods open and close their own connection, but one Charge
' overload runs on a connection the caller supplies. Sauve hands each item to its own Sauve
' method.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports AldaVia.DalGlobal

Partial Public Class C_dbElementsReseau
    Inherits List(Of C_dbElementReseau)
    Implements ICloneable

    ''' <summary>
    ''' _Charge resets this to False at the start of every load, and the property exposes it
    ''' read-only.
    ''' </summary>
    Private _bUpdateTable As Boolean
    Public ReadOnly Property UpdateTable As Boolean
        Get
            Return _bUpdateTable
        End Get
    End Property


#Region " Constructeurs "
    Public Sub New()
    End Sub
#End Region

#Region " Fonctions et méthodes propres à charger une collecion"

    ''' <summary>
    ''' Loads every row of Elements. It returns True only when _Charge read at least one row, and
    ''' the list is cleared first so that earlier contents never mix with new rows.
    ''' </summary>
    Public Function Charge() As Boolean
        Charge = False
        Me.Clear()

        'Chargement depuis la BD
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            Dim sSql As String = "Select * FROM Elements"
            Dim Cmd As New SqlCommand(sSql, SqlConn)
            Charge = _Charge(Cmd)
            SqlConn.Close()
        End Using
    End Function

    Public Function Charge(ProduitID As String) As Boolean
        Charge = False
        Me.Clear()

        'Chargement depuis la BD
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            Dim sSql As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID"
            Dim Cmd As New SqlCommand(sSql, SqlConn)
            ' AddWithValue uses only the name of the new SqlParameter. The type is inferred from
            ' the String value, so the NVarChar size of 50 is not carried onto the command.
            Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            Charge = _Charge(Cmd)

            SqlConn.Close()

        End Using
    End Function

    ''' <summary>
    ''' The caller owns the connection, which must already be open. This method neither opens nor
    ''' closes it, and the result is exactly what _Charge returns.
    ''' </summary>
    Public Function Charge(ProduitID As String, SqlConn As SqlConnection) As Boolean
        Me.Clear()

        'Chargement depuis la BD
        Dim sSql As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID"
        Dim Cmd As New SqlCommand(sSql, SqlConn)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
        Return _Charge(Cmd)
    End Function

    ''' <summary>
    ''' Same load as the ProduitID overload, narrowed further to a single ReseauID.
    ''' </summary>
    Public Function Charge(ProduitID As String, ReseauID As Integer) As Boolean
        Charge = False
        Me.Clear()

        'Chargement depuis la BD
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            Dim sSql As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID AND ReseauID = @ReseauID"
            Dim Cmd As New SqlCommand(sSql, SqlConn)
            Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            Cmd.Parameters.AddWithValue(New SqlParameter("@ReseauID", SqlDbType.Int).ParameterName, ReseauID)
            Charge = _Charge(Cmd)
            SqlConn.Close()

        End Using
    End Function

    ''' <summary>
    ''' Shared reader for every Charge overload. It returns True only when no error is flagged and
    ''' the reader has rows. A query that matches nothing, for example ReseauID 7 with no rows,
    ''' returns False and leaves the list empty even though nothing failed.
    ''' </summary>
    Private Function _Charge(Cmd As SqlCommand) As Boolean
        Dim dr As SqlDataReader = Nothing
        _Charge = False

        _bUpdateTable = False
        Try
            dr = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If (dr IsNot Nothing) Then
                ' If Erreur.Status is already True, the rows are skipped even when the reader has
                ' some.
                If (MaBaseSQL.Erreur.Status = False) AndAlso dr.HasRows Then
                    Dim Item As C_dbElementReseau
                    While dr.Read()
                        Item = New C_dbElementReseau
                        ' A NULL column falls back to 0, False or String.Empty, so it never
                        ' throws. A non-null value that CInt, CBool or CLng cannot convert raises
                        ' into the catch blocks, and any items already added stay in the list
                        ' while the load returns False.
                        Item.UniqueID = If(Convert.IsDBNull(dr.Item("UniqueID")), 0, CInt(dr.Item("UniqueID")))

                        Item.Canal = If(Convert.IsDBNull(dr.Item("Canal")), 0, CInt(dr.Item("Canal")))
                        Item.CanalAuto = If(Convert.IsDBNull(dr.Item("CanalAuto")), False, CBool(dr.Item("CanalAuto")))
                        Item.Mode = If(Convert.IsDBNull(dr.Item("Mode")), 0, CInt(dr.Item("Mode")))
                        Item.Country = If(Convert.IsDBNull(dr.Item("Country")), String.Empty, CStr(dr.Item("Country")))
                        Item.PowerDBM = If(Convert.IsDBNull(dr.Item("PowerDBM")), 0, CInt(dr.Item("PowerDBM")))
                        Item.Distance = If(Convert.IsDBNull(dr.Item("Distance")), 0, CInt(dr.Item("Distance")))
                        Item.HTmode = If(Convert.IsDBNull(dr.Item("HtMode")), 0, CInt(dr.Item("HtMode")))
                        Item.Speed = If(Convert.IsDBNull(dr.Item("Speed")), 0, CLng(dr.Item("Speed")))
                        Item.Mtu = If(Convert.IsDBNull(dr.Item("Mtu")), 0, CInt(dr.Item("Mtu")))
                        Add(Item)
                    End While
                    _Charge = True
                End If
            End If
        Catch ex As SqlClient.SqlException
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = ex.Message
            MaBaseSQL.Erreur.Source = ex.Source
        Catch ex As Exception
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = ex.Message
            MaBaseSQL.Erreur.Source = ex.Source
        Finally
            ' Runs on every path, including after an exception, so the reader is always closed
            ' before the connection's Using block ends.
            If dr IsNot Nothing Then dr.Close()
        End Try
    End Function

#End Region


#Region " D é l e t e "

    ''' <summary>
    ''' Deletes every row of Elements, whatever this list holds. It returns the result of
    ''' ExecuteNonQuery, and stays False if that call throws.
    ''' </summary>
    Public Function Delete() As Boolean
        Delete = False

        'Tentative de Suppression de l'élément dans la BD
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            Dim sSql As String = "DELETE FROM Elements"
            Dim Cmd As New SqlCommand(sSql, SqlConn)
            Try
                Delete = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlClient.SqlException

            Catch ex As Exception

            End Try

            SqlConn.Close()

        End Using
    End Function

    Public Function Delete(ProduitID As String) As Boolean
        Delete = False

        'Tentative de Suppression de l'élément dans la BD
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            ' An empty ProduitID skips the DELETE entirely and returns False.
            If ProduitID <> String.Empty Then

                Dim sSql As String = "DELETE FROM Elements WHERE ProduitID = @ProduitID"
                Dim Cmd As New SqlCommand(sSql, SqlConn)
                Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProduitID)
                Try
                    Delete = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlClient.SqlException

                Catch ex As Exception

                End Try

                SqlConn.Close()

            End If
        End Using
    End Function

    Public Function Delete(ProduitID As Integer, IndexElt As Integer) As Boolean
        Delete = False

        'Tentative de Suppression de l'élément dans la BD
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            ' Both keys must be positive before the DELETE runs. For example, (5, 0) executes
            ' nothing and returns False.
            If (ProduitID > 0) And (IndexElt > 0) Then
                Dim sSql As String = "DELETE FROM Elements WHERE ProduitID = @ProduitID AND IndexElt = @IndexElt"
                Dim Cmd As New SqlCommand(sSql, SqlConn)
                Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProduitID)
                Cmd.Parameters.AddWithValue(New SqlParameter("@IndexElt", SqlDbType.Int).ParameterName, IndexElt)

                Try
                    Delete = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlClient.SqlException

                Catch ex As Exception

                End Try

                SqlConn.Close()

            End If
        End Using
    End Function

#End Region

#Region " S a u v e "
    ''' <summary>
    ''' Each item saves itself, keyed by its UniqueID. True means only that the loop ended without
    ''' an exception, whatever each item's Sauve returned. The first exception stops the loop, so
    ''' later items are not saved, and its message goes to the console.
    ''' </summary>
    Public Function Sauve(Optional bAll As Boolean = False) As Boolean
        Try
            For Each Item As C_dbElementReseau In Me
                Item.Sauve(Item.UniqueID)
            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
        Return True
    End Function

#End Region

End Class

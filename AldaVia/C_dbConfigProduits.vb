' Holds the ConfigProduit rows for one product identifier, most recent download first. Charge
' clears the list and opens a connection for its query, then passes the command to _Charge.
' _Charge turns each row into a C_dbConfigProduit and records any exception in MaBaseSQL.Erreur.
' Delete works on the table, not on the list.
Imports System.Data.SqlClient

Public Class C_dbConfigProduits
    Inherits List(Of C_dbConfigProduit)

    Public Function Charge(ProductID As String) As Boolean
        Dim Sqlstr As String
        Dim Cmd As SqlCommand
        Dim Rc As Boolean = False

        ' Clearing first means a call that finds no row leaves the list empty and returns False.
        Clear()
        Using mySQLConnect = New SqlConnection(MaConnectionString)
            mySQLConnect.Open()
            Sqlstr = "Select * FROM ConfigProduit " &
                     "WHERE " &
                     "ProduitID = @ProduitID " &
                     "ORDER BY DateDownload DESC"
            Cmd = New SqlCommand(Sqlstr, mySQLConnect)

            Dim Param = New SqlParameter("@ProduitID", SqlDbType.NVarChar)
            Param.ParameterName = "@ProduitID"
            Param.Value = ProductID
            Cmd.Parameters.AddWithValue(Param.ParameterName, Param.Value)

            ' _Charge runs Cmd on mySQLConnect, so it must be called before the Using block closes
            ' the connection.
            Rc = _Charge(Cmd)
            mySQLConnect.Close()
        End Using
        Return (Rc)
    End Function
    Public Function Delete() As Boolean
        Dim sqlstr As String
        Dim rc As Boolean = False

        Using mySQLConnect = New SqlConnection(MaConnectionString)
            mySQLConnect.Open()
            ' No WHERE clause: every row of ConfigProduit is removed, and the list itself is not
            ' cleared.
            sqlstr = "DELETE FROM ConfigProduit"
            Dim cmd As New SqlCommand(sqlstr, mySQLConnect)
            Try
                rc = MaBaseSQL.ExecuteNonQuery(cmd)
            Catch ex As SqlException

            Catch ex As Exception

            End Try
            mySQLConnect.Close()
        End Using
        Return (rc)
    End Function

    Private Function _Charge(Cmd As SqlClient.SqlCommand) As Boolean
        Dim dr As SqlDataReader
        Dim rc As Boolean = False

        Try
            dr = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If (dr IsNot Nothing) AndAlso (Not MaBaseSQL.Erreur.Status) AndAlso (dr.HasRows) Then
                While (dr.Read())
                    Dim O As New C_dbConfigProduit()
                    ' Null columns map to 0, an empty string or Nothing, the same defaults as the
                    ' single-row loader.
                    O.UniqueID = If(Convert.IsDBNull(dr("UniqueID")), 0, dr("UniqueID"))
                    O.ProductID = If(Convert.IsDBNull(dr("ProduitID")), String.Empty, dr("ProduitID"))
                    O.Description = If(Convert.IsDBNull(dr("Description")), String.Empty, dr("Description"))
                    O.DateDownload = If(Convert.IsDBNull(dr("DateDownload")), Nothing, dr("DateDownload"))
                    O.Taille = If(Convert.IsDBNull(dr("Taille")), 0, dr("Taille"))
                    O.Hash = If(Convert.IsDBNull(dr("Hash")), String.Empty, dr("Hash"))
                    O.Data = If(Convert.IsDBNull(dr("Data")), Nothing, dr("Data"))
                    Me.Add(O)
                End While
                dr.Close()
                rc = True
            End If

        Catch ex As SqlException
            ' Unlike the single-row class, exceptions here set the shared error flag, message and
            ' source; items added before the failure stay in the list.
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = ex.Message
            MaBaseSQL.Erreur.Source = ex.Source
        Catch ex As Exception
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = ex.Message
            MaBaseSQL.Erreur.Source = ex.Source
        End Try

        Return (rc)
    End Function

End Class

''' <summary>
''' Holds rows of the Reseaux table as a serializable list of C_dbReseau. Each Charge overload
''' clears the list, builds a SELECT over all rows or one ProduitID and passes the command to
''' _Charge, which turns each row into an item. Two Charge overloads open and close their own
''' connection from DalGlobal.MaConnectionString, while the third runs on a connection the caller
''' owns. The Delete overloads run DELETE statements through DalGlobal.MaBaseSQL.ExecuteNonQuery and
''' never change the list in memory. Load errors go to the shared MaBaseSQL.Erreur, but delete
''' errors are dropped silently.
''' </summary>
<Serializable>
Public Class C_dbReseaux
Inherits System.Collections.Generic.List(Of C_dbReseau)

    Public Sub New()

    End Sub

#Region "Methodes Publiques"
    Public Function Charge() As Boolean

        Dim Req As String
        Dim Cmd As SqlClient.SqlCommand
        Dim Result As Boolean = False

        ' Clearing first makes a reload replace the list rather than append to it, and leaves the
        ' list empty if the query then fails.
        Me.Clear()

        Using DbConnect = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            DbConnect.Open()

            Req = "Select * FROM Reseaux"
            Cmd = New SqlClient.SqlCommand(Req, DbConnect)
            ' False here means either an empty table or a failure, and only MaBaseSQL.Erreur tells
            ' the two apart.
            Result = Me._Charge(Cmd)

            DbConnect.Close()
        End Using

        Return Result

    End Function

    Public Function Charge(ProduitID As String) As Boolean

        Dim ReqSQL As String
        Dim Cmd As SqlClient.SqlCommand
        Dim bRet As Boolean = False

        Me.Clear()

        Using DbConnect = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            DbConnect.Open()

            ReqSQL = "SELECT * FROM Reseaux WHERE ProduitID = @ProduitID"
            Cmd = New SqlClient.SqlCommand(ReqSQL, DbConnect)
            With Cmd.Parameters
                ' Only the parameter name is taken from the SqlParameter built here, and
                ' AddWithValue then infers the SQL type from the String value it receives.
                .AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            End With

            bRet = Me._Charge(Cmd)

            DbConnect.Close()
        End Using

        Return bRet

    End Function
    ''' <summary>
    ''' The supplied connection is neither opened nor closed here, so its state and lifetime stay
    ''' with the caller.
    ''' </summary>
    Public Function Charge(ProduitID As String, SqlConn As SqlClient.SqlConnection) As Boolean

        Dim ReqSQL As String
        Dim Cmd As SqlClient.SqlCommand

        Me.Clear()


        ReqSQL = "SELECT * FROM Reseaux WHERE ProduitID = @ProduitID"
        Cmd = New SqlClient.SqlCommand(ReqSQL, SqlConn)
        With Cmd.Parameters
            .AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
        End With

        Return Me._Charge(Cmd)

    End Function


    ''' <summary>
    ''' Removes every row of Reseaux in one statement, with no filter.
    ''' </summary>
    Public Function Delete() As Boolean

        Dim ReqSQL As String
        Dim Result As Boolean = False
        Dim Cmd As SqlClient.SqlCommand

        Using DbConnect = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            DbConnect.Open()

            ReqSQL = "DELETE FROM Reseaux"
            Cmd = New SqlClient.SqlCommand(ReqSQL, DbConnect)
            Try
                ' Any exception is caught and ignored, so Result stays False and, unlike _Charge,
                ' nothing is written to Erreur.
                Result = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch SqlEx As SqlClient.SqlException

            Catch ex As Exception

            End Try
            DbConnect.Close()
        End Using

        Return Result

    End Function

    Public Function Delete(ProduitID As String) As Boolean

        Dim ReqSQL As String
        Dim Result As Boolean = False
        Dim Cmd As SqlClient.SqlCommand

        Using DbConnect = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            DbConnect.Open()

            ' An empty ProduitID returns False with no statement run, rather than falling back to
            ' deleting every row; Using still disposes the opened connection.
            If ProduitID <> String.Empty Then
                ReqSQL = "DELETE FROM Reseaux WHERE ProduitID = @ProduitID"
                Cmd = New SqlClient.SqlCommand(ReqSQL, DbConnect)
                Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProduitID)
                Try
                    Result = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch SqlEx As SqlClient.SqlException

                Catch ex As Exception

                End Try
                DbConnect.Close()
            End If

        End Using

        Return Result

    End Function
    Public Function Delete(ProduitID As Integer, Index As Integer) As Boolean

        Dim ReqSQL As String
        Dim Result As Boolean = False
        Dim Cmd As SqlClient.SqlCommand
        Using DbConnect = New SqlClient.SqlConnection(DalGlobal.MaConnectionString)
            DbConnect.Open()

            ' Both keys must be positive. For example, ProduitID 5 with Index 0 returns False and
            ' sends no query.
            If ProduitID > 0 And Index > 0 Then
                ReqSQL = "DELETE FROM Reseaux WHERE ProduitID = @ProduitID AND IndexRes = @Index"
                Cmd = New SqlClient.SqlCommand(ReqSQL, DbConnect)
                Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProduitID)
                Cmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@Index", SqlDbType.Int).ParameterName, Index)
                Try
                    Result = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch SqlEx As SqlClient.SqlException

                Catch ex As Exception

                End Try
                DbConnect.Close()
            End If

        End Using

        Return Result

    End Function

#End Region

#Region "Methodes Privées"

    ''' <summary>
    ''' Returns True only when the query returned at least one row. An empty result and any
    ''' exception both give False, and exceptions are recorded in MaBaseSQL.Erreur, so the list may
    ''' hold the rows read before a failure.
    ''' </summary>
    Private Function _Charge(Cmd As SqlClient.SqlCommand) As Boolean

        Dim rdr As SqlClient.SqlDataReader = Nothing
        Dim Result As Boolean = False
        Dim Item As C_dbReseau

        Try

            rdr = DalGlobal.MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            ' Rows are read only when GetDataReader returned a reader and did not flag an error in
            ' Erreur.Status.
            If rdr IsNot Nothing AndAlso DalGlobal.MaBaseSQL.Erreur.Status = False Then
                If rdr.HasRows Then
                    While rdr.Read()

                        Item = New C_dbReseau

                        ' For each column, DBNull becomes 0 for numeric fields or String.Empty for
                        ' text fields, and any other value is assigned as the object the reader
                        ' returns, converted to the property's type.
                        Item.UniqueID = If(Convert.IsDBNull(rdr("UniqueID")), 0, rdr("UniqueID"))
                        Item.ProduitID = If(Convert.IsDBNull(rdr("ProduitID")), String.Empty, rdr("ProduitID"))
                        ' Several column names differ from property names: IndexRes feeds Index,
                        ' Label feeds Libelle, and IpAddress, IpGateway and IpMask feed AdresseIP,
                        ' Gateway and Mask.
                        Item.Index = If(Convert.IsDBNull(rdr("IndexRes")), 0, rdr("IndexRes"))
                        Item.Name = If(Convert.IsDBNull(rdr("Name")), String.Empty, rdr("Name"))
                        Item.Libelle = If(Convert.IsDBNull(rdr("Label")), String.Empty, rdr("Label"))
                        Item.Status = If(Convert.IsDBNull(rdr("Status")), 0, rdr("Status"))
                        Item.ifIndex = If(Convert.IsDBNull(rdr("IfIndex")), 0, rdr("IfIndex"))
                        Item.Mode = If(Convert.IsDBNull(rdr("Mode")), 0, rdr("Mode"))
                        Item.AdresseIP = If(Convert.IsDBNull(rdr("IpAddress")), String.Empty, rdr("IpAddress"))
                        Item.Gateway = If(Convert.IsDBNull(rdr("IpGateway")), String.Empty, rdr("IpGateway"))
                        Item.Mask = If(Convert.IsDBNull(rdr("IpMask")), String.Empty, rdr("IpMask"))
                        Item.AdresseMac = If(Convert.IsDBNull(rdr("AdresseMAC")), String.Empty, rdr("AdresseMAC"))

                        Me.Add(Item)
                    End While
                    ' Result is set only after the loop ends, so an exception during Read leaves
                    ' it False while the rows already added stay in the list.
                    Result = True
                End If
            End If

        Catch SqlEx As SqlClient.SqlException
            DalGlobal.MaBaseSQL.Erreur.Status = True
            DalGlobal.MaBaseSQL.Erreur.Description = SqlEx.Message
            DalGlobal.MaBaseSQL.Erreur.Source = SqlEx.Source
        Catch ex As Exception
            DalGlobal.MaBaseSQL.Erreur.Status = True
            DalGlobal.MaBaseSQL.Erreur.Description = ex.Message
            DalGlobal.MaBaseSQL.Erreur.Source = ex.Source
        Finally
            ' The reader is closed on every path, because an open reader on a connection blocks
            ' further commands on it until it is closed.
            If rdr IsNot Nothing Then rdr.Close()
        End Try

        Return Result

    End Function

#End Region

End Class

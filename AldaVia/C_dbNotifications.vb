''' <summary>
''' Holds the rows of the Notification table as a list of C_dbNotification objects. Charge empties
''' the list, opens a connection and builds an unfiltered SELECT. It then hands the command to
''' _Charge, which reads each row into a new item. The connection has to stay open until _Charge
''' returns, and the Using block in Charge ensures that.
''' </summary>
Public Class C_dbNotifications : Inherits List(Of C_dbNotification)
    Private _MaBaseSql As C_dbLocal

    Public Sub New()

    End Sub

#Region "Methodes"
    Public Function Charge() As Boolean
        Dim Cmd As SqlClient.SqlCommand
        Charge = False
        Using MaConnection As New SqlClient.SqlConnection(MaConnectionString)
            MaConnection.Open()
            ' Clearing first means a reload replaces the contents. A failed load leaves only the
            ' items _Charge added before the failure.
            Me.Clear()
            Dim Sql As String = "Select * FROM Notification"
            Cmd = New SqlClient.SqlCommand(Sql, MaConnection)
            Charge = _Charge(Cmd)
            MaConnection.Close()
        End Using
    End Function

#End Region

#Region "Fonctions Private "
    ''' <summary>
    ''' Returns False for an empty table as well as on error. An exception is recorded in
    ''' MaBaseSQL.Erreur, and rows added before it stay in the list.
    ''' </summary>
    Private Function _Charge(ByVal Cmd As SqlClient.SqlCommand) As Boolean
        Dim Reader As SqlClient.SqlDataReader
        _Charge = False
        Try
            Reader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If Reader IsNot Nothing AndAlso Reader.HasRows Then
                While Reader.Read()
                    ' The constructor sets DateNotification to Date.Now, but the column value or
                    ' Nothing overwrites it below. UniqueID also comes from the row, so a later
                    ' Sauve on the item finds and updates that row.
                    Dim UneNotification As New C_dbNotification
                    UneNotification.UniqueID = If(Convert.IsDBNull(Reader("UniqueID")), 0, Reader("UniqueID"))
                    UneNotification.ProductID = If(Convert.IsDBNull(Reader("ProduitID")), String.Empty, Reader("ProduitID"))
                    UneNotification.Notification = If(Convert.IsDBNull(Reader("Notification")), 0, Reader("Notification"))
                    UneNotification.DateNotification = If(Convert.IsDBNull(Reader("DateNotification")), Nothing, (Reader("DateNotification")))
                    UneNotification.Etat = If(Convert.IsDBNull(Reader("Etat")), False, Reader("Etat"))
                    Me.Add(UneNotification)
                End While
                Reader.Close()
                ' Return leaves after all rows are added. An empty result never reaches this line,
                ' so the function keeps the False set above.
                Return True
            End If
        Catch ex As SqlClient.SqlException
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = ex.Message
            MaBaseSQL.Erreur.Source = ex.Source
        Catch ex As Exception
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = ex.Message
            MaBaseSQL.Erreur.Source = ex.Source
        End Try
    End Function

#End Region

End Class

Option Strict Off
Imports System.Data.SqlClient

''' <summary>Gestion d'une liste d'enregistrements de la table Groupes.</summary>
Public Class C_dbGroupes
    Inherits List(Of C_dbGroupe)

    ''' <summary>Charge la totalité des enregistrements dans la collection.</summary>
    Public Function Charge() As Boolean
        Dim Sql As String
        Dim CmdSQL As SqlCommand
        Dim trouve As Boolean = False

        ' The list is emptied first, so calling Charge again replaces its contents instead of
        ' appending. If loading fails, the list stays empty.
        Clear()

        Using DbConnexion As New SqlConnection(MaConnectionString)
            DbConnexion.Open()

            ' The row with UniqueID 0 is excluded, and rows come back in ascending key order.
            Sql = "Select * FROM Groupes WHERE UniqueID <> 0 ORDER BY UniqueID"
            CmdSQL = New SqlCommand(Sql, DbConnexion)

            ' The reader is consumed inside _Charge while this connection is still open. Closing
            ' the connection earlier would stop the read.
            trouve = _Charge(CmdSQL)

            DbConnexion.Close()
        End Using

        Return trouve
    End Function

    ''' <summary>Charge les enregsitrements de la requete dans la collection.</summary>
    Private Function _Charge(ByVal Cmd As SqlCommand) As Boolean
        Dim ReaderSQL As SqlDataReader
        Dim Trouve As Boolean = False

        Try
            ReaderSQL = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If Not ReaderSQL Is Nothing Then
                If Not MaBaseSQL.Erreur.Status Then
                    If ReaderSQL.HasRows Then
                        ' Each row becomes a new C_dbGroupe filled through its properties, using
                        ' the same DBNull defaults as C_dbGroupe._Charge. No further query is run
                        ' per item.
                        While ReaderSQL.Read()
                            Dim MonItem As New C_dbGroupe
                            MonItem.UniqueID = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("UniqueID")), 0, ReaderSQL.Item("UniqueID")), Integer)
                            MonItem.Libelle = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Libelle")), String.Empty, ReaderSQL.Item("Libelle")), String)
                            MonItem.Description = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Description")), String.Empty, ReaderSQL.Item("Description")), String)
                            MonItem.DateCreation = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("DateCreation")), Nothing, ReaderSQL.Item("DateCreation")), Date)
                            MonItem.Referenciel = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Referenciel")), 0, ReaderSQL.Item("Referenciel")), Integer)
                            Add(MonItem)
                        End While
                        ReaderSQL.Close()
                        ' True once at least one row was read. An empty table, a set error status
                        ' or any caught exception returns False. Items added before an exception
                        ' raised mid-read remain in the list.
                        Trouve = True
                    End If
                End If
            End If
        Catch SqlEx As SqlException
        Catch ex As Exception
        End Try

        Return Trouve
    End Function

End Class

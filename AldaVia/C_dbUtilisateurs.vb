Option Strict Off
Imports System.Data.SqlClient

''' <summary>Gestion d'une liste d'enregistrements de la table Utilisateurs.</summary>
Public Class C_dbUtilisateurs
    Inherits List(Of C_dbUtilisateur)

    ''' <summary>Charge la totalité des enregistrements dans la collection.</summary>
    Public Function Charge() As Boolean
        Dim Sql As String
        Dim CmdSQL As SqlCommand
        Dim trouve As Boolean = False

        ' The list is emptied first, so a reload replaces its contents. If loading fails, the list
        ' stays empty.
        Clear()

        Using DbConnexion As New SqlConnection(MaConnectionString)
            DbConnexion.Open()

            ' There is no filter and no ORDER BY, so every row is loaded, key 0 included, in
            ' whatever order the server returns.
            Sql = "Select * FROM Utilisateurs"
            CmdSQL = New SqlCommand(Sql, DbConnexion)

            ' The reader is consumed inside _Charge while this connection is still open.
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
                        ' One new C_dbUtilisateur is created per row and filled through its
                        ' properties, using the same DBNull defaults as C_dbUtilisateur._Charge.
                        ' No further query runs per item.
                        While ReaderSQL.Read()
                            Dim MonItem As New C_dbUtilisateur
                            MonItem.UniqueID = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("UniqueID")), 0, ReaderSQL.Item("UniqueID")), Integer)
                            MonItem.DroitID = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("DroitID")), 0, ReaderSQL.Item("DroitID")), Integer)
                            MonItem.Login = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Login")), String.Empty, ReaderSQL.Item("Login")), String)
                            MonItem.Password = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Password")), String.Empty, ReaderSQL.Item("Password")), String)
                            MonItem.Nom = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Nom")), String.Empty, ReaderSQL.Item("Nom")), String)
                            MonItem.Prenom = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Prenom")), String.Empty, ReaderSQL.Item("Prenom")), String)
                            MonItem.Mail = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("Mail")), String.Empty, ReaderSQL.Item("Mail")), String)
                            MonItem.DateCreation = CType(IIf(Convert.IsDBNull(ReaderSQL.Item("DateCreation")), Nothing, ReaderSQL.Item("DateCreation")), Date)
                            Add(MonItem)
                        End While
                        ReaderSQL.Close()
                        ' True once at least one row was read. An empty table or a set error
                        ' status returns False.
                        Trouve = True
                    End If
                End If
            End If
        Catch SqlEx As SqlException
            ' A SqlException is recorded in MaBaseSQL.Erreur (status, message and source) instead
            ' of being thrown, so the cause can be read there after a False. Items added before
            ' the error stay in the list, and other exception types are not caught.
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = SqlEx.Message
            MaBaseSQL.Erreur.Source = SqlEx.Source
        End Try

        Return Trouve
    End Function

End Class

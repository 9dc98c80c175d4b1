Imports System.Data.SqlClient
''' <summary>
''' La class C_dbElementsCellulaire fournie la possibilité de récupérer tous les Elements d'un produit.
''' Elle permet aussi de renseigner une nouvelle liste ou d'effacer les valeurs
''' </summary>
''' <remarks></remarks>
Partial Public Class C_dbElementsCellulaire
    Inherits List(Of C_dbElementCellulaire)
    Implements ICloneable

    Private _bUpdateTable As Boolean
    ''' <summary>
    ''' This reports the flag that every load resets.
    ''' </summary>
    Public ReadOnly Property UpdateTable As Boolean
        Get
            Return _bUpdateTable
        End Get

    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="C_dbElementsCellulaire"/> class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New
    End Sub

    '''------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Charges this instance.
    ''' </summary>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Function Charge() As Boolean

        ' This overload reads every row of Elements, for all products and networks.
        Dim bRet As Boolean = False

        ' Clearing first means that after a failed or empty load the list holds no stale elements
        ' from an earlier load.
        Clear()      ' Vide la liste avant de la remplir.

        ' Execute la requete SQL sur une connection temporaire.
        Using SQLconn As New SqlConnection(MaConnectionString)

            ' Ouverture de la connection.
            SQLconn.Open()

            ' Requete SQL.
            Dim sSQL As String = "Select * FROM Elements"

            ' Commande SQL.
            Dim CmdSQL As New SqlCommand(sSQL, SQLconn)

            ' Charge  la donnée dans la liste.
            bRet = _Charge(CmdSQL)

            ' Fermeture de la connection.
            SQLconn.Close()

        End Using

        Return bRet

    End Function

    '''------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Charges the specified produit identifier.
    ''' </summary>
    ''' <param name="ProduitID">The produit identifier.</param>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Function Charge(ProduitID As String) As Boolean
        Dim bRet As Boolean = False

        Clear()      ' Vide la liste avant de la remplir.

        ' Execute la requete SQL sur une connection temporaire.
        Using SQLconn As New SqlConnection(MaConnectionString)

            ' Ouverture de la connection.
            SQLconn.Open()

            ' Requete SQL.
            Dim sSQL As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID"

            ' Commande SQL.
            Dim CmdSQL As New SqlCommand(sSQL, SQLconn)

            ' Ajout des parametres.
            Dim param As New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50)
            ' Only the name and value of param reach the command. AddWithValue infers the type
            ' from the value, so the NVarChar(50) declared here does not carry over.
            param.Value = ProduitID
            CmdSQL.Parameters.AddWithValue(param.ParameterName, param.Value)


            ' Charge  la liste.
            bRet = _Charge(CmdSQL)

            ' Fermeture de la connection.
            SQLconn.Close()

        End Using

        Return bRet

    End Function

    '''------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Charges the specified produit identifier.
    ''' </summary>
    ''' <param name="ProduitID">The produit identifier.</param>
    ''' <param name="SqlConn">The SQL connect.</param>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Function Charge(ProduitID As String, SqlConn As SqlConnection) As Boolean

        ' The caller owns this connection. It is neither opened nor closed here, so it can be
        ' reused across several loads.
        Clear()      ' Vide la liste avant de la remplir.

        ' Requete SQL.
        Dim sSQL As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID"

        ' Commande SQL.
        Dim CmdSQL As New SqlCommand(sSQL, SqlConn)

        ' Ajout des parameters.
        Dim param As New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50)
        param.Value = ProduitID
        CmdSQL.Parameters.AddWithValue(param.ParameterName, param.Value)

        ' Charge le produit.
        Return _Charge(CmdSQL)

    End Function

    '''------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Charges the specified produit identifier.
    ''' </summary>
    ''' <param name="ProduitID">The produit identifier.</param>
    ''' <param name="ReseauID">The reseau identifier.</param>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Function Charge(ProduitID As String, ReseauID As Integer) As Boolean

        ' Both filters must match. Only elements of this product on this network are loaded.
        Dim bRet As Boolean = False

        Clear()      ' Vide la liste avant de la remplir.

        ' Execute la requete SQL sur une connection temporaire.
        Using SQLconn As New SqlConnection(MaConnectionString)

            ' Ouverture de la connection.
            SQLconn.Open()

            ' Requete SQL.
            Dim sSQL As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID AND ReseauID = @ReseauID"

            ' Commande SQL.
            Dim CmdSQL As New SqlCommand(sSQL, SQLconn)

            ' Ajout des parameters.
            Dim param As New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50)
            param.Value = ProduitID
            CmdSQL.Parameters.AddWithValue(param.ParameterName, param.Value)
            param = New SqlParameter("@ReseauID", SqlDbType.Int)
            param.Value = ReseauID
            CmdSQL.Parameters.AddWithValue(param.ParameterName, param.Value)

            ' Charge  la liste.
            bRet = _Charge(CmdSQL)

            ' Fermeture de la connection.
            SQLconn.Close()

        End Using

        Return bRet

    End Function

    '''------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes this instance.
    ''' </summary>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Function Delete() As Boolean

        ' This removes every row of the Elements table, not only the elements held in this list.
        ' The list itself is left unchanged.
        Dim bRet As Boolean = False

        ' Execute la requete SQL sur une connection temporaire.
        Using SQLconn As New SqlConnection(MaConnectionString)

            ' Ouverture de la connection.
            SQLconn.Open()

            ' Requete SQL.
            Dim sSQL As String = "DELETE FROM Elements"

            ' Commande SQL.
            Dim CmdSQL As New SqlCommand(sSQL, SQLconn)

            ' SQL and other errors are swallowed, and False is returned.
            Try
                'Execute la requete.
                bRet = MaBaseSQL.ExecuteNonQuery(CmdSQL)
            Catch ex As SqlException

            Catch ex As Exception
                ' Errur de connection à SQL.
            End Try

            ' Fermeture de la connection.
            SQLconn.Close()

        End Using

        Return bRet

    End Function


    '''------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the specified produit identifier.
    ''' </summary>
    ''' <param name="ProduitID">The produit identifier.</param>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Function Delete(ProduitID As String) As Boolean
        Dim bRet As Boolean = False

        ' Execute la requete SQL sur une connection temporaire.
        Using SQLconn As New SqlConnection(MaConnectionString)

            ' Ouverture de la connection.
            SQLconn.Open()

            ' An empty ProduitID skips the delete and returns False. In VB a Nothing string
            ' compares equal to String.Empty, so Nothing is skipped too.
            If ProduitID <> String.Empty Then

                ' Requete SQL.
                Dim sSQL As String = "DELETE FROM Elements WHERE ProduitID = @ProduitID"

                ' Commande SQL.
                Dim CmdSQL As New SqlCommand(sSQL, SQLconn)

                ' Ajout des parameters.
                CmdSQL.Parameters.AddWithValue("@ProduitID", SqlDbType.Int).Value = ProduitID

                Try
                    'Execute la requete.
                    bRet = MaBaseSQL.ExecuteNonQuery(CmdSQL)
                Catch ex As SqlException

                Catch ex As Exception
                    ' Errur de connection à SQL.
                End Try

                ' Fermeture de la connection.
                SQLconn.Close()

            End If

        End Using

        Return bRet

    End Function

    '''------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the specified produit identifier.
    ''' </summary>
    ''' <param name="ProduitID">The produit identifier.</param>
    ''' <param name="IndexElt">The element index.</param>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Function Delete(ProduitID As Int32, IndexElt As Int32) As Boolean

        Dim bRet As Boolean = False

        ' Execute la requete SQL sur une connection temporaire.
        Using SQLconn As New SqlConnection(MaConnectionString)

            ' Ouverture de la connection.
            SQLconn.Open()

            ' Both values must be strictly positive. Zero or a negative value runs no query and
            ' returns False.
            If ProduitID > 0 And IndexElt > 0 Then

                ' Requete SQL.
                Dim sSQL As String = "DELETE FROM Elements WHERE ProduitID = @ProduitID AND IndexElt = @IndexElt"

                ' Commande SQL.
                Dim CmdSQL As New SqlCommand(sSQL, SQLconn)

                ' Ajout des parameters.
                CmdSQL.Parameters.AddWithValue("@ProduitID", SqlDbType.Int).Value = ProduitID
                CmdSQL.Parameters.AddWithValue("@IndexElt", SqlDbType.Int).Value = IndexElt

                Try
                    'Execute la requete.
                    bRet = MaBaseSQL.ExecuteNonQuery(CmdSQL)
                Catch ex As SqlException

                Catch ex As Exception
                    ' Errur de connection à SQL.
                End Try

                ' Fermeture de la connection.
                SQLconn.Close()

            End If

        End Using

        Return bRet
    End Function

    '''------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Sauves the specified bAll.
    ''' </summary>
    ''' <param name="bAll">if set to <c>true</c> [b all].</param>
    ''' <returns>System.Boolean.</returns>
    ''' <remarks></remarks>
    Public Function Sauve(Optional ByVal bAll As Boolean = False) As Boolean

        ' Elements are saved one by one without a shared transaction. The first element that
        ' throws stops the loop, elements saved before it stay saved, and False is returned.
        Try

            ' Effecature une boucle pour sauver tous les Elements.
            For Each MonElt As C_dbElementCellulaire In Me

                ' Each element is saved under its own UniqueID, which is 0 when the column was
                ' NULL at load time.
                MonElt.Sauve(MonElt.UniqueID)

            Next

        Catch ex As Exception
            ' The error is reported only on the console, so callers see nothing but the False
            ' result.
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Return True

    End Function

    ' Charges la liste.
    Private Function _Charge(Cmd As SqlCommand) As Boolean

        Dim bRetour As Boolean = False
        Dim dr As SqlDataReader = Nothing
        ' The update flag is reset to False at the start of every load, whatever the load's
        ' outcome.
        _bUpdateTable = False
        ' An exception is recorded in MaBaseSQL.Erreur and False is returned. Rows added before a
        ' failing row stay in the list, so the list can be partly filled.
        Try
            ' Lecture de la donnée.
            dr = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)

            ' The reader is used only when it exists and the shared error status is not set.
            ' Otherwise the list stays empty.
            If dr IsNot Nothing AndAlso Not MaBaseSQL.Erreur.Status Then

                If dr.HasRows Then

                    ' La boucle s'effectue tant qu'il y a un enregistrement.
                    While dr.Read

                        ' Enregitrement des donnes dand la class.
                        Dim Cell As New C_dbElementCellulaire

                        ' A NULL column becomes 0, False or an empty string, so after loading a
                        ' stored zero cannot be told apart from a missing value.
                        Cell.UniqueID = If(Convert.IsDBNull(dr("UniqueID")), 0, dr("UniqueID"))
                        Cell.Canal = If(Convert.IsDBNull(dr("Canal")), 0, dr("Canal"))
                        Cell.CanalAuto = If(Convert.IsDBNull(dr("CanalAuto")), False, dr("CanalAuto"))
                        Cell.Mode = If(Convert.IsDBNull(dr("Mode")), 0, dr("Mode"))
                        Cell.Country = If(Convert.IsDBNull(dr("Country")), String.Empty, dr("Country"))
                        Cell.PowerDBM = If(Convert.IsDBNull(dr("PowerDBM")), 0, dr("PowerDBM"))
                        Cell.Distance = If(Convert.IsDBNull(dr("Distance")), 0, dr("Distance"))
                        Cell.HTmode = If(Convert.IsDBNull(dr("HtMode")), 0, dr("HtMode"))
                        Cell.Speed = If(Convert.IsDBNull(dr("Speed")), CLng(0), dr("Speed"))
                        Cell.Mtu = If(Convert.IsDBNull(dr("Mtu")), 0, dr("Mtu"))

                        ' Ajout de l'elément à la liste.
                        Me.Add(Cell)

                    End While

                    ' True is returned only when at least one row was read. A query that succeeds
                    ' but matches no rows returns False, the same as an error.
                    bRetour = True

                End If
            End If 'dr

        Catch sqlErr As SqlException
            ' Risque enr eur sur insert.
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = sqlErr.Message
            MaBaseSQL.Erreur.Source = sqlErr.Source
        Catch ex As Exception
            ' Erreur de connection à SQL.
            MaBaseSQL.Erreur.Status = True
            MaBaseSQL.Erreur.Description = ex.Message
            MaBaseSQL.Erreur.Source = ex.Source
        Finally
            ' Fermeture de la session sqdr.
            If dr IsNot Nothing Then dr.Close()
        End Try

        Return bRetour

    End Function


End Class

' Loads, deletes and saves the radio element rows of the Elements table as an in-memory list of
' C_dbElementRadio objects. Each Charge overload clears the list, builds a SELECT with optional
' product and network filters, and hands the command to the private _Charge, which reads rows
' through DalGlobal.MaBaseSQL and fills the list. The Delete overloads run DELETE statements
' straight against the table and never touch the list, while Sauve walks the list and has each
' element save itself. Most methods open their own connection from DalGlobal.MaConnectionString;
' one Charge overload works on a connection supplied by the caller.
Imports System.Data.SqlClient
Imports System.Security

<Serializable>
Public Class C_dbElementsRadio

    Inherits List(Of C_dbElementRadio)
    Implements ICloneable

#Region " PROPRIETES "

    ''' <summary>
    ''' Set to False at the start of every load in _Charge and nowhere set to True here, so
    ''' UpdateTable reads False after any Charge.
    ''' </summary>
    Private _bUpdateTable As Boolean
    Public ReadOnly Property UpdateTable As Boolean
        Get
            Return Me._bUpdateTable
        End Get
    End Property
#End Region

#Region " CONSTRUCTEUR "

    Public Sub New()

    End Sub

#End Region

#Region " CRUD "

    ''' <summary>
    ''' Loads every row of Elements with no filter. Clear runs before the connection opens, so if
    ''' opening fails the list is left empty and the exception reaches the caller.
    ''' </summary>
    Public Function Charge() As Boolean

        Dim cmdSQL As String
        Dim Cmd As SqlCommand
        Dim bStatus As Boolean

        bStatus = False
        ' On vide la collection
        Clear()

        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            cmdSQL = "Select * FROM Elements"

            Cmd = New SqlCommand(cmdSQL, SqlConn)

            bStatus = _Charge(Cmd)

            SqlConn.Close()
        End Using

        Return bStatus
    End Function

    Public Function Charge(ProduitID As String) As Boolean

        Dim cmdSQL As String
        Dim Cmd As SqlCommand
        Dim bStatus As Boolean

        bStatus = False
        ' On vide la collection
        Clear()

        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            cmdSQL = "SELECT * FROM Elements WHERE ProduitID = @ProduitID"

            Cmd = New SqlCommand(cmdSQL, SqlConn)

            With Cmd.Parameters
                ' The SqlParameter is built only for its name; AddWithValue creates its own
                ' parameter and infers the type from the .NET value, so the NVarChar size given
                ' here is not applied.
                .AddWithValue((New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50)).ParameterName, ProduitID)
            End With

            bStatus = _Charge(Cmd)

            SqlConn.Close()
        End Using

        Return bStatus
    End Function

    ''' <summary>
    ''' Same filter as the one-argument overload, but on a connection owned by the caller: it must
    ''' already be open, and it is neither opened nor closed here, which lets several loads share
    ''' one connection.
    ''' </summary>
    Public Function Charge(ProduitID As String, SqlConn As SqlConnection) As Boolean

        Dim cmdSQL As String
        Dim Cmd As SqlCommand
        Dim bStatus As Boolean

        ' On vide la collection
        Clear()

        cmdSQL = "SELECT * FROM Elements WHERE ProduitID = @ProduitID"

        Cmd = New SqlCommand(cmdSQL, SqlConn)

        With Cmd.Parameters
            .AddWithValue((New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50)).ParameterName, ProduitID)
        End With

        bStatus = _Charge(Cmd)

        Return bStatus
    End Function

    ''' <summary>
    ''' Narrows the product filter to one network, so ProduitID "A1" with ReseauID 3 loads only rows
    ''' matching both values.
    ''' </summary>
    Public Function Charge(ProduitID As String, ReseauID As Integer) As Boolean

        Dim cmdSQL As String
        Dim Cmd As SqlCommand
        Dim bStatus As Boolean

        bStatus = False
        ' On vide la collection
        Clear()

        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            cmdSQL = "SELECT * FROM Elements WHERE ProduitID = @ProduitID AND ReseauID = @ReseauID"

            Cmd = New SqlCommand(cmdSQL, SqlConn)

            With Cmd.Parameters
                .AddWithValue((New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50)).ParameterName, ProduitID)
                .AddWithValue((New SqlParameter("@ReseauID", SqlDbType.Int)).ParameterName, ReseauID)
            End With

            bStatus = _Charge(Cmd)

            SqlConn.Close()
        End Using

        Return bStatus
    End Function

    ''' <summary>
    ''' Removes every row of the table, not only those held in this list, and leaves the list
    ''' unchanged. SQL and other exceptions are swallowed, so bStatus stays False on failure and the
    ''' return value alone shows whether it worked.
    ''' </summary>
    Public Function Delete() As Boolean

        Dim cmdSQL As String
        Dim Cmd As SqlCommand
        Dim bStatus As Boolean = False

        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()

            cmdSQL = "DELETE FROM Elements"

            Cmd = New SqlCommand(cmdSQL, SqlConn)

            Try
                bStatus = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException

            Catch ex As Exception

            End Try
            SqlConn.Close()
        End Using

        Return bStatus

    End Function

    ''' <summary>
    ''' An empty ProduitID skips the delete and returns False, while the connection is still opened
    ''' and then disposed by Using.
    ''' </summary>
    Public Function Delete(ProduitID As String) As Boolean

        Dim cmdSQL As String
        Dim Cmd As SqlCommand
        Dim bStatus As Boolean = False

        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()
            If ProduitID <> String.Empty Then

                cmdSQL = "DELETE FROM Elements WHERE ProduitID = @ProduitID"

                Cmd = New SqlCommand(cmdSQL, SqlConn)

                ' Only the name is taken from this parameter, so the value goes in as a string
                ' whatever SqlDbType is written here.
                Cmd.Parameters.AddWithValue((New SqlParameter("@ProduitID", SqlDbType.Int)).ParameterName, ProduitID)

                Try
                    bStatus = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException

                Catch ex As Exception

                End Try

                SqlConn.Close()

            End If
        End Using

        Return bStatus

    End Function

    Public Function Delete(ProduitID As Integer, IndexElt As Integer) As Boolean

        Dim cmdSQL As String
        Dim Cmd As SqlCommand
        Dim bStatus As Boolean = False

        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()
            ' Both values must be positive; otherwise nothing is deleted and False is returned,
            ' for example ProduitID 5 with IndexElt 0.
            If ProduitID > 0 And IndexElt > 0 Then

                cmdSQL = "DELETE FROM Elements WHERE ProduitID = @ProduitID AND IndexElt = @IndexElt"

                Cmd = New SqlCommand(cmdSQL, SqlConn)

                Cmd.Parameters.AddWithValue((New SqlParameter("@ProduitID", SqlDbType.Int)).ParameterName, ProduitID)
                Cmd.Parameters.AddWithValue((New SqlParameter("@IndexElt", SqlDbType.Int)).ParameterName, IndexElt)

                Try
                    bStatus = DalGlobal.MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException

                Catch ex As Exception

                End Try

                SqlConn.Close()

            End If
        End Using

        Return bStatus

    End Function

#End Region

#Region " OPERATEUR "

    Public Overloads Function Clone() As Object Implements ICloneable.Clone
        ' Delegates the copy to CopieSerialisee and returns its result typed as Object, so callers
        ' must cast it back to C_dbElementsRadio.
        Return CopieSerialisee(Me)
    End Function

#End Region

#Region " METHODES "

    ''' <summary>
    ''' Saves each element in list order by calling its Sauve with its own UniqueID. The first
    ''' exception stops the loop, prints its message and returns False, leaving elements already
    ''' saved in place; an empty list returns True.
    ''' </summary>
    Public Function Sauve(Optional bAll As Boolean = False) As Boolean
        Try
            For Each P As C_dbElementRadio In Me
                P.Sauve(P.UniqueID)
            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
        Return True
    End Function


#End Region

#Region " PRIVATE "

    ''' <summary>
    ''' Fills the list from the command's result and returns True only when at least one row was
    ''' read. An empty result also returns False, so only MaBaseSQL.Erreur tells "no rows" from a
    ''' failed query. Exceptions are recorded there too, and a failure partway through leaves the
    ''' rows read so far in the list.
    ''' </summary>
    Private Function _Charge(ByVal Cmd As SqlCommand) As Boolean

        Dim dtr As SqlDataReader = Nothing
        Dim bStatus As Boolean = False

        _bUpdateTable = False

        Try
            'On récupére le résultat de la requête
            dtr = DalGlobal.MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)

            ' Rows are read only when a reader came back and MaBaseSQL reports no error, so the
            ' Erreur status checked here is the one left by GetDataReader.
            If dtr IsNot Nothing AndAlso DalGlobal.MaBaseSQL.Erreur.Status = False AndAlso dtr.HasRows Then

                Do While dtr.Read()
                    Dim element As New C_dbElementRadio
                    ' Each null column falls back to a default: 0 for numbers, False for
                    ' CanalAuto, an empty string for Country. Non-null values arrive as Object and
                    ' are converted to the property types at run time, so an incompatible value
                    ' throws and ends the load.
                    element.UniqueID = If(Convert.IsDBNull(dtr("UniqueID")), 0, dtr("UniqueID")) 'IDENTITE

                    element.Canal = If(Convert.IsDBNull(dtr("Canal")), 0, dtr("Canal"))
                    element.CanalAuto = If(Convert.IsDBNull(dtr("CanalAuto")), False, dtr("CanalAuto"))
                    element.Mode = If(Convert.IsDBNull(dtr("Mode")), 0, dtr("Mode"))
                    element.Country = If(Convert.IsDBNull(dtr("Country")), String.Empty, dtr("Country"))
                    element.PowerDBM = If(Convert.IsDBNull(dtr("PowerDBM")), 0, dtr("PowerDBM"))
                    element.Distance = If(Convert.IsDBNull(dtr("Distance")), 0, dtr("Distance"))
                    element.HTmode = If(Convert.IsDBNull(dtr("HtMode")), 0, dtr("HtMode"))

                    element.Speed = If(Convert.IsDBNull(dtr("Speed")), 0, dtr("Speed"))
                    element.Mtu = If(Convert.IsDBNull(dtr("Mtu")), 0, dtr("Mtu"))

                    Me.Add(element)
                Loop
                bStatus = True
            End If

        Catch ex As SqlException
            ' Both catch branches record the same three fields, which is how a caller learns that
            ' a False result came from an error rather than an empty table.
            DalGlobal.MaBaseSQL.Erreur.Status = True
            DalGlobal.MaBaseSQL.Erreur.Description = ex.Message
            DalGlobal.MaBaseSQL.Erreur.Source = ex.Source
        Catch ex As Exception
            DalGlobal.MaBaseSQL.Erreur.Status = True
            DalGlobal.MaBaseSQL.Erreur.Description = ex.Message
            DalGlobal.MaBaseSQL.Erreur.Source = ex.Source
        Finally
            ' The reader is closed whether or not reading failed; the command's connection stays
            ' open for the calling Charge or its caller to close.
            If dtr IsNot Nothing Then dtr.Close()
        End Try

        Return bStatus
    End Function

#End Region

End Class

' Loads, deletes and saves rows of the Elements table as a list of C_dbElementPhys objects. Each
' Charge overload clears the list, builds a parameterised SELECT and hands the command to the
' private _Charge. _Charge reads each row into a new element, loads that element's Fonctions and
' appends it. Most overloads open and close their own connection from
' DalGlobal.MaConnectionString; one instead uses a connection the caller supplies. The Delete
' overloads run DELETE commands through DalGlobal.MaBaseSQL and return its result, while Sauve
' hands each element to its own Sauve method.
Imports System.Data.SqlClient
Imports Snmp
Partial Public Class C_dbElementsPhys
    Inherits System.Collections.Generic.List(Of C_dbElementPhys)
    Implements ICloneable

#Region "Propriétés"
    ''' <summary>
    ''' Reset to False at the start of every load and set True when reading or converting ReseauID
    ''' or IfIndex throws for any row of that load.
    ''' </summary>
    Private _bUpdateTable As Boolean
    ''' <summary>
    ''' Read after a Charge call to learn whether any loaded row lacked usable ReseauID or IfIndex
    ''' values.
    ''' </summary>
    Public ReadOnly Property UpdateTable() As Boolean
        Get
            Return _bUpdateTable
        End Get
    End Property
#End Region

#Region "Lecture des Elements (interfaces)"

    ''' <summary>
    ''' Loads every row of Elements whatever its product; an empty table returns False and leaves
    ''' the list empty.
    ''' </summary>
    Public Function Charge() As Boolean
        Dim SQL As String
        Dim SqlCmd As SqlCommand
        Dim bRetour As Boolean = False
        Clear()
        ' The Using block disposes the connection even when _Charge or Open throws.
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()
            SQL = "Select * FROM Elements"
            SqlCmd = New SqlCommand(SQL, SqlConn)
            bRetour = _Charge(SqlCmd)
            SqlConn.Close()
        End Using
        Return bRetour
    End Function

    Public Function Charge(ByVal ProduitID As String) As Boolean
        Dim SQL As String
        Dim SqlCmd As SqlCommand
        Dim bRetour As Boolean = False

        Clear()
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()
            SQL = "SELECT * FROM Elements WHERE ProduitID = @ProduitID"
            SqlCmd = New SqlCommand(SQL, SqlConn)
            ' Only the parameter's name is taken from the SqlParameter built here; AddWithValue
            ' infers the type from the String value, so the declared NVarChar(50) does not reach
            ' the command.
            SqlCmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            bRetour = _Charge(SqlCmd)
            SqlConn.Close()
        End Using
        Return bRetour
    End Function
    ''' <summary>
    ''' Uses the caller's connection as given and neither opens nor closes it, so the caller
    ''' controls its lifetime; the list is still cleared first like the other overloads.
    ''' </summary>
    Public Function Charge(ByVal ProduitID As String, ByVal SqlConn As SqlConnection) As Boolean
        Dim SQL As String
        Dim SqlCmd As SqlCommand

        Clear()
        SQL = "SELECT * FROM Elements WHERE ProduitID = @ProduitID"
        SqlCmd = New SqlCommand(SQL, SqlConn)
        SqlCmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
        Return _Charge(SqlCmd)
    End Function
    ''' <summary>
    ''' Narrows the load to one product on one network; a row must match both values to be read.
    ''' </summary>
    Public Function Charge(ByVal ProduitID As String, ByVal ReseauID As Integer) As Boolean
        Dim SQL As String
        Dim SqlCmd As SqlCommand
        Dim bRetour As Boolean = False

        Clear()
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()
            SQL = "SELECT * FROM Elements WHERE ProduitID = @ProduitID AND ReseauID = @ReseauID"
            SqlCmd = New SqlCommand(SQL, SqlConn)
            SqlCmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            SqlCmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ReseauID", SqlDbType.Int).ParameterName, ReseauID)
            bRetour = _Charge(SqlCmd)
            SqlConn.Close()
        End Using
        Return bRetour
    End Function

    ''' <summary>
    ''' Fills the list from the command's rows. It returns True only when at least one row was read.
    ''' An empty result or an error returns False, an exception is recorded in MaBaseSQL.Erreur, and
    ''' the list keeps whatever rows were added before the error.
    ''' </summary>
    Private Function _Charge(ByVal Cmd As SqlCommand) As Boolean
        Dim SqlReader As SqlDataReader = Nothing
        Dim bRetour As Boolean = False

        ' Reset here so the flag describes only this load, not an earlier one.
        _bUpdateTable = False
        Try
            SqlReader = DalGlobal.MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If SqlReader IsNot Nothing Then
                ' A reader is only read when MaBaseSQL reports no error status, so a flagged error
                ' yields False with an empty list.
                If Not DalGlobal.MaBaseSQL.Erreur.Status Then
                    If SqlReader.HasRows Then
                        While SqlReader.Read()
                            Dim Elt As New C_dbElementPhys
                            ' Each NULL column falls back to 0, an empty string or False; IIf
                            ' evaluates both branches, so every column is read twice from the
                            ' reader.
                            Elt.UniqueID = CInt(IIf(Convert.IsDBNull(SqlReader("UniqueID")), 0, SqlReader("UniqueID")))
                            Elt.ProduitID = CStr(IIf(Convert.IsDBNull(SqlReader("ProduitID")), String.Empty, SqlReader("ProduitID")))
                            Elt.Index = CInt(IIf(Convert.IsDBNull(SqlReader("IndexElt")), 0, SqlReader("IndexElt")))
                            Elt.Type = CInt(IIf(Convert.IsDBNull(SqlReader("TypeElt")), 0, SqlReader("TypeElt")))
                            Elt.Name = CStr(IIf(Convert.IsDBNull(SqlReader("Name")), String.Empty, SqlReader("Name")))
                            Elt.Libelle = CStr(IIf(Convert.IsDBNull(SqlReader("Label")), String.Empty, SqlReader("Label")))
                            Elt.Status = CInt(IIf(Convert.IsDBNull(SqlReader("Status")), 0, SqlReader("Status")))
                            Elt.Canal = CInt(IIf(Convert.IsDBNull(SqlReader("Canal")), 0, SqlReader("Canal")))
                            Elt.CanalAuto = CBool(IIf(Convert.IsDBNull(SqlReader("CanalAuto")), False, SqlReader("CanalAuto")))
                            Elt.Mode = CInt(IIf(Convert.IsDBNull(SqlReader("Mode")), 0, SqlReader("Mode")))
                            Elt.Country = CStr(IIf(Convert.IsDBNull(SqlReader("Country")), String.Empty, SqlReader("Country")))
                            Elt.PowerDBM = CInt(IIf(Convert.IsDBNull(SqlReader("PowerDBM")), 0, SqlReader("PowerDBM")))
                            Elt.Distance = CInt(IIf(Convert.IsDBNull(SqlReader("Distance")), 0, SqlReader("Distance")))
                            Elt.HTmode = CInt(IIf(Convert.IsDBNull(SqlReader("HtMode")), 0, SqlReader("HtMode")))
                            Elt.Speed = CLng(IIf(Convert.IsDBNull(SqlReader("Speed")), 0, SqlReader("Speed")))
                            Elt.Mtu = CInt(IIf(Convert.IsDBNull(SqlReader("Mtu")), 0, SqlReader("Mtu")))
                            ' A NULL AdresseMAC becomes the string "0" rather than an empty
                            ' string, because CStr(0) gives "0".
                            Elt.AdresseMAC = CStr(IIf(Convert.IsDBNull(SqlReader("AdresseMAC")), 0, SqlReader("AdresseMAC")))
                            ' This inner Try isolates these two columns: if either read fails, the
                            ' row is still kept with ReseauID and IfIndex at 0, and _bUpdateTable
                            ' is raised instead of the whole load aborting.
                            Try
                                Elt.ReseauID = CInt(IIf(Convert.IsDBNull(SqlReader("ReseauID")), 0, SqlReader("ReseauID")))
                                Elt.IfIndex = CInt(IIf(Convert.IsDBNull(SqlReader("IfIndex")), 0, SqlReader("IfIndex")))
                            Catch ex As Exception
                                _bUpdateTable = True
                                Elt.ReseauID = 0
                                Elt.IfIndex = 0
                            End Try
                            ' Fonctions are loaded by the element's UniqueID before it is added,
                            ' so a row with a NULL UniqueID loads its Fonctions with 0.
                            Elt.Fonctions.Charge(Elt.UniqueID)
                            Me.Add(Elt)
                        End While
                        ' Reached only when HasRows was true and the loop ended normally; an
                        ' exception inside the loop skips it and the result stays False.
                        bRetour = True
                    End If
                End If
            End If
        Catch ex As SqlException
            DalGlobal.MaBaseSQL.Erreur.Status = True
            DalGlobal.MaBaseSQL.Erreur.Description = ex.Message
            DalGlobal.MaBaseSQL.Erreur.Source = ex.Source
        Catch ex As Exception
            DalGlobal.MaBaseSQL.Erreur.Status = True
            DalGlobal.MaBaseSQL.Erreur.Description = ex.Message
            DalGlobal.MaBaseSQL.Erreur.Source = ex.Source
        Finally
            ' Closing in Finally releases the reader whether reading succeeded or failed.
            If SqlReader IsNot Nothing Then SqlReader.Close()
        End Try
        Return bRetour
    End Function
#End Region

#Region "Delete Element"
    ''' <summary>
    ''' Removes every row of Elements; exceptions from ExecuteNonQuery are swallowed and give False,
    ''' but a failure in Open is not caught.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim SQL As String
        Dim bRetour As Boolean = False
        Dim SqlCmd As SqlCommand
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()
            SQL = "DELETE FROM Elements"
            SqlCmd = New SqlCommand(SQL, SqlConn)
            Try
                bRetour = DalGlobal.MaBaseSQL.ExecuteNonQuery(SqlCmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            SqlConn.Close()
        End Using
        Return bRetour
    End Function
    Public Function Delete(ByVal ProduitID As String) As Boolean
        Dim SQL As String
        Dim bRetour As Boolean = False
        Dim SqlCmd As SqlCommand
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()
            ' An empty ProduitID skips the DELETE entirely and returns False, so it never removes
            ' rows.
            If ProduitID <> String.Empty Then
                SQL = "DELETE FROM Elements WHERE ProduitID = @ProduitID"
                SqlCmd = New SqlCommand(SQL, SqlConn)
                ' As in the loads, only the name is taken from this parameter; the value is sent
                ' as the String passed in, not as Int.
                SqlCmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProduitID)
                Try
                    bRetour = DalGlobal.MaBaseSQL.ExecuteNonQuery(SqlCmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
                SqlConn.Close()
            End If
        End Using
        Return bRetour
    End Function
    Public Function Delete(ByVal ProduitID As Integer, ByVal IndexElt As Integer) As Boolean
        Dim SQL As String
        Dim bRetour As Boolean = False
        Dim SqlCmd As SqlCommand
        Using SqlConn As New SqlConnection(DalGlobal.MaConnectionString)
            SqlConn.Open()
            ' Both values must be positive; zero or a negative value returns False without
            ' touching the table.
            If ProduitID > 0 And IndexElt > 0 Then
                SQL = "DELETE FROM Elements WHERE ProduitID = @ProduitID AND IndexElt = @IndexElt"
                SqlCmd = New SqlCommand(SQL, SqlConn)
                SqlCmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProduitID)
                SqlCmd.Parameters.AddWithValue(New SqlClient.SqlParameter("@IndexElt", SqlDbType.Int).ParameterName, IndexElt)
                Try
                    bRetour = DalGlobal.MaBaseSQL.ExecuteNonQuery(SqlCmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
                SqlConn.Close()
            End If
        End Using
        Return bRetour
    End Function
#End Region

    ''' <summary>
    ''' Calls each element's own Sauve with its UniqueID; the first exception stops the loop, writes
    ''' its message to the console and returns False, after earlier elements have already been
    ''' passed to Sauve.
    ''' </summary>
    Public Function Sauve(Optional ByVal bAll As Boolean = False) As Boolean
        Try
            For Each Elt As C_dbElementPhys In Me
                Elt.Sauve(Elt.UniqueID)
            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Return True
    End Function
End Class

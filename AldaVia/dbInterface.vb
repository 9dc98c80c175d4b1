' Maps rows of the Interfaces table (id, name, description, IP address and checked flag) to
' objects and back through ADO.NET. C_dbInterface holds one row in private fields. Its public
' Charge, Existe, Sauve and Cherche overloads either use the id already in the field or overwrite
' it first. Each then calls a private method that opens its own connection, runs one parameterised
' command through MaBaseSQL and returns a Boolean. Sauve chooses between update and insert by
' calling _Existe first, and takes a new id from GetNext when inserting. C_dbInterfaces is a list
' of these objects, filled from the whole table in one pass or emptied in the database by a single
' delete.
Imports System.Net
Imports System.Data.SqlClient
''' <summary>
''' The id field is shared state: each overload that takes an UniqueID writes it before the private
''' call, so a failed Charge(5) still leaves the object on id 5.
''' </summary>
Public Class C_dbInterface
    ' ***************************************************
    ' *** Gestion d'une interface associée au produit ***
    ' ***************************************************
    ' Si nouvelle Interface alors uniqueID = GetNext (fonction public qui retourne la clé suivante disponible)
    Private _uniqueID As Integer
    Private _nom As String
    Private _adresseIP As IPAddress
    Private _description As String
    Private _checked As Boolean

    Public Property UniqueId() As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal value As Integer)
            _uniqueID = value
        End Set
    End Property
    Public Property AdresseIP() As IPAddress
        Get
            Return _adresseIP
        End Get
        Set(ByVal value As IPAddress)
            _adresseIP = value
        End Set
    End Property
    Public Property Nom() As String
        Get
            Return _nom
        End Get
        Set(ByVal value As String)
            _nom = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Public Property Checked() As Boolean
        Get
            Return _checked
        End Get
        Set(ByVal value As Boolean)
            _checked = value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return _nom & "(" & _adresseIP.ToString & ")"
    End Function
    ''' <summary>
    ''' Starts every field at an empty or zero value; _Charge, _Update, _Cherche and _Delete act
    ''' only when the id is above zero, so id 0 means no row.
    ''' </summary>
    Public Sub New()
        _uniqueID = 0
        _nom = ""
        _adresseIP = New IPAddress(New Byte() {0, 0, 0, 0})
        _description = ""
        _checked = False
    End Sub
    Public Function Charge() As Boolean
        Return _Charge()
    End Function
    ''' <summary>
    ''' Sets the id before loading; the field keeps that value even when no row is found.
    ''' </summary>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Charge()
    End Function
    Public Function Existe() As Boolean
        Return _Existe()
    End Function
    Public Function Existe(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function
    ''' <summary>
    ''' Example: if id 3 is in the table, that row is updated. If the id is 0, no error is flagged
    ''' and GetMax returns 7, the new row gets id 8 and is inserted. If MaBaseSQL.Erreur.Status is
    ''' set after the existence check, it returns False and writes nothing.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            ' The id is replaced only on this path, so any id the caller set earlier is discarded
            ' for a new row.
            _uniqueID = GetNext()
            Return _Insert()
        End If
    End Function
    ''' <summary>
    ''' Unlike Sauve(), it keeps the caller's id for an insert instead of drawing one from GetNext.
    ''' </summary>
    Public Function Sauve(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function
    Public Function Cherche(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Cherche()
    End Function
    ''' <summary>
    ''' Reads the highest id with MAX(UniqueID); the result goes through MaBaseSQL.ExecuteScalar
    ''' into MaximumID, which starts at 1.
    ''' </summary>
    Public Function GetMax() As Integer
        Dim MaximumID As Integer = 1
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            Dim sql As String = "Select MAX(UniqueID) FROM Interfaces"
            Dim Cmd As New SqlCommand(sql, cn)
            MaBaseSQL.ExecuteScalar(Cmd, MaximumID)
            cn.Close()
        End Using
        Return MaximumID
    End Function
    Public Function GetNext() As Integer
        ' Example: a highest id of 12 gives 13. The value is read from the table at call time and
        ' is not reserved, so the id is fixed only when the insert runs.
        Return GetMax() + 1
    End Function
    ' *************************************************************
    ' ************   Méthodes privées pour dbInterface  ***********
    ' *************************************************************
    Private Function _Charge() As Boolean
        Dim Charge As Boolean = False
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            ' Ids of zero or below skip the query, and the method returns False without reading.
            If _uniqueID > 0 Then
                Dim sql = "Select * FROM Interfaces WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(sql, cn)
                ' Only the name of the temporary SqlParameter is used; AddWithValue infers the SQL
                ' type from the Integer value, so the Int type given here is not applied.
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    Dim dr As SqlDataReader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                    If dr IsNot Nothing Then
                        If Not MaBaseSQL.Erreur.Status AndAlso dr.HasRows Then
                            dr.Read()
                            _uniqueID = If(Convert.IsDBNull(dr("UniqueID")), 0, dr("UniqueID"))
                            _nom = If(Convert.IsDBNull(dr("Nom")), String.Empty, dr("Nom"))
                            _description = If(Convert.IsDBNull(dr("Description")), String.Empty, dr("Description"))
                            ' IPAddress.Parse throws on text that is not an address; the exception
                            ' is caught below and the method returns False.
                            _adresseIP = IPAddress.Parse(If(Convert.IsDBNull(dr("AdresseIp")), "0.0.0.0", dr("AdresseIp")))
                            _checked = If(Convert.IsDBNull(dr("Checked")), False, dr("Checked"))
                            dr.Close()
                            Charge = True
                        End If
                    End If
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            cn.Close()
        End Using
        Return Charge
    End Function
    Private Function _Existe() As Boolean
        Dim Existe As Boolean = False
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            Dim sql = "Select * FROM Interfaces WHERE UniqueID = @UniqueID"
            Dim Cmd As New SqlCommand(sql, cn)
            Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                Dim dr As SqlDataReader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                If dr IsNot Nothing Then
                    If Not MaBaseSQL.Erreur.Status Then
                        ' True as soon as at least one row matches the id; unlike _Charge, the
                        ' query also runs for ids of zero or below.
                        Existe = dr.HasRows
                        dr.Close()
                    End If
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cn.Close()
        End Using
        Return Existe
    End Function
    Private Function _Insert() As Boolean
        Dim Insert As Boolean = False
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            Dim sql = "INSERT INTO Interfaces (UniqueID, Nom, Description, AdresseIP, Checked) VALUES (@UniqueID, @Nom, @Description, @AdresseIP, @Checked)"
            Dim Cmd As New SqlCommand(sql, cn)
            _MajParametres(Cmd)
            Try
                ' The Boolean comes straight from MaBaseSQL.ExecuteNonQuery; any exception leaves
                ' Insert at False.
                Insert = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            cn.Close()
        End Using
        Return Insert
    End Function
    Private Function _Update() As Boolean
        Dim Update As Boolean = False
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            ' Ids of zero or below return False without running the UPDATE.
            If _uniqueID > 0 Then
                ' Every column except UniqueID is rewritten from the fields, so an object that was
                ' never loaded overwrites the row with its defaults.
                Dim sql = "UPDATE Interfaces Set Nom = @Nom,Description = @Description,AdresseIP = @AdresseIP,Checked = @Checked WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(sql, cn)
                _MajParametres(Cmd)
                Try
                    Update = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            cn.Close()
        End Using
        Return Update
    End Function
    Private Function _Cherche() As Boolean
        Dim Charge As Boolean = False
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            If _uniqueID > 0 Then
                ' The lookup filters on @UniqueID alone, so the row read is the same one _Charge
                ' would load.
                Dim sql = "Select * FROM Interfaces WHERE UniqueID = @UniqueID"

                Dim Cmd As New SqlCommand(sql, cn)
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Cmd.Parameters.AddWithValue(New SqlParameter("@Nom", SqlDbType.NVarChar, 50).ParameterName, _nom)
                Cmd.Parameters.AddWithValue(New SqlParameter("@Description", SqlDbType.NVarChar, 100).ParameterName, _description)
                Cmd.Parameters.AddWithValue(New SqlParameter("@AdresseIP", SqlDbType.NVarChar, 25).ParameterName, _adresseIP.ToString)
                Cmd.Parameters.AddWithValue(New SqlParameter("@Checked", SqlDbType.Bit).ParameterName, _checked)
                Try
                    Dim dr As SqlDataReader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
                    If dr IsNot Nothing Then
                        If Not MaBaseSQL.Erreur.Status AndAlso dr.HasRows Then
                            dr.Read()
                            _uniqueID = If(Convert.IsDBNull(dr("UniqueID")), 0, dr("UniqueID"))
                            _nom = If(Convert.IsDBNull(dr("Nom")), String.Empty, dr("Nom"))
                            _description = If(Convert.IsDBNull(dr("Description")), String.Empty, dr("Description"))
                            _adresseIP = IPAddress.Parse(If(Convert.IsDBNull(dr("AdresseIp")), "0.0.0.0", dr("AdresseIp")))
                            _checked = If(Convert.IsDBNull(dr("Checked")), False, dr("Checked"))
                            dr.Close()
                            Charge = True
                        End If
                    End If
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            cn.Close()
        End Using
        Return Charge
    End Function
    Private Function _Delete() As Boolean
        Dim Delete As Boolean = False
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            If _uniqueID > 0 Then
                ' Removes the single row with the current id; ids of zero or below return False
                ' without a query.
                Dim sql = "DELETE Interfaces WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(sql, cn)
                Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    Delete = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            cn.Close()
        End Using
        Return Delete
    End Function
    ''' <summary>
    ''' Fills the five parameters that both the INSERT and the UPDATE text reference, so both
    ''' commands must keep these exact names.
    ''' </summary>
    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Nom", SqlDbType.NVarChar, 50).ParameterName, _nom)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Description", SqlDbType.NVarChar, 100).ParameterName, _description)
        Cmd.Parameters.AddWithValue(New SqlParameter("@AdresseIP", SqlDbType.NVarChar, 15).ParameterName, _adresseIP.ToString)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Checked", SqlDbType.Bit).ParameterName, _checked)
    End Sub
End Class

''' <summary>
''' Classe chargée de la gestion des collections d'interface
''' </summary>
Public Class C_dbInterfaces
    Inherits List(Of C_dbInterface)

    Public Sub New()
    End Sub

    Public Function Charge() As Boolean
        Dim Chg As Boolean = False
        ' Clears the list first, so calling Charge again replaces the contents instead of
        ' appending duplicates.
        Me.Clear()
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            Dim sql As String = "Select * FROM Interfaces"
            Dim Cmd As New SqlCommand(sql, cn)
            ' The open connection reaches _Charge through the command, so the read must finish
            ' before cn is closed.
            Chg = _Charge(Cmd)
            cn.Close()
        End Using
        Return Chg
    End Function

    ''' <summary>
    ''' Effacement de l'ensemble des interfaces
    ''' </summary>
    Public Function Delete() As Boolean
        Dim Del As Boolean = False
        Using cn As New SqlConnection(MaConnectionString)
            cn.Open()
            ' Removes every row of Interfaces without touching the in-memory list, so callers who
            ' want both in step must also call Clear.
            Dim sql As String = "DELETE FROM Interfaces"
            Dim Cmd As New SqlCommand(sql, cn)
            Try
                ' Only SqlException is caught here; other exceptions propagate to the caller after
                ' the Using block disposes the connection.
                Del = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            cn.Close()
        End Using
        Return Del
    End Function

    Private Function _Charge(ByVal Cmd As SqlCommand) As Boolean
        Dim Charge As Boolean = False
        Try
            Dim dr As SqlDataReader = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If dr IsNot Nothing Then
                ' An empty table gives False and an empty list, as does a failed read.
                If Not MaBaseSQL.Erreur.Status AndAlso dr.HasRows Then
                    Do While dr.Read()
                        ' Each row becomes a new C_dbInterface set through its properties, with
                        ' nulls mapped to the same defaults as C_dbInterface._Charge; no per-row
                        ' database load is made.
                        Dim Elt As New C_dbInterface
                        Elt.UniqueId = If(Convert.IsDBNull(dr("UniqueID")), 0, dr("UniqueID"))
                        Elt.Nom = If(Convert.IsDBNull(dr("Nom")), String.Empty, dr("Nom"))
                        Elt.Description = If(Convert.IsDBNull(dr("Description")), String.Empty, dr("Description"))
                        Elt.AdresseIP = IPAddress.Parse(If(Convert.IsDBNull(dr("AdresseIp")), "0.0.0.0", dr("AdresseIp")))
                        Elt.Checked = If(Convert.IsDBNull(dr("Checked")), False, dr("Checked"))
                        Me.Add(Elt)
                    Loop
                    dr.Close()
                    Charge = True
                End If
            End If
        Catch ex As SqlException
        Catch ex As Exception
        End Try
        Return Charge
    End Function

End Class

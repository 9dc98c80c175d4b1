' Maps one row of the Reseaux table to an object holding one network interface's settings: a
' product key, an index, a name, a label, a status, an addressing mode, an IP address, a gateway,
' a mask and a MAC address. The public Charge, Existe, Cherche and Sauve methods first set the key
' fields (UniqueID, or ProduitID with Index). They then call private routines that each open their
' own SqlConnection from MaConnectionString, run one parameterised statement through MaBaseSQL,
' and close the connection. Read failures are reported through the shared MaBaseSQL.Erreur state
' rather than as exceptions, and Sauve checks that state before inserting. New keys come from
' GetNext, which is the table's highest UniqueID plus one.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Resources
Imports Allanor
Imports System.Data
Imports System.Runtime.CompilerServices
Imports AldaVia.AldaViaGlobal
Imports ProduitReseau

<Serializable>
Public Class C_dbReseau

#Region " --- PROPERTIES --- "
    ''' <summary>
    ''' Primary key of the row. It is set by the Charge, Existe and Sauve overloads, filled in by
    ''' _Cherche, or taken from GetNext before an insert.
    ''' </summary>
    Private _uniqueID As Integer
    Private _produitID As String
    ''' <summary>
    ''' Stored in column IndexRes. New sets it to 1, _Charge resets it to -1 before reading, and a
    ''' null column gives 0.
    ''' </summary>
    Private _index As Integer
    Private _ifindex As Integer
    Private _name As String
    Private _label As String
    ''' <summary>
    ''' Only the value 1 counts as enabled in LibelleStatus; every other value counts as disabled.
    ''' </summary>
    Private _status As Integer
    ''' <summary>
    ''' Compared against C_Reseau.TypeModeAdressage values in LibelleMode.
    ''' </summary>
    Private _ipMode As Integer
    Private _ipAddress As String
    Private _ipGateway As String
    Private _ipMask As String
    Private _macaddress As String

    Public Property UniqueID As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal value As Integer)
            _uniqueID = value
        End Set
    End Property

    Public Property ProduitID() As String
        Get
            Return _produitID
        End Get
        Set(ByVal value As String)
            _produitID = value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Libelle() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property

    Public Property ifIndex() As Integer
        Get
            Return _ifindex
        End Get
        Set(ByVal value As Integer)
            _ifindex = value
        End Set
    End Property

    Public Property Status() As Integer
        Get
            Return _status
        End Get
        Set(ByVal value As Integer)
            _status = value
        End Set
    End Property

    Public ReadOnly Property LibelleStatus() As String
        Get
            ' Only an exact 1 maps to the "Status_Enable" resource text, so 0, 2 or -1 all show
            ' the disabled text from DalRM.
            If _status = 1 Then
                Return DalRM.GetString("Status_Enable")
            End If

            Return DalRM.GetString("Status_Disable")
        End Get
    End Property

    Public Property Mode() As Integer
        Get
            Return _ipMode
        End Get
        Set(ByVal value As Integer)
            _ipMode = value
        End Set
    End Property

    Public ReadOnly Property LibelleMode() As String
        Get
            ' Static gets text localised through ProduitReseauGlobal.LocRM, Dhcp gets a fixed
            ' literal, and any other mode value gives an empty string.
            Select Case _ipMode
                Case C_Reseau.TypeModeAdressage.Static
                    Return ProduitReseauGlobal.LocRM.GetString("Mode_Static")
                Case C_Reseau.TypeModeAdressage.Dhcp
                    Return "Dhcp"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public Property AdresseIP() As String
        Get
            Return _ipAddress
        End Get
        Set(ByVal value As String)
            _ipAddress = value
        End Set
    End Property

    Public Property Gateway() As String
        Get
            Return _ipGateway
        End Get
        Set(ByVal value As String)
            _ipGateway = value
        End Set
    End Property

    Public Property Mask() As String
        Get
            Return _ipMask
        End Get
        Set(ByVal value As String)
            _ipMask = value
        End Set
    End Property

    Public Property AdresseMac() As String
        Get
            Return _macaddress
        End Get
        Set(ByVal value As String)
            ' Spaces and hyphens both become colons, so "00-1A 2B" is stored as "00:1A:2B". The
            ' value must not be Nothing, because Replace is called on it directly.
            Dim StrMac = value.Replace(" "c, ":"c)
            _macaddress = StrMac.Replace("-"c, ":"c)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' _produitID and _uniqueID are not set here. _produitID stays Nothing, which VB string
    ''' comparison treats like an empty string, so _Cherche and _Delete skip their queries until a
    ''' product is given.
    ''' </summary>
    Public Sub New()
        _status = 0
        _name = ""
        _index = 1
        _label = ""
        _ipAddress = ""
        _ipGateway = ""
        _ipMask = ""
        _macaddress = ""
    End Sub
#Region " --- Fonctions Publiques --- "

    ''' <summary>
    ''' Reloads using the current _uniqueID. It returns False when no row matches, when the key is 0
    ''' or below, or when the read fails.
    ''' </summary>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        ' The key is stored before loading, so the object keeps this UniqueID even when no row is
        ' found.
        _uniqueID = UniqueID
        Return _Charge()
    End Function


    Public Function Existe() As Boolean
        Return _Existe()
    End Function
    Public Function Existe(ByVal UniqueID As Integer) As Boolean
        ' Stores the key on the object as a side effect, so a later Sauve() targets this UniqueID.
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    Public Function Sauve() As Boolean

        ' An existing row is updated. When _Existe returns False because MaBaseSQL.Erreur.Status
        ' is set, nothing is inserted. Otherwise a fresh key is taken: with a highest UniqueID of
        ' 7, the new row is written as 8.
        If _Existe() Then
            Return _Update()
        ElseIf MaBaseSQL.Erreur.Status Then
            Return False
        Else
            _uniqueID = GetNext()
            Return _Insert()
        End If
    End Function

    Public Function Sauve(ByVal UniqueID As Integer) As Boolean

        ' The given key is used as is, with no GetNext. Unlike Sauve(), this overload does not
        ' check the error flag, so an existence check that fails still leads to an insert attempt
        ' under this key.
        _uniqueID = UniqueID

        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function

    ''' <summary>
    ''' The row of this ProduitID and Index is updated, or a new one is inserted under GetNext.
    ''' A failed lookup inserts nothing and returns False.
    ''' </summary>
    Public Function Sauve(ByVal ProduitID As String, ByVal Index As Integer) As Boolean

        _produitID = ProduitID
        _index = Index
        ' A separate instance does the lookup so that _Cherche's reading of the stored row does
        ' not overwrite the values this object is about to save.
        Dim Trouve As New C_dbReseau
        Dim bTrouve As Boolean = Trouve.Cherche(ProduitID, Index)
        ' A lookup error returns before any key is allocated.
        If MaBaseSQL.Erreur.Status Then Return False
        ' Example: if a row with this ProduitID and Index has UniqueID 12, this object's values
        ' update row 12. If no row matches and the highest key is 12, a new row is inserted as 13.
        _uniqueID = If(bTrouve, Trouve.UniqueID, GetNext())

        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function

    ''' <summary>
    ''' Loads the row matching ProduitID and Index into this object, including its UniqueID. An
    ''' empty ProduitID returns False without running a query.
    ''' </summary>
    Public Function Cherche(ByVal ProduitID As String, ByVal Index As Integer) As Boolean
        _produitID = ProduitID
        _index = Index
        Return _Cherche()
    End Function



    Public Function GetMax() As Integer

        ' Max starts at 1 and is handed to MaBaseSQL.ExecuteScalar to receive MAX(UniqueID). The
        ' result is whatever that call leaves in the variable.
        Dim Max As Integer = 1
        Dim MaConnexion As New SqlConnection(MaConnectionString)
        Using MaConnexion
            MaConnexion.Open()
            Dim Cmd As New SqlCommand("SELECT MAX(UniqueID) FROM Reseaux", MaConnexion)
            MaBaseSQL.ExecuteScalar(Cmd, Max)
            MaConnexion.Close()
        End Using
        Return Max
    End Function

    Public Function GetNext() As Integer

        ' Example: a highest stored key of 41 gives 42.
        Return GetMax() + 1
    End Function


#End Region

#Region " --- Fonctions Privées --- "
    Private Function _Charge() As Boolean
        ' Only these five fields are reset. If no row is found, the interface number, mode and
        ' address fields keep their previous values.
        _produitID = ""
        _name = ""
        _index = -1
        _label = ""
        _status = 0
        Dim ok As Boolean = False
        Dim MaConnexion As New SqlConnection(MaConnectionString)
        Using MaConnexion
            MaConnexion.Open()
            ' Keys of 0 or below skip the query, and the method returns False with the reset
            ' values.
            If _uniqueID > 0 Then
                Dim Sql As String = "SELECT * FROM Reseaux WHERE UniqueID = @UniqueID"
                Dim cmd As New SqlCommand(Sql, MaConnexion)
                cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
                Try
                    Dim Mydatareader = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    ' If the reader is missing, the error flag is set or there are no rows, ok
                    ' stays False. Only the first row is read.
                    If Not Mydatareader Is Nothing AndAlso Not MaBaseSQL.Erreur.Status AndAlso Mydatareader.HasRows Then
                        Mydatareader.Read()
                        ' DBNull becomes an empty string or 0. Any other value is converted
                        ' implicitly to the field's type, so a column of an unexpected type raises
                        ' an exception that the Catch below records.
                        _produitID = If(Convert.IsDBNull(Mydatareader.Item("ProduitID")), String.Empty, Mydatareader.Item("ProduitID"))
                        _index = If(Convert.IsDBNull(Mydatareader.Item("IndexRes")), 0, Mydatareader.Item("IndexRes"))
                        _name = If(Convert.IsDBNull(Mydatareader.Item("Name")), String.Empty, Mydatareader.Item("Name"))
                        _label = If(Convert.IsDBNull(Mydatareader.Item("Label")), String.Empty, Mydatareader.Item("Label"))
                        _status = If(Convert.IsDBNull(Mydatareader.Item("Status")), 0, Mydatareader.Item("Status"))
                        _ifindex = If(Convert.IsDBNull(Mydatareader.Item("IfIndex")), 0, Mydatareader.Item("IfIndex"))
                        _ipMode = If(Convert.IsDBNull(Mydatareader.Item("Mode")), 0, Mydatareader.Item("Mode"))
                        _ipAddress = If(Convert.IsDBNull(Mydatareader.Item("IpAddress")), String.Empty, Mydatareader.Item("IpAddress"))
                        _ipGateway = If(Convert.IsDBNull(Mydatareader.Item("IpGateway")), String.Empty, Mydatareader.Item("IpGateway"))
                        _ipMask = If(Convert.IsDBNull(Mydatareader.Item("IpMask")), String.Empty, Mydatareader.Item("IpMask"))
                        _macaddress = If(Convert.IsDBNull(Mydatareader.Item("AdresseMAC")), String.Empty, Mydatareader.Item("AdresseMAC"))
                        Mydatareader.Close()
                        ok = True

                    End If

                Catch ex As SqlException
                    ' Exceptions are stored in MaBaseSQL.Erreur instead of being thrown, so
                    ' callers must check Erreur.Status to tell a failure from a missing row.
                    MaBaseSQL.Erreur.Status = True
                    MaBaseSQL.Erreur.Description = ex.Message
                    MaBaseSQL.Erreur.Source = ex.Source
                Catch ex2 As Exception
                    MaBaseSQL.Erreur.Status = True
                    MaBaseSQL.Erreur.Description = ex2.Message
                    MaBaseSQL.Erreur.Source = ex2.Source
                End Try
            End If
            MaConnexion.Close()
        End Using
        Return ok
    End Function

    ''' <summary>
    ''' True only when a row with the current UniqueID exists. An error gives False with
    ''' MaBaseSQL.Erreur.Status set, and Sauve() then inserts nothing.
    ''' </summary>
    Private Function _Existe() As Boolean
        Dim ok As Boolean = False
        Dim MaConnexion As New SqlConnection(MaConnectionString)
        Using MaConnexion
            MaConnexion.Open()
            Dim Sql As String = "SELECT * FROM Reseaux WHERE UniqueID = @UniqueID"
            Dim cmd As New SqlCommand(Sql, MaConnexion)
            ' Existence is decided only by HasRows on a lookup by key. Here exceptions are
            ' swallowed without touching MaBaseSQL.Erreur, so a failure shows as a missing row
            ' unless GetDataReader set the flag itself.
            cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
            Try
                Dim Mydatareader = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                If Not Mydatareader Is Nothing AndAlso Not MaBaseSQL.Erreur.Status Then
                    ok = Mydatareader.HasRows
                    Mydatareader.Close()
                End If
            Catch ex As SqlException
            Catch ex2 As Exception
            End Try
            MaConnexion.Close()
        End Using
        Return ok
    End Function
    ''' <summary>
    ''' Writes all twelve columns, including UniqueID, so the caller must set the key first. Sauve
    ''' does this through GetNext or its argument.
    ''' </summary>
    Private Function _Insert() As Boolean
        Dim ok As Boolean = False
        Dim MaConnexion As New SqlConnection(MaConnectionString)
        Using MaConnexion
            MaConnexion.Open()
            Dim Sql As String = "INSERT INTO Reseaux (UniqueID, ProduitID, IndexRes, Name, Label, Status, IfIndex, Mode, IpAddress, IpGateway, IpMask, AdresseMAC) VALUES (@UniqueID, @ProduitID, @IndexRes, @Name, @Label, @Status, @IfIndex, @Mode, @IpAddress, @IpGateway, @IpMask, @AdresseMAC)"
            Dim Cmd As New SqlCommand(Sql, MaConnexion)
            _MajParametres(Cmd)
            Try
                ' The result is MaBaseSQL.ExecuteNonQuery's boolean. A swallowed exception leaves
                ' ok False and sets no error state in this method.
                ok = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            Catch ex2 As Exception
            End Try
            MaConnexion.Close()
        End Using
        Return ok
    End Function

    Private Function _Update() As Boolean
        Dim ok As Boolean = False
        Dim MaConnexion As New SqlConnection(MaConnectionString)
        Using MaConnexion
            MaConnexion.Open()
            ' Keys of 0 or below return False without running the UPDATE.
            If _uniqueID > 0 Then
                Dim Sql As String = "UPDATE Reseaux SET ProduitID = @ProduitID,IndexRes = @IndexRes,Name = @Name,Label = @Label,Status = @Status,IfIndex = @IfIndex,Mode = @Mode,IpAddress = @IpAddress,IpGateway = @IpGateway,IpMask = @IpMask,AdresseMAC = @AdresseMAC WHERE UniqueID = @UniqueID"
                Dim Cmd As New SqlCommand(Sql, MaConnexion)
                ' The same parameter set serves INSERT and UPDATE. Here @UniqueID only appears in
                ' the WHERE clause, so the key itself is never changed.
                _MajParametres(Cmd)
                Try
                    ok = MaBaseSQL.ExecuteNonQuery(Cmd)
                Catch ex As SqlException
                Catch ex2 As Exception
                End Try

            End If
            MaConnexion.Close()
        End Using
        Return ok
    End Function

    Private Function _Cherche() As Boolean

        Dim ok As Boolean = False
        Dim MaConnexion As New SqlConnection(MaConnectionString)
        Using MaConnexion

            MaConnexion.Open()
            ' The lookup runs only for a non-empty product key, so a new instance whose ProduitID
            ' is Nothing returns False.
            If _produitID <> String.Empty Then
                Dim Sql As String = "SELECT * FROM Reseaux WHERE ProduitID = @ProduitID AND IndexRes = @IndexRes"
                Dim cmd As New SqlCommand(Sql, MaConnexion)
                cmd.Parameters.AddWithValue((New SqlParameter("@ProduitID", SqlDbType.NVarChar, size:=50)).ParameterName, _produitID)
                ' AddWithValue takes only the parameter name from the new SqlParameter and infers
                ' the type from the Integer value, so the NVarChar type and size shown here are
                ' not applied.
                cmd.Parameters.AddWithValue((New SqlParameter("@IndexRes", SqlDbType.NVarChar, size:=50)).ParameterName, _index)
                Try
                    Dim Mydatareader = MaBaseSQL.GetDataReader(cmd, CommandBehavior.Default)
                    ' When several rows share this ProduitID and IndexRes, only the first one the
                    ' reader returns is loaded.
                    If Not Mydatareader Is Nothing AndAlso Not MaBaseSQL.Erreur.Status AndAlso Mydatareader.HasRows Then
                        Mydatareader.Read()
                        ' The key comes back from the matched row. Sauve(ProduitID, Index) reads
                        ' it from its helper instance to decide between update and insert.
                        _uniqueID = If(Convert.IsDBNull(Mydatareader.Item("UniqueID")), 0, Mydatareader.Item("UniqueID"))
                        _name = If(Convert.IsDBNull(Mydatareader.Item("Name")), String.Empty, Mydatareader.Item("Name"))
                        _label = If(Convert.IsDBNull(Mydatareader.Item("Label")), String.Empty, Mydatareader.Item("Label"))
                        _status = If(Convert.IsDBNull(Mydatareader.Item("Status")), 0, Mydatareader.Item("Status"))
                        _ifindex = If(Convert.IsDBNull(Mydatareader.Item("IfIndex")), 0, Mydatareader.Item("IfIndex"))
                        _ipMode = If(Convert.IsDBNull(Mydatareader.Item("Mode")), 0, Mydatareader.Item("Mode"))
                        _ipAddress = If(Convert.IsDBNull(Mydatareader.Item("IpAddress")), String.Empty, Mydatareader.Item("IpAddress"))
                        _ipGateway = If(Convert.IsDBNull(Mydatareader.Item("IpGateway")), String.Empty, Mydatareader.Item("IpGateway"))
                        _ipMask = If(Convert.IsDBNull(Mydatareader.Item("IpMask")), String.Empty, Mydatareader.Item("IpMask"))
                        _macaddress = If(Convert.IsDBNull(Mydatareader.Item("AdresseMAC")), String.Empty, Mydatareader.Item("AdresseMAC"))
                        ' ProduitID and Index are not re-read, because they are the search
                        ' criteria already held in the fields.
                        Mydatareader.Close()
                        ok = True
                    End If

                Catch ex As SqlException
                    MaBaseSQL.Erreur.Status = True
                    MaBaseSQL.Erreur.Description = ex.Message
                    MaBaseSQL.Erreur.Source = ex.Source
                Catch ex2 As Exception
                    MaBaseSQL.Erreur.Status = True
                    MaBaseSQL.Erreur.Description = ex2.Message
                    MaBaseSQL.Erreur.Source = ex2.Source
                End Try
            End If
            MaConnexion.Close()
        End Using
        Return ok
    End Function

    Private Function _Delete() As Boolean

        Dim ok As Boolean = False
        Dim MaConnexion As New SqlConnection(MaConnectionString)
        Using MaConnexion

            MaConnexion.Open()
            ' The row is deleted by UniqueID, but the statement only runs when a ProduitID is set.
            ' Otherwise the method returns False.
            If _produitID <> "" Then
                Dim Sql As String = "DELETE Reseaux WHERE UniqueID = @UniqueID"
                Dim cmd As New SqlCommand(Sql, MaConnexion)
                cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
                Try
                    ' Errors are swallowed, so False covers both "nothing deleted" and "statement
                    ' failed".
                    ok = MaBaseSQL.ExecuteNonQuery(cmd)

                Catch ex As SqlException
                Catch ex2 As Exception
                End Try
            End If
            MaConnexion.Close()
        End Using
        Return ok
    End Function

    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        ' Only ParameterName is taken from each new SqlParameter. AddWithValue infers the SQL type
        ' from the field value, so the declared types and the size 50 are not applied, and a
        ' string field left as Nothing is passed without conversion to DBNull.
        Cmd.Parameters.AddWithValue((New SqlParameter("@UniqueID", SqlDbType.Int)).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue((New SqlParameter("@ProduitID", SqlDbType.NVarChar, size:=50)).ParameterName, _produitID)
        Cmd.Parameters.AddWithValue((New SqlParameter("@IndexRes", SqlDbType.Int)).ParameterName, _index)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Name", SqlDbType.NVarChar, size:=50)).ParameterName, _name)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Label", SqlDbType.NVarChar, size:=50)).ParameterName, _label)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Status", SqlDbType.Int)).ParameterName, _status)
        Cmd.Parameters.AddWithValue((New SqlParameter("@IfIndex", SqlDbType.Int)).ParameterName, _ifindex)
        Cmd.Parameters.AddWithValue((New SqlParameter("@Mode", SqlDbType.Int)).ParameterName, _ipMode)
        Cmd.Parameters.AddWithValue((New SqlParameter("@IpAddress", SqlDbType.NVarChar, size:=50)).ParameterName, _ipAddress)
        Cmd.Parameters.AddWithValue((New SqlParameter("@IpGateway", SqlDbType.NVarChar, size:=50)).ParameterName, _ipGateway)
        Cmd.Parameters.AddWithValue((New SqlParameter("@IpMask", SqlDbType.NVarChar, size:=50)).ParameterName, _ipMask)
        Cmd.Parameters.AddWithValue((New SqlParameter("@AdresseMAC", SqlDbType.NVarChar, size:=50)).ParameterName, _macaddress)
    End Sub

#End Region

End Class

' Loads rows of the SQL Server Produits table into this list of C_dbProduit and runs bulk updates
' and deletes on that table. Every Charge variant clears the list, builds a SELECT joined to
' Groupes with its own WHERE clause, and passes the command to _Charge, which turns each row into
' a C_dbProduit with fixed defaults for NULL columns. QuickCharge and QuickUpdate instead share
' the DataSet and adapter fields: QuickUpdate reloads the table, copies the in-memory values that
' differ into it, and writes back only the changed rows. The single-statement UPDATE and DELETE
' methods go through MaBaseSQL.ExecuteNonQuery and drop SqlExceptions, returning False. Clone
' makes a deep copy through binary serialization.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO


''' <summary>
''' Serializable is required by Clone, which copies the list through BinaryFormatter. Every
''' C_dbProduit and every field reached from it must therefore be serializable too, or Serialize
''' throws.
''' </summary>
<Serializable()>
Public Class C_dbProduits
    Inherits List(Of C_dbProduit)
    Implements ICloneable

    ''' <summary>
    ''' Loads every product without a filter. With bAll True, _Charge also loads each product's
    ''' Elements. The INNER JOIN leaves out any product whose Groupe value has no matching
    ''' Groupes.UniqueId, so the list can hold fewer items than the table. Returns False when no row
    ''' comes back, even if the query itself succeeded.
    ''' </summary>
    Function Charge(Optional bAll As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        ' The list is emptied before the query runs, so a failed or empty load leaves it empty, or
        ' partly filled if _Charge stopped midway.
        Me.Clear()
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            ' The connection opened above travels inside Cmd, so _Charge reads through it. The
            ' Using block disposes it even if _Charge throws.
            bReturn = _Charge(Cmd, bAll)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' The DataSet shared by QuickCharge and QuickUpdate. Each of them replaces it with a fresh one
    ''' before use, so neither relies on what the other left in it.
    ''' </summary>
    Private DsProduits As New DataSet
    ''' <summary>
    ''' These fields are NonSerialized, so an instance produced by Clone has them as Nothing. That
    ''' is harmless only because QuickCharge and QuickUpdate create new objects before touching
    ''' them.
    ''' </summary>
    <NonSerialized>
    Private AdProduits As New SqlDataAdapter
    <NonSerialized>
    Private BdProduits As New SqlCommandBuilder

    ''' <summary>
    ''' Fills the list through a SqlDataAdapter into DsProduits rather than through a data reader.
    ''' The connection is given to the adapter unopened, and Fill opens and closes it itself. Unlike
    ''' Charge, this path never loads Elements. Exceptions are written to the console, and the
    ''' method then returns False.
    ''' </summary>
    Function QuickCharge(Optional bAll As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Try
            DsProduits = New DataSet("Produits")
            AdProduits = New SqlDataAdapter(New SqlCommand("SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId", New SqlConnection(MaConnectionString)))
            ' AddWithKey brings the table's primary-key information into the DataSet along with
            ' the data.
            AdProduits.MissingSchemaAction = MissingSchemaAction.AddWithKey
            AdProduits.Fill(DsProduits, "Produits")
            bReturn = _QuickCharge(DsProduits)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Return bReturn
    End Function


    '** Fonction qui met à jour l'ensemble de la base produits
    '**********************************************************************************
    Function QuickUpdate() As Boolean
        Dim sw As New Stopwatch
        Dim nbR As Integer
        Dim row() As DataRow
        Dim myRow As DataRow
        Try
            DsProduits = New DataSet("Produits")
            ' This SELECT covers Produits alone, without the Groupes join. SqlCommandBuilder can
            ' only generate UPDATE commands for a single-table query, and it needs the key columns
            ' that AddWithKey supplies.
            AdProduits = New SqlDataAdapter(New SqlCommand("SELECT * FROM Produits", New SqlConnection(MaConnectionString)))
            AdProduits.MissingSchemaAction = MissingSchemaAction.AddWithKey
            AdProduits.Fill(DsProduits, "Produits")

            'Rechargement de la table locale depuis la base de données

            For Each Prod In Me

                sw.Reset()
                sw.Start()

                ' Localise le Produit en cours
                row = DsProduits.Tables.Item("Produits").Select("UniqueID='" & Prod.UniqueID & "'")
                If row.Length > 0 Then
                    myRow = row(0)
                    ' Met à jour les valeurs qui diffèrent, colonnes de l'UPDATE de C_dbProduit ; une date
                    ' à Nothing (NULL à la lecture) laisse la colonne telle quelle
                    If Not myRow("Serial").Equals(Prod.Serial) Then myRow("Serial") = Prod.Serial
                    If Not myRow("MacAddress").Equals(Prod.MacAddress) Then myRow("MacAddress") = Prod.MacAddress
                    If Not myRow("IpAddress").Equals(Prod.IpAddress) Then myRow("IpAddress") = Prod.IpAddress
                    If Not myRow("IpGateway").Equals(Prod.IpGateway) Then myRow("IpGateway") = Prod.IpGateway
                    If Not myRow("IpMask").Equals(Prod.IpMask) Then myRow("IpMask") = Prod.IpMask
                    If Not myRow("IsDhcpEnable").Equals(Prod.IsDhcpEnable) Then myRow("IsDhcpEnable") = Prod.IsDhcpEnable
                    If Not myRow("IpInterface").Equals(Prod.IpInterface) Then myRow("IpInterface") = Prod.IpInterface
                    If Not myRow("FirmwareName").Equals(Prod.FirmwareName) Then myRow("FirmwareName") = Prod.FirmwareName
                    If Not myRow("FirmwareId").Equals(Prod.FirmwareId) Then myRow("FirmwareId") = Prod.FirmwareId
                    If Not myRow("FirmwareVersion").Equals(Prod.FirmwareVersion) Then myRow("FirmwareVersion") = Prod.FirmwareVersion
                    If Not myRow("FirmwareExt").Equals(Prod.FirmwareExt) Then myRow("FirmwareExt") = Prod.FirmwareExt
                    If Not myRow("ProductCode").Equals(Prod.ProductCode) Then myRow("ProductCode") = Prod.ProductCode
                    If Not myRow("StandardNdm").Equals(Prod.StandardNdm) Then myRow("StandardNdm") = Prod.StandardNdm
                    If Not myRow("CanUdap").Equals(Prod.CanUdap) Then myRow("CanUdap") = Prod.CanUdap
                    If Not myRow("CanSnmp").Equals(Prod.CanSnmp) Then myRow("CanSnmp") = Prod.CanSnmp
                    If Not myRow("Gamme").Equals(Prod.Gamme) Then myRow("Gamme") = Prod.Gamme
                    If Not myRow("Description").Equals(Prod.Description) Then myRow("Description") = Prod.Description
                    If Not myRow("bDetected").Equals(Prod.Detected) Then myRow("bDetected") = Prod.Detected
                    If Prod.DateLastDetected <> Nothing AndAlso Not myRow("DateDetected").Equals(Prod.DateLastDetected) Then myRow("DateDetected") = Prod.DateLastDetected
                    If Not myRow("bNew").Equals(Prod.bNew) Then myRow("bNew") = Prod.bNew
                    If Prod.DateDecouverte <> Nothing AndAlso Not myRow("DateDecouverte").Equals(Prod.DateDecouverte) Then myRow("DateDecouverte") = Prod.DateDecouverte
                    If Not myRow("bProblem").Equals(Prod.bProblem) Then myRow("bProblem") = Prod.bProblem
                    If Not myRow("bIpConflit").Equals(Prod.bIpConflit) Then myRow("bIpConflit") = Prod.bIpConflit
                    If Not myRow("Groupe").Equals(Prod.GroupeID) Then myRow("Groupe") = Prod.GroupeID
                    If Not myRow("Latitude").Equals(Prod.Latitude) Then myRow("Latitude") = Prod.Latitude
                    If Not myRow("Longitude").Equals(Prod.Longitude) Then myRow("Longitude") = Prod.Longitude
                    If Not myRow("ConfigHash").Equals(Prod.ConfigHash) Then myRow("ConfigHash") = Prod.ConfigHash
                    If Not myRow("bHashValide").Equals(Prod.bConfigValide) Then myRow("bHashValide") = Prod.bConfigValide
                    If Not myRow("bModif").Equals(Prod.bModif) Then myRow("bModif") = Prod.bModif
                End If

            Next

            'On met à jour la base de données
            '*******************************************************************************
            BdProduits = New SqlCommandBuilder(AdProduits)
            ' Update sends one statement per row whose RowState changed and returns that count.
            ' For example, if 40 products were reloaded and 3 of them had a differing value, nbR
            ' is 3.
            nbR = AdProduits.Update(DsProduits, "Produits")
            Console.WriteLine("Produits maj = " & nbR.ToString)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        ' Returns True even when the catch block ran. A failure shows up only as a message on the
        ' console.
        Return True
    End Function

    ''' <summary>
    ''' Loads the products attached to one interface.
    ''' </summary>
    Function Charge(IPInterface As String) As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE IpInterface = @IpInterface"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                ' Only the parameter's name is taken from the new SqlParameter, so its
                ' SqlDbType.Int is not applied. AddWithValue infers the type from the String
                ' argument. The same pattern appears in every parameter block below.
                .AddWithValue(New SqlParameter("@IpInterface", SqlDbType.Int).ParameterName, IPInterface)
            End With
            bReturn = _Charge(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function


    ''' <summary>
    ''' Loads one group's products, sorted by the IpAddress column as the database orders it.
    ''' </summary>
    Function Charge(Groupe As Integer) As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE Groupe = @Groupe ORDER BY IpAddress"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@Groupe", SqlDbType.Int).ParameterName, Groupe)
            End With
            bReturn = _Charge(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' The flags pick one of four queries. With bNotNewOrNotModifConfig True, rows must also be not
    ''' new and have bHashValide set. With it False, only detection matters.
    ''' </summary>
    Function Charge(bDetect As Boolean, bNotNewOrNotModifConfig As Boolean) As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Dim Sql As String
        Dim Cmd As SqlCommand
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            If bNotNewOrNotModifConfig Then
                If bDetect Then
                    Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE bDetected = @bDetected AND bNew = @bNew AND bHashValide = @bHashValide"
                Else
                    ' With bDetect False, only undetected products that are not new, have a valid
                    ' hash and are flagged as IP conflicts come back.
                    Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE bDetected = @bDetected AND bNew = @bNew AND bHashValide = @bHashValide AND bIpConflit=@bIpConflit"
                End If
                Cmd = New SqlCommand(Sql, Connexion)
                With Cmd.Parameters
                    .AddWithValue(New SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, bDetect)
                    .AddWithValue(New SqlParameter("@bNew", SqlDbType.Bit).ParameterName, False)
                    .AddWithValue(New SqlParameter("@bHashValide", SqlDbType.Bit).ParameterName, True)
                    ' @bIpConflit is added in both branches, but only the bDetect False query text
                    ' refers to it.
                    .AddWithValue(New SqlParameter("@bIpConflit", SqlDbType.Bit).ParameterName, True)
                End With
            Else
                If bDetect Then
                    Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE bDetected = @bDetected"
                Else
                    ' OR widens the result. Calling with bDetect False returns undetected products
                    ' plus every product in IP conflict, including products that are detected.
                    Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE bDetected = @bDetected OR bIpConflit=@bIpConflit"
                End If
                Cmd = New SqlCommand(Sql, Connexion)
                With Cmd.Parameters
                    .AddWithValue(New SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, bDetect)
                    .AddWithValue(New SqlParameter("@bIpConflit", SqlDbType.Bit).ParameterName, True)
                End With
            End If
            bReturn = _Charge(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Combines the interface filter with the detection flag. As in the single-interface overload,
    ''' the IPInterface value is sent as a string parameter.
    ''' </summary>
    Function Charge(bDetect As Boolean, IPInterface As String) As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE IpInterface = @IpInterface AND bDetected = @bDetected"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, bDetect)
                .AddWithValue(New SqlParameter("@IpInterface", SqlDbType.Int).ParameterName, IPInterface)
            End With
            bReturn = _Charge(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns one group's products that have the given detection state, with no ORDER BY.
    ''' </summary>
    Function Charge(bDetect As Boolean, Groupe As Integer) As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE ((Groupe = @Groupe) AND (bDetected = @bDetected))"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, bDetect)
                .AddWithValue(New SqlParameter("@Groupe", SqlDbType.Int).ParameterName, Groupe)
            End With
            bReturn = _Charge(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Loads products by their bNew flag alone, whatever their detection state.
    ''' </summary>
    Function ChargeNouveau(bNew As Boolean) As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE bNew = @bNew"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@bNew", SqlDbType.Bit).ParameterName, bNew)
            End With
            bReturn = _Charge(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    Function ChargeConfigValide(bHashValide As Boolean) As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE bHashValide = @bHashValide AND bDetected = @bDetected"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@bHashValide", SqlDbType.Bit).ParameterName, bHashValide)
                .AddWithValue(New SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, True)
            End With
            bReturn = _Charge(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Selects rows whose ProductCode is -1, the same marker DeleteUnknown removes.
    ''' </summary>
    Function ChargeInconnus() As Boolean
        Dim bReturn As Boolean = False
        Me.Clear()
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "SELECT Produits.*, Groupes.Libelle FROM Produits INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId WHERE ProductCode = -1"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            bReturn = _Charge(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the IDs of all Produits rows, without the Groupes join, so products with no matching
    ''' group are included. The list itself is not changed. On any error the result is an empty
    ''' list, never Nothing.
    ''' </summary>
    Function GetUniqueID() As List(Of String)
        Dim nomliste As List(Of String)
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "Select UniqueID FROM Produits"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            nomliste = _GetUniqueID(Cmd)
            Connexion.Close()
        End Using
        Return nomliste
    End Function

    ''' <summary>
    ''' Clears the detection flag on every row. After this, UpdateDateDetected changes nothing until
    ''' some rows are flagged detected again.
    ''' </summary>
    Function ClearDetected() As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "UPDATE Produits SET bDetected = @bDetected"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, False)
            End With
            bReturn = _ClearDetected(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Same reset as ClearDetected, but limited to rows whose CanUdap is non-zero. The detection
    ''' flag of other products is kept.
    ''' </summary>
    Function ClearUdapDetected() As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "UPDATE Produits SET bDetected = @bDetected WHERE CanUdap <> 0"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@bDetected", SqlDbType.Bit).ParameterName, False)
            End With
            bReturn = _ClearDetected(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Sets CanUdap to False on every row. Calling ClearUdapDetected afterwards would therefore
    ''' match no rows.
    ''' </summary>
    Function ClearCanUdap() As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "UPDATE Produits SET CanUdap = @CanUdap"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@CanUdap", SqlDbType.Bit).ParameterName, False)
            End With
            bReturn = _ClearCanUdap(Cmd)
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Stamps the current local time (Now) on every row currently flagged detected. The time is
    ''' read once, so all rows get the same value.
    ''' </summary>
    Function UpdateDateDetected() As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "UPDATE Produits SET DateDetected = @DateDetected WHERE bDetected <> 0"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@DateDetected", SqlDbType.DateTime).ParameterName, Now)
            End With
            Try
                ' The result is whatever MaBaseSQL.ExecuteNonQuery reports. A SqlException is
                ' swallowed, and bReturn stays False.
                bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Removes every Produits row. This statement does not touch the Elements table, unlike
    ''' DeleteNewNonDetected.
    ''' </summary>
    Function Delete() As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "DELETE FROM Produits"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            Try
                bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            Connexion.Close()
        End Using
        Return bReturn
    End Function


    ''' <summary>
    ''' Removes a single product by ID. The in-memory list is not updated, so the removed product
    ''' may still be in it.
    ''' </summary>
    Public Function Delete(UniqueID As String) As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "DELETE FROM Produits WHERE UniqueID = @UniqueID"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            With Cmd.Parameters
                .AddWithValue(New SqlParameter("@UniqueID", SqlDbType.NVarChar).ParameterName, UniqueID)
            End With
            Try
                bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Removes the rows whose ProductCode is -1, the set that ChargeInconnus loads.
    ''' </summary>
    Function DeleteUnknown() As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "DELETE FROM Produits WHERE ProductCode = -1"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            Try
                bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Removes every product not flagged detected, new or not. The Elements rows are left in place.
    ''' </summary>
    Function DeleteNonDetected() As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "DELETE FROM Produits WHERE bDetected = 0"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            Try
                bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Child rows in Elements are deleted first because their subquery finds the products through
    ''' Produits. If the products were deleted first, the subquery would match nothing and the
    ''' Elements rows would remain.
    ''' </summary>
    Function DeleteNewNonDetected() As Boolean
        Dim bReturn As Boolean = False
        Dim Sql As String
        Using Connexion As New SqlConnection(MaConnectionString)
            Connexion.Open()
            Sql = "DELETE FROM Elements WHERE ProduitID In (Select UNiqueID FROM Produits WHERE bNew <> 0 And bDetected = 0)"
            Dim Cmd As New SqlCommand(Sql, Connexion)
            Try
                bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            ' Reuses the same connection. The value returned reflects only this second statement,
            ' so a failure of the Elements delete does not change it.
            Sql = "DELETE FROM Produits WHERE bNew <> 0 And bDetected = 0"
            Cmd = New SqlCommand(Sql, Connexion)
            Try
                bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
            Catch ex As SqlException
            End Try
            Connexion.Close()
        End Using
        Return bReturn
    End Function

    ''' <summary>
    ''' Overloads shadows List.Contains with a match on a UniqueID string instead of on an object
    ''' reference. The search is linear over the list and returns False for an empty list.
    ''' </summary>
    Public Overloads Function Contains(ProductID As String) As Boolean
        Dim bReturn As Boolean = False
        Try
            For Each P In Me
                If P.UniqueID = ProductID Then
                    Return True
                End If
            Next
        Catch
        End Try
        Return bReturn
    End Function


    ''' <summary>
    ''' Serializing and then deserializing gives a deep copy: new C_dbProduit objects that share
    ''' nothing with the original list. The adapter and builder fields come back as Nothing.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim BinaryFormatter As New BinaryFormatter
        Dim CloneOrg As Object = New Object
        Using stream As New MemoryStream()
            BinaryFormatter.Serialize(stream, Me)
            ' The stream must be rewound after Serialize, or Deserialize would start reading at
            ' the end and throw.
            stream.Position = 0
            CloneOrg = BinaryFormatter.Deserialize(stream)
        End Using
        Return CloneOrg
    End Function

    '= Sauvegarde des produits
    '======================================================================================
    Public Function Sauve(Optional bAll As Boolean = False) As Boolean
        Try
            For Each P In Me
                P.Sauve(P.UniqueID)
            Next

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Maps the reader's rows into the list. Each If(...) returns Object, and its result is
    ''' converted implicitly to the property's type. A NULL column gets a default instead: an empty
    ''' string for text, False for flags, 0 for ProductCode and Groupe, Nothing for dates, and "0.0"
    ''' for Latitude, Longitude and ConfigHash.
    ''' </summary>
    Private Function _Charge(Cmd As SqlCommand, Optional bAll As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim Lecteur As SqlDataReader
            Lecteur = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            ' Rows are read only when MaBaseSQL.Erreur.Status is False. Otherwise the method
            ' returns False without reading.
            If Not MaBaseSQL.Erreur.Status Then
                ' bReturn becomes True only after at least one row was read. An empty result
                ' returns False, just like an error.
                If Lecteur.HasRows Then
                    While Lecteur.Read
                        Dim P As New C_dbProduit
                        P.UniqueID = If(Convert.IsDBNull(Lecteur.Item("UniqueID")), String.Empty, Lecteur.Item("UniqueID"))
                        P.Serial = If(Convert.IsDBNull(Lecteur.Item("Serial")), String.Empty, Lecteur.Item("Serial"))
                        P.MacAddress = If(Convert.IsDBNull(Lecteur.Item("MacAddress")), String.Empty, Lecteur.Item("MacAddress"))
                        P.IpAddress = If(Convert.IsDBNull(Lecteur.Item("IpAddress")), String.Empty, Lecteur.Item("IpAddress"))
                        P.IpGateway = If(Convert.IsDBNull(Lecteur.Item("IpGateway")), String.Empty, Lecteur.Item("IpGateway"))
                        P.IpMask = If(Convert.IsDBNull(Lecteur.Item("IpMask")), String.Empty, Lecteur.Item("IpMask"))
                        P.IsDhcpEnable = If(Convert.IsDBNull(Lecteur.Item("IsDhcpEnable")), False, Lecteur.Item("IsDhcpEnable"))
                        P.IpInterface = If(Convert.IsDBNull(Lecteur.Item("IpInterface")), String.Empty, Lecteur.Item("IpInterface"))
                        P.FirmwareName = If(Convert.IsDBNull(Lecteur.Item("FirmwareName")), String.Empty, Lecteur.Item("FirmwareName"))
                        P.FirmwareId = If(Convert.IsDBNull(Lecteur.Item("FirmwareId")), String.Empty, Lecteur.Item("FirmwareId"))
                        P.FirmwareVersion = If(Convert.IsDBNull(Lecteur.Item("FirmwareVersion")), String.Empty, Lecteur.Item("FirmwareVersion"))
                        P.FirmwareExt = If(Convert.IsDBNull(Lecteur.Item("FirmwareExt")), String.Empty, Lecteur.Item("FirmwareExt"))
                        P.Gamme = If(Convert.IsDBNull(Lecteur.Item("Gamme")), String.Empty, Lecteur.Item("Gamme"))
                        P.ProductCode = If(Convert.IsDBNull(Lecteur.Item("ProductCode")), 0, Lecteur.Item("ProductCode"))
                        P.StandardNdm = If(Convert.IsDBNull(Lecteur.Item("StandardNdm")), False, Lecteur.Item("StandardNdm"))
                        P.CanUdap = If(Convert.IsDBNull(Lecteur.Item("CanUdap")), False, Lecteur.Item("CanUdap"))
                        P.CanSnmp = If(Convert.IsDBNull(Lecteur.Item("CanSnmp")), False, Lecteur.Item("CanSnmp"))
                        P.Detected = If(Convert.IsDBNull(Lecteur.Item("bDetected")), False, Lecteur.Item("bDetected"))
                        P.bNew = If(Convert.IsDBNull(Lecteur.Item("bNew")), False, Lecteur.Item("bNew"))
                        P.Description = If(Convert.IsDBNull(Lecteur.Item("Description")), String.Empty, Lecteur.Item("Description"))
                        P.DateLastDetected = If(Convert.IsDBNull(Lecteur.Item("DateDetected")), Nothing, Lecteur.Item("DateDetected"))
                        P.DateDecouverte = If(Convert.IsDBNull(Lecteur.Item("DateDecouverte")), Nothing, Lecteur.Item("DateDecouverte"))
                        P.bProblem = If(Convert.IsDBNull(Lecteur.Item("bProblem")), False, Lecteur.Item("bProblem"))
                        P.bIpConflit = If(Convert.IsDBNull(Lecteur.Item("bIpConflit")), False, Lecteur.Item("bIpConflit"))
                        P.GroupeID = If(Convert.IsDBNull(Lecteur.Item("Groupe")), 0, Lecteur.Item("Groupe"))
                        ' The nested Groupe object gets its ID from GroupeID and its Libelle from
                        ' the joined Groupes column. Libelle is available only because of the
                        ' join, and QuickUpdate never writes it back.
                        P.Groupe.UniqueID = P.GroupeID
                        P.Groupe.Libelle = If(Convert.IsDBNull(Lecteur.Item("Libelle")), String.Empty, Lecteur.Item("Libelle"))
                        P.Latitude = If(Convert.IsDBNull(Lecteur.Item("Latitude")), "0.0", Lecteur.Item("Latitude"))
                        P.Longitude = If(Convert.IsDBNull(Lecteur.Item("Longitude")), "0.0", Lecteur.Item("Longitude"))
                        P.ConfigHash = If(Convert.IsDBNull(Lecteur.Item("ConfigHash")), "0.0", Lecteur.Item("ConfigHash"))
                        P.bConfigValide = If(Convert.IsDBNull(Lecteur.Item("bHashValide")), False, Lecteur.Item("bHashValide"))
                        P.bModif = If(Convert.IsDBNull(Lecteur.Item("bModif")), False, Lecteur.Item("bModif"))
                        ' With bAll True, every product runs its own Elements.Charge as soon as it
                        ' is read, so the number of extra loads grows with the number of rows.
                        If bAll Then
                            P.Elements.Charge(P.UniqueID)
                        End If
                        ' Products are added one by one. If an exception occurs partway through,
                        ' the rows already added stay in the list while the method returns False.
                        Me.Add(P)
                    End While
                    Lecteur.Close()
                    bReturn = True
                End If
            End If
        Catch ex As SqlException
        Catch ex As Exception
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Applies the same column mapping and NULL defaults as _Charge, but to the DataRows filled by
    ''' QuickCharge. Unlike _Charge, it returns True for an empty table, because no row check gates
    ''' the result.
    ''' </summary>
    Private Function _QuickCharge(DsProds As DataSet) As Boolean
        Dim bReturn As Boolean = False
        Try
            For Each Lecteur As DataRow In DsProds.Tables.Item("Produits").Rows
                Dim P As New C_dbProduit
                P.UniqueID = If(Convert.IsDBNull(Lecteur.Item("UniqueID")), String.Empty, Lecteur.Item("UniqueID"))
                P.Serial = If(Convert.IsDBNull(Lecteur.Item("Serial")), String.Empty, Lecteur.Item("Serial"))
                P.MacAddress = If(Convert.IsDBNull(Lecteur.Item("MacAddress")), String.Empty, Lecteur.Item("MacAddress"))
                P.IpAddress = If(Convert.IsDBNull(Lecteur.Item("IpAddress")), String.Empty, Lecteur.Item("IpAddress"))
                P.IpGateway = If(Convert.IsDBNull(Lecteur.Item("IpGateway")), String.Empty, Lecteur.Item("IpGateway"))
                P.IpMask = If(Convert.IsDBNull(Lecteur.Item("IpMask")), String.Empty, Lecteur.Item("IpMask"))
                P.IsDhcpEnable = If(Convert.IsDBNull(Lecteur.Item("IsDhcpEnable")), False, Lecteur.Item("IsDhcpEnable"))
                P.IpInterface = If(Convert.IsDBNull(Lecteur.Item("IpInterface")), String.Empty, Lecteur.Item("IpInterface"))
                P.FirmwareName = If(Convert.IsDBNull(Lecteur.Item("FirmwareName")), String.Empty, Lecteur.Item("FirmwareName"))
                P.FirmwareId = If(Convert.IsDBNull(Lecteur.Item("FirmwareId")), String.Empty, Lecteur.Item("FirmwareId"))
                P.FirmwareVersion = If(Convert.IsDBNull(Lecteur.Item("FirmwareVersion")), String.Empty, Lecteur.Item("FirmwareVersion"))
                P.FirmwareExt = If(Convert.IsDBNull(Lecteur.Item("FirmwareExt")), String.Empty, Lecteur.Item("FirmwareExt"))
                P.Gamme = If(Convert.IsDBNull(Lecteur.Item("Gamme")), String.Empty, Lecteur.Item("Gamme"))
                P.ProductCode = If(Convert.IsDBNull(Lecteur.Item("ProductCode")), 0, Lecteur.Item("ProductCode"))
                P.StandardNdm = If(Convert.IsDBNull(Lecteur.Item("StandardNdm")), False, Lecteur.Item("StandardNdm"))
                P.CanUdap = If(Convert.IsDBNull(Lecteur.Item("CanUdap")), False, Lecteur.Item("CanUdap"))
                P.CanSnmp = If(Convert.IsDBNull(Lecteur.Item("CanSnmp")), False, Lecteur.Item("CanSnmp"))
                P.Detected = If(Convert.IsDBNull(Lecteur.Item("bDetected")), False, Lecteur.Item("bDetected"))
                P.bNew = If(Convert.IsDBNull(Lecteur.Item("bNew")), False, Lecteur.Item("bNew"))
                P.Description = If(Convert.IsDBNull(Lecteur.Item("Description")), String.Empty, Lecteur.Item("Description"))
                P.DateLastDetected = If(Convert.IsDBNull(Lecteur.Item("DateDetected")), Nothing, Lecteur.Item("DateDetected"))
                P.DateDecouverte = If(Convert.IsDBNull(Lecteur.Item("DateDecouverte")), Nothing, Lecteur.Item("DateDecouverte"))
                P.bProblem = If(Convert.IsDBNull(Lecteur.Item("bProblem")), False, Lecteur.Item("bProblem"))
                P.bIpConflit = If(Convert.IsDBNull(Lecteur.Item("bIpConflit")), False, Lecteur.Item("bIpConflit"))
                P.GroupeID = If(Convert.IsDBNull(Lecteur.Item("Groupe")), 0, Lecteur.Item("Groupe"))
                P.Groupe.UniqueID = P.GroupeID
                P.Groupe.Libelle = If(Convert.IsDBNull(Lecteur.Item("Libelle")), String.Empty, Lecteur.Item("Libelle"))
                P.Latitude = If(Convert.IsDBNull(Lecteur.Item("Latitude")), "0.0", Lecteur.Item("Latitude"))
                P.Longitude = If(Convert.IsDBNull(Lecteur.Item("Longitude")), "0.0", Lecteur.Item("Longitude"))
                P.ConfigHash = If(Convert.IsDBNull(Lecteur.Item("ConfigHash")), "0.0", Lecteur.Item("ConfigHash"))
                P.bConfigValide = If(Convert.IsDBNull(Lecteur.Item("bHashValide")), False, Lecteur.Item("bHashValide"))
                P.bModif = If(Convert.IsDBNull(Lecteur.Item("bModif")), False, Lecteur.Item("bModif"))
                Me.Add(P)
            Next
            bReturn = True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Return bReturn

    End Function


    Private Function _GetUniqueID(Cmd As SqlCommand) As List(Of String)
        Dim ListUniqueID As New List(Of String)
        Try
            Dim Lecteur As SqlDataReader
            Lecteur = MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If Not MaBaseSQL.Erreur.Status Then
                If Lecteur.HasRows Then
                    While Lecteur.Read
                        Dim P As String
                        ' A NULL UniqueID is added as an empty string, so the list has exactly one
                        ' entry per row read.
                        P = If(Convert.IsDBNull(Lecteur.Item("UniqueID")), String.Empty, Lecteur.Item("UniqueID"))
                        ListUniqueID.Add(P)
                    End While
                    Lecteur.Close()
                End If
            End If
        Catch ex As SqlException
        Catch ex As Exception
        End Try
        Return ListUniqueID
    End Function

    ''' <summary>
    ''' Runs the command given by ClearDetected or ClearUdapDetected. It returns False when any
    ''' exception is thrown, otherwise whatever MaBaseSQL.ExecuteNonQuery reports.
    ''' </summary>
    Private Function _ClearDetected(Cmd As SqlCommand) As Boolean
        Dim bReturn As Boolean = False
        Try
            bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
        Catch ex As SqlException
        Catch ex As Exception
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same behaviour as _ClearDetected, used by ClearCanUdap.
    ''' </summary>
    Private Function _ClearCanUdap(Cmd As SqlCommand) As Boolean
        Dim bReturn As Boolean = False
        Try
            bReturn = MaBaseSQL.ExecuteNonQuery(Cmd)
        Catch ex As SqlException
        Catch ex As Exception
        End Try
        Return bReturn
    End Function

End Class

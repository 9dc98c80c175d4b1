' Keeps a list of C_dbFonction records loaded from the Fonctions table, joined with their element,
' product and group. It refreshes their link and signal values from the device by SNMP and writes
' changed values back. The Charge overloads clear the list, run a filtered SELECT and hand the
' command to _Charge, which turns each row into a new item. GetQuickSignal polls the device
' synchronously. GetQuickSignalAsync sends the same request and lets RequestAsyncCallback parse
' the reply later, holding Lock True in between. QuickUpdate waits on each product's Lock, copies
' changed values into a DataSet of the whole table and pushes them back through a SqlDataAdapter
' with generated commands.
Imports System.Data.SqlClient
''' <summary>
''' Binary serialization copies the list items and the fields not marked NonSerialized. Marked
''' fields come back as Nothing, because field initializers do not run when an object is
''' deserialized.
''' </summary>
<Serializable>
Public Class C_dbFonctions
    Inherits List(Of C_dbFonction)

    ''' <summary>
    ''' Working copy of the Fonctions table, shared by QuickUpdate and _QuickUpdate. QuickUpdate
    ''' replaces it with a fresh DataSet on each call, while _QuickUpdate fills into whatever it
    ''' already holds.
    ''' </summary>
    Private DsFonctions As New DataSet
    <NonSerialized>
    Private AdFonctions As New SqlDataAdapter
    <NonSerialized>
    Private BdFonctions As New SqlCommandBuilder
    ''' <summary>
    ''' Product range given to GetQuickSignalAsync and read back by RequestAsyncCallback to choose
    ''' the reply layout. "g" and "n" are the only values acted on; any other value parses nothing.
    ''' </summary>
    Private _gamme As String
    ''' <summary>
    ''' Product whose MAC address RequestAsyncCallback copies into an access-point item in the "g"
    ''' case.
    ''' </summary>
    Private _dbProduit As C_dbProduit
    <NonSerialized>
    Private _target As SnmpSharpNet.UdpTarget
    <NonSerialized>
    Private _result As SnmpSharpNet.VbCollection
    ''' <summary>
    ''' Outcome of the last async request. Status stays True until a reply has been fully parsed,
    ''' and Description names the kind of failure.
    ''' </summary>
    Private _Erreur As New AllanorErreur.C_Erreur
    ''' <summary>
    ''' True while an async SNMP request of this collection is outstanding. GetQuickSignalAsync
    ''' raises it and RequestAsyncCallback lowers it.
    ''' </summary>
    Private _lock As Boolean
    ''' <summary>
    ''' Backing field for UpdateTable, raised only inside _Charge.
    ''' </summary>
    Private _bUpdateTable As Boolean = False

    ''' <summary>
    ''' QuickUpdate reads this on each product's Fonctions collection and waits until that
    ''' collection's async reply has been applied.
    ''' </summary>
    Public ReadOnly Property Lock As Boolean
        Get
            Return _lock
        End Get
    End Property
    ''' <summary>
    ''' True once the inner block of _Charge has caught a failure while reading ReseauID or IfIndex.
    ''' No code in this class sets it back to False.
    ''' </summary>
    Public ReadOnly Property UpdateTable As Boolean
        Get
            Return _bUpdateTable
        End Get
    End Property
    ''' <summary>
    ''' Loads every Fonctions row that has a matching element, product and group; the INNER JOINs
    ''' drop any row lacking one of them. Returns True only if at least one row was read, so an
    ''' empty table gives False and an empty list.
    ''' </summary>
    Public Function Charge() As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim sqlCmd As SqlCommand

        ' Clearing first means a failed or empty load leaves the list empty rather than holding
        ' the previous contents. The other Charge overloads do the same.
        Me.Clear()
        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            sSQL = "Select " &
                "Fonctions.*, " &
                "Elements.Label, " &
                "Elements.Status, " &
                "Produits.FirmwareName, " &
                "Produits.Description, " &
                "Produits.FirmwareExt, " &
                "Produits.bHashValide, " &
                "Produits.bNew, " &
                "Produits.bDetected, " &
                "Produits.CanSnmp, " &
                "Produits.bIpConflit, " &
                "Produits.Groupe, " &
                "Groupes.Libelle " &
                "FROM Fonctions " &
                "INNER JOIN Elements ON Fonctions.ElementID = Elements.UniqueID " &
                "INNER JOIN Produits ON Elements.ProduitID = Produits.UniqueID " &
                "INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId"
            sqlCmd = New SqlCommand(sSQL, Cnx)

            bResultat = _Charge(sqlCmd)

            Cnx.Close()

        End Using

        Return bResultat

    End Function
    ''' <summary>
    ''' Loads the functions of one product. The SELECT adds Produits.UniqueID after Fonctions.*, so
    ''' the result has two UniqueID columns. Reading "UniqueID" by name in _Charge returns the first
    ''' one, which is the function's own key.
    ''' </summary>
    Public Function Charge(ProduitID As String) As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim sqlCmd As SqlCommand

        Me.Clear()
        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            sSQL = "SELECT " &
                "Fonctions.*, " &
                "Elements.Label, " &
                "Elements.Status, " &
                "Produits.UniqueID, " &
                "Produits.FirmwareName, " &
                "Produits.Description, " &
                "Produits.FirmwareExt, " &
                "Produits.bHashValide, " &
                "Produits.bNew, " &
                "Produits.bDetected, " &
                "Produits.CanSnmp, " &
                "Produits.bIpConflit, " &
                "Produits.Groupe, " &
                "Groupes.Libelle " &
                "FROM Fonctions " &
                "INNER JOIN Elements ON Fonctions.ElementID = Elements.UniqueID " &
                "INNER JOIN Produits ON Elements.ProduitID = Produits.UniqueID " &
                "INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId " &
                "WHERE Fonctions.ProduitID = @ProduitID"
            sqlCmd = New SqlCommand(sSQL, Cnx)
            ' Only the name of the new SqlParameter reaches the command. AddWithValue sets the
            ' parameter type from the value, here a String.
            sqlCmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)

            bResultat = _Charge(sqlCmd)

            Cnx.Close()

        End Using

        Return bResultat

    End Function
    ''' <summary>
    ''' Loads the functions attached to one element, identified by its integer id.
    ''' </summary>
    Public Function Charge(ElementID As Integer) As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim sqlCmd As SqlCommand

        Me.Clear()
        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            sSQL = "SELECT " &
                   "Fonctions.*, " &
                   "Elements.Label, " &
                   "Elements.Status, " &
                   "Produits.FirmwareName, " &
                   "Produits.Description, " &
                   "Produits.FirmwareExt, " &
                   "Produits.bHashValide, " &
                   "Produits.bNew, " &
                   "Produits.bDetected, " &
                   "Produits.CanSnmp, " &
                   "Produits.bIpConflit, " &
                   "Produits.Groupe, " &
                   "Groupes.Libelle " &
                   "FROM Fonctions " &
                   "INNER JOIN Elements ON Fonctions.ElementID = Elements.UniqueID " &
                   "INNER JOIN Produits ON Elements.ProduitID = Produits.UniqueID " &
                   "INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId " &
                   "WHERE ElementID = @ElementID"
            sqlCmd = New SqlCommand(sSQL, Cnx)
            sqlCmd.Parameters.AddWithValue(New SqlParameter("@ElementID", SqlDbType.Int).ParameterName, ElementID)

            bResultat = _Charge(sqlCmd)

            Cnx.Close()

        End Using

        Return bResultat

    End Function
    ''' <summary>
    ''' Loads every function with the given role, across all products and networks.
    ''' </summary>
    Public Function Charge(Role As ProduitReseau.ProduitReseauGlobal.TypeRole) As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim sqlCmd As SqlCommand

        Me.Clear()
        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            sSQL = "SELECT " &
                   "Fonctions.*, " &
                   "Elements.Label, " &
                   "Elements.Status, " &
                   "Produits.FirmwareName, " &
                   "Produits.Description, " &
                   "Produits.FirmwareExt, " &
                   "Produits.bHashValide, " &
                   "Produits.bNew, " &
                   "Produits.bDetected, " &
                   "Produits.CanSnmp, " &
                   "Produits.bIpConflit, " &
                   "Produits.Groupe, " &
                   "Groupes.Libelle " &
                   "FROM Fonctions " &
                   "INNER JOIN Elements ON Fonctions.elementID = Elements.UniqueID " &
                   "INNER JOIN Produits ON Elements.ProduitID = Produits.UniqueID " &
                   "INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId " &
                   "WHERE Fonctions.Role = @Role"
            sqlCmd = New SqlCommand(sSQL, Cnx)
            ' The enum is passed as its integer value, the same form _Charge reads back into Role.
            sqlCmd.Parameters.AddWithValue(New SqlParameter("@Role", SqlDbType.Int).ParameterName, CInt(Role))

            bResultat = _Charge(sqlCmd)

            Cnx.Close()

        End Using

        Return bResultat

    End Function
    ''' <summary>
    ''' Loads the functions of one product that belong to one network; both conditions must hold.
    ''' Like Charge(ProduitID), it also selects Produits.UniqueID, and _Charge still gets the
    ''' function's key because Fonctions.* comes first.
    ''' </summary>
    Public Function Charge(ProduitID As String, ReseauID As Integer) As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim sqlCmd As SqlCommand

        Me.Clear()
        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            sSQL = "SELECT " &
                   "Fonctions.*, " &
                   "Elements.Label, " &
                   "Elements.Status, " &
                   "Produits.UniqueID, " &
                   "Produits.FirmwareName, " &
                   "Produits.Description, " &
                   "Produits.FirmwareExt, " &
                   "Produits.bHashValide, " &
                   "Produits.bNew, " &
                   "Produits.bDetected, " &
                   "Produits.CanSnmp, " &
                   "Produits.bIpConflit, " &
                   "Produits.Groupe, " &
                   "Groupes.Libelle " &
                   "FROM Fonctions " &
                   "INNER JOIN Elements ON Fonctions.ElementID = Elements.UniqueID " &
                   "INNER JOIN Produits ON Elements.ProduitID = Produits.UniqueID " &
                   "INNER JOIN Groupes ON Produits.Groupe = Groupes.UniqueId " &
                   "WHERE Fonctions.ProduitID = @ProduitID AND Fonctions.ReseauID = @ReseauID"
            sqlCmd = New SqlCommand(sSQL, Cnx)
            sqlCmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, ProduitID)
            sqlCmd.Parameters.AddWithValue(New SqlParameter("@ReseauID", SqlDbType.Int).ParameterName, ReseauID)

            bResultat = _Charge(sqlCmd)

            Cnx.Close()

        End Using

        Return bResultat

    End Function
    ''' <summary>
    ''' Writes the current link and signal values of several products back to the database in one
    ''' adapter update. The values come from each product's own Fonctions collection, not from this
    ''' one. This collection is cleared and only supplies DsFonctions and AdFonctions. Errors are
    ''' written to the console, and the result is True in every case.
    ''' </summary>
    Public Function QuickUpdate(LesProduitID As C_dbProduits, SnmpTimeOut As Integer, SnmpRetry As Integer) As Boolean
        Dim row() As DataRow
        Dim myRow As DataRow
        Dim count As Integer
        Dim stp As New Stopwatch
        Dim tLock As Integer

        ' Longest wait for one product's pending async reply: the SNMP timeout times the number of
        ' attempts. For example, 1000 ms with 2 retries gives 1000 * (2 + 1) = 3000 ms.
        tLock = SnmpTimeOut * (SnmpRetry + 1)
        Me.Clear()

        Try
            DsFonctions = New DataSet("Fonctions")
            ' Loads the whole Fonctions table. The adapter opens the new connection for Fill and
            ' Update and closes it again afterwards.
            AdFonctions = New SqlDataAdapter(New SqlCommand("SELECT * FROM Fonctions", New SqlConnection(DalGlobal.MaConnectionString)))
            ' AddWithKey brings in the primary key, which SqlCommandBuilder needs to build the
            ' UPDATE statement and which the row lookup below relies on.
            AdFonctions.MissingSchemaAction = MissingSchemaAction.AddWithKey
            AdFonctions.Fill(DsFonctions, "Fonctions")

            ' Products are handled one after another, so the total wait can reach tLock for each
            ' product that stays locked.
            For Each dbProduit In LesProduitID
                stp.Reset()
                stp.Start()
                ' The loop body runs before the test, so each product costs at least one 5 ms
                ' sleep even when it is not locked. The loop then polls every 5 ms until the reply
                ' is in or tLock has passed.
                Do
                    System.Threading.Thread.Sleep(5)
                Loop Until dbProduit.Fonctions.Lock = False Or stp.ElapsedMilliseconds >= tLock

                ' A product still locked after tLock is skipped, and its rows keep their stored
                ' values.
                If dbProduit.Fonctions.Lock Then
                    Console.WriteLine("Fonctions lock")
                Else
                    For Each dbFonction In dbProduit.Fonctions
                        ' Localise la Fonction en cours
                        row = DsFonctions.Tables("Fonctions").Select("UniqueID='" & dbFonction.UniqueID & "'")
                        If row.Length > 0 Then
                            myRow = row(0)
                            ' Met à jour les valeurs
                            If dbFonction.StateConnected <> CType(IIf(Convert.IsDBNull(myRow("Connected")), False, myRow("Connected")), Boolean) Then
                                myRow("Connected") = dbFonction.StateConnected
                            End If
                            If dbFonction.BSSID <> CType(IIf(Convert.IsDBNull(myRow("BSSID")), String.Empty, myRow("BSSID")), String) Then myRow("BSSID") = dbFonction.BSSID
                            If dbFonction.Association <> CType(IIf(Convert.IsDBNull(myRow("Association")), 0, myRow("Association")), Integer) Then myRow("Association") = dbFonction.Association
                            If dbFonction.SSID <> CType(IIf(Convert.IsDBNull(myRow("SSID")), String.Empty, myRow("SSID")), String) Then myRow("SSID") = dbFonction.SSID
                            If dbFonction.Canal <> CType(IIf(Convert.IsDBNull(myRow("Canal")), 0, myRow("Canal")), Integer) Then myRow("Canal") = dbFonction.Canal
                            If dbFonction.Securite <> CType(IIf(Convert.IsDBNull(myRow("Securite")), 0, myRow("Securite")), Integer) Then myRow("Securite") = dbFonction.Securite
                            ' When the link is down, the signal is set to -100 dBm and 0 percent
                            ' instead of keeping the last reading.
                            If dbFonction.StateConnected Then
                                If dbFonction.SignaldBm <> CType(IIf(Convert.IsDBNull(myRow("SignaldBm")), 0, myRow("SignaldBm")), Integer) Then myRow("SignaldBm") = dbFonction.SignaldBm
                                If dbFonction.SignalPrct <> CType(IIf(Convert.IsDBNull(myRow("SignalPrct")), 0, myRow("SignalPrct")), Integer) Then myRow("SignalPrct") = dbFonction.SignalPrct
                            Else
                                myRow("SignaldBm") = -100
                                myRow("SignalPrct") = 0
                            End If
                        End If
                    Next
                End If
            Next

            ' Built after the edits but before Update. It derives the UPDATE statement from the
            ' adapter's SELECT and the key.
            BdFonctions = New SqlCommandBuilder(AdFonctions)
            ' Update sends one statement per modified row and returns how many rows it changed.
            ' That count is only printed.
            count = AdFonctions.Update(DsFonctions, "Fonctions")

            Console.WriteLine("Fonctions maj = " & count.ToString)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Deletes every row of the Fonctions table. SQL and other exceptions are swallowed, which
    ''' leaves the result False.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim SqlCmd As SqlCommand

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            sSQL = "DELETE FROM " & "Fonctions"
            SqlCmd = New SqlCommand(sSQL, Cnx)

            Try
                ' The outcome is whatever DalGlobal.MaBaseSQL.ExecuteNonQuery reports, converted
                ' to Boolean.
                bResultat = DalGlobal.MaBaseSQL.ExecuteNonQuery(SqlCmd)
            Catch ex As SqlException

            Catch ex As Exception

            End Try

            Cnx.Close()
        End Using


        Return bResultat

    End Function
    ''' <summary>
    ''' Deletes the functions of one product. An empty id deletes nothing and returns False.
    ''' </summary>
    Public Function Delete(ProduitID As String) As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim SqlCmd As SqlCommand

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            ' Vérifie que l'identifiant du produit n'est pas vide
            If ProduitID <> String.Empty Then

                sSQL = "DELETE FROM Fonctions " &
                       "WHERE ProduitID = @ProduitID"
                SqlCmd = New SqlCommand(sSQL, Cnx)
                ' As in Charge(ProduitID), only the name of this SqlParameter is used. The String
                ' value decides the parameter type.
                SqlCmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProduitID)

                Try
                    bResultat = DalGlobal.MaBaseSQL.ExecuteNonQuery(SqlCmd)
                Catch ex As SqlException

                Catch ex As Exception

                End Try

            End If
            Cnx.Close()
        End Using


        Return bResultat

    End Function
    ''' <summary>
    ''' Deletes the functions of one element. For an Integer, Nothing is 0, so the guard rejects
    ''' only 0; a negative id still runs the DELETE.
    ''' </summary>
    Public Function Delete(ElementID As Integer) As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim SqlCmd As SqlCommand

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            ' Vérifie que l'identifiant de l'élément n'est pas vide
            If ElementID <> Nothing Then

                sSQL = "DELETE FROM Fonctions " &
                       "WHERE ElementID = @ElementID"
                SqlCmd = New SqlCommand(sSQL, Cnx)
                SqlCmd.Parameters.AddWithValue(New SqlParameter("@ElementID", SqlDbType.Int).ParameterName, ElementID)

                Try
                    bResultat = DalGlobal.MaBaseSQL.ExecuteNonQuery(SqlCmd)
                Catch ex As SqlException

                Catch ex As Exception

                End Try

            End If
            Cnx.Close()
        End Using

        Return bResultat

    End Function
    ''' <summary>
    ''' Deletes the single function at IndexFct of one element. Both values must be above zero, so
    ''' ElementID 5 with IndexFct 0 deletes nothing and returns False.
    ''' </summary>
    Public Function Delete(ElementID As Integer, IndexFct As Integer) As Boolean
        Dim bResultat As Boolean = False
        Dim sSQL As String
        Dim SqlCmd As SqlCommand

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            ' Vérifie que les identifiants ne sont pas vides
            If ElementID > 0 And IndexFct > 0 Then

                sSQL = "DELETE FROM Fonctions " &
                       "WHERE ElementID = @ElementID AND IndexFct = @IndexFct"
                SqlCmd = New SqlCommand(sSQL, Cnx)
                SqlCmd.Parameters.AddWithValue(New SqlParameter("@ElementID", SqlDbType.Int).ParameterName, ElementID)
                SqlCmd.Parameters.AddWithValue(New SqlParameter("@IndexFct", SqlDbType.Int).ParameterName, IndexFct)

                Try
                    bResultat = DalGlobal.MaBaseSQL.ExecuteNonQuery(SqlCmd)
                Catch ex As SqlException

                Catch ex As Exception

                End Try

            End If
            Cnx.Close()
        End Using

        Return bResultat

    End Function

    ''' <summary>
    ''' Saves each item through its own Sauve, keyed by its UniqueID, in list order. The first
    ''' exception stops the loop and returns False, and the items before it are already saved.
    ''' </summary>
    Public Function Sauve() As Boolean
        Try
            For Each dbFonction In Me
                dbFonction.Sauve(dbFonction.UniqueID)
            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Reads the current link and signal values of this collection's functions from one device in a
    ''' single SNMP GET and stores them in the items. The request goes to dbProduit.IpAddress with
    ''' the read community of UnSnmp. Every exception is swallowed, and the target is closed in
    ''' Finally.
    ''' </summary>
    Public Function GetQuickSignal(UnSnmp As Snmp.C_Snmp,
                                   VersionSnmp As Integer,
                                   SnmpTimeOut As Integer,
                                   SnmpRetry As Integer,
                                   host As String,
                                   Gamme As String,
                                   dbProduit As C_dbProduit) As Integer
        Dim Community As SnmpSharpNet.OctetString
        Dim AgentParam As SnmpSharpNet.AgentParameters
        Dim target As SnmpSharpNet.UdpTarget = Nothing
        Dim Reponse As SnmpSharpNet.VbCollection
        Dim Erreur As New AllanorErreur.C_Erreur
        Dim UnPdu As SnmpSharpNet.Pdu
        Dim dbFonction As C_dbFonction
        Dim count2 As Integer = 0

        Try

            ' Prepare Community value
            Community = New SnmpSharpNet.OctetString(UnSnmp.Comunity_Read)

            ' Prepare target
            AgentParam = New SnmpSharpNet.AgentParameters(Community)
            ' The version is fixed to v2c, which matches the cast of the reply to SnmpV2Packet
            ' below.
            AgentParam.Version = SnmpSharpNet.SnmpVersion.Ver2
            ' Prepare target
            target = New SnmpSharpNet.UdpTarget(Net.IPAddress.Parse(dbProduit.IpAddress))
            ' Timeout and Retry bound how long Request blocks: up to SnmpTimeOut for each of the
            ' SnmpRetry + 1 attempts.
            target.Timeout = SnmpTimeOut
            target.Retry = SnmpRetry

            ' Create Pdu and add query elements
            UnPdu = New SnmpSharpNet.Pdu(SnmpSharpNet.PduType.Get)

            ' Definit les requêtes SNMP
            Select Case Gamme
                ' In range "g" only the first item is queried, so the list must hold at least one
                ' function. An empty list throws here, and the exception is swallowed.
                Case "g"
                    dbFonction = Me(0)
                    ' Access-point roles ask for one value and client roles ask for four. The
                    ' parse below reads the reply by these same positions.
                    Select Case dbFonction.Role
                        Case ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPoint, ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPointIsolated, ProduitReseau.ProduitReseauGlobal.TypeRole.Mesh
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_CLIENT_COUNT) ' Number of stations
                        Case ProduitReseau.ProduitReseauGlobal.TypeRole.AdHoc, ProduitReseau.ProduitReseauGlobal.TypeRole.Repeater, ProduitReseau.ProduitReseauGlobal.TypeRole.InfraClient
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_WLAN_STATE) ' Read state
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_SIGNAL_DBM) ' Signal dBm
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_SIGNAL_POURCENT) ' Quality
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_BSSID) ' Wifi client MAC address
                    End Select
                ' In range "n" each function adds its own OIDs, suffixed with its Index. For Index
                ' 2, OID_WLAN_TABLE_SSID is followed by ".2". A role outside both lists adds
                ' nothing.
                Case "n"
                    ' Access-point roles add 3 OIDs and client roles add 7. For the items
                    ' [AccessPoint, InfraClient] the request carries 10 bindings: 0-2 for the
                    ' first item and 3-9 for the second.
                    For Each dbFonction In Me
                        Select Case dbFonction.Role
                            Case ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPoint, ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPointIsolated, ProduitReseau.ProduitReseauGlobal.TypeRole.Mesh
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_CHANNEL & "." & dbFonction.Index.ToString) ' Canal
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_NPEERS & "." & dbFonction.Index.ToString) ' Number of stations
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_BSSID & "." & dbFonction.Index.ToString) ' MAC address
                            Case ProduitReseau.ProduitReseauGlobal.TypeRole.AdHoc, ProduitReseau.ProduitReseauGlobal.TypeRole.Repeater, ProduitReseau.ProduitReseauGlobal.TypeRole.InfraClient
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_SSID & "." & dbFonction.Index.ToString) ' SSID
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_CHANNEL & "." & dbFonction.Index.ToString) ' Canal
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_SECURITY & "." & dbFonction.Index.ToString) ' Sécurité
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_QUALITY & "." & dbFonction.Index.ToString) ' Quality
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_BSSID & "." & dbFonction.Index.ToString) ' Wifi client MAC address
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_STATE & "." & dbFonction.Index.ToString) ' Read state
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_BEACON_SIGNAL & "." & dbFonction.Index.ToString) ' Signal dBm
                        End Select
                    Next
            End Select

            ' Execute the command synchronously
            Dim v As SnmpSharpNet.SnmpV2Packet = CType(target.Request(UnPdu, AgentParam), SnmpSharpNet.SnmpV2Packet)
            ' If result is null then agent didn't reply or we couldn't parse the reply.
            If v IsNot Nothing Then
                ' ErrorStatus other then 0 is an error returned by the Agent - see SnmpConstants for error definitions
                If v.Pdu.ErrorStatus <> 0 Then
                    ' agent reported an error with the request
                    Erreur.Status = True
                    ' An agent-side error leaves every item unchanged. Its status and index go
                    ' into the local Erreur.
                    Erreur.Description = String.Format("Error in SNMP reply. Error {0} index {1}", v.Pdu.ErrorStatus, v.Pdu.ErrorIndex)
                Else
                    ' Reply variables are returned in the same order as they were added to the VbList collection
                    Reponse = v.Pdu.VbList
                    Select Case Gamme
                        Case "g"
                            dbFonction = Me(0)
                            Select Case dbFonction.Role
                                Case ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPoint, ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPointIsolated, ProduitReseau.ProduitReseauGlobal.TypeRole.Mesh
                                    ' A value whose text contains "SNMP" is skipped, and the item
                                    ' keeps its previous value. Any other text is converted to the
                                    ' property's type on assignment; text that cannot convert
                                    ' throws, which ends the parse there.
                                    If Reponse(0).Value.ToString.Contains("SNMP") = False Then dbFonction.Association = Reponse(0).Value.ToString ' Number of stations
                                    ' An access point reports its own MAC as BSSID, taken from the
                                    ' product record rather than from the reply.
                                    dbFonction.BSSID = dbProduit.MacAddress ' MAC address
                                Case ProduitReseau.ProduitReseauGlobal.TypeRole.AdHoc, ProduitReseau.ProduitReseauGlobal.TypeRole.Repeater, ProduitReseau.ProduitReseauGlobal.TypeRole.InfraClient
                                    If Reponse(0).Value.ToString.Contains("SNMP") = False Then
                                        ' In this range the state counts as connected only when it
                                        ' equals 1. Any other number means not connected.
                                        If CInt(Reponse(0).Value.ToString) = 1 Then
                                            dbFonction.StateConnected = True
                                        Else
                                            dbFonction.StateConnected = False
                                        End If
                                    End If

                                    If Reponse(1).Value.ToString.Contains("SNMP") = False Then dbFonction.SignaldBm = Reponse(1).Value.ToString
                                    If Reponse(2).Value.ToString.Contains("SNMP") = False Then dbFonction.SignalPrct = Reponse(2).Value.ToString
                                    ' Spaces in the returned MAC text become colons, so "aa bb cc"
                                    ' becomes "aa:bb:cc".
                                    If Reponse(3).Value.ToString.Contains("SNMP") = False Then dbFonction.BSSID = Reponse(3).Value.ToString.Replace(" ", ":")
                            End Select
                        Case "n"
                            ' Prise en compte du reseau
                            count2 = 0
                            For Each dbFonction In Me
                                Select Case dbFonction.Role
                                    Case ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPoint, ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPointIsolated, ProduitReseau.ProduitReseauGlobal.TypeRole.Mesh
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.Canal = Reponse(count2).Value.ToString ' Canal
                                        count2 = count2 + 1
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.Association = Reponse(count2).Value.ToString ' Number of stations
                                        count2 = count2 + 1
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.BSSID = Reponse(count2).Value.ToString.Replace(" ", ":") ' MAC address
                                        count2 = count2 + 1
                                    Case ProduitReseau.ProduitReseauGlobal.TypeRole.AdHoc, ProduitReseau.ProduitReseauGlobal.TypeRole.Repeater, ProduitReseau.ProduitReseauGlobal.TypeRole.InfraClient
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.SSID = Reponse(count2).Value.ToString ' SSID
                                        count2 = count2 + 1
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.Canal = Reponse(count2).Value.ToString ' Canal
                                        count2 = count2 + 1
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.Securite = Reponse(count2).Value.ToString ' Sécurité
                                        count2 = count2 + 1
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.SignalPrct = Reponse(count2).Value.ToString ' Quality
                                        count2 = count2 + 1
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.BSSID = Reponse(count2).Value.ToString.Replace(" ", ":") ' Wifi client MAC address
                                        count2 = count2 + 1
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then ' Read state
                                            ' In range "n" the state counts as connected only when
                                            ' it equals 9.
                                            If CInt(Reponse(count2).Value.ToString) = 9 Then
                                                dbFonction.StateConnected = True
                                            Else
                                                dbFonction.StateConnected = False
                                            End If
                                        End If
                                        count2 = count2 + 1
                                        If Reponse(count2).Value.ToString.Contains("SNMP") = False Then dbFonction.SignaldBm = Reponse(count2).Value.ToString ' Signal dBm
                                        count2 = count2 + 1
                                End Select
                            Next
                    End Select
                End If
            End If

        Catch ex As Exception
        Finally
            ' The target is closed on every path, including a reply that failed to parse.
            If target IsNot Nothing Then target.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends the same SNMP GET as GetQuickSignal without waiting, and RequestAsyncCallback parses
    ''' the reply. The range, product and target are kept in fields for the callback, so only one
    ''' request per collection can be handled correctly at a time. Exceptions raised before sending
    ''' are swallowed.
    ''' </summary>
    Public Function GetQuickSignalAsync(UnSnmp As Snmp.C_Snmp,
                                        VersionSnmp As Integer,
                                        SnmpTimeOut As Integer,
                                        SnmpRetry As Integer,
                                        host As String,
                                        Gamme As String,
                                        dbProduit As C_dbProduit) As Integer
        Dim Community As SnmpSharpNet.OctetString
        Dim AgentParam As SnmpSharpNet.AgentParameters
        Dim Erreur As New AllanorErreur.C_Erreur
        Dim dbFonction As C_dbFonction
        Dim UnPdu As SnmpSharpNet.Pdu
        Dim Target As SnmpSharpNet.UdpTarget

        Try
            ' RequestAsyncCallback reads _gamme and _dbProduit when the reply arrives, not at send
            ' time.
            _gamme = Gamme
            _dbProduit = dbProduit

            ' Prepare Community value
            Community = New SnmpSharpNet.OctetString(UnSnmp.Comunity_Read)

            ' Prepare target
            AgentParam = New SnmpSharpNet.AgentParameters(Community)
            AgentParam.Version = SnmpSharpNet.SnmpVersion.Ver2
            ' Prepare target
            Target = New SnmpSharpNet.UdpTarget(Net.IPAddress.Parse(dbProduit.IpAddress))
            ' Kept in _target so the callback can close and dispose it; this method never closes
            ' it itself.
            _target = Target
            Target.Timeout = SnmpTimeOut
            Target.Retry = SnmpRetry

            ' Create Pdu and add query elements
            UnPdu = New SnmpSharpNet.Pdu(SnmpSharpNet.PduType.Get)

            ' Definit les requêtes SNMP
            Select Case Gamme
                Case "g"
                    ' An empty list throws here, and nothing is sent.
                    dbFonction = Me(0)
                    Select Case dbFonction.Role
                        Case ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPoint, ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPointIsolated, ProduitReseau.ProduitReseauGlobal.TypeRole.Mesh
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_CLIENT_COUNT) ' Number of stations
                        Case ProduitReseau.ProduitReseauGlobal.TypeRole.AdHoc, ProduitReseau.ProduitReseauGlobal.TypeRole.Repeater, ProduitReseau.ProduitReseauGlobal.TypeRole.InfraClient
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_WLAN_STATE) ' Read state
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_SIGNAL_DBM) ' Signal dBm
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_SIGNAL_POURCENT) ' Quality
                            UnPdu.VbList.Add(Snmp.C_Snmp.OID_G_WIFI_BSSID) ' Wifi client MAC address
                    End Select
                Case "n"
                    ' The OID order built here must match the order in which RequestAsyncCallback
                    ' consumes bindings with count2.
                    For Each dbFonction In Me
                        Select Case dbFonction.Role
                            Case ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPoint, ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPointIsolated, ProduitReseau.ProduitReseauGlobal.TypeRole.Mesh
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_CHANNEL & "." & dbFonction.Index.ToString) ' Canal
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_NPEERS & "." & dbFonction.Index.ToString) ' Number of stations
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_BSSID & "." & dbFonction.Index.ToString) ' MAC address
                            Case ProduitReseau.ProduitReseauGlobal.TypeRole.AdHoc, ProduitReseau.ProduitReseauGlobal.TypeRole.Repeater, ProduitReseau.ProduitReseauGlobal.TypeRole.InfraClient
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_SSID & "." & dbFonction.Index.ToString) ' SSID
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_CHANNEL & "." & dbFonction.Index.ToString) ' Canal
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_SECURITY & "." & dbFonction.Index.ToString) ' Sécurité
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_QUALITY & "." & dbFonction.Index.ToString) ' Quality
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_BSSID & "." & dbFonction.Index.ToString) ' Wifi client MAC address
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_STATE & "." & dbFonction.Index.ToString) ' Read state
                                UnPdu.VbList.Add(Snmp.C_Snmp.OID_WLAN_TABLE_BEACON_SIGNAL & "." & dbFonction.Index.ToString) ' Signal dBm
                        End Select

                    Next
            End Select

            ' RequestAsync the command asyncronously, with callback
            ' Lock stays True until RequestAsyncCallback runs, and QuickUpdate polls it before
            ' writing this collection's values. It is raised before the request, since the
            ' callback may end first. If anything above throws, no request is sent and Lock
            ' keeps its previous value.
            _lock = True
            Target.RequestAsync(UnPdu, AgentParam, AddressOf RequestAsyncCallback)

        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Runs when the async request ends. It applies the reply to the items with the same positions
    ''' and rules as GetQuickSignal, using _gamme and _dbProduit saved at send time. Only a fully
    ''' parsed reply clears _Erreur.Status, and each other outcome listed below sets its own
    ''' Description.
    ''' </summary>
    Private Sub RequestAsyncCallback(ByVal result As SnmpSharpNet.AsyncRequestResult, ByVal packet As SnmpSharpNet.SnmpPacket)
        Dim count2 As Integer = 0

        ' Failure is assumed up front and cleared only at the end of a full parse, so any early
        ' exit or exception leaves Status True.
        _Erreur.Status = True
        _Erreur.Description = ""
        Try
            Select Case result
                ' If result is AsyncSuccess then there is a packet to process
                Case SnmpSharpNet.AsyncRequestResult.NoError
                    If packet IsNot Nothing Then
                        Dim response As SnmpSharpNet.Pdu = packet.Pdu
                        If result <> SnmpSharpNet.AsyncRequestResult.NoError Then
                            ' agent reported an error with the request
                        Else
                            ' Reply variables are returned in the same order as they were added
                            '  to the VbList collection
                            _result = response.VbList

                            Select Case _gamme
                                Case "g"
                                    ' As in GetQuickSignal, range "g" uses only the first item and
                                    ' reads positions 0 to 3 of the reply.
                                    Dim maFct As C_dbFonction = Me(0)
                                    Select Case maFct.Role
                                        Case ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPoint, ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPointIsolated, ProduitReseau.ProduitReseauGlobal.TypeRole.Mesh
                                            If _result(0).Value.ToString.Contains("SNMP") = False Then maFct.Association = _result(0).Value.ToString ' Number of stations
                                            maFct.BSSID = _dbProduit.MacAddress ' MAC address
                                        Case ProduitReseau.ProduitReseauGlobal.TypeRole.AdHoc, ProduitReseau.ProduitReseauGlobal.TypeRole.Repeater, ProduitReseau.ProduitReseauGlobal.TypeRole.InfraClient
                                            If _result(0).Value.ToString.Contains("SNMP") = False Then ' Read state
                                                If CInt(_result(0).Value.ToString) = 1 Then
                                                    maFct.StateConnected = True
                                                Else
                                                    maFct.StateConnected = False
                                                End If
                                            End If

                                            If _result(1).Value.ToString.Contains("SNMP") = False Then maFct.SignaldBm = _result(1).Value.ToString
                                            If _result(2).Value.ToString.Contains("SNMP") = False Then maFct.SignalPrct = _result(2).Value.ToString
                                            If _result(3).Value.ToString.Contains("SNMP") = False Then maFct.BSSID = _result(3).Value.ToString.Replace(" ", ":") ' Wifi client MAC address
                                    End Select
                                Case "n"
                                    ' Prise en compte du reseau
                                    count2 = 0
                                    ' count2 must advance by 3 for access-point roles and by 7 for
                                    ' client roles. This matches the OIDs added per item in
                                    ' GetQuickSignalAsync.
                                    For Each maFct As C_dbFonction In Me
                                        Select Case maFct.Role
                                            Case ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPoint, ProduitReseau.ProduitReseauGlobal.TypeRole.AccessPointIsolated, ProduitReseau.ProduitReseauGlobal.TypeRole.Mesh
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.Canal = _result(count2).Value.ToString ' Canal
                                                count2 = count2 + 1
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.Association = _result(count2).Value.ToString ' Number of stations
                                                count2 = count2 + 1
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.BSSID = _result(count2).Value.ToString.Replace(" ", ":") ' MAC address
                                                count2 = count2 + 1
                                            Case ProduitReseau.ProduitReseauGlobal.TypeRole.AdHoc, ProduitReseau.ProduitReseauGlobal.TypeRole.Repeater, ProduitReseau.ProduitReseauGlobal.TypeRole.InfraClient
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.SSID = _result(count2).Value.ToString ' SSID
                                                count2 = count2 + 1
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.Canal = _result(count2).Value.ToString ' Canal
                                                count2 = count2 + 1
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.Securite = _result(count2).Value.ToString ' Sécurité
                                                count2 = count2 + 1
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.SignalPrct = _result(count2).Value.ToString ' Quality
                                                count2 = count2 + 1
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.BSSID = _result(count2).Value.ToString.Replace(" ", ":") ' Wifi client MAC address
                                                count2 = count2 + 1
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then ' Read state
                                                    ' Connected only when the state equals 9, as in
                                                    ' GetQuickSignal.
                                                    If CInt(_result(count2).Value.ToString) = 9 Then
                                                        maFct.StateConnected = True
                                                    Else
                                                        maFct.StateConnected = False
                                                    End If
                                                End If
                                                count2 = count2 + 1
                                                If _result(count2).Value.ToString.Contains("SNMP") = False Then maFct.SignaldBm = _result(count2).Value.ToString ' Signal dBm
                                                count2 = count2 + 1
                                        End Select
                                    Next
                            End Select

                            ' Reached only if every binding was applied without an exception.
                            _Erreur.Status = False

                        End If
                    End If

                    ' The target is closed and disposed after the NoError and Timeout outcomes.
                    ' The other cases leave it as it is.
                    If _target IsNot Nothing Then
                        _target.Close()
                        ' Dispose of the target to free resources.
                        _target.Dispose()
                    End If
                ' Terminated changes nothing, so Description stays empty and Status stays True.
                Case SnmpSharpNet.AsyncRequestResult.Terminated
                Case SnmpSharpNet.AsyncRequestResult.AuthenticationError
                    _Erreur.Description = "Authentication error"
                Case SnmpSharpNet.AsyncRequestResult.Timeout
                    _Erreur.Description = "Timeout"
                    If _target IsNot Nothing Then
                        _target.Close()
                        ' Dispose of the target to free resources.
                        _target.Dispose()
                    End If
                Case SnmpSharpNet.AsyncRequestResult.NoDataReceived
                    _Erreur.Description = "No data received"
                Case SnmpSharpNet.AsyncRequestResult.PrivacyError
                    _Erreur.Description = "Privacy error"
                Case SnmpSharpNet.AsyncRequestResult.SocketSendError, SnmpSharpNet.AsyncRequestResult.SocketReceiveError
                    _Erreur.Description = "Socket error"
                Case Else
                    _Erreur.Description = ""
            End Select

        Catch ex As Exception
            ' A parse failure prints Description. For a NoError reply, Description is still empty
            ' at this point.
            Console.WriteLine(_Erreur.Description)
        End Try
        ' The lock is released on every outcome, but only once the reply is parsed, so QuickUpdate
        ' neither waits in vain nor writes half-updated values.
        _lock = False

    End Sub


    ''' <summary>
    ''' Shadows List.Contains by matching ProduitID text rather than the item itself. It returns
    ''' True at the first function of that product and False for an empty list.
    ''' </summary>
    Public Shadows Function Contains(ProductID As String) As Boolean
        ' Vérifie si l'objet est présent dans la collection
        Try
            For Each MyObj As C_dbFonction In Me
                If MyObj.ProduitID = ProductID Then Return True
            Next
        Catch ex As Exception
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Reads every row of Cmd into new items appended to the list. It returns True only after at
    ''' least one row has been read and the reader closed. No reader, an error flagged by
    ''' DalGlobal.MaBaseSQL or no rows give False. Exceptions are swallowed, so a failure part-way
    ''' keeps the items already added and returns False.
    ''' </summary>
    Private Function _Charge(Cmd As SqlCommand) As Boolean
        Dim bResultat As Boolean = False
        Try
            Dim dbReader As SqlDataReader
            Dim dbFonction As C_dbFonction

            dbReader = DalGlobal.MaBaseSQL.GetDataReader(Cmd, CommandBehavior.Default)
            If dbReader IsNot Nothing Then
                If DalGlobal.MaBaseSQL.Erreur.Status = False Then
                    If dbReader.HasRows Then
                        While dbReader.Read
                            dbFonction = New C_dbFonction

                            ' Each NULL column becomes a default of 0, False or an empty string.
                            ' IIf evaluates both branches, so the column is read either way before
                            ' the default is chosen.
                            dbFonction.UniqueID = CType(IIf(Convert.IsDBNull(dbReader("UniqueID")), 0, dbReader("UniqueID")), Integer)
                            dbFonction.ProduitID = CType(IIf(Convert.IsDBNull(dbReader("ProduitID")), String.Empty, dbReader("ProduitID")), String)
                            dbFonction.ElementID = CType(IIf(Convert.IsDBNull(dbReader("ElementID")), 0, dbReader("ElementID")), Integer)
                            dbFonction.ElementName = CType(IIf(Convert.IsDBNull(dbReader("Label")), String.Empty, dbReader("Label")), String)
                            dbFonction.ElementStatus = CType(IIf(Convert.IsDBNull(dbReader("Status")), 0, dbReader("Status")), Integer)
                            dbFonction.Index = CType(IIf(Convert.IsDBNull(dbReader("IndexFct")), 0, dbReader("IndexFct")), Integer)
                            dbFonction.Gamme = CType(IIf(Convert.IsDBNull(dbReader("Gamme")), String.Empty, dbReader("Gamme")), String)
                            ' Role is stored as its integer value, the same form that the Role
                            ' filter in Charge passes.
                            dbFonction.Role = CType(IIf(Convert.IsDBNull(dbReader("Role")), 0, dbReader("Role")), Integer)
                            dbFonction.SSID = CType(IIf(Convert.IsDBNull(dbReader("SSID")), String.Empty, dbReader("SSID")), String)
                            dbFonction.BSSID = CType(IIf(Convert.IsDBNull(dbReader("BSSID")), String.Empty, dbReader("BSSID")), String)
                            dbFonction.Canal = CType(IIf(Convert.IsDBNull(dbReader("Canal")), 0, dbReader("Canal")), Integer)
                            dbFonction.CanalAuto = CType(IIf(Convert.IsDBNull(dbReader("CanalAuto")), False, dbReader("CanalAuto")), Boolean)
                            dbFonction.Securite = CType(IIf(Convert.IsDBNull(dbReader("Securite")), 0, dbReader("Securite")), Integer)
                            dbFonction.Band = CType(IIf(Convert.IsDBNull(dbReader("Bande")), 0, dbReader("Bande")), Integer)
                            dbFonction.Association = CType(IIf(Convert.IsDBNull(dbReader("Association")), 0, dbReader("Association")), Integer)
                            dbFonction.SignaldBm = CType(IIf(Convert.IsDBNull(dbReader("SignaldBm")), 0, dbReader("SignaldBm")), Integer)
                            dbFonction.SignalPrct = CType(IIf(Convert.IsDBNull(dbReader("SignalPrct")), 0, dbReader("SignalPrct")), Integer)
                            dbFonction.ReseauID = CType(IIf(Convert.IsDBNull(dbReader("ReseauID")), 0, dbReader("ReseauID")), Integer)
                            dbFonction.ifIndex = CType(IIf(Convert.IsDBNull(dbReader("IfIndex")), 0, dbReader("IfIndex")), Integer)
                            dbFonction.bIsolating = CType(IIf(Convert.IsDBNull(dbReader("Isolating")), False, dbReader("Isolating")), Boolean)
                            dbFonction.StateConnected = CType(IIf(Convert.IsDBNull(dbReader("Connected")), False, dbReader("Connected")), Boolean)
                            dbFonction.ProductName = CType(IIf(Convert.IsDBNull(dbReader("FirmwareName")), String.Empty, dbReader("FirmwareName")), String)
                            dbFonction.ProductDescription = CType(IIf(Convert.IsDBNull(dbReader("Description")), String.Empty, dbReader("Description")), String)
                            dbFonction.FirmwareExt = CType(IIf(Convert.IsDBNull(dbReader("FirmwareExt")), String.Empty, dbReader("FirmwareExt")), String)
                            dbFonction.bHashValide = CType(IIf(Convert.IsDBNull(dbReader("bHashValide")), False, dbReader("bHashValide")), Boolean)
                            dbFonction.bNew = CType(IIf(Convert.IsDBNull(dbReader("bNew")), False, dbReader("bNew")), Boolean)
                            dbFonction.bDetected = CType(IIf(Convert.IsDBNull(dbReader("bDetected")), False, dbReader("bDetected")), Boolean)
                            dbFonction.bIpconflit = CType(IIf(Convert.IsDBNull(dbReader("bIpConflit")), False, dbReader("bIpConflit")), Boolean)
                            dbFonction.GroupeId = CType(IIf(Convert.IsDBNull(dbReader("Groupe")), 0, dbReader("Groupe")), Integer)
                            ' The group object is built only from the joined columns, with its id
                            ' and label; no other group fields are loaded.
                            dbFonction.Groupe = New C_dbGroupe
                            dbFonction.Groupe.UniqueID = dbFonction.GroupeId
                            dbFonction.Groupe.Libelle = CType(IIf(Convert.IsDBNull(dbReader("Libelle")), String.Empty, dbReader("Libelle")), String)

                            Try
                                dbFonction.ReseauID = CType(IIf(Convert.IsDBNull(dbReader("ReseauID")), 0, dbReader("ReseauID")), Integer)
                                dbFonction.ifIndex = CType(IIf(Convert.IsDBNull(dbReader("IfIndex")), 0, dbReader("IfIndex")), Integer)

                            Catch ex As Exception
                                ' Table pour l'update
                                _bUpdateTable = True
                                ' When the inner read fails, both values fall back to 0 and
                                ' UpdateTable is raised for the caller.
                                dbFonction.ReseauID = 0
                                dbFonction.ifIndex = 0
                            End Try

                            ' Items are added in reader order. The SELECTs have no ORDER BY, so
                            ' the order is whatever the database returns.
                            Me.Add(dbFonction)

                        End While
                        dbReader.Close()
                        bResultat = True
                    End If
                End If
            End If

        Catch exSql As SqlException
        Catch Ex As Exception
        End Try

        Return bResultat

    End Function
    ''' <summary>
    ''' Same change-only write-back as QuickUpdate, but taken from this collection and limited
    ''' to link and signal fields. Fill adds to whatever DsFonctions already holds. A NULL column
    ''' compares as the value _Charge gives it. Nothing is caught, so errors throw to the caller.
    ''' </summary>
    Private Function _QuickUpdate(Cmd As SqlCommand) As Boolean

        ' Fill runs on the connection carried by Cmd and appends the selected rows to the table in
        ' DsFonctions.
        AdFonctions.SelectCommand = Cmd
        AdFonctions.MissingSchemaAction = MissingSchemaAction.AddWithKey
        AdFonctions.Fill(DsFonctions, "Fonctions")

        Dim row() As DataRow
        Dim myRow As DataRow
        For Each dbFonction In Me
            ' Same key lookup as QuickUpdate; functions with no matching row are skipped.
            row = DsFonctions.Tables("Fonctions").Select("UniqueID='" & dbFonction.UniqueID & "'")
            If row.Length > 0 Then
                myRow = row(0)
                If dbFonction.BSSID <> CType(IIf(Convert.IsDBNull(myRow("BSSID")), String.Empty, myRow("BSSID")), String) Then myRow("BSSID") = dbFonction.BSSID
                If dbFonction.Association <> CType(IIf(Convert.IsDBNull(myRow("Association")), 0, myRow("Association")), Integer) Then myRow("Association") = dbFonction.Association
                If dbFonction.SignaldBm <> CType(IIf(Convert.IsDBNull(myRow("SignaldBm")), 0, myRow("SignaldBm")), Integer) Then myRow("SignaldBm") = dbFonction.SignaldBm
                If dbFonction.SignalPrct <> CType(IIf(Convert.IsDBNull(myRow("SignalPrct")), 0, myRow("SignalPrct")), Integer) Then myRow("SignalPrct") = dbFonction.SignalPrct
                If dbFonction.StateConnected <> CType(IIf(Convert.IsDBNull(myRow("Connected")), False, myRow("Connected")), Boolean) Then myRow("Connected") = dbFonction.StateConnected
            End If
        Next

        ' Created after the edits, as in QuickUpdate, so the UPDATE is generated from the current
        ' SelectCommand.
        BdFonctions = New SqlCommandBuilder(AdFonctions)

        ' Only rows that had a column assigned above are sent to the database.
        AdFonctions.Update(DsFonctions, "Fonctions")

        Return True

    End Function

End Class

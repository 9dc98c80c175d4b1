' Maps one row of the Preferences table, keyed by UniqueID, onto an object whose fields hold
' discovery, polling, SNMP, logging, export and color settings, with initializers that act as
' defaults for a fresh instance. Charge fills the fields from the row, Sauve asks _Existe whether
' the row is present and then runs _Update or _Insert, and both of those bind their values through
' _MajParametres. Each overload that takes an ID stores it in _uniqueID before querying, so the
' object's key changes even when the call then fails. The private database methods each open their
' own connection from DalGlobal.MaConnectionString and hand the command to DalGlobal.MaBaseSQL;
' _Charge, _Existe and Sauve also read its shared Erreur.Status flag, and a SqlException inside
' them leaves the result False. Clone copies the fields, and Compare decides equality by comparing
' the binary serialization of two objects byte by byte.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

''' <summary>
''' The Serializable attribute lets Compare pass this object to BinaryFormatter.Serialize; without
''' it that call throws a SerializationException. MemberwiseClone in Clone does not depend on it.
''' </summary>
<Serializable()> _
Public Class C_dbPreference
    Implements ICloneable, IComparable
    ''' <summary>
    ''' The record key. Every Charge, Existe, Sauve and Delete overload works on the row whose
    ''' UniqueID equals this field, and the overloads that take an ID overwrite it first. Its
    ''' initial value 0 is refused by _Update and _Delete, which both require an ID above 0, but
    ''' _Insert has no such check.
    ''' </summary>
    Private _uniqueID As Integer = 0
    ''' <summary>
    ''' These initializers only describe a new, unloaded instance. A successful _Charge replaces
    ''' every field, and a NULL column yields False, 0 or an empty string rather than the value set
    ''' here; for example a NULL bDiscover reads back as False although a fresh object starts with
    ''' True.
    ''' </summary>
    Private _bDiscover As Boolean = True
    Private _Discover As Integer = 30
    Private _DiscoverTimeOut As Integer = 200
    Private _bPoll As Boolean = True
    Private _Poll As Integer = 15
    Private _bAssociation As Boolean = True
    Private _Association As Integer = 5
    Private _bGroupe As Boolean = False
    ''' <summary>
    ''' Loaded last in _Charge inside its own Try; if reading it fails the field is set to False and
    ''' the whole load reports False.
    ''' </summary>
    Private _bUtilisateur As Boolean = False
    Private _bAllInterface As Boolean = True
    Private _bBroadcast As Boolean = True
    Private _bUnicast As Boolean = False
    ''' <summary>
    ''' Two text formats coexist for colors: BackColor and ForeColor hold comma-separated
    ''' components, while the status colors declared further down hold a single signed integer
    ''' written as text. This class stores and loads both as NVarChar strings and never parses them,
    ''' so a value copied from one group to the other keeps its original form.
    ''' </summary>
    Private _BackColor As String = "245,245,245"
    Private _BackColorName As String = "GrisAllanor"
    Private _ForeColor As String = "0,0,0"
    Private _ForeColorName As String = ""
    Private _bAutoValidate As Boolean = True
    Private _bAutoSnmp As Boolean = False
    Private _VersionSnmp As Integer = 2
    Private _SnmpPublic As String = "public"
    Private _SnmpPrivate As String = "public"
    Private _Usm As String = "admin_allanor_user"
    ''' <summary>
    ''' SnmpSecurity, Auth and Privacy are plain integers with no range check here; SnmpSecurity is
    ''' the one value whose column has a different name, Security, both when written and when read.
    ''' </summary>
    Private _SnmpSecurity As Integer = 0
    Private _Auth As Integer = 0
    ''' <summary>
    ''' MdpAuth and MdpPrivacy are held and bound as ordinary strings, so the row receives exactly
    ''' the text set through the properties, and a NULL column loads back as an empty string.
    ''' </summary>
    Private _MdpAuth As String = ""
    Private _Privacy As Integer = 0
    Private _MdpPrivacy As String = ""
    Private _SnmpTimeOut As Integer = 2000
    Private _SnmpRetry As Integer = 0
    ''' <summary>
    ''' No initializer, so this field starts False like any Boolean field until Charge or the
    ''' property sets it.
    ''' </summary>
    Private _bFicLog As Boolean
    Private _NomficLog As String = "AllanorLog.txt"
    Private _UniteSignal As Integer = 0
    ''' <summary>
    ''' This initializer and the one for _Header call AldaViaGlobal.DalRM.GetString each time an
    ''' instance is constructed, so creating a C_dbPreference needs that lookup to succeed even when
    ''' Charge later overwrites both values from the row.
    ''' </summary>
    Private _webhost As String = AldaViaGlobal.DalRM.GetString("Url_Allanor")
    Private _Tracking As Integer = 1
    Private _MapKey As String = ""
    Private _Header As String = AldaViaGlobal.DalRM.GetString("Titre")
    Private _Footer As String = "ALLANOR Communications & Systems"
    Private _Watermark As String = ""
    Private _bHeaderOnEachPage As Boolean = True
    Private _bIncludeHeader As Boolean = True
    Private _bIncludeHidden As Boolean = False
    Private _FormatExport As Integer = 1

    ''' <summary>
    ''' Status color defaults for a new instance only; after _Charge a NULL color column leaves an
    ''' empty string here instead of these values.
    ''' </summary>
    Private _NormalBackColor As String = "16777215"
    Private _NormalForeColor As String = "-16744320"
    Private _NewBackColor As String = "16777215"
    Private _NewForeColor As String = "-11908534"
    Private _ConfigBackColor As String = "16777215"
    Private _ConfigForeColor As String = "-32768"
    Private _NotConnectedBackColor As String = "16777215"
    Private _NotConnectedForeColor As String = "-3276800"
    Private _IpconflitBackColor As String = "-3276800"
    Private _IpconflitForeColor As String = "-1"

    ''' <summary>
    ''' Setting UniqueID only changes which row later calls address; nothing is loaded, saved or
    ''' moved until Charge, Sauve or Delete runs.
    ''' </summary>
    Public Property UniqueID() As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal value As Integer)
            _uniqueID = value
        End Set
    End Property

    Public Property bDiscover() As Boolean
        Get
            Return _bDiscover
        End Get
        Set(ByVal value As Boolean)
            _bDiscover = value
        End Set
    End Property

    Public Property Discover() As Integer
        Get
            Return _Discover
        End Get
        Set(ByVal value As Integer)
            _Discover = value
        End Set
    End Property

    Public Property DiscoverTimeOut() As Integer
        Get
            Return _DiscoverTimeOut
        End Get
        Set(ByVal value As Integer)
            _DiscoverTimeOut = value
        End Set
    End Property

    Public Property bPoll() As Boolean
        Get
            Return _bPoll
        End Get
        Set(ByVal value As Boolean)
            _bPoll = value
        End Set
    End Property

    Public Property Poll() As Integer
        Get
            Return _Poll
        End Get
        Set(ByVal value As Integer)
            _Poll = value
        End Set
    End Property

    Public Property bAssociation() As Boolean
        Get
            Return _bAssociation
        End Get
        Set(ByVal value As Boolean)
            _bAssociation = value
        End Set
    End Property

    Public Property Association() As Integer
        Get
            Return _Association
        End Get
        Set(ByVal value As Integer)
            _Association = value
        End Set
    End Property

    Public Property bGroupe() As Boolean
        Get
            Return _bGroupe
        End Get
        Set(ByVal value As Boolean)
            _bGroupe = value
        End Set
    End Property

    Public Property bUtilisateur() As Boolean
        Get
            Return _bUtilisateur
        End Get
        Set(ByVal value As Boolean)
            _bUtilisateur = value
        End Set
    End Property

    Public Property bAllInterface() As Boolean
        Get
            Return _bAllInterface
        End Get
        Set(ByVal value As Boolean)
            _bAllInterface = value
        End Set
    End Property

    Public Property bBroadcast() As Boolean
        Get
            Return _bBroadcast
        End Get
        Set(ByVal value As Boolean)
            _bBroadcast = value
        End Set
    End Property

    Public Property bUnicast() As Boolean
        Get
            Return _bUnicast
        End Get
        Set(ByVal value As Boolean)
            _bUnicast = value
        End Set
    End Property

    Public Property bAutoValidate() As Boolean
        Get
            Return _bAutoValidate
        End Get
        Set(ByVal value As Boolean)
            _bAutoValidate = value
        End Set
    End Property

    Public Property BackColor() As String
        Get
            Return _BackColor
        End Get
        Set(ByVal value As String)
            _BackColor = value
        End Set
    End Property

    Public Property ForeColor() As String
        Get
            Return _ForeColor
        End Get
        Set(ByVal value As String)
            _ForeColor = value
        End Set
    End Property

    Public Property BackColorName() As String
        Get
            Return _BackColorName
        End Get
        Set(ByVal value As String)
            _BackColorName = value
        End Set
    End Property

    Public Property ForeColorName() As String
        Get
            Return _ForeColorName
        End Get
        Set(ByVal value As String)
            _ForeColorName = value
        End Set
    End Property

    Public Property bAutoSnmp() As Boolean
        Get
            Return _bAutoSnmp
        End Get
        Set(ByVal value As Boolean)
            _bAutoSnmp = value
        End Set
    End Property

    Public Property VersionSnmp() As Integer
        Get
            Return _VersionSnmp
        End Get
        Set(ByVal value As Integer)
            _VersionSnmp = value
        End Set
    End Property

    Public Property SnmpPublic() As String
        Get
            Return _SnmpPublic
        End Get
        Set(ByVal value As String)
            _SnmpPublic = value
        End Set
    End Property

    Public Property SnmpPrivate() As String
        Get
            Return _SnmpPrivate
        End Get
        Set(ByVal value As String)
            _SnmpPrivate = value
        End Set
    End Property

    Public Property Usm() As String
        Get
            Return _Usm
        End Get
        Set(ByVal value As String)
            _Usm = value
        End Set
    End Property

    Public Property SnmpSecurity() As Integer
        Get
            Return _SnmpSecurity
        End Get
        Set(ByVal value As Integer)
            _SnmpSecurity = value
        End Set
    End Property

    Public Property Auth() As Integer
        Get
            Return _Auth
        End Get
        Set(ByVal value As Integer)
            _Auth = value
        End Set
    End Property

    Public Property MdpAuth() As String
        Get
            Return _MdpAuth
        End Get
        Set(ByVal value As String)
            _MdpAuth = value
        End Set
    End Property

    Public Property Privacy() As Integer
        Get
            Return _Privacy
        End Get
        Set(ByVal value As Integer)
            _Privacy = value
        End Set
    End Property

    Public Property MdpPrivacy() As String
        Get
            Return _MdpPrivacy
        End Get
        Set(ByVal value As String)
            _MdpPrivacy = value
        End Set
    End Property

    Public Property SnmpTimeOut() As Integer
        Get
            Return _SnmpTimeOut
        End Get
        Set(ByVal value As Integer)
            _SnmpTimeOut = value
        End Set
    End Property

    Public Property SnmpRetry() As Integer
        Get
            Return _SnmpRetry
        End Get
        Set(ByVal value As Integer)
            _SnmpRetry = value
        End Set
    End Property

    Public Property bFicLog() As Boolean
        Get
            Return _bFicLog
        End Get
        Set(ByVal value As Boolean)
            _bFicLog = value
        End Set
    End Property

    Public Property NomFiclog() As String
        Get
            Return _NomficLog
        End Get
        Set(ByVal value As String)
            _NomficLog = value
        End Set
    End Property

    Public Property UniteSignal() As Integer
        Get
            Return _UniteSignal
        End Get
        Set(ByVal value As Integer)
            _UniteSignal = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from the resource string, but loading a row whose WebHost column is NULL sets it to
    ''' an empty string.
    ''' </summary>
    Public Property WebHost() As String
        Get
            Return _webhost
        End Get
        Set(ByVal value As String)
            _webhost = value
        End Set
    End Property

    Public Property Tracking() As Integer
        Get
            Return _Tracking
        End Get
        Set(ByVal value As Integer)
            _Tracking = value
        End Set
    End Property

    Public Property MapKey() As String
        Get
            Return _MapKey
        End Get
        Set(ByVal value As String)
            _MapKey = value
        End Set
    End Property

    Public Property Header() As String
        Get
            Return _Header
        End Get
        Set(ByVal value As String)
            _Header = value
        End Set
    End Property

    Public Property Footer() As String
        Get
            Return _Footer
        End Get
        Set(ByVal value As String)
            _Footer = value
        End Set
    End Property

    Public Property Watermark() As String
        Get
            Return _Watermark
        End Get
        Set(ByVal value As String)
            _Watermark = value
        End Set
    End Property

    Public Property bHeaderOnEachPage() As Boolean
        Get
            Return _bHeaderOnEachPage
        End Get
        Set(ByVal value As Boolean)
            _bHeaderOnEachPage = value
        End Set
    End Property

    Public Property bIncludeHeader() As Boolean
        Get
            Return _bIncludeHeader
        End Get
        Set(ByVal value As Boolean)
            _bIncludeHeader = value
        End Set
    End Property

    Public Property bIncludeHidden() As Boolean
        Get
            Return _bIncludeHidden
        End Get
        Set(ByVal value As Boolean)
            _bIncludeHidden = value
        End Set
    End Property

    Public Property FormatExport() As Integer
        Get
            Return _FormatExport
        End Get
        Set(ByVal value As Integer)
            _FormatExport = value
        End Set
    End Property

    Public Property NormalBackColor() As String
        Get
            Return _NormalBackColor
        End Get
        Set(ByVal value As String)
            _NormalBackColor = value
        End Set
    End Property

    Public Property NormalForeColor() As String
        Get
            Return _NormalForeColor
        End Get
        Set(ByVal value As String)
            _NormalForeColor = value
        End Set
    End Property

    Public Property NewBackColor() As String
        Get
            Return _NewBackColor
        End Get
        Set(ByVal value As String)
            _NewBackColor = value
        End Set
    End Property

    Public Property NewForeColor() As String
        Get
            Return _NewForeColor
        End Get
        Set(ByVal value As String)
            _NewForeColor = value
        End Set
    End Property

    Public Property ConfigBackColor() As String
        Get
            Return _ConfigBackColor
        End Get
        Set(ByVal value As String)
            _ConfigBackColor = value
        End Set
    End Property

    Public Property ConfigForeColor() As String
        Get
            Return _ConfigForeColor
        End Get
        Set(ByVal value As String)
            _ConfigForeColor = value
        End Set
    End Property

    Public Property NotConnectedBackColor() As String
        Get
            Return _NotConnectedBackColor
        End Get
        Set(ByVal value As String)
            _NotConnectedBackColor = value
        End Set
    End Property

    Public Property NotConnectedForeColor() As String
        Get
            Return _NotConnectedForeColor
        End Get
        Set(ByVal value As String)
            _NotConnectedForeColor = value
        End Set
    End Property

    Public Property IpConflitBackColor() As String
        Get
            Return _IpconflitBackColor
        End Get
        Set(ByVal value As String)
            _IpconflitBackColor = value
        End Set
    End Property

    Public Property IpConflitForeColor() As String
        Get
            Return _IpconflitForeColor
        End Get
        Set(ByVal value As String)
            _IpconflitForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the row whose key is the current _uniqueID into this object; the result is True only
    ''' when a row was found and every column, bUtilisateur included, was read and converted.
    ''' </summary>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function

    ''' <summary>
    ''' Stores the given ID before loading, so after a failed load the object carries the new ID
    ''' together with whatever values it held before or had partly loaded.
    ''' </summary>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    ''' <summary>
    ''' Reports whether a row with the current _uniqueID exists; a database error also gives False,
    ''' and only DalGlobal.MaBaseSQL.Erreur.Status, as Sauve checks it, separates the two.
    ''' </summary>
    Public Function Existe() As Boolean
        Return _Existe()
    End Function

    ''' <summary>
    ''' Overwrites _uniqueID as a side effect, so a later Sauve or Delete without argument targets
    ''' this ID.
    ''' </summary>
    Public Function Existe(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' Writes the current state: an existing row is updated, a missing row is inserted, and an
    ''' error flagged during the existence check stops both paths and returns False.
    ''' </summary>
    Public Function Sauve() As Boolean
        If _Existe() Then
            Sauve = _Update()
        ElseIf DalGlobal.MaBaseSQL.Erreur.Status Then
            Sauve = False
        Else
            ' Example: with _uniqueID 12 and no row 12, _Existe returns False with no error flag,
            ' so _Insert writes a new row with UniqueId 12. With _uniqueID 0 and a row 0 present,
            ' _Update is chosen and returns False because it refuses IDs below 1.
            Sauve = _Insert()
        End If
    End Function

    ''' <summary>
    ''' Same decision as the parameterless Sauve after storing the given ID; _Insert has no ID check
    ''' of its own, while _Update returns False for IDs of 0 or less.
    ''' </summary>
    Public Function Sauve(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        If _Existe() Then
            Sauve = _Update()
        ElseIf DalGlobal.MaBaseSQL.Erreur.Status Then
            Sauve = False
        Else
            Sauve = _Insert()
        End If
    End Function
    ''' <summary>
    ''' Returns the highest UniqueID in Preferences through its own connection without touching
    ''' _uniqueID. There is no Try block here, so an exception from Open or from the query reaches
    ''' the caller.
    ''' </summary>
    Public Function GetMax() As Integer
        ' Max starts at 1 and is passed to ExecuteScalar; if it comes back unchanged, GetMax
        ' returns 1 and GetNext returns 2.
        Dim Max As Integer = 1
        Dim MaConnection As New SqlConnection(DalGlobal.MaConnectionString)
        Using MaConnection
            MaConnection.Open()
            Dim MaCommand As New SqlCommand("SELECT MAX(UniqueID) FROM Preferences", MaConnection)
            DalGlobal.MaBaseSQL.ExecuteScalar(MaCommand, Max)
            MaConnection.Close()
        End Using
        Return Max
    End Function

    ''' <summary>
    ''' The next key is the current maximum plus one; for example, a highest UniqueID of 7 gives 8.
    ''' It reads the table each time and reserves nothing.
    ''' </summary>
    Public Function GetNext() As Integer
        Return GetMax() + 1
    End Function

    ''' <summary>
    ''' Removes the row for the current _uniqueID but keeps every value in the object, so a later
    ''' Sauve finds no row and inserts it again under the same ID.
    ''' </summary>
    Public Function Delete() As Boolean
        Return _Delete()
    End Function

    ''' <summary>
    ''' Stores the ID before deleting, so the object refers to that ID afterwards even when the
    ''' delete returns False.
    ''' </summary>
    Public Function Delete(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Delete()
    End Function

    ''' <summary>
    ''' MemberwiseClone copies each field into a new C_dbPreference; since every field is an
    ''' Integer, Boolean or String, setting a property on the copy leaves the original's values
    ''' unchanged. A fresh clone compares equal to its source through Compare until one of them is
    ''' modified.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Equality is decided on the serialized form: both objects go through BinaryFormatter and the
    ''' byte arrays must match exactly. Every field counts, _uniqueID included, so two records with
    ''' identical settings but different IDs compare unequal, and an obj of another type also
    ''' differs because the type is written into the stream.
    ''' </summary>
    Public Function Compare(ByVal obj As Object) As Boolean Implements IComparable.Compare
        Dim bf As New BinaryFormatter
        Dim bf2 As New BinaryFormatter
        Dim m1 As New MemoryStream
        Dim m2 As New MemoryStream

        ' Serializing obj throws a SerializationException when its type is not serializable; there
        ' is no Try in Compare, so that exception reaches the caller.
        bf.Serialize(m1, Me)
        bf2.Serialize(m2, obj)

        ' ToArray copies the whole stream contents regardless of the current position, so each
        ' array holds the complete serialized object.
        Dim byteArray1() As Byte = m1.ToArray
        Dim byteArray2() As Byte = m2.ToArray
        Return CompareArrays(byteArray1, byteArray2)
    End Function
    ''' <summary>
    ''' Used by Compare on two serialized objects. Example: {1,2,3} against {1,2,4} has equal
    ''' lengths, matches at indexes 0 and 1, and returns False at index 2; {1,2} against {1,2,3}
    ''' returns False on the length test before any byte is read.
    ''' </summary>
    Private Function CompareArrays(ByVal arr1() As Byte, ByVal arr2() As Byte) As Boolean
        ' Vérifie si les 2 array ont le même nombre d'éléments, 
        ' si un array n'a pas d'éléments, ils ne sont pas identiques 
        ' retourne False 
        If arr1.Length <> arr2.Length Then Return False
        If arr1.Length > 0 Then
            ' Parcours les octets de chaque tableau pour vérifier si 
            ' l'un d'eux ne correspond pas. Dès qu'une différence est  
            ' trouvée, retourne False (les objets sont certainement  
            ' différents)
            For index As Integer = 0 To arr1.Length - 1
                If arr1(index) <> arr2(index) Then Return False
            Next
            ' Les 2 tableaux ont le même nombre d'éléments, tous contiennent  
            ' les mêmes octets dans le même ordre

            ' on retourne True (Les objets sont identiques)

            Return True

        Else

            ' Les tableaux étant vides, ils ne proviennent
            ' pas d'objets identiques

            Return False

        End If

    End Function
    ''' <summary>
    ''' Reads the row with SELECT * and copies each column into its field by column name. A missing
    ''' column, or a value that cannot be converted to the field's type, raises an exception that
    ''' the catch blocks below turn into a False result, while the fields already assigned keep
    ''' their new values.
    ''' </summary>
    Private Function _Charge() As Boolean
        Dim Comm As SqlCommand
        Dim Requete As String
        Dim MonReaderSQL As SqlDataReader
        Dim Charge As Boolean = False
        Dim MaConnection As New SqlConnection(DalGlobal.MaConnectionString)
        Using MaConnection
            ' Open sits outside the Try, so a failure to connect propagates to the caller of
            ' Charge instead of producing False.
            MaConnection.Open()
            Requete = "SELECT * FROM Preferences WHERE UniqueID = @UniqueID"
            Comm = New SqlCommand(Requete, MaConnection)
            ' The SqlParameter built here only supplies its name; AddWithValue creates the real
            ' parameter and infers its type from _uniqueID, an Integer.
            Comm.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                ' The reader comes from DalGlobal.MaBaseSQL, which reports failures through its
                ' Erreur.Status flag rather than by returning a result code.
                MonReaderSQL = DalGlobal.MaBaseSQL.GetDataReader(Comm, CommandBehavior.Default)
                ' All three conditions must hold before any field is touched: a reader, a clear
                ' error flag and at least one row. A key with no row therefore leaves the object
                ' as it was and returns False.
                If Not MonReaderSQL Is Nothing AndAlso Not DalGlobal.MaBaseSQL.Erreur.Status AndAlso MonReaderSQL.HasRows Then
                    ' Only the first row is read; further rows sharing the same UniqueID would be
                    ' ignored.
                    MonReaderSQL.Read()
                    ' Each If picks a typed fallback for a NULL column and otherwise takes the
                    ' column value, which is converted to the field's type when assigned.
                    _uniqueID = If(Convert.IsDBNull(MonReaderSQL.Item("UniqueID")), 0, MonReaderSQL("UniqueID"))
                    _bDiscover = If(Convert.IsDBNull(MonReaderSQL.Item("bDiscover")), False, MonReaderSQL("bDiscover"))
                    _Discover = If(Convert.IsDBNull(MonReaderSQL.Item("Discover")), 0, MonReaderSQL("Discover"))
                    _DiscoverTimeOut = If(Convert.IsDBNull(MonReaderSQL.Item("DiscoverTimeOut")), 0, MonReaderSQL("DiscoverTimeOut"))
                    _bPoll = If(Convert.IsDBNull(MonReaderSQL.Item("bPoll")), False, MonReaderSQL("bPoll"))
                    _Poll = If(Convert.IsDBNull(MonReaderSQL.Item("Poll")), 0, MonReaderSQL("Poll"))
                    _bAssociation = If(Convert.IsDBNull(MonReaderSQL.Item("bAssociation")), False, MonReaderSQL("bAssociation"))
                    _Association = If(Convert.IsDBNull(MonReaderSQL.Item("Association")), 0, MonReaderSQL("Association"))
                    _bGroupe = If(Convert.IsDBNull(MonReaderSQL.Item("bGroupe")), False, MonReaderSQL("bGroupe"))
                    _bAllInterface = If(Convert.IsDBNull(MonReaderSQL.Item("bAllInterface")), False, MonReaderSQL("bAllInterface"))
                    _bBroadcast = If(Convert.IsDBNull(MonReaderSQL.Item("bBroadcast")), False, MonReaderSQL("bBroadcast"))
                    _bUnicast = If(Convert.IsDBNull(MonReaderSQL.Item("bUnicast")), False, MonReaderSQL("bUnicast"))
                    _bAutoValidate = If(Convert.IsDBNull(MonReaderSQL.Item("bAutoValidate")), False, MonReaderSQL("bAutoValidate"))

                    _bAutoSnmp = If(Convert.IsDBNull(MonReaderSQL.Item("bAutoSnmp")), False, MonReaderSQL("bAutoSnmp"))
                    _VersionSnmp = If(Convert.IsDBNull(MonReaderSQL.Item("VersionSnmp")), 0, MonReaderSQL("VersionSnmp"))
                    _SnmpPublic = If(Convert.IsDBNull(MonReaderSQL.Item("SnmpPublic")), String.Empty, MonReaderSQL("SnmpPublic"))
                    _SnmpPrivate = If(Convert.IsDBNull(MonReaderSQL.Item("SnmpPrivate")), String.Empty, MonReaderSQL("SnmpPrivate"))
                    _Usm = If(Convert.IsDBNull(MonReaderSQL.Item("Usm")), String.Empty, MonReaderSQL("Usm"))
                    ' The Security column feeds _SnmpSecurity; this is the one place in the load
                    ' where column and field names differ.
                    _SnmpSecurity = If(Convert.IsDBNull(MonReaderSQL.Item("Security")), 0, MonReaderSQL("Security"))
                    _Auth = If(Convert.IsDBNull(MonReaderSQL.Item("Auth")), 0, MonReaderSQL("Auth"))
                    _MdpAuth = If(Convert.IsDBNull(MonReaderSQL.Item("MdpAuth")), String.Empty, MonReaderSQL("MdpAuth"))
                    _Privacy = If(Convert.IsDBNull(MonReaderSQL.Item("Privacy")), 0, MonReaderSQL("Privacy"))
                    _MdpPrivacy = If(Convert.IsDBNull(MonReaderSQL.Item("MdpPrivacy")), String.Empty, MonReaderSQL("MdpPrivacy"))
                    _SnmpTimeOut = If(Convert.IsDBNull(MonReaderSQL.Item("SnmpTimeOut")), 0, MonReaderSQL("SnmpTimeOut"))
                    _SnmpRetry = If(Convert.IsDBNull(MonReaderSQL.Item("SnmpRetry")), 0, MonReaderSQL("SnmpRetry"))
                    _bFicLog = If(Convert.IsDBNull(MonReaderSQL.Item("bFicLog")), False, MonReaderSQL("bFicLog"))
                    _NomficLog = If(Convert.IsDBNull(MonReaderSQL.Item("NomficLog")), String.Empty, MonReaderSQL("NomficLog"))
                    _UniteSignal = If(Convert.IsDBNull(MonReaderSQL.Item("UniteSignal")), 0, MonReaderSQL("UniteSignal"))
                    _webhost = If(Convert.IsDBNull(MonReaderSQL.Item("WebHost")), String.Empty, MonReaderSQL("WebHost"))
                    _Tracking = If(Convert.IsDBNull(MonReaderSQL.Item("Tracking")), 0, MonReaderSQL("Tracking"))
                    _MapKey = If(Convert.IsDBNull(MonReaderSQL.Item("MapKey")), String.Empty, MonReaderSQL("MapKey"))
                    _Header = If(Convert.IsDBNull(MonReaderSQL.Item("Header")), String.Empty, MonReaderSQL("Header"))
                    _Footer = If(Convert.IsDBNull(MonReaderSQL.Item("Footer")), String.Empty, MonReaderSQL("Footer"))
                    _Watermark = If(Convert.IsDBNull(MonReaderSQL.Item("Watermark")), String.Empty, MonReaderSQL("Watermark"))
                    _bHeaderOnEachPage = If(Convert.IsDBNull(MonReaderSQL.Item("bHeaderOnEachPage")), False, MonReaderSQL("bHeaderOnEachPage"))
                    _bIncludeHeader = If(Convert.IsDBNull(MonReaderSQL.Item("bIncludeHeader")), False, MonReaderSQL("bIncludeHeader"))
                    _bIncludeHidden = If(Convert.IsDBNull(MonReaderSQL.Item("bIncludeHidden")), False, MonReaderSQL("bIncludeHidden"))
                    _FormatExport = If(Convert.IsDBNull(MonReaderSQL.Item("FormatExport")), 0, MonReaderSQL("FormatExport"))
                    ' The color fallbacks are empty strings, unlike the initializers, so a NULL
                    ' color column leaves a value that is in neither of the two text formats the
                    ' defaults use.
                    _BackColor = If(Convert.IsDBNull(MonReaderSQL.Item("BackColor")), "", MonReaderSQL("BackColor"))
                    _ForeColor = If(Convert.IsDBNull(MonReaderSQL.Item("ForeColor")), "", MonReaderSQL("ForeColor"))
                    _BackColorName = If(Convert.IsDBNull(MonReaderSQL.Item("BackColorName")), "", MonReaderSQL("BackColorName"))
                    _ForeColorName = If(Convert.IsDBNull(MonReaderSQL.Item("ForeColorName")), "", MonReaderSQL("ForeColorName"))
                    _NormalForeColor = If(Convert.IsDBNull(MonReaderSQL.Item("NormalForeColor")), "", MonReaderSQL("NormalForeColor"))
                    _NormalBackColor = If(Convert.IsDBNull(MonReaderSQL.Item("NormalBackColor")), "", MonReaderSQL("NormalBackColor"))
                    _NewForeColor = If(Convert.IsDBNull(MonReaderSQL.Item("NewForeColor")), "", MonReaderSQL("NewForeColor"))
                    _NewBackColor = If(Convert.IsDBNull(MonReaderSQL.Item("NewBackColor")), "", MonReaderSQL("NewBackColor"))
                    _ConfigForeColor = If(Convert.IsDBNull(MonReaderSQL.Item("ConfigForeColor")), "", MonReaderSQL("ConfigForeColor"))
                    _ConfigBackColor = If(Convert.IsDBNull(MonReaderSQL.Item("ConfigBackColor")), "", MonReaderSQL("ConfigBackColor"))
                    _NotConnectedForeColor = If(Convert.IsDBNull(MonReaderSQL.Item("NotConnectedForeColor")), "", MonReaderSQL("NotConnectedForeColor"))
                    _NotConnectedBackColor = If(Convert.IsDBNull(MonReaderSQL.Item("NotConnectedBackColor")), "", MonReaderSQL("NotConnectedBackColor"))
                    _IpconflitForeColor = If(Convert.IsDBNull(MonReaderSQL.Item("IpConflitForeColor")), "", MonReaderSQL("IpConflitForeColor"))
                    _IpconflitBackColor = If(Convert.IsDBNull(MonReaderSQL.Item("IpConflitBackColor")), "", MonReaderSQL("IpConflitBackColor"))
                    ' Runs in its own Try: if reading bUtilisateur fails, for example because the
                    ' column is absent from the result, the field becomes False and the method
                    ' returns False, although every other field has already been loaded from the
                    ' row.
                    Try
                        _bUtilisateur = If(Convert.IsDBNull(MonReaderSQL.Item("bUtilisateur")), False, MonReaderSQL("bUtilisateur"))
                    Catch
                        _bUtilisateur = False
                        ' Returning here skips the MaConnection.Close further down, so the reader
                        ' and connection are closed explicitly first; End Using still disposes the
                        ' connection.
                        MonReaderSQL.Close()
                        MaConnection.Close()
                        Return False
                    End Try
                    MonReaderSQL.Close()
                    ' Charge becomes True only on this path, after the first row has been copied
                    ' in full.
                    Charge = True
                End If
            Catch ex As SqlException

            Catch ex As Exception

            End Try
            MaConnection.Close()
        End Using
        Return Charge

    End Function

    ''' <summary>
    ''' Existence test that selects the full row and only checks HasRows, reading no values; Sauve
    ''' relies on it to choose between _Update and _Insert.
    ''' </summary>
    Private Function _Existe() As Boolean
        Dim Comm As SqlCommand
        Dim Requete As String
        Dim MonReaderSQL As SqlDataReader
        Dim Existe As Boolean = False
        Dim MaConnection As New SqlConnection(DalGlobal.MaConnectionString)
        Using MaConnection
            ' As in _Charge, Open is outside the Try, so a connection failure reaches the caller
            ' of Existe or Sauve as an exception.
            MaConnection.Open()
            Requete = "SELECT * FROM Preferences WHERE UniqueID = @UniqueID"
            Comm = New SqlCommand(Requete, MaConnection)
            ' The value bound is the current _uniqueID, which the Existe(UniqueID) and
            ' Sauve(UniqueID) overloads set just before calling this method.
            Comm.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
            Try
                MonReaderSQL = DalGlobal.MaBaseSQL.GetDataReader(Comm, CommandBehavior.Default)
                ' When Erreur.Status is set, Existe stays False and Sauve inserts nothing; a
                ' SqlException is swallowed with Existe False too.
                If Not (DalGlobal.MaBaseSQL.Erreur.Status) Then
                    ' HasRows is True for one or more matching rows, so a key that appears twice
                    ' still counts as existing and leads Sauve to an update.
                    Existe = MonReaderSQL.HasRows
                    MonReaderSQL.Close()
                End If

            Catch ex As SqlException

            End Try
            MaConnection.Close()
        End Using
        Return Existe

    End Function

    ''' <summary>
    ''' Inserts the current state as a new row using _uniqueID as given; unlike _Update and _Delete
    ''' there is no check on the ID, so choosing a key, for instance from GetNext, is left to the
    ''' caller.
    ''' </summary>
    Private Function _Insert() As Boolean
        Dim Comm As SqlCommand
        Dim Requete As String
        Dim Insert As Boolean = False
        Dim MaConnection As New SqlConnection(DalGlobal.MaConnectionString)
        Using MaConnection
            MaConnection.Open()
            ' The column list and the VALUES list are in the same order, and every @name needs a
            ' parameter from _MajParametres. A new table column has to be added here, in the
            ' VALUES list, in the UPDATE statement, in _MajParametres and in _Charge.
            Requete = "INSERT INTO Preferences (UniqueId, bDiscover, Discover, DiscoverTimeOut, bPoll, Poll, bAssociation, Association, bGroupe, bUtilisateur, " & _
                "bAllInterface, bBroadcast, bUnicast, bAutoValidate, BackColor, BackColorName, ForeColor, ForeColorName, " & _
                "bAutoSnmp, VersionSnmp, SnmpPublic, SnmpPrivate, Usm, Security, Auth, " & _
                "MdpAuth, Privacy, MdpPrivacy, SnmpTimeOut, SnmpRetry, bFicLog, NomFicLog, " & _
                "UniteSignal, WebHost, Tracking, MapKey, Header, Footer, Watermark, " & _
                "bHeaderOnEachPage, bIncludeHeader, bIncludeHidden, FormatExport, " & _
                "NormalBackColor,NormalForeColor,NewBackColor,NewForeColor," & _
                "ConfigBackColor,ConfigForeColor,NotConnectedBackColor,NotConnectedForeColor," & _
                "IpConflitBackColor,IpConflitForeColor) " & _
                "VALUES (@UniqueId, @bDiscover, @Discover, @DiscoverTimeOut, @bPoll, @Poll, @bAssociation, @Association, @bGroupe, @bUtilisateur, " & _
                "@bAllInterface, @bBroadcast, @bUnicast, @bAutoValidate, @BackColor, @BackColorName, @ForeColor, @ForeColorName, " & _
                "@bAutoSnmp, @VersionSnmp, @SnmpPublic, @SnmpPrivate, @Usm, @Security, @Auth, " & _
                "@MdpAuth, @Privacy, @MdpPrivacy, @SnmpTimeOut, @SnmpRetry, @bFicLog, @NomFicLog, " & _
                "@UniteSignal, @WebHost, @Tracking, @MapKey, @Header, @Footer, @Watermark, " & _
                "@bHeaderOnEachPage, @bIncludeHeader, @bIncludeHidden, @FormatExport, " & _
                "@NormalBackColor, @NormalForeColor," & _
                "@NewBackColor, @NewForeColor, " & _
                "@ConfigBackColor, @ConfigForeColor, " & _
                "@NotConnectedBackColor, @NotConnectedForeColor, " & _
                "@IpConflitBackColor, @IpConflitForeColor)"
            Comm = New SqlCommand(Requete, MaConnection)
            ' _MajParametres adds 53 named parameters, one for each column listed above; SQL
            ' Server matches them to the placeholders by name, so the order in which they are
            ' added does not matter.
            Call _MajParametres(Comm)
            Try
                ' The value from DalGlobal.MaBaseSQL.ExecuteNonQuery becomes the Boolean result; a
                ' SqlException thrown out of it leaves Insert False and the connection is still
                ' closed below.
                Insert = DalGlobal.MaBaseSQL.ExecuteNonQuery(Comm)
            Catch ex As SqlException

            End Try
            MaConnection.Close()
        End Using
        Return Insert
    End Function

    ''' <summary>
    ''' Rewrites every setting column of the existing row; _uniqueID only selects the row and is
    ''' never changed by the UPDATE.
    ''' </summary>
    Private Function _Update() As Boolean
        Dim Comm As SqlCommand
        Dim Requete As String
        Dim Update As Boolean = False
        Dim MaConnection As New SqlConnection(DalGlobal.MaConnectionString)
        Using MaConnection
            MaConnection.Open()
            ' IDs of 0 or less are never updated: the query is skipped and False returned, so
            ' Sauve fails for such an ID whenever a row with it already exists.
            If _uniqueID > 0 Then
                ' The SET list must stay in step with the INSERT columns and _MajParametres; a
                ' column left out here would be written on insert but keep its old value on every
                ' later save.
                Requete = "UPDATE Preferences SET bDiscover = @bDiscover," & _
                                               "Discover = @Discover," & _
                                               "DiscoverTimeOut = @DiscoverTimeOut," & _
                                               "bPoll = @bPoll," & _
                                               "Poll = @Poll," & _
                                               "bAssociation = @bAssociation," & _
                                               "Association = @Association," & _
                                               "bGroupe = @bGroupe," & _
                                               "bUtilisateur = @bUtilisateur," & _
                                               "bAllInterface = @bAllInterface," & _
                                               "bBroadcast = @bBroadcast," & _
                                               "bUnicast = @bUnicast," & _
                                               "bAutoValidate = @bAutoValidate," & _
                                               "bAutoSnmp = @bAutoSnmp," & _
                                               "VersionSnmp = @VersionSnmp," & _
                                               "SnmpPublic = @SnmpPublic," & _
                                               "SnmpPrivate = @SnmpPrivate," & _
                                               "Usm = @Usm," & _
                                               "Security = @Security," & _
                                               "Auth = @Auth," & _
                                               "MdpAuth = @MdpAuth," & _
                                               "Privacy = @Privacy," & _
                                               "MdpPrivacy = @MdpPrivacy," & _
                                               "SnmpTimeOut = @SnmpTimeOut," & _
                                               "SnmpRetry = @SnmpRetry," & _
                                               "bFiclog = @bFiclog," & _
                                               "NomFicLog = @NomFicLog," & _
                                               "UniteSignal = @UniteSignal," & _
                                               "WebHost = @WebHost," & _
                                               "Tracking = @Tracking," & _
                                               "MapKey = @MapKey," & _
                                               "Header = @Header," & _
                                               "Footer = @Footer," & _
                                               "Watermark = @Watermark," & _
                                               "bHeaderOnEachPage = @bHeaderOnEachPage," & _
                                               "bIncludeHeader = @bIncludeHeader," & _
                                               "bIncludeHidden = @bIncludeHidden," & _
                                               "FormatExport = @FormatExport," & _
                                               "BackColor = @BackColor," & _
                                               "BackColorName = @BackColorName," & _
                                               "ForeColor = @ForeColor," & _
                                               "ForeColorName = @ForeColorName," & _
                                               "NormalBackColor = @NormalBackColor," & _
                                               "NormalForeColor = @NormalForeColor," & _
                                               "NewBackColor = @NewBackColor," & _
                                               "NewForeColor = @NewForeColor," & _
                                               "ConfigBackColor = @ConfigBackColor," & _
                                               "ConfigForeColor = @ConfigForeColor," & _
                                               "NotConnectedBackColor = @NotConnectedBackColor," & _
                                               "NotConnectedForeColor = @NotConnectedForeColor," & _
                                               "IpConflitBackColor = @IpConflitBackColor," & _
                                               "IpConflitForeColor = @IpConflitForeColor " & _
               "WHERE UniqueID = @UniqueID"
                Comm = New SqlCommand(Requete, MaConnection)
                ' Reuses the full parameter set: @UniqueID appears only in the WHERE clause and
                ' the other 52 parameters in the SET list.
                Call _MajParametres(Comm)
                Try
                    Update = DalGlobal.MaBaseSQL.ExecuteNonQuery(Comm)
                Catch ex As SqlException

                End Try
            End If
            MaConnection.Close()
        End Using
        Return Update
    End Function

    ''' <summary>
    ''' Removes the row for _uniqueID; the guard below makes IDs of 0 or less return False without
    ''' running a query.
    ''' </summary>
    Private Function _Delete() As Boolean
        Dim Comm As SqlCommand
        Dim Requete As String
        Dim Delete As Boolean = False
        Dim MaConnection As New SqlConnection(DalGlobal.MaConnectionString)
        Using MaConnection
            MaConnection.Open()
            If _uniqueID > 0 Then
                ' DELETE without FROM is accepted by T-SQL and removes every row whose UniqueID
                ' matches, not only the first.
                Requete = "DELETE Preferences WHERE UniqueID = @UniqueID"
                Comm = New SqlCommand(Requete, MaConnection)
                Comm.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    Delete = DalGlobal.MaBaseSQL.ExecuteNonQuery(Comm)
                Catch ex As SqlException

                End Try
            End If
            MaConnection.Close()
        End Using
        Return Delete
    End Function

    ''' <summary>
    ''' Binds every field to a parameter named after its column, for both _Insert and _Update. Each
    ''' name comes from a temporary SqlParameter whose SqlDbType is not carried over, so
    ''' AddWithValue infers the type from the value: Integer gives Int, Boolean gives Bit and String
    ''' gives NVarChar, matching the types written in these lines.
    ''' </summary>
    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        ' Reads _uniqueID at call time, so the ID a Sauve(UniqueID) overload has just stored is
        ' the one bound.
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bDiscover", SqlDbType.Bit).ParameterName, _bDiscover)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Discover", SqlDbType.Int).ParameterName, _Discover)
        Cmd.Parameters.AddWithValue(New SqlParameter("@DiscoverTimeOut", SqlDbType.Int).ParameterName, _DiscoverTimeOut)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bPoll", SqlDbType.Bit).ParameterName, _bPoll)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Poll", SqlDbType.Int).ParameterName, _Poll)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bAssociation", SqlDbType.Bit).ParameterName, _bAssociation)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Association", SqlDbType.Int).ParameterName, _Association)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bGroupe", SqlDbType.Bit).ParameterName, _bGroupe)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bUtilisateur", SqlDbType.Bit).ParameterName, _bUtilisateur)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bAllInterface", SqlDbType.Bit).ParameterName, _bAllInterface)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bBroadcast", SqlDbType.Bit).ParameterName, _bBroadcast)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bUnicast", SqlDbType.Bit).ParameterName, _bUnicast)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bAutoValidate", SqlDbType.Bit).ParameterName, _bAutoValidate)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bAutoSnmp", SqlDbType.Bit).ParameterName, _bAutoSnmp)
        Cmd.Parameters.AddWithValue(New SqlParameter("@VersionSnmp", SqlDbType.Int).ParameterName, _VersionSnmp)
        Cmd.Parameters.AddWithValue(New SqlParameter("@SnmpPublic", SqlDbType.NVarChar).ParameterName, _SnmpPublic)
        Cmd.Parameters.AddWithValue(New SqlParameter("@SnmpPrivate", SqlDbType.NVarChar).ParameterName, _SnmpPrivate)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Usm", SqlDbType.NVarChar).ParameterName, _Usm)
        ' @Security carries _SnmpSecurity and matches the Security column named in both the INSERT
        ' and the UPDATE statements.
        Cmd.Parameters.AddWithValue(New SqlParameter("@Security", SqlDbType.Int).ParameterName, _SnmpSecurity)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Auth", SqlDbType.Int).ParameterName, _Auth)
        Cmd.Parameters.AddWithValue(New SqlParameter("@MdpAuth", SqlDbType.NVarChar).ParameterName, _MdpAuth)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Privacy", SqlDbType.Int).ParameterName, _Privacy)
        Cmd.Parameters.AddWithValue(New SqlParameter("@MdpPrivacy", SqlDbType.NVarChar).ParameterName, _MdpPrivacy)
        Cmd.Parameters.AddWithValue(New SqlParameter("@SnmpTimeOut", SqlDbType.Int).ParameterName, _SnmpTimeOut)
        Cmd.Parameters.AddWithValue(New SqlParameter("@SnmpRetry", SqlDbType.Int).ParameterName, _SnmpRetry)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bFicLog", SqlDbType.Bit).ParameterName, _bFicLog)
        Cmd.Parameters.AddWithValue(New SqlParameter("@NomFicLog", SqlDbType.NVarChar).ParameterName, _NomficLog)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniteSignal", SqlDbType.Int).ParameterName, _UniteSignal)
        Cmd.Parameters.AddWithValue(New SqlParameter("@WebHost", SqlDbType.NVarChar).ParameterName, _webhost)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Tracking", SqlDbType.Int).ParameterName, _Tracking)
        Cmd.Parameters.AddWithValue(New SqlParameter("@MapKey", SqlDbType.NVarChar).ParameterName, _MapKey)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Header", SqlDbType.NVarChar).ParameterName, _Header)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Footer", SqlDbType.NVarChar).ParameterName, _Footer)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Watermark", SqlDbType.NVarChar).ParameterName, _Watermark)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bHeaderOnEachPage", SqlDbType.Bit).ParameterName, _bHeaderOnEachPage)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bIncludeHeader", SqlDbType.Bit).ParameterName, _bIncludeHeader)
        Cmd.Parameters.AddWithValue(New SqlParameter("@bIncludeHidden", SqlDbType.Bit).ParameterName, _bIncludeHidden)
        Cmd.Parameters.AddWithValue(New SqlParameter("@FormatExport", SqlDbType.Int).ParameterName, _FormatExport)
        Cmd.Parameters.AddWithValue(New SqlParameter("@BackColor", SqlDbType.NVarChar).ParameterName, _BackColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@BackColorName", SqlDbType.NVarChar).ParameterName, _BackColorName)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ForeColor", SqlDbType.NVarChar).ParameterName, _ForeColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ForeColorName", SqlDbType.NVarChar).ParameterName, _ForeColorName)
        Cmd.Parameters.AddWithValue(New SqlParameter("@NormalBackColor", SqlDbType.NVarChar).ParameterName, _NormalBackColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@NormalForeColor", SqlDbType.NVarChar).ParameterName, _NormalForeColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@NewBackColor", SqlDbType.NVarChar).ParameterName, _NewBackColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@NewForeColor", SqlDbType.NVarChar).ParameterName, _NewForeColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ConfigBackColor", SqlDbType.NVarChar).ParameterName, _ConfigBackColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ConfigForeColor", SqlDbType.NVarChar).ParameterName, _ConfigForeColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@NotConnectedBackColor", SqlDbType.NVarChar).ParameterName, _NotConnectedBackColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@NotConnectedForeColor", SqlDbType.NVarChar).ParameterName, _NotConnectedForeColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@IpconflitBackColor", SqlDbType.NVarChar).ParameterName, _IpconflitBackColor)
        Cmd.Parameters.AddWithValue(New SqlParameter("@IpconflitForeColor", SqlDbType.NVarChar).ParameterName, _IpconflitForeColor)

    End Sub

End Class

' Holds one physical element of a product, such as a radio or Ethernet interface, and moves it to
' and from the Elements table through SqlClient. Each property backs one column, except Fonctions,
' which no query here reads or writes, and the LibelleType, LibelleStatus and LibelleMode
' properties, which turn stored codes into display text. Loading goes through _Charge or _Cherche,
' keyed by UniqueID, by ProduitID with IfIndex, or by ProduitID with IndexElt. Saving goes through
' a Sauve overload that settles a UniqueID, asks _Existe, then calls _Update or _Insert, both of
' which bind every field through _MajParametres. Every database routine opens its own connection
' and reports failure as False, and DalGlobal.MaBaseSQL.Erreur.Status is checked after lookups.
Imports System.Data.SqlClient

''' <summary>
''' Classe de description d'un élément physique (interface) d'un produit
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class C_dbElementPhys : Implements ICloneable

#Region "Propriétés"

    ''' <summary>
    ''' Row key in Elements: _Charge and _Update run no query unless it is above 0, and the
    ''' parameterless and ProduitID overloads of Sauve take it from GetNext when no row matches.
    ''' </summary>
    Private _uniqueID As Integer
    Private _produitID As String
    ''' <summary>
    ''' Matched against the IndexElt column by _Cherche, so together with _produitID it identifies
    ''' an element within its product.
    ''' </summary>
    Private _index As Integer
    ''' <summary>
    ''' Compared with ProduitReseau.TypeElement values by LibelleType and LibelleStatus; the
    ''' constructor's default of 0 matches neither radio nor Ethernet.
    ''' </summary>
    Private _type As Integer
    Private _name As String
    Private _label As String
    ''' <summary>
    ''' Int64 so that speeds in bits per second above 2,147,483,647 (about 2.1 Gbit/s) still fit.
    ''' </summary>
    Private _speed As Int64
    Private _mtu As Integer
    ''' <summary>
    ''' Read by LibelleStatus, where codes 0 to 7 have text and the text of codes 0 to 2 also
    ''' depends on _type.
    ''' </summary>
    Private _status As Integer
    Private _canal As Integer
    Private _canalAuto As Boolean
    Private _mode As Integer
    Private _country As String
    Private _powerDBM As Integer
    Private _distance As Integer
    Private _htmode As Integer
    ''' <summary>
    ''' Normalised to colons only when set through AdresseMAC; the load routines assign the stored
    ''' column value directly, without that normalisation.
    ''' </summary>
    Private _macaddress As String
    Private _reseauID As Integer                '0 = pas de réseau
    ''' <summary>
    ''' The IfIndex column, used as the second key by the ProduitID overload of Charge.
    ''' </summary>
    Private _ifIndex As Integer

    ''' <summary>
    ''' Created with each instance; no load or save in this class touches it, so its contents
    ''' survive Charge and Sauve, and Clone copies it along with the other fields through
    ''' serialization.
    ''' </summary>
    Private _fonctions As New C_dbFonctions

    ''' <summary>
    ''' Numéro unique de cet élément
    ''' </summary>
    Public Property UniqueID() As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal Value As Integer)
            _uniqueID = Value
        End Set
    End Property

    ''' <summary>
    ''' ID de l'équipement auquel cet élement est rataché
    ''' </summary>
    Public Property ProduitID() As String
        Get
            Return _produitID
        End Get
        Set(ByVal Value As String)
            _produitID = Value
        End Set
    End Property

    ''' <summary>
    ''' Index physique de l'élément (1,2,3...)
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return _index
        End Get
        Set(ByVal Value As Integer)
            _index = Value
        End Set
    End Property


    ''' <summary>
    ''' Type de cet élement (1 = radio, 2 = ethernet)
    ''' </summary>
    Public Property Type() As Integer
        Get
            Return _type
        End Get
        Set(ByVal Value As Integer)
            _type = Value
        End Set
    End Property

    ''' <summary>
    ''' Libellé du type de cet élement (1 = radio, 2 = ethernet)
    ''' </summary>
    Public ReadOnly Property LibelleType() As String
        Get
            Dim R As String
            ' Only the Radio and Ethernet codes have a label; the constructor's 0 or any other
            ' code gives an empty string.
            Select Case _type
                Case ProduitReseau.TypeElement.Radio
                    R = "Radio"
                Case ProduitReseau.TypeElement.Ethernet
                    R = "Ethernet"
                Case Else
                    R = ""
            End Select
            Return R
        End Get
    End Property


    ''' <summary>
    ''' Libellé long de cet élement
    ''' </summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    ''' <summary>
    ''' Libellé court de cet élement
    ''' </summary>
    Public Property Libelle() As String
        Get
            Return _label
        End Get
        Set(ByVal Value As String)
            _label = Value
        End Set
    End Property

    ''' <summary>
    ''' Status de cet élement (0 = "" ou "down", 1 = "enabled" ou "up")
    ''' </summary>
    Public Property Status() As Integer
        Get
            Return _status
        End Get
        Set(ByVal Value As Integer)
            _status = Value
        End Set
    End Property

    ''' <summary>
    ''' Vitesse de cet élement (en bits/s)
    ''' </summary>
    Public Property Speed() As Int64
        Get
            Return _speed
        End Get
        Set(ByVal Value As Int64)
            _speed = Value
        End Set
    End Property

    ''' <summary>
    ''' Longueur maximale de trame (en octets)
    ''' </summary>
    Public Property Mtu() As Integer
        Get
            Return _mtu
        End Get
        Set(ByVal Value As Integer)
            _mtu = Value
        End Set
    End Property


    ''' <summary>
    ''' Status de cet élement en texte (1="up","down","enabled","disabled")
    ''' </summary>
    Public ReadOnly Property LibelleStatus() As String
        Get
            Dim R As String = ""

            ' Codes 0 to 2 use localized strings from DalRM and vary with the type, codes 3 to 7
            ' are fixed English words, and any other code gives an empty string. For example,
            ' status 0 on a radio gives Status_Disable, while status 0 on Ethernet gives
            ' Status_Down.
            Select Case _status
                Case 0
                    If _type = ProduitReseau.TypeElement.Radio Then
                        R = AldaViaGlobal.DalRM.GetString("Status_Disable")
                    Else                            'ethernet
                        R = AldaViaGlobal.DalRM.GetString("Status_Down")
                    End If

                Case 1
                    ' A type that is neither radio nor Ethernet matches no case and keeps the
                    ' initial empty string.
                    Select Case _type
                        Case ProduitReseau.TypeElement.Radio
                            R = AldaViaGlobal.DalRM.GetString("Status_Enable")
                        Case ProduitReseau.TypeElement.Ethernet
                            R = AldaViaGlobal.DalRM.GetString("Status_Up")
                    End Select

                Case 2
                    ' Code 2 has text only for Ethernet, where it reads the same as code 0; a
                    ' radio with code 2 shows nothing.
                    If _type = ProduitReseau.TypeElement.Ethernet Then
                        R = AldaViaGlobal.DalRM.GetString("Status_Down")
                    Else
                        R = ""
                    End If

                Case 3
                    R = "Testing"

                Case 4
                    R = "Unknown"

                Case 5
                    R = "Dormant"

                Case 6
                    R = "Not Present"

                Case 7
                    R = "LowerLayer Down"

                Case Else
                    R = ""

            End Select
            Return R
        End Get
    End Property


    ''' <summary>
    ''' Canal pour les element de type radio
    ''' </summary>
    Public Property Canal() As Integer
        Get
            Return _canal
        End Get
        Set(ByVal Value As Integer)
            _canal = Value
        End Set
    End Property

    ''' <summary>
    ''' Canal Auto ou non
    ''' </summary>
    Public Property CanalAuto() As Boolean
        Get
            Return _canalAuto
        End Get
        Set(ByVal Value As Boolean)
            _canalAuto = Value
        End Set
    End Property

    ''' <summary>
    ''' Mode de pour les element de type radio
    ''' </summary>
    Public Property Mode() As Integer
        Get
            Return _mode
        End Get
        Set(ByVal Value As Integer)
            _mode = Value
        End Set
    End Property

    Public ReadOnly Property LibelleMode() As String
        Get
            Dim R As String
            ' Each TypeWifiBand value maps to a fixed band label, and the enum names do not always
            ' read like the text, e.g. n_bg shows as mixed b+g+n. Any code outside these cases,
            ' including the default 0 unless that is one of them, yields an empty string.
            Select Case _mode
                Case ProduitReseau.TypeWifiBand.a_only
                    R = "a-only"
                Case ProduitReseau.TypeWifiBand.b_only
                    R = "b-only"
                Case ProduitReseau.TypeWifiBand.g_only
                    R = "g-only"
                Case ProduitReseau.TypeWifiBand.mixed_b_g
                    R = "mixed b+g"
                Case ProduitReseau.TypeWifiBand.n_a
                    R = "mixed a+n"
                Case ProduitReseau.TypeWifiBand.n_bg
                    R = "mixed b+g+n"
                Case ProduitReseau.TypeWifiBand.n_g
                    R = "mixed g+n"
                Case ProduitReseau.TypeWifiBand.ac
                    R = "ac"
                Case Else
                    R = ""
            End Select
            Return R
        End Get
    End Property


    ''' <summary>
    ''' Code Pays
    ''' </summary>
    Public Property Country() As String
        Get
            Return _country
        End Get
        Set(ByVal Value As String)
            _country = Value
        End Set
    End Property

    ''' <summary>
    ''' Puissance en dBm
    ''' </summary>
    Public Property PowerDBM() As Integer
        Get
            Return _powerDBM
        End Get
        Set(ByVal Value As Integer)
            _powerDBM = Value
        End Set
    End Property

    ''' <summary>
    ''' Distance max théorique (en kms)
    ''' </summary>
    Public Property Distance() As Integer
        Get
            Return _distance
        End Get
        Set(ByVal Value As Integer)
            _distance = Value
        End Set
    End Property

    ''' <summary>
    ''' Bande de fréquence : 0 = 20MHz , 1 = 40MHz , 2 = 10MHz , 3 = 5MHz
    ''' </summary>
    Public Property HTmode() As Integer
        Get
            Return _htmode
        End Get
        Set(ByVal Value As Integer)
            _htmode = Value
        End Set
    End Property

    ''' <summary>
    ''' Adresse MAC sous forme xx:xx:xx:xx:xx:xx
    ''' </summary>
    Public Property AdresseMAC() As String
        Get
            Return _macaddress
        End Get
        Set(ByVal Value As String)
            ' Spaces and hyphens both become colons, so "AA-BB CC-DD-EE-FF" is stored as
            ' "AA:BB:CC:DD:EE:FF"; other separators such as dots are kept, and a Nothing value
            ' throws here because Replace is called on it.
            Dim R As String = Value.Replace(" "c, ":"c)
            _macaddress = R.Replace("-"c, ":"c)
        End Set
    End Property


    ''' <summary>
    ''' 0 = pas d'ID réseau, ID Réseau sinon
    ''' </summary>
    Public Property ReseauID() As Integer
        Get
            Return _reseauID
        End Get
        Set(ByVal Value As Integer)
            _reseauID = Value
        End Set
    End Property

    ''' <summary>
    ''' ifIndex (utilisé pour le polling)
    ''' </summary>
    Public Property IfIndex() As Integer
        Get
            Return _ifIndex
        End Get
        Set(ByVal Value As Integer)
            _ifIndex = Value
        End Set
    End Property


    ''' <summary>
    ''' Fonctions complémetaires (statistique, correspondance de valeurs, etc...)
    ''' </summary>
    Public Property Fonctions() As C_dbFonctions
        Get
            Return _fonctions
        End Get
        Set(ByVal Value As C_dbFonctions)
            _fonctions = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Instancie un nouvel élément
    ''' </summary>
    ''' <remarks>instancie un nouvel élément avec ses valeurs par défaut</remarks>
    Public Sub New()
        ' PowerDBM and Distance start at -1, while loading a NULL from the database gives 0.
        ' ProduitID is not set here and stays Nothing.
        _status = 0
        _name = ""
        _label = ""
        _canal = 0
        _canalAuto = False
        _mode = 0
        _country = ""
        _powerDBM = -1
        _distance = -1
        _htmode = 0
        ' A new element starts at index 1, whereas a NULL IndexElt column loads as 0.
        _index = 1
        _type = 0
        _speed = 0
        _mtu = 0
        _macaddress = ""
        _reseauID = 0
        _ifIndex = 0
    End Sub

    ''' <summary>
    'Charge un élément depuis la base de données, l'UniqueID doit être renseigné par avance
    ''' </summary>
    ''' <remarks>Faux si erreur</remarks>
    Public Function Charge() As Boolean
        ' Uses the UniqueID already in the instance; with 0 or below, _Charge runs no query and
        ' returns False.
        Return _Charge()
    End Function

    ''' <summary>
    'Charge un élément depuis la base de données à partir de son UniqueID
    ''' </summary>
    ''' <param name="UniqueID">Unique ID de cet élement</param>
    ''' <remarks>Faux si erreur</remarks>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        ' The ID stays assigned even when loading fails, so a later Sauve() or Existe() works on
        ' this same ID.
        _uniqueID = UniqueID
        Return _Charge()
    End Function

    ''' <summary>
    'Charge un élément depuis la base de données à partir du ProduitID et de l'ifIndex
    ''' </summary>
    ''' <param name="ProductID">ID de l'élement</param>
    ''' <remarks>Faux si erreur</remarks>
    Public Function Charge(ByVal ProductID As String, ifIndex As Integer) As Boolean
        ' Matches on IfIndex rather than IndexElt, and on success also replaces UniqueID with the
        ' value from the row.
        Return _Charge(ProductID, ifIndex)
    End Function


    ''' <summary>
    'Test l'existence d'un Element en base
    ''' </summary>
    ''' <returns>Vrai ou faux</returns>
    ''' <remarks>Faux si erreur</remarks>
    Public Function Existe() As Boolean
        ' No range check is made, so an ID of 0 simply queries for a row whose UniqueID is 0.
        Return _Existe()
    End Function

    ''' <summary>
    'Test l'existence d'un élément en base avec un UniqueID en paramètre
    ''' </summary>
    ''' <param name="UniqueID">ID à tester</param>
    ''' <returns>Vrai ou faux</returns>
    ''' <remarks>Faux si erreur</remarks>
    Public Function Existe(ByVal UniqueID As Integer) As Boolean
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' Force une création d'un élément en base, malgre qu'il existe ou pas.
    ''' </summary>
    ''' <returns>Vrai ou faux</returns>
    ''' <remarks>Faux si erreur</remarks>
    Public Function Sauve() As Boolean
        ' Existence is decided only by the current UniqueID. A failed lookup inserts nothing and
        ' returns False.
        If _Existe() Then
            Return _Update()
        ElseIf DalGlobal.MaBaseSQL.Erreur.Status Then
            Return False
        Else
            ' Cette instance n'existe pas recherche un nouvel UniqueID
            _uniqueID = GetNext()
            ' Example: if MAX(UniqueID) is 40, the element is inserted as 41, and 41 stays in
            ' _uniqueID even if the insert fails.
            Return _Insert()
        End If
    End Function

    ''' <summary>
    ''' Force une création d'un élément en base, malgre qu'il existe ou pas.
    ''' </summary>
    ''' <param name="UniqueID">Identifiant unique à affecter</param>
    ''' <returns>Vrai ou faux</returns>
    ''' <remarks>Faux si erreur</remarks>
    Public Function Sauve(ByVal UniqueID As Integer) As Boolean
        ' The given ID replaces the current one before any check, so an update rewrites that row
        ' with this instance's field values.
        _uniqueID = UniqueID
        ' No error check sits between _Existe and _Insert in this overload, so a lookup that
        ' failed is handled like a missing row and an insert is tried under the given ID.
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function

    ''' <summary>
    ''' Force une création d'un élément en base, malgre qu'il existe ou pas.
    ''' </summary>
    ''' <param name="ProduitID">ProduitID de l'elt</param>
    ''' <param name="Index">index de cet élément</param>
    ''' <returns>Vrai ou faux</returns>
    ''' <remarks>Faux si erreur</remarks>
    Public Function Sauve(ByVal ProduitID As String, ByVal Index As Integer) As Boolean
        ' The row of this ProduitID and Index is updated, or a new one is inserted under GetNext.
        ' A failed lookup inserts nothing and returns False.
        _produitID = ProduitID
        _index = Index
        ' The search runs on a separate instance because Cherche overwrites fields with the stored
        ' row; searching on Me would lose the values about to be saved.
        Dim Trouve As New C_dbElementPhys
        Dim bTrouve As Boolean = Trouve.Cherche(ProduitID, Index)
        If DalGlobal.MaBaseSQL.Erreur.Status Then Return False
        ' Example: if the row for this product and index has UniqueID 12, that ID is reused and
        ' _Existe leads to _Update; if none is found and MAX(UniqueID) is 40, the ID becomes 41
        ' and _Insert runs.
        _uniqueID = If(bTrouve, Trouve.UniqueID, GetNext())
        If _Existe() Then
            Return _Update()
        Else
            Return _Insert()
        End If
    End Function

    ''' <summary>
    ''' ProduitID and Index are set first and stay set even when no row matches; on a match the
    ''' other stored columns, UniqueID included, are loaded into this instance.
    ''' </summary>
    Public Function Cherche(ByVal ProduitID As String, ByVal Index As Integer) As Boolean
        _produitID = ProduitID
        _index = Index
        Return _Cherche()
    End Function

    Public Function GetMax() As Integer
        '-----------------------------
        ' Retourne le Max ID
        '-----------------------------
        Dim Max As Integer = 1
        Using MyCoMaster As New SqlConnection(DalGlobal.MaConnectionString)
            ' Open is outside any Try, so a connection failure propagates to the caller.
            MyCoMaster.Open()
            Dim MaCommand As New SqlCommand("SELECT MAX(UniqueID) FROM Elements", MyCoMaster)
            ' Max starts at 1 and is passed to MaBaseSQL.ExecuteScalar with the command; whatever
            ' Max holds afterwards is returned, so 1 comes back if that call leaves it unchanged.
            DalGlobal.MaBaseSQL.ExecuteScalar(MaCommand, Max)
            MyCoMaster.Close()
        End Using
        Return Max
    End Function

    ''' <summary>
    ''' Returns one above the current maximum, e.g. 41 when GetMax gives 40; nothing in this class
    ''' reserves the number, which is only taken when _Insert writes the row.
    ''' </summary>
    Public Function GetNext() As Integer
        '-----------------------------
        ' Retourne le Prochain Max ID
        '-----------------------------
        Return GetMax() + 1
    End Function

    ''' <summary>
    ''' Returns a deep copy typed as Object, so callers cast it back to C_dbElementPhys; every field
    ''' type, C_dbFonctions included, must be serializable or Serialize throws.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        '-------------------------------------------------------------------
        ' fait un clone complet de cette instance
        ' cette classe DOIT etre marquée <Serializable()>
        '-------------------------------------------------------------------
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        ' This placeholder is replaced by the deserialized copy before it is returned.
        Dim clonedInstance As New Object
        Using ms As New System.IO.MemoryStream()
            bf.Serialize(ms, Me)
            ' Rewinding is required because Serialize leaves the stream at its end, where
            ' Deserialize would find nothing to read.
            ms.Position = 0
            clonedInstance = bf.Deserialize(ms)
        End Using
        Return clonedInstance
    End Function

#Region "Procédures internes"

    ''' <summary>
    ''' Copies each column of the row whose UniqueID matches into its field, using 0, False or an
    ''' empty string for NULL. When no row is found, the error flag is set or an exception occurs,
    ''' the result stays False and fields not yet assigned keep their previous values.
    ''' </summary>
    Private Function _Charge() As Boolean
        Dim DrSQL As SqlDataReader
        _Charge = False
        Using MyCoMaster As New SqlConnection(DalGlobal.MaConnectionString)
            ' Open is outside the Try, so a connection failure reaches the caller instead of
            ' returning False.
            MyCoMaster.Open()
            If _uniqueID > 0 Then
                ' Existe, recupère les infos de base de données
                Dim sql As String = "SELECT * FROM Elements WHERE UniqueID = @UniqueID"
                Dim MaCommand As New SqlCommand(sql, MyCoMaster)
                ' Only the ParameterName of the new SqlParameter is used; AddWithValue infers the
                ' SQL type from the .NET type of the value.
                MaCommand.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
                Try
                    DrSQL = DalGlobal.MaBaseSQL.GetDataReader(MaCommand)
                    If (DrSQL IsNot Nothing) AndAlso (Not DalGlobal.MaBaseSQL.Erreur.Status) AndAlso DrSQL.HasRows Then
                        ' Only the first row is read, and UniqueID itself is not reloaded because
                        ' it is the key just queried.
                        DrSQL.Read()
                        ' Each If yields an Object that VB converts to the field type on
                        ' assignment; if one conversion throws, the catch below leaves the result
                        ' False while the fields assigned before it keep their new values.
                        _produitID = If(Convert.IsDBNull(DrSQL("ProduitID")), String.Empty, DrSQL("ProduitID"))
                        _index = If(Convert.IsDBNull(DrSQL("IndexElt")), 0, DrSQL("IndexElt"))
                        _type = If(Convert.IsDBNull(DrSQL("TypeElt")), 0, DrSQL("TypeElt"))
                        _name = If(Convert.IsDBNull(DrSQL("Name")), String.Empty, DrSQL("Name"))
                        _label = If(Convert.IsDBNull(DrSQL("Label")), String.Empty, DrSQL("Label"))
                        _status = If(Convert.IsDBNull(DrSQL("Status")), 0, DrSQL("Status"))
                        _canal = If(Convert.IsDBNull(DrSQL("Canal")), 0, DrSQL("Canal"))
                        _canalAuto = If(Convert.IsDBNull(DrSQL("CanalAuto")), False, DrSQL("CanalAuto"))
                        _mode = If(Convert.IsDBNull(DrSQL("Mode")), 0, DrSQL("Mode"))
                        _speed = If(Convert.IsDBNull(DrSQL("Speed")), 0, DrSQL("Speed"))
                        _mtu = If(Convert.IsDBNull(DrSQL("Mtu")), 0, DrSQL("Mtu"))
                        _country = If(Convert.IsDBNull(DrSQL("Country")), String.Empty, DrSQL("Country"))
                        _powerDBM = If(Convert.IsDBNull(DrSQL("PowerDBM")), 0, DrSQL("PowerDBM"))
                        _distance = If(Convert.IsDBNull(DrSQL("Distance")), 0, DrSQL("Distance"))
                        _htmode = If(Convert.IsDBNull(DrSQL("HtMode")), 0, DrSQL("HtMode"))
                        _macaddress = If(Convert.IsDBNull(DrSQL("AdresseMAC")), "", DrSQL("AdresseMAC"))
                        _reseauID = If(Convert.IsDBNull(DrSQL("ReseauID")), 0, DrSQL("ReseauID"))
                        _ifIndex = If(Convert.IsDBNull(DrSQL("IfIndex")), 0, DrSQL("IfIndex"))
                        DrSQL.Close()
                        _Charge = True
                    End If
                Catch sqlex As SqlException
                Catch ex As Exception
                End Try
            End If
            MyCoMaster.Close()
        End Using
        Return _Charge
    End Function

    ''' <summary>
    ''' Same load as _Charge, keyed by ProduitID and IfIndex and also taking UniqueID from the row;
    ''' an empty or Nothing ProductID skips the query, since VB compares Nothing as equal to an
    ''' empty string.
    ''' </summary>
    Private Function _Charge(ByVal ProductID As String, ifIndex As Integer) As Boolean
        Dim DrSQL As SqlDataReader
        _Charge = False
        Using MyCoMaster As New SqlConnection(DalGlobal.MaConnectionString)
            MyCoMaster.Open()

            If ProductID <> "" Then
                ' recupère les infos de base de données pour ce productID
                Dim sql As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID AND IfIndex = @IfIndex"
                Dim MaCommand As New SqlCommand(sql, MyCoMaster)
                ' The value bound is the string passed in; because only the name is taken from the
                ' SqlParameter, the Int type it was built with does not apply.
                MaCommand.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProductID)
                MaCommand.Parameters.AddWithValue(New SqlParameter("@IfIndex", SqlDbType.Int).ParameterName, ifIndex)

                Try
                    DrSQL = DalGlobal.MaBaseSQL.GetDataReader(MaCommand)
                    If (DrSQL IsNot Nothing) AndAlso (Not DalGlobal.MaBaseSQL.Erreur.Status) AndAlso DrSQL.HasRows Then
                        ' When several rows share this product and IfIndex, only the first
                        ' returned is loaded.
                        DrSQL.Read()
                        _uniqueID = If(Convert.IsDBNull(DrSQL("UniqueID")), 0, DrSQL("UniqueID"))
                        _produitID = If(Convert.IsDBNull(DrSQL("ProduitID")), String.Empty, DrSQL("ProduitID"))
                        _index = If(Convert.IsDBNull(DrSQL("IndexElt")), 0, DrSQL("IndexElt"))
                        _type = If(Convert.IsDBNull(DrSQL("TypeElt")), 0, DrSQL("TypeElt"))
                        _name = If(Convert.IsDBNull(DrSQL("Name")), String.Empty, DrSQL("Name"))
                        _label = If(Convert.IsDBNull(DrSQL("Label")), String.Empty, DrSQL("Label"))
                        _status = If(Convert.IsDBNull(DrSQL("Status")), 0, DrSQL("Status"))
                        _canal = If(Convert.IsDBNull(DrSQL("Canal")), 0, DrSQL("Canal"))
                        _canalAuto = If(Convert.IsDBNull(DrSQL("CanalAuto")), False, DrSQL("CanalAuto"))
                        _mode = If(Convert.IsDBNull(DrSQL("Mode")), 0, DrSQL("Mode"))
                        _speed = If(Convert.IsDBNull(DrSQL("Speed")), 0, DrSQL("Speed"))
                        _mtu = If(Convert.IsDBNull(DrSQL("Mtu")), 0, DrSQL("Mtu"))
                        _country = If(Convert.IsDBNull(DrSQL("Country")), String.Empty, DrSQL("Country"))
                        _powerDBM = If(Convert.IsDBNull(DrSQL("PowerDBM")), 0, DrSQL("PowerDBM"))
                        _distance = If(Convert.IsDBNull(DrSQL("Distance")), 0, DrSQL("Distance"))
                        _htmode = If(Convert.IsDBNull(DrSQL("HtMode")), 0, DrSQL("HtMode"))
                        _macaddress = If(Convert.IsDBNull(DrSQL("AdresseMAC")), "", DrSQL("AdresseMAC"))
                        _reseauID = If(Convert.IsDBNull(DrSQL("ReseauID")), 0, DrSQL("ReseauID"))
                        _ifIndex = If(Convert.IsDBNull(DrSQL("IfIndex")), 0, DrSQL("IfIndex"))
                        DrSQL.Close()
                        _Charge = True
                    End If
                Catch sqlex As SqlException
                Catch ex As Exception
                End Try
            End If

            MyCoMaster.Close()
        End Using
        Return _Charge
    End Function

    ''' <summary>
    ''' True when at least one row has the current UniqueID. Rows are not read, and an error gives
    ''' False with MaBaseSQL.Erreur.Status set.
    ''' </summary>
    Private Function _Existe() As Boolean
        Dim DrSQL As SqlDataReader
        _Existe = False
        Using MyCoMaster As New SqlConnection(DalGlobal.MaConnectionString)
            MyCoMaster.Open()
            ' recupère les infos de base de données
            Dim sql As String = "SELECT * FROM Elements WHERE UniqueID = @UniqueID"
            Dim MaCommand As New SqlCommand(sql, MyCoMaster)
            MaCommand.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)

            Try
                DrSQL = DalGlobal.MaBaseSQL.GetDataReader(MaCommand)

                ' A Nothing reader or a set error flag leaves the result False; Sauve() then
                ' checks the same flag to tell that case from a missing row.
                If (DrSQL IsNot Nothing) AndAlso (Not DalGlobal.MaBaseSQL.Erreur.Status) Then
                    _Existe = DrSQL.HasRows()
                    DrSQL.Close()
                End If

            Catch sqlex As SqlException
            Catch ex As Exception
            End Try

            MyCoMaster.Close()
        End Using
        Return _Existe
    End Function

    ''' <summary>
    ''' Writes every field as a new row under the current _uniqueID; the value returned by
    ''' MaBaseSQL.ExecuteNonQuery becomes the result, and any exception after the connection opens
    ''' leaves it False.
    ''' </summary>
    Private Function _Insert() As Boolean
        _Insert = False
        Using MyCoMaster As New SqlConnection(DalGlobal.MaConnectionString)
            MyCoMaster.Open()

            Dim sql As String = "INSERT INTO Elements (UniqueID, ProduitID, IndexElt, TypeElt, Name, Label, Status, Canal, CanalAuto, Mode, Country, PowerDBM, Distance, HtMode, Speed, Mtu, AdresseMAC, ReseauID, IfIndex) VALUES (@UniqueID, @ProduitID, @IndexElt, @TypeElt, @Name, @Label, @Status, @Canal, @CanalAuto, @Mode, @Country, @PowerDBM, @Distance, @HtMode, @Speed, @Mtu, @AdresseMAC, @ReseauID, @IfIndex)"
            Dim MaCommand As New SqlCommand(sql, MyCoMaster)
            ' _MajParametres binds all nineteen parameters named in the statement, so a column
            ' added here must also be bound there.
            _MajParametres(MaCommand)

            Try
                _Insert = DalGlobal.MaBaseSQL.ExecuteNonQuery(MaCommand)
            Catch ex As SqlException
            Catch ex As Exception
            End Try

            MyCoMaster.Close()
        End Using
        Return _Insert
    End Function

    ''' <summary>
    ''' Rewrites every column except UniqueID for the row with the current _uniqueID; with an ID of
    ''' 0 or below no statement runs and the result is False.
    ''' </summary>
    Private Function _Update() As Boolean
        _Update = False
        Using MyCoMaster As New SqlConnection(DalGlobal.MaConnectionString)
            MyCoMaster.Open()
            If _uniqueID > 0 Then
                Dim sql As String = "UPDATE Elements SET ProduitID = @ProduitID," &
                                                        "IndexElt = @IndexElt," &
                                                        "TypeElt = @TypeElt," &
                                                        "Name = @Name," &
                                                        "Label = @Label," &
                                                        "Status = @Status," &
                                                        "Canal = @Canal," &
                                                        "CanalAuto = @CanalAuto," &
                                                        "Mode = @Mode," &
                                                        "Country = @Country," &
                                                        "PowerDBM = @PowerDBM," &
                                                        "Distance = @Distance," &
                                                        "HtMode = @HtMode," &
                                                        "Speed = @Speed," &
                                                        "Mtu = @Mtu," &
                                                        "AdresseMAC = @AdresseMAC," &
                                                        "ReseauID = @ReseauID," &
                                                        "IfIndex = @IfIndex " &
                                                        "WHERE UniqueID = @UniqueID"
                Dim MaCommand As New SqlCommand(sql, MyCoMaster)
                ' The same parameter set as _Insert is bound, with @UniqueID used only in the
                ' WHERE clause.
                _MajParametres(MaCommand)

                Try
                    _Update = DalGlobal.MaBaseSQL.ExecuteNonQuery(MaCommand)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If

            MyCoMaster.Close()
        End Using
        Return _Update
    End Function

    Private Function _Cherche() As Boolean
        ' Permet de rechercher si l'élément existe déjà dans la base
        ' le ProduitID et l'index de cet élément doivent avoir été renseignés
        Dim DrSQL As SqlDataReader
        _Cherche = False

        Using MyCoMaster As New SqlConnection(DalGlobal.MaConnectionString)
            MyCoMaster.Open()
            ' Nothing or an empty ProduitID skips the query, since VB treats Nothing as equal to
            ' an empty string, and the result stays False.
            If _produitID <> String.Empty Then
                Dim sql As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID AND IndexElt = @IndexElt"
                Dim MaCommand As New SqlCommand(sql, MyCoMaster)
                MaCommand.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, _produitID)
                ' The Integer _index is bound; the NVarChar type of the temporary SqlParameter is
                ' not carried over, since only its name is used.
                MaCommand.Parameters.AddWithValue(New SqlParameter("@IndexElt", SqlDbType.NVarChar, 50).ParameterName, _index)
                Try
                    DrSQL = DalGlobal.MaBaseSQL.GetDataReader(MaCommand)
                    If (DrSQL IsNot Nothing) AndAlso (Not DalGlobal.MaBaseSQL.Erreur.Status) AndAlso DrSQL.HasRows Then
                        DrSQL.Read()
                        ' ProduitID is not reloaded because it is the search key; the UniqueID
                        ' read from the first matching row is what Sauve(ProduitID, Index) reuses.
                        _uniqueID = If(Convert.IsDBNull(DrSQL("UniqueID")), 0, DrSQL("UniqueID"))
                        _index = If(Convert.IsDBNull(DrSQL("IndexElt")), 0, DrSQL("IndexElt"))
                        _type = If(Convert.IsDBNull(DrSQL("TypeElt")), 0, DrSQL("TypeElt"))
                        _name = If(Convert.IsDBNull(DrSQL("Name")), String.Empty, DrSQL("Name"))
                        _label = If(Convert.IsDBNull(DrSQL("Label")), String.Empty, DrSQL("Label"))
                        _status = If(Convert.IsDBNull(DrSQL("Status")), 0, DrSQL("Status"))
                        _canal = If(Convert.IsDBNull(DrSQL("Canal")), 0, DrSQL("Canal"))
                        _canalAuto = If(Convert.IsDBNull(DrSQL("CanalAuto")), False, DrSQL("CanalAuto"))
                        _mode = If(Convert.IsDBNull(DrSQL("Mode")), 0, DrSQL("Mode"))
                        _country = If(Convert.IsDBNull(DrSQL("Country")), String.Empty, DrSQL("Country"))
                        _powerDBM = If(Convert.IsDBNull(DrSQL("PowerDBM")), 0, DrSQL("PowerDBM"))
                        _distance = If(Convert.IsDBNull(DrSQL("Distance")), 0, DrSQL("Distance"))
                        _htmode = If(Convert.IsDBNull(DrSQL("HtMode")), 0, DrSQL("HtMode"))
                        _speed = If(Convert.IsDBNull(DrSQL("Speed")), 0, DrSQL("Speed"))
                        _mtu = If(Convert.IsDBNull(DrSQL("Mtu")), 0, DrSQL("Mtu"))
                        _macaddress = If(Convert.IsDBNull(DrSQL("AdresseMAC")), "", DrSQL("AdresseMAC"))
                        _reseauID = If(Convert.IsDBNull(DrSQL("ReseauID")), 0, DrSQL("ReseauID"))
                        _ifIndex = If(Convert.IsDBNull(DrSQL("IfIndex")), 0, DrSQL("IfIndex"))
                        DrSQL.Close()
                        _Cherche = True
                    End If
                Catch sqlex As SqlException
                Catch ex As Exception
                End Try
            End If
            MyCoMaster.Close()
        End Using
        Return _Cherche
    End Function

    ''' <summary>
    ''' Removes every Elements row with this ProduitID, not only this element's row; an empty or
    ''' Nothing ProduitID deletes nothing and returns False.
    ''' </summary>
    Private Function _Delete() As Boolean
        _Delete = False
        Using MyCoMaster As New SqlConnection(DalGlobal.MaConnectionString)
            MyCoMaster.Open()

            If _produitID <> "" Then
                Dim sql As String = "DELETE Elements WHERE ProduitID = @ProduitID"
                Dim MaCommand As New SqlCommand(sql, MyCoMaster)
                MaCommand.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, _produitID)
                Try
                    _Delete = DalGlobal.MaBaseSQL.ExecuteNonQuery(MaCommand)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If


            MyCoMaster.Close()
        End Using
        Return _Delete
    End Function

    ''' <summary>
    ''' Appends one parameter per column to Cmd, named as in the INSERT and UPDATE statements, so
    ''' Cmd must not already hold them. Each SqlParameter is built only for its name, so
    ''' AddWithValue takes the type from the field: _status goes as an Integer despite Bit, and
    ''' _speed as a 64-bit integer despite Decimal.
    ''' </summary>
    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)
        ' Sent as it stands; a new instance has Nothing here unless ProduitID was set through the
        ' property, Cherche, a load or Sauve(ProduitID, Index).
        Cmd.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.NVarChar, 50).ParameterName, _produitID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@IndexElt", SqlDbType.Int).ParameterName, _index)
        Cmd.Parameters.AddWithValue(New SqlParameter("@TypeElt", SqlDbType.Int).ParameterName, _type)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Name", SqlDbType.NVarChar, 50).ParameterName, _name)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Label", SqlDbType.NVarChar, 50).ParameterName, _label)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Status", SqlDbType.Bit).ParameterName, _status)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Canal", SqlDbType.Int).ParameterName, _canal)
        Cmd.Parameters.AddWithValue(New SqlParameter("@CanalAuto", SqlDbType.Bit).ParameterName, _canalAuto)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Mode", SqlDbType.Int).ParameterName, _mode)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Country", SqlDbType.NVarChar, 10).ParameterName, _country)
        Cmd.Parameters.AddWithValue(New SqlParameter("@PowerDBM", SqlDbType.Int).ParameterName, _powerDBM)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Distance", SqlDbType.Int).ParameterName, _distance)
        Cmd.Parameters.AddWithValue(New SqlParameter("@HtMode", SqlDbType.Int).ParameterName, _htmode)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Speed", SqlDbType.Decimal).ParameterName, _speed)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Mtu", SqlDbType.Int).ParameterName, _mtu)
        Cmd.Parameters.AddWithValue(New SqlParameter("@AdresseMAC", SqlDbType.NVarChar, 50).ParameterName, _macaddress)
        Cmd.Parameters.AddWithValue(New SqlParameter("@ReseauID", SqlDbType.Int).ParameterName, _reseauID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@IfIndex", SqlDbType.Int).ParameterName, _ifIndex)
    End Sub


#End Region

End Class

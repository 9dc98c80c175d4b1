Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

''' <summary>
''' Serializable is required by Clone. Any field added later must also be serializable.
''' </summary>
<Serializable> _
Public Class C_dbElementReseau
    Implements ICloneable

#Region " Membres "
    Private _uniqueID As Integer
    Private _speed As Long '//Vitesse du lien en bp
    Private _mtu As Integer '//Taille des paquets en octets sur le lien
    Private _canal As Integer '//Canal radio utilisé par la connexion
    Private _canalAuto As Boolean '//Indique si le canal est en mode auto
    Private _mode As Integer '//mode de la radio a, b, g , n ...
    Private _country As String '//Pays utilisé pour la radio
    Private _powerDBM As Integer '//Puissance du signal en dBm
    Private _distance As Integer '//Distance de portée du signal radio en mètres
    Private _htmode As Integer '//Gamme de fréquence du signal 20, 40 , 80 MHz

    '//Pas stocké en base de données
    Private _fonctions As New C_dbFonctions '//Liste des fonctions disponible pour cet élément

#End Region


#Region " Accesseurs "
    Public Property UniqueID() As Integer
        Get
            Return _uniqueID
        End Get
        Set(ByVal Value As Integer)
            _uniqueID = Value
        End Set
    End Property
    Public Property Speed() As Long
        Get
            Return _speed
        End Get
        Set(ByVal value As Long)
            _speed = value
        End Set
    End Property
    Public Property Mtu() As Integer
        Get
            Return _mtu
        End Get
        Set(ByVal value As Integer)
            _mtu = value
        End Set
    End Property
    Public Property Canal() As Integer
        Get
            Return _canal
        End Get
        Set(ByVal value As Integer)
            _canal = value
        End Set
    End Property
    Public Property CanalAuto() As Boolean
        Get
            Return _canalAuto
        End Get
        Set(ByVal value As Boolean)
            _canalAuto = value
        End Set
    End Property
    Public Property Mode() As Integer
        Get
            Return _mode
        End Get
        Set(ByVal value As Integer)
            _mode = value
        End Set
    End Property
    Public ReadOnly Property LibelleMode() As String
        Get
            Dim Libelle As String
            ' Codes not listed, including the constructor's default of 0, give an empty label.
            Select Case _mode
                Case ProduitReseau.TypeWifiBand.a_only
                    Libelle = "a-only"
                    Exit Select
                Case ProduitReseau.TypeWifiBand.b_only
                    Libelle = "b-only"
                    Exit Select
                Case ProduitReseau.TypeWifiBand.g_only
                    Libelle = "g-only"
                    Exit Select
                Case ProduitReseau.TypeWifiBand.mixed_b_g
                    Libelle = "mixed b+g"
                    Exit Select
                Case ProduitReseau.TypeWifiBand.n_a
                    Libelle = "mixed a+n"
                    Exit Select
                Case ProduitReseau.TypeWifiBand.n_bg
                    Libelle = "mixed b+g+n"
                    Exit Select
                Case ProduitReseau.TypeWifiBand.n_g
                    Libelle = "mixed g+n"
                    Exit Select
                Case ProduitReseau.TypeWifiBand.ac
                    Libelle = "ac"
                    Exit Select
                Case Else
                    Libelle = ""
                    Exit Select
            End Select
            Return Libelle
        End Get
    End Property
    Public Property Country() As String
        Get
            Return _country
        End Get
        Set(ByVal value As String)
            _country = value
        End Set
    End Property
    Public Property PowerDBM() As Integer
        Get
            Return _powerDBM
        End Get
        Set(ByVal value As Integer)
            _powerDBM = value
        End Set
    End Property
    Public Property Distance() As Integer
        Get
            Return _distance
        End Get
        Set(ByVal value As Integer)
            _distance = value
        End Set
    End Property
    Public Property HTmode() As Integer
        Get
            Return _htmode
        End Get
        Set(ByVal value As Integer)
            _htmode = value
        End Set
    End Property

    ''' <summary>
    ''' Replacing this list also changes what Clone copies. The list is never written to the
    ''' database.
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
#Region " Constructeur "

    ''' <summary>
    ''' _uniqueID stays 0. _Charge and _Update treat 0 as having no row.
    ''' </summary>
    Public Sub New()
        _canal = 0
        _canalAuto = False
        _mode = 0
        _country = ""
        _powerDBM = -1 '//-1 = inconnu 
        _distance = -1 '//-1 = inconnu 
        _htmode = 0 '//0 = inconnu 
        _speed = 0
        _mtu = 0

    End Sub

#End Region
#Region " Methodes "


    ''' <summary>
    ''' Cherche dans la base de données l'interface correspondante
    ''' </summary>
    ''' <returns>Renvoi vrai si l'élement existe en base de données sinon renvoi Faux</returns>
    Public Function Charge() As Boolean
        Return _Charge()
    End Function
    ''' <summary>
    ''' Passe en paramètre un UniqueID et chercher dans la base de données l'interface correspondante
    ''' </summary>
    ''' <param name="UniqueID">Unique d'elements de reseau</param>
    ''' <returns>Renvoi vrai si l'élement existe en base de données sinon renvoi Faux</returns>
    Public Function Charge(ByVal UniqueID As Integer) As Boolean
        ' The ID is stored before the lookup. It stays on the object even when no row is found.
        _uniqueID = UniqueID
        Return _Charge()
    End Function
    ''' <summary>
    ''' Passe en paramètre un produitID et un interface (IfIndex), cherche et charge dans l'objet l'interface correspondante
    ''' </summary>
    ''' <param name="ProductID">Marque et type du matériel ex: LINKSYS-AP</param>
    ''' <param name="ifIndex">Index de l'interface sur l'equipement</param>
    ''' <returns>Renvoi vrai si l'interface existe en base de données sinon renvoi Faux</returns>
    Public Function Charge(ByVal ProductID As String, ByVal ifIndex As Integer) As Boolean
        ' On success, UniqueID is taken from the row found for this product and ifIndex pair.
        Return _Charge(ProductID, ifIndex)
    End Function


    ''' <summary>
    ''' Cherche dans la base de données l'interface correspondante
    ''' </summary>
    ''' <returns>Renvoi vrai si l'élement existe en base de données sinon renvoi Faux</returns>
    Public Function Existe() As Boolean
        Return _Existe()
    End Function
    ''' <summary>
    ''' Passe en paramètre un uniqueID et cherche dans la base de données l'interface correspondante
    ''' </summary>
    ''' <param name="UniqueID">UniqueID de l'interface</param>
    ''' <returns>Renvoi vrai si l'élement existe en base de données sinon renvoi Faux</returns>
    Public Function Existe(ByVal UniqueID As Integer) As Boolean
        ' _uniqueID is overwritten even when the element does not exist.
        _uniqueID = UniqueID
        Return _Existe()
    End Function

    ''' <summary>
    ''' Sauvegarde un interface dans la base de données
    ''' </summary>
    ''' <returns>Renvoi vrai si l'interface à pu être créé ou mise a jour sinon renvoi Faux pour une erreur d'insertion ou de mise à jour.</returns>
    ''' <remarks>Méthode d'insertion pour les données avec des requetes en clair</remarks>
    Public Function Sauve() As Boolean
        ' _Existe returns False both when no row matches and when the query fails. Only in the
        ' first case does Sauve take the insert path under a new ID.
        If Me._Existe Then
            Return Me._Update()
        ElseIf DalGlobal.MaBaseSQL.Erreur.Status Then
            Return False
        Else
            '//On cherche un unique ID disponible ?
            Me._uniqueID = Me.GetNext()
            Return Me._Insert()
        End If
    End Function
    ''' <summary>
    ''' Sauvegarde un interface existant dans la base de données ou insert une nouvelle interface
    ''' </summary>
    ''' <param name="UniqueID">UniqueID de l'interface</param>
    ''' <returns>Renvoi vrai si l'interface à pu être créé ou mise a jour sinon renvoi Faux pour une erreur d'insertion ou de mise à jour.</returns>
    ''' <remarks>Méthode d'insertion pour les données avec des requetes en clair</remarks>
    Public Function Sauve(ByVal UniqueID As Integer) As Boolean
        ' This overload keeps the caller's ID. If no row has that ID, the row is inserted under
        ' that exact ID rather than under GetNext.
        Me._uniqueID = UniqueID
        If Me._Existe Then
            Return Me._Update()
        Else
            Return Me._Insert()
        End If
    End Function

    ''' <summary>
    ''' Retourne la plus grande valeur de l'uniqueID de la table Elements
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Function GetMax() As Integer
        ' Max starts at 1. GetMax returns 1 whenever ExecuteScalar leaves it unchanged.
        Dim Max As Integer = 1

        '//Va chercher le dernier interfaceID de la base
        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()
            Dim CmdMax As New SqlCommand("SELECT MAX(UniqueID) FROM Elements", Cnx)
            DalGlobal.MaBaseSQL.ExecuteScalar(CmdMax, Max)
            Cnx.Close()
        End Using
        Return Max
    End Function

    ''' <summary>
    ''' Retourne le prochain uniqueID disponible
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Function GetNext() As Integer
        ' The next ID is one more than the current maximum. For example, if MAX(UniqueID) is 41,
        ' the next ID is 42.
        Return Me.GetMax() + 1
    End Function


    ''' <summary>
    ''' Clonage profond de notre objet 
    ''' </summary>
    ''' <returns>Copie <see cref="Clone"/></returns>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' BinaryFormatter copies the whole object graph, including _fonctions. Every type
        ' reachable from this object must be Serializable, or Serialize throws.
        Dim FonctionSerialisation As New BinaryFormatter
        Dim Copie As New Object
        Using Flux = New MemoryStream
            FonctionSerialisation.Serialize(Flux, Me)
            ' Serialize leaves the stream at its end. Deserialize must read from the start.
            Flux.Position = 0 '//On remet a zéro le flux
            Copie = FonctionSerialisation.Deserialize(Flux)
        End Using
        Return Copie
    End Function

#End Region

#Region "Fonctions and Subs Privates"
    '*****************************************************************************************
    '* SUBS ET FUNCTIONS PRIVES
    '*****************************************************************************************
    ''' <summary>
    ''' Cherche dans la base de données l'interface correspondante
    ''' </summary>
    ''' <returns>Renvoi vrai si l'élement existe en base de données sinon renvoi Faux</returns>
    Private Function _Charge() As Boolean
        Dim Resultat As Boolean = False '//Par defaut
        Dim DrIsOk As SqlDataReader

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            ' An ID of zero or less returns False without a query, and it leaves every field as it
            ' was.
            If Me._uniqueID > 0 Then

                Dim MySqlCmd As String = "SELECT * FROM Elements WHERE UniqueID = @UniqueID"
                Dim CmdIsOk As New SqlCommand(MySqlCmd, Cnx)
                CmdIsOk.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)

                Try
                    DrIsOk = DalGlobal.MaBaseSQL.GetDataReader(CmdIsOk, CommandBehavior.Default)

                    ' The fields are filled only when the reader is returned without an error
                    ' status and has a row. Otherwise they keep their previous values and the
                    ' result is False.
                    If DrIsOk IsNot Nothing AndAlso Not DalGlobal.MaBaseSQL.Erreur.Status Then
                        If DrIsOk.HasRows Then
                            ' Only the first row is read. Any further rows with the same UniqueID
                            ' are ignored.
                            DrIsOk.Read()
                            ' If returns Object here, so assigning the column value to the typed
                            ' field relies on implicit conversion with Option Strict Off. Each
                            ' column must convert to the field's type.
                            Me._canal = If(Convert.IsDBNull(DrIsOk("Canal")), 0, DrIsOk("Canal"))
                            Me._canalAuto = If(Convert.IsDBNull(DrIsOk("CanalAuto")), False, DrIsOk("CanalAuto"))
                            Me._mode = If(Convert.IsDBNull(DrIsOk("Mode")), 0, DrIsOk("Mode"))
                            Me._speed = If(Convert.IsDBNull(DrIsOk("Speed")), 0, DrIsOk("Speed"))
                            Me._mtu = If(Convert.IsDBNull(DrIsOk("Mtu")), 0, DrIsOk("Mtu"))
                            Me._country = If(Convert.IsDBNull(DrIsOk("Country")), String.Empty, DrIsOk("Country"))
                            ' A NULL PowerDBM loads as 0, not as the -1 that the constructor uses
                            ' for unknown. Distance follows the same rule.
                            Me._powerDBM = If(Convert.IsDBNull(DrIsOk("PowerDBM")), 0, DrIsOk("PowerDBM"))
                            Me._distance = If(Convert.IsDBNull(DrIsOk("Distance")), 0, DrIsOk("Distance"))
                            Me._htmode = If(Convert.IsDBNull(DrIsOk("HtMode")), 0, DrIsOk("HtMode"))
                            DrIsOk.Close() '//On ferme le DataReader

                            Resultat = True
                        End If
                    End If

                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            Cnx.Close()
        End Using
        Return Resultat
    End Function
    ''' <summary>
    ''' Passe en paramètre un produit_ID et un interface (IfIndex), cherche et charge dans l'objet l'interface correspondante
    ''' </summary>
    ''' <param name="ProductID">Marque et type du matériel ex: LINKSYS-AP</param>
    ''' <param name="ifIndex">Index de l'interface sur l'equipement</param>
    ''' <returns>Renvoi vrai si l'interface existe en base de données sinon renvoi Faux</returns>
    Private Function _Charge(ByVal ProductID As String, ByVal ifIndex As Integer) As Boolean
        Dim Resultat As Boolean = False '//Par defaut
        Dim DrIsOk As SqlDataReader

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            ' In Visual Basic, Nothing compares equal to "". Both an empty and a null ProductID
            ' therefore return False without a query.
            If ProductID <> "" Then

                Dim MySqlCmd As String = "SELECT * FROM Elements WHERE ProduitID = @ProduitID AND IfIndex = @IfIndex"
                Dim CmdIsOk As New SqlCommand(MySqlCmd, Cnx)
                ' The Int type named here is dropped as well. ProductID is a String, so @ProduitID
                ' is sent as a string value.
                CmdIsOk.Parameters.AddWithValue(New SqlParameter("@ProduitID", SqlDbType.Int).ParameterName, ProductID)
                CmdIsOk.Parameters.AddWithValue(New SqlParameter("@IfIndex", SqlDbType.Int).ParameterName, ifIndex)

                Try
                    DrIsOk = DalGlobal.MaBaseSQL.GetDataReader(CmdIsOk, CommandBehavior.Default)

                    If DrIsOk IsNot Nothing AndAlso Not DalGlobal.MaBaseSQL.Erreur.Status Then
                        If DrIsOk.HasRows Then
                            DrIsOk.Read()
                            ' Loading by product and interface also sets _uniqueID from the row. A
                            ' later Sauve then updates that same row.
                            Me._uniqueID = If(Convert.IsDBNull(DrIsOk("UniqueID")), 0, DrIsOk("UniqueID"))
                            Me._canal = If(Convert.IsDBNull(DrIsOk("Canal")), 0, DrIsOk("Canal"))
                            Me._canalAuto = If(Convert.IsDBNull(DrIsOk("CanalAuto")), False, DrIsOk("CanalAuto"))
                            Me._mode = If(Convert.IsDBNull(DrIsOk("Mode")), 0, DrIsOk("Mode"))
                            Me._speed = If(Convert.IsDBNull(DrIsOk("Speed")), 0, DrIsOk("Speed"))
                            Me._mtu = If(Convert.IsDBNull(DrIsOk("Mtu")), 0, DrIsOk("Mtu"))
                            Me._country = If(Convert.IsDBNull(DrIsOk("Country")), String.Empty, DrIsOk("Country"))
                            Me._powerDBM = If(Convert.IsDBNull(DrIsOk("PowerDBM")), 0, DrIsOk("PowerDBM"))
                            Me._distance = If(Convert.IsDBNull(DrIsOk("Distance")), 0, DrIsOk("Distance"))
                            Me._htmode = If(Convert.IsDBNull(DrIsOk("HtMode")), 0, DrIsOk("HtMode"))
                            DrIsOk.Close() '//On ferme le DataReader

                            Resultat = True
                        End If
                    End If

                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            Cnx.Close()
        End Using
        Return Resultat
    End Function

    ''' <summary>
    ''' Si l'élément existent, cette fonction renvoi la valeur True sinon False
    ''' </summary>
    ''' <returns>Renvoi vrai si l'élement existe en base de données sinon renvoi Faux.</returns>
    Private Function _Existe() As Boolean
        Dim Resultat As Boolean = False

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()
            Dim MySqlCmd As String = "SELECT * FROM Elements WHERE UniqueID = @UniqueID"
            Dim CmdIsOk As New SqlCommand(MySqlCmd, Cnx)
            CmdIsOk.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, _uniqueID)

            Dim DrIsOk As SqlDataReader

            Try
                ' Unlike _Charge, there is no check for an ID greater than zero. An ID of 0 is
                ' still queried.
                DrIsOk = DalGlobal.MaBaseSQL.GetDataReader(CmdIsOk, CommandBehavior.Default)
                If DrIsOk IsNot Nothing AndAlso Not DalGlobal.MaBaseSQL.Erreur.Status Then
                    ' HasRows is enough here, because existence is all that is needed and no
                    ' column is read.
                    Resultat = DrIsOk.HasRows
                    DrIsOk.Close() '//On ferme le DataReader
                End If
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Cnx.Close()
        End Using
        Return Resultat
    End Function

    ''' <summary>
    ''' Sauvegarde un interface existant dans la base de données
    ''' </summary>
    ''' <returns>Renvoi vrai si l'interface existant à pu être créé sinon renvoi Faux si erreur de création.</returns>
    ''' <remarks>Méthode d'insertion pour les données avec des requetes en clair</remarks>
    Private Function _Insert() As Boolean
        Dim Resultat As Boolean = False

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()
            Dim MySqlCmd As String = "INSERT INTO Elements (UniqueID, Canal, CanalAuto, Mode, Country, PowerDBM, Distance, HtMode, Speed, Mtu) VALUES (@UniqueID, @Canal, @CanalAuto, @Mode, @Country, @PowerDBM, @Distance, @HtMode, @Speed, @Mtu)"
            Dim InsertCmd As New SqlCommand(MySqlCmd, Cnx)

            Me._MajParametres(InsertCmd)
            Try
                ' A failed insert returns False, and ExecuteNonQuery leaves its cause in
                ' MaBaseSQL.Erreur.
                Resultat = DalGlobal.MaBaseSQL.ExecuteNonQuery(InsertCmd)
            Catch ex As SqlException
            Catch ex As Exception
            End Try
            Cnx.Close()
        End Using
        Return Resultat
    End Function

    ''' <summary>
    ''' Mise à jour de l'interface existant dans la base de données
    ''' </summary>
    ''' <returns>Renvoi vrai si l'interface existant à pu être créé sinon renvoi Faux si erreur de création.</returns>
    Private Function _Update() As Boolean
        Dim Resultat As Boolean = False

        Using Cnx As New SqlConnection(DalGlobal.MaConnectionString)
            Cnx.Open()

            ' An ID of zero or less returns False without sending an UPDATE.
            If Me._uniqueID > 0 Then


                Dim MySqlCmd As String = "UPDATE Elements SET Canal = @Canal,CanalAuto = @CanalAuto,Mode = @Mode,Country = @Country,PowerDBM = @PowerDBM,Distance = @Distance,HtMode = @HtMode,Speed = @Speed,Mtu = @Mtu WHERE UniqueID = @UniqueID"
                Dim UpdateCmd As New SqlCommand(MySqlCmd, Cnx)

                Me._MajParametres(UpdateCmd)
                Try
                    Resultat = DalGlobal.MaBaseSQL.ExecuteNonQuery(UpdateCmd)
                Catch ex As SqlException
                Catch ex As Exception
                End Try
            End If
            Cnx.Close()
        End Using
        Return Resultat
    End Function

    Private Sub _MajParametres(ByVal Cmd As SqlCommand)
        ' AddWithValue uses only the ParameterName of the new SqlParameter. The SqlDbType and size
        ' given to it are dropped, and the SQL type is inferred from the .NET value instead.
        Cmd.Parameters.AddWithValue(New SqlParameter("@UniqueID", SqlDbType.Int).ParameterName, Me._uniqueID)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Canal", SqlDbType.Int).ParameterName, Me._canal)
        Cmd.Parameters.AddWithValue(New SqlParameter("@CanalAuto", SqlDbType.Bit).ParameterName, Me._canalAuto)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Mode", SqlDbType.Int).ParameterName, Me._mode)
        ' The declared length of 10 is dropped along with the type. The value is sent at its full
        ' length.
        Cmd.Parameters.AddWithValue(New SqlParameter("@Country", SqlDbType.NVarChar, 10).ParameterName, Me._country)
        Cmd.Parameters.AddWithValue(New SqlParameter("@PowerDBM", SqlDbType.Int).ParameterName, Me._powerDBM)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Distance", SqlDbType.Int).ParameterName, Me._distance)
        Cmd.Parameters.AddWithValue(New SqlParameter("@HtMode", SqlDbType.Int).ParameterName, Me._htmode)
        ' Although Decimal is named here, _speed is a Long, so Speed is sent with the type
        ' inferred from a Long value.
        Cmd.Parameters.AddWithValue(New SqlParameter("@Speed", SqlDbType.Decimal).ParameterName, Me._speed)
        Cmd.Parameters.AddWithValue(New SqlParameter("@Mtu", SqlDbType.Int).ParameterName, Me._mtu)
    End Sub

#End Region


End Class

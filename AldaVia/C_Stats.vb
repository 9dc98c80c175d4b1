''' <summary>
''' Holds the counters filled by Charge. Each Charge call overwrites every counter, so a value set
''' through a property lasts only until the next load.
''' </summary>
Public Class C_Stats
	''' <summary>
	''' Courant:Produits EnLigne
	''' </summary>
	Public Property Produit_EnLigne As Integer
		Get
			Return _cptEnLigne
		End Get
		Set(value As Integer)
			_cptEnLigne = value
		End Set
	End Property
	Private _cptEnLigne As Integer

	''' <summary>
	''' Courant:Produits Non Disponibles
	''' </summary>
	Public Property Produit_NonDispo As Integer
		Get
			Return _cptNonDispo
		End Get
		Set(value As Integer)
			_cptNonDispo = value
		End Set
	End Property
	Private _cptNonDispo As Integer

	''' <summary>
	''' Courant:Nouveau Produit
	''' </summary>
	Public Property Produit_Nouveau As Integer
		Get
			Return _cptNouveau
		End Get
		Set(value As Integer)
			_cptNouveau = value
		End Set
	End Property
	Private _cptNouveau As Integer

	''' <summary>
	''' Courant : Produits nécessitant une action
	''' </summary>
	Public Property Produit_ModifConfig As Integer
		Get
			Return _cptModifConfig
		End Get
		Set(value As Integer)
			_cptModifConfig = value
		End Set
	End Property
	Private _cptModifConfig As Integer

	''' <summary>
	''' Fonctions Client()
	''' </summary>
	Public Property Fonction_Client As Integer
		Get
			Return _cptClient
		End Get
		Set(value As Integer)
			_cptClient = value
		End Set
	End Property
	Private _cptClient As Integer

	''' <summary>
	''' Fonctions AccessPoint
	''' </summary>
	Public Property Fonction_PA As Integer
		Get
			Return _cptPA
		End Get
		Set(value As Integer)
			_cptPA = value
		End Set
	End Property
	Private _cptPA As Integer

	''' <summary>
	''' Fonctions Mesh Point
	''' </summary>
	Public Property Fonction_Mesh As Integer
		Get
			Return _cptMesh
		End Get
		Set(value As Integer)
			_cptMesh = value
		End Set
	End Property
	Private _cptMesh As Integer

	''' <summary>
	''' Foncrtions AdHox
	''' </summary>
	Public Property Fonction_AdHoc As Integer
		Get
			Return _cptAdHoc
		End Get
		Set(value As Integer)
			_cptAdHoc = value
		End Set
	End Property
	Private _cptAdHoc As Integer

	''' <summary>
	''' Constucteru
	''' </summary>
	Public Sub New()
		' --------------------------------------------
		' On initialise les variables
		' --------------------------------------------
		_cptEnLigne = 0
		_cptNonDispo = 0
		_cptNouveau = 0
		_cptModifConfig = 0

		_cptClient = 0
		_cptPA = 0
		_cptMesh = 0
		_cptAdHoc = 0

	End Sub

	''' <summary>
	''' Charge les compteur selon la table des produits
	''' </summary>
	Public Sub Charge()
		' ======================================================================
		' On va calculer les différents
		' ======================================================================
		Dim Products As New C_dbProduits
		Dim Fonctions As New C_dbFonctions
		Dim Ret As Boolean
		Dim Prod As C_dbProduit
		Dim Role As Integer

		' ----------------------------------------------------------------------
		' PRODUITS
		' - On commence por charger tous les produits
		' ----------------------------------------------------------------------
		Ret = Products.Charge(False)
		' ----------------------------------------------------------------------
		' - Remise à Zéro des compteurs de produits
		' ----------------------------------------------------------------------
		_cptEnLigne = 0
		' The counters are reset before the load result is tested, so a failed load leaves zeros
		' rather than the previous figures.
		_cptNonDispo = 0
		_cptNouveau = 0
		_cptModifConfig = 0

		' ----------------------------------------------------------------------
		' - Parcours des produits
		' ----------------------------------------------------------------------
		If Ret = True Then
			' Each product goes into exactly one of the four counters, tested in this order:
			' undetected, new, invalid config, online. For example, one undetected product, one
			' new one, one with bConfigValide = 0 and two valid ones give NonDispo 1, Nouveau 1,
			' ModifConfig 1 and EnLigne 2, which add up to the five products.
			For Each Prod In Products
				' - Type d'équipement
				' - La détermination du type d'équipoement dépend à la foid des fonctions WIFI et du rôle utilisé pour le réseau

				' - On va trier en fonction de l'état du produit
				'	- On va tester s'il est détecté
				If Prod.Detected <> False Then
					'	- S'il est ko, On ne doit pas le compter
					If Prod.bNew <> 0 Then
						' A new product is counted here even when its configuration is invalid,
						' because bNew is tested before bConfigValide.
						_cptNouveau += 1
					Else
						'	- On va tester s'il est connu
						'	- S'il n'est pas connu il faut que l'on incrémente le compter
						If Prod.bConfigValide = 0 Then
							_cptModifConfig += 1
						Else
							'	- S'il est connu, on incrément le compter
							_cptEnLigne += 1
						End If
					End If
				Else
					' - S'il n'est pas détecté on incrémente le compteur
					_cptNonDispo += 1
				End If
			Next
		End If
		' ----------------------------------------------------------------------
		' FONCTIONS
		' - On commence par charger toutes les configurations wifi
		' ----------------------------------------------------------------------
		Ret = Fonctions.Charge
		' ----------------------------------------------------------------------
		' - Remise à Zéro des compteurs de produits
		' ----------------------------------------------------------------------
		_cptClient = 0
		_cptPA = 0
		_cptMesh = 0
		_cptAdHoc = 0

		If Ret = True Then
			' This loop runs only when Fonctions.Charge succeeds. Otherwise the four role counters
			' stay at the zeros set just above.
			For Each wConfig In Fonctions
				Role = wConfig.Role
				' - On incrémente le compteur
				Select Case Role
					' Roles 2 and 8 both count as access points. A role not listed here adds to no
					' counter, so the role totals can be smaller than the number of functions.
					Case ProduitReseau.TypeRole.AccessPoint, ProduitReseau.TypeRole.AccessPointIsolated
						_cptPA += 1
					Case ProduitReseau.TypeRole.InfraClient
						_cptClient += 1
					Case ProduitReseau.TypeRole.Mesh
						_cptMesh += 1
					Case ProduitReseau.TypeRole.AdHoc
						_cptAdHoc += 1
				End Select
			Next
		End If
	End Sub

	''' <summary>
	''' Charge les compteurs selon la table des produits pour un groupe donné
	''' </summary>
	Public Sub Charge(ByVal GroupeID As Integer)
		' ======================================================================
		' On va calculer les différents
		' ======================================================================

		Dim Products As New C_dbProduits
		Dim Fonctions As New C_dbFonctions
		Dim Ret As Boolean
		Dim Prod As C_dbProduit
		Dim Config As C_dbFonction
		Dim Role As Integer
		' ----------------------------------------------------------------------
		' PRODUITS
		' - On commence por charger tous les produits
		' ----------------------------------------------------------------------
		Ret = Products.Charge(False)
		' ----------------------------------------------------------------------
		' - Remise à Zéro des compteurs de produits
		' ----------------------------------------------------------------------
		_cptEnLigne = 0
		_cptNonDispo = 0
		_cptNouveau = 0
		_cptModifConfig = 0
		' ----------------------------------------------------------------------
		' - Parcours des produits
		' ----------------------------------------------------------------------
		If Ret = True Then
			' All products are loaded and then filtered here by GroupeID. Products of other groups
			' add to no counter, and a GroupeID that matches no product leaves every counter at
			' zero.
			For Each Prod In Products
				' - Type d'équipement
				' - La détermination du type d'équipoement dépend à la foid des fonctions WIFI et du rôle utilisé pour le réseau
				' - Seulement pour le groupe qui nous intéresse
				If Prod.GroupeID = GroupeID Then
					' - On va trier en fonction de l'état du produit
					'	- On va tester s'il est détecté
					If Prod.Detected <> False Then
						'	- S'il est ko, On ne doit pas le compter
						If Prod.bNew <> 0 Then
							_cptNouveau += 1
						Else
							'	- On va tester s'il est connu
							'	- S'il n'est pas connu il faut que l'on incrémente le compter
							If Prod.bConfigValide = 0 Then
								_cptModifConfig += 1
							Else
								'	- S'il est connu, on incrément le compter
								_cptEnLigne += 1
							End If
						End If
					Else
						' - S'il n'est pas détecté on incrémente le compteur
						_cptNonDispo += 1
					End If
				End If
			Next
		End If
		' ----------------------------------------------------------------------
		' FONCTIONS
		' - On commence par charger toutes les configurations wifi
		' ----------------------------------------------------------------------
		Ret = Fonctions.Charge
		' ----------------------------------------------------------------------
		' - Remise à Zéro des compteurs de produits
		' ----------------------------------------------------------------------
		_cptClient = 0
		_cptPA = 0
		_cptMesh = 0
		_cptAdHoc = 0
		If Ret = True Then
			For Each Config In Fonctions
				' Functions are matched through their group's UniqueID, against the same GroupeID
				' used to filter the products.
				If Config.Groupe.UniqueID = GroupeID Then
					Role = Config.Role
					' - On incrémente le compteur
					Select Case Role
						Case ProduitReseau.TypeRole.AccessPoint, ProduitReseau.TypeRole.AccessPointIsolated
							_cptPA += 1
						Case ProduitReseau.TypeRole.InfraClient
							_cptClient += 1
						Case ProduitReseau.TypeRole.Mesh
							_cptMesh += 1
						Case ProduitReseau.TypeRole.AdHoc
							_cptAdHoc += 1
					End Select
				End If
			Next
		End If
	End Sub

End Class

'----------------------------------------------------------------------------------------------------
'   Variables globales
'
'   Description :
'   MaBaseSQL est la base a laquelle le front end se connecte (C_dbLocal.Get*DB) et que toutes les
'   classes utilisent ; MaConnectionString est renseignee par C_dbLocal a la connexion.
'   Les indicateurs bNew* sont leves par CreateAllTables quand une table vient d'etre creee vide.
'----------------------------------------------------------------------------------------------------
Public Module DalGlobal
    Public MaConnectionString As String = ""
    Public MaBaseSQL As New C_dbLocal
    Public bNewPreferences As Boolean = False
    Public bNewPrefTraces As Boolean = False
    Public bNewConfigAlarmes As Boolean = False
    Public bNewInfos As Boolean = False
End Module

'----------------------------------------------------------------------------------------------------
'   Ressources de la couche d'acces aux donnees (ResDal.resx)
'----------------------------------------------------------------------------------------------------
Public Module AldaViaGlobal
    Public DalRM As New System.Resources.ResourceManager("AldaVia.ResDal", GetType(AldaViaGlobal).Assembly)
End Module

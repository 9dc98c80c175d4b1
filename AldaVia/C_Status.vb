' Counts rows of the Produits table, once for all rows and once for rows whose bDetected flag is
' nonzero, and keeps the two results in Total and Detected. Each public Refresh hands off to a
' private _refresh that runs both COUNT queries in turn through MaBaseSQL.ExecuteScalar on
' MaBaseSQL.Connection. The GroupeID overload limits both queries to one Groupe value. Both counts
' read 0 until a refresh writes them.
Imports System.Data.SqlClient

Public Class C_Status
	' ==============================================================================================================================
	' PROPRIETES
	' ==============================================================================================================================

	''' <summary>
	''' Le nombre de produits inventoriés
	''' </summary>
	Public Property Total As Integer
		Get
			Return _total
		End Get
		Set(value As Integer)
			_total = value
		End Set
	End Property
	''' <summary>
	''' Written by each refresh on success; a failed count leaves the previous value in place.
	''' </summary>
	Private _total As Integer

	''' <summary>
	''' Le nombre de produits détectés
	''' </summary>
	Public Property Detected As Integer
		Get
			Return _detected
		End Get
		Set(value As Integer)
			_detected = value
		End Set
	End Property
	Private _detected As Integer

	' ==============================================================================================================================
	' CONSTRUCTION
	' ==============================================================================================================================
	Public Sub New()
		_total = 0
		_detected = 0
	End Sub

	' ==============================================================================================================================
	' METHODES
	' ==============================================================================================================================

	''' <summary>
	''' Réévalue les statuts
	''' </summary>
	Public Function Refresh() As Boolean
		Return _refresh()
	End Function

	''' <summary>
	''' Force le calcul des statuts pour un groupe donné
	''' </summary>
	Public Function Refresh(ByVal GroupeID As Integer) As Boolean
		' Example: a group with 5 product rows, 3 of them flagged detected, gives Total 5 and
		' Detected 3.
		Return _refresh(GroupeID)
	End Function

	''' <summary>
	''' Réévalue les statuts
	''' </summary>
	Private Function _refresh() As Boolean
		Dim wRet As Boolean = True
		Dim myCommand As SqlCommand

		Dim reqSql As String
		Dim Value As Integer

		' --------------------------------------------------------
		' On compte les produits
		' --------------------------------------------------------

		Try
			' ++++++++++++++++++++++++++++++++++++++++++++++
			' - 1) Compte total
			' ++++++++++++++++++++++++++++++++++++++++++++++
			reqSql = "SELECT COUNT(*) FROM Produits"
			myCommand = New SqlCommand(reqSql, MaBaseSQL.Connection)

			' The result is read from Value only after a True return; on False _total keeps its
			' old value and the detected count still runs.
			If MaBaseSQL.ExecuteScalar(myCommand, Value) = True Then
				_total = Value
			Else
				wRet = False
			End If

			' ++++++++++++++++++++++++++++++++++++++++++++++
			' - 2) Compte Detected
			' ++++++++++++++++++++++++++++++++++++++++++++++
			reqSql = "SELECT COUNT(*) FROM Produits WHERE bDetected <> 0"
			' A row with NULL bDetected fails the <> 0 test, so it is counted in Total but not in
			' Detected.
			myCommand = New SqlCommand(reqSql, MaBaseSQL.Connection)

			If MaBaseSQL.ExecuteScalar(myCommand, Value) = True Then
				_detected = Value
			Else
				wRet = False
			End If
		Catch ex As SqlException
			' - Erreur de requete SQL
			Throw ex
		End Try

		' True only when both counts succeeded; a SqlException is rethrown instead of becoming
		' False.
		Return wRet
	End Function

	''' <summary>
	''' Réévalue les statuts
	''' </summary>
	Private Function _refresh(ByVal GroupeId As Integer) As Boolean
		Dim wRet As Boolean = True
		Dim myCommand As SqlCommand

		Dim reqSql As String
		Dim Value As Integer

		' --------------------------------------------------------
		' On compte les produits
		' --------------------------------------------------------
		Try
			' ++++++++++++++++++++++++++++++++++++++++++++++
			' - 1) Compte total
			' ++++++++++++++++++++++++++++++++++++++++++++++
			reqSql = "SELECT COUNT(*) FROM Produits WHERE Groupe=@Groupe"
			myCommand = New SqlCommand(reqSql, MaBaseSQL.Connection)
			' AddWithValue takes only the name from the temporary SqlParameter; its SqlDbType.Int
			' is not carried over, and the parameter type is inferred from the Integer GroupeId.
			myCommand.Parameters.AddWithValue(New SqlParameter("@Groupe", SqlDbType.Int).ParameterName, GroupeId)

			If MaBaseSQL.ExecuteScalar(myCommand, Value) = True Then
				_total = Value
			Else
				wRet = False
			End If

			' ++++++++++++++++++++++++++++++++++++++++++++++
			' - 2) Compte Detected
			' ++++++++++++++++++++++++++++++++++++++++++++++
			reqSql = "SELECT COUNT(*) FROM Produits WHERE Groupe=@Groupe AND bDetected <> 0"
			myCommand = New SqlCommand(reqSql, MaBaseSQL.Connection)
			' The second command gets its own @Groupe parameter, since the first command's
			' parameter collection is not shared.
			myCommand.Parameters.AddWithValue(New SqlParameter("@Groupe", SqlDbType.Int).ParameterName, GroupeId)

			If MaBaseSQL.ExecuteScalar(myCommand, Value) = True Then
				_detected = Value
			Else
				wRet = False
			End If
		Catch ex As SqlException
			' - Erreur de requete SQL
			Throw ex
		End Try

		Return wRet
	End Function
End Class

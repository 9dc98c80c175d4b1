'----------------------------------------------------------------------------------------------------
'   C_Convert
'
'   Description :
'   Conversion du niveau de signal entre dBm et pourcentage : -100 dBm = 0 %, -50 dBm = 100 %,
'   lineaire entre les deux et borne aux extremites, pour les gammes "g" et "n"
'----------------------------------------------------------------------------------------------------
Public Class C_Convert
    Private Const DBM_MIN As Integer = -100
    Private Const DBM_MAX As Integer = -50

    Public Shared Function Percent2dBm(ByVal Valeur As Integer, ByVal Gamme As String) As Integer
        Return DBM_MIN + Math.Max(0, Math.Min(100, Valeur)) * (DBM_MAX - DBM_MIN) \ 100
    End Function

    Public Shared Function Dbm2percent(ByVal Valeur As Integer, ByVal Gamme As String) As Integer
        Return (Math.Max(DBM_MIN, Math.Min(DBM_MAX, Valeur)) - DBM_MIN) * 100 \ (DBM_MAX - DBM_MIN)
    End Function

End Class

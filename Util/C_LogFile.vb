Imports System.IO

'----------------------------------------------------------------------------------------------------
'   C_LogFile
'
'   Description :
'   Ajoute une ligne datee avec son niveau (1 = erreur) au fichier Log\Log.txt a cote du programme
'----------------------------------------------------------------------------------------------------
Public Class C_LogFile
    Private Shared _lock As New Object

    Public Shared Sub Log(ByVal Level As Integer, ByVal Message As String)
        Dim Repertoire As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
        SyncLock _lock
            Directory.CreateDirectory(Repertoire)
            File.AppendAllText(Path.Combine(Repertoire, "Log.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Level.ToString & vbTab & Message & Environment.NewLine)
        End SyncLock
    End Sub

End Class

'----------------------------------------------------------------------------------------------------
'   C_LogFile
'
'   Description :
'   Ajoute une ligne datee avec son niveau (1 = erreur) au fichier Log\Log.txt a cote du programme
'----------------------------------------------------------------------------------------------------
Public Class C_LogFile
    Private Shared _lock As New Object

    Public Shared Sub Log(ByVal Level As Integer, ByVal Message As String)
        Dim Repertoire As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
        SyncLock _lock
            IO.Directory.CreateDirectory(Repertoire)
            IO.File.AppendAllText(IO.Path.Combine(Repertoire, "Log.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Level.ToString & vbTab & Message & Environment.NewLine)
        End SyncLock
    End Sub

End Class

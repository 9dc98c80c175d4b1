'----------------------------------------------------------------------------------------------------
'   Travail S10 de C_Snmp : reception des traps sur UDP 162 (InitializeReceiver, EventTrap,
'   StopReceiver), avec une vraie forme dont le fil tourne Application.Run (sous Xvfb), et les traps
'   et informs de net-snmp (snmptrap, snmpinform) envoyes a 127.0.0.1:162.
'----------------------------------------------------------------------------------------------------
Public Class TrapTests
    Implements IDisposable
    Private Const E As String = "1.3.6.1.4.1.28097."
    Private ReadOnly Snmp As New C_Snmp
    Private ReadOnly Recus As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly Fil As Threading.Thread
    Private Forme As Windows.Forms.Form

    Public Sub New()
        Dim Prete As New Threading.ManualResetEvent(False)
        Fil = New Threading.Thread(Sub()
                                       Forme = New Windows.Forms.Form
                                       AddHandler Forme.Load, Sub() Prete.Set()
                                       Windows.Forms.Application.Run(Forme)
                                   End Sub)
        Fil.SetApartmentState(Threading.ApartmentState.STA)
        Fil.Start()
        Prete.WaitOne()
        ' chaque trap : fil de la forme ou non, message (port de l'emetteur ote), puis OID=valeur
        AddHandler Snmp.EventTrap, Sub(Source, a) Recus.Enqueue(If(Threading.Thread.CurrentThread Is Fil, "", "HORS FIL ") &
            Text.RegularExpressions.Regex.Replace(a.Msg, "127\.0\.0\.1:\d+", "127.0.0.1") & "|" &
            If(a.OidList Is Nothing, "", String.Join(" ", a.OidList.Select(Function(v) v.Oid.ToString & "=" & v.Value.ToString))))
        Assert.True(Snmp.InitializeReceiver(Forme))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Snmp.StopReceiver()
        Forme.Invoke(New Windows.Forms.MethodInvoker(AddressOf Forme.Close))
        Fil.Join()
    End Sub

    ' Lance un outil de net-snmp et rend son code de sortie
    Private Shared Function Lance(ByVal Outil As String, ByVal Arguments As String) As Integer
        Using p As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(Outil, Arguments) With {.UseShellExecute = False})
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    ' S10 : trap v1, trap v2c puis inform, chacun leve sur le fil de la forme ; l'inform est acquitte.
    ' L'evenement precede l'acquittement : a la sortie de snmpinform, les trois sont la.
    <Fact>
    Public Sub Traps_RaisedOnFormThread()
        Assert.Equal(0, Lance("snmptrap", "-v 1 -c public 127.0.0.1:162 " & E & "0 127.0.0.3 6 17 0 " & E & "1.2.9.0 i 30"))
        Assert.Equal(0, Lance("snmptrap", "-v 2c -c public 127.0.0.1:162 0 " & E & "0.2 1.3.6.1.2.1.1.6.0 s Quai"))
        Assert.Equal(0, Lance("snmpinform", "-v 2c -c public -t 10 -r 0 127.0.0.1:162 0 " & E & "0.3 " & E & "12.0 s 51024017"))
        Assert.Equal({"------------ SNMPv1 TRAP from 127.0.0.1 ------------ |" & E & "1.2.9.0=30",
                      "------------ SNMPv2 TRAP from 127.0.0.1 ------------|1.3.6.1.2.1.1.3.0=0 1.3.6.1.6.3.1.1.4.1.0=" & E & "0.2 1.3.6.1.2.1.1.6.0=Quai",
                      "------------ SNMPv2 INFORM from 127.0.0.1 ------------|1.3.6.1.2.1.1.3.0=0 1.3.6.1.6.3.1.1.4.1.0=" & E & "0.3 " & E & "12.0=51024017"}, Recus)
    End Sub

    ' Apres StopReceiver rien ne suit (inform sans reponse, aucun evenement) ; relance, deux fois de suite :
    ' seul l'inform suivant est leve, sans message d'echec venu des sockets fermes
    <Fact>
    Public Sub StopReceiver_NothingFollows()
        Snmp.StopReceiver()
        Assert.NotEqual(0, Lance("snmpinform", "-v 2c -c public -t 1 -r 0 127.0.0.1:162 0 " & E & "0.3"))
        Assert.True(Snmp.InitializeReceiver(Forme))
        Assert.True(Snmp.InitializeReceiver(Forme))
        Assert.Equal(0, Lance("snmpinform", "-v 2c -c public -t 10 -r 0 127.0.0.1:162 0 " & E & "0.4"))
        Assert.Equal({"------------ SNMPv2 INFORM from 127.0.0.1 ------------|1.3.6.1.2.1.1.3.0=0 1.3.6.1.6.3.1.1.4.1.0=" & E & "0.4"}, Recus)
    End Sub
End Class

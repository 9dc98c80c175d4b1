'----------------------------------------------------------------------------------------------------
'   S1 et S4 en SNMPv3 par C_Snmp contre le snmpd de Debian, lance par le test sur 127.0.0.7:161 avec sa
'   propre configuration (un utilisateur par mode, sysLocation en ecriture), puis le chemin d'echec.
'----------------------------------------------------------------------------------------------------
Public Class SnmpdFixture
    Implements IDisposable
    ''' <summary>
    ''' Both snmpd binds to this loopback address and the tests send to it through HOTE, so any
    ''' change here moves both ends together.
    ''' </summary>
    Public Const Adresse As String = "127.0.0.7"
    ''' <summary>
    ''' A GUID in "N" format makes a fresh folder for each fixture instance, so no engine state or
    ''' user keys carry over from an earlier run; Dispose deletes it.
    ''' </summary>
    Private ReadOnly _dossier As String = IO.Path.Combine(IO.Path.GetTempPath, "snmpd-v3-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _snmpd As Process

    ' Dossier persistant, configuration et journal a lui ; -C : aucune autre configuration
    Public Sub New()
        IO.Directory.CreateDirectory(_dossier)
        ' Three USM users, one per security level, each get read-write access limited to the
        ' system subtree; that makes sysLocation writable and leaves 1.3.6.1.2.1.1.99.0 inside the
        ' view but absent, which gives noSuchObject.
        IO.File.WriteAllLines(IO.Path.Combine(_dossier, "snmpd.conf"), {
            "sysDescr Agent SNMPv3 de test",
            "createUser lecteur",
            "createUser auteur SHA motdepasse-auth",
            "createUser secret SHA motdepasse-auth AES motdepasse-priv",
            "rwuser -s usm lecteur noauth .1.3.6.1.2.1.1",
            "rwuser -s usm auteur auth .1.3.6.1.2.1.1",
            "rwuser -s usm secret priv .1.3.6.1.2.1.1"})
        Dim Journal = IO.Path.Combine(_dossier, "snmpd.log")
        ' -f keeps snmpd in the foreground so that this Process object is the daemon and Kill
        ' stops it; -Lf sends its messages to the log read below; -m "" loads no MIB modules.
        Dim Info As New ProcessStartInfo("/usr/sbin/snmpd", String.Format("-f -C -c {0}/snmpd.conf -Lf {1} -m """" udp:{2}:161", _dossier, Journal, Adresse)) With {.UseShellExecute = False}
        ' snmpd keeps its engine data and the keys derived from the createUser lines in the
        ' persistent directory, so pointing it here keeps them out of system folders.
        Info.EnvironmentVariables("SNMP_PERSISTENT_DIR") = _dossier
        _snmpd = Process.Start(Info)
        ' The log is polled up to 400 times, 50 ms apart, and the constructor returns as soon as
        ' the startup banner appears.
        For i = 1 To 400
            If IO.File.Exists(Journal) AndAlso IO.File.ReadAllText(Journal).Contains("NET-SNMP version") Then Return
            ' If snmpd has already exited, for example on a bad config or a taken port, waiting
            ' longer is pointless.
            If _snmpd.HasExited Then Exit For
            Threading.Thread.Sleep(50)
        Next
        ' The log is read before Dispose deletes the folder, so the exception carries snmpd's own
        ' messages.
        Dim Texte = If(IO.File.Exists(Journal), IO.File.ReadAllText(Journal), "")
        ' A constructor that throws yields no instance for the test framework to dispose, so the
        ' process and folder are cleaned up here.
        Dispose()
        Throw New InvalidOperationException("snmpd did not start: " & Texte)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _snmpd.HasExited Then _snmpd.Kill()
        ' The exit is awaited before the recursive delete so the daemon no longer holds files in
        ' the folder.
        _snmpd.WaitForExit()
        IO.Directory.Delete(_dossier, True)
    End Sub
End Class

''' <summary>
''' One snmpd serves every test in the class and their order is not fixed, so the read checks never
''' assume whether the sysLocation SET has already run.
''' </summary>
Public Class SnmpV3Tests
    Implements IClassFixture(Of SnmpdFixture)
    Private Const HOTE As String = SnmpdFixture.Adresse
    Private Const DESCR As String = "1.3.6.1.2.1.1.1.0"
    Private Const LIEU As String = "1.3.6.1.2.1.1.6.0"

    ' Un C_Snmp regle pour un utilisateur SNMPv3 ; types 2 = SHA1 et AES128
    Private Shared Function Client(ByVal Mode As Integer, ByVal Nom As String, Optional ByVal Mdp As String = "motdepasse-auth") As C_Snmp
        Return New C_Snmp With {.AuthPrivMode = Mode, .SecurityName = Nom, .AuthenticationValue = Mdp, .AuthenticationType = 2,
                                .PrivacyValue = "motdepasse-priv", .PrivacyType = 2}
    End Function

    Private Shared Function VbLieu(ByVal Texte As String) As SnmpSharpNet.Vb
        Return New SnmpSharpNet.Vb(New SnmpSharpNet.Oid(LIEU), New SnmpSharpNet.OctetString(Texte))
    End Function

    ' S1 : sysDescr et sysLocation en noAuthNoPriv, authNoPriv (SHA) et authPriv (SHA/AES)
    <Fact>
    Public Sub GetSnmp_V3_EachMode()
        Dim Lieux As New List(Of String)
        For Each u In {Client(0, "lecteur"), Client(1, "auteur"), Client(2, "secret")}
            ' The message argument shows Erreur.Description when a mode fails.
            Assert.True(u.GetSnmp(HOTE, DESCR, 3, 2000, 1), u.Erreur.Description)
            Assert.Equal("Agent SNMPv3 de test", u.Result(0).Value.ToString)
            Assert.True(u.GetSnmp(HOTE, LIEU, 3, 2000, 1), u.Erreur.Description)
            ' Checking the OID of the result confirms the agent answered that exact instance.
            Assert.Equal(LIEU, u.Result(0).Oid.ToString)
            Lieux.Add(u.Result(0).Value.ToString)
        Next
        ' All three users must read the same sysLocation, whatever value an earlier SET left
        ' there.
        Assert.Single(Lieux.Distinct)
    End Sub

    ' S4 : SET de sysLocation en authPriv (types tires des reglages), relu en noAuthNoPriv
    <Fact>
    Public Sub SetSnmp_V3_WritesSysLocation()
        Dim Auteur = Client(2, "secret")
        ' The write goes through the authPriv user, and a separate noAuthNoPriv client reads it
        ' back, so the value is checked in the agent and not in a client object.
        Assert.True(Auteur.SetSnmp(HOTE, VbLieu("Salle 12"), 3, 2000, 1), Auteur.Erreur.Description)
        Dim Lecteur = Client(0, "lecteur")
        Assert.True(Lecteur.GetSnmp(HOTE, LIEU, 3, 2000, 1))
        Assert.Equal("Salle 12", Lecteur.Result(0).Value.ToString)
    End Sub

    ' Echecs : mot de passe faux (rapport wrongDigests), utilisateur inconnu (unknownUserNames), MD5 non
    ' ecrit par le remplacant ; chacun pose Erreur et n'ecrit rien ; objet absent (noSuchObject)
    <Fact>
    Public Sub V3_Failures()
        ' With a wrong auth password the agent sends a usmStatsWrongDigests report; the check uses
        ' StartsWith because that counter keeps rising while the fixture lives.
        Dim Faux = Client(1, "auteur", "mauvais-motdepasse")
        Assert.False(Faux.GetSnmp(HOTE, DESCR, 3, 2000, 1))
        Assert.True(Faux.Erreur.Status)
        Assert.StartsWith("SNMPv3 report: 1.3.6.1.6.3.15.1.1.5.0 -> (Counter32) ", Faux.Erreur.Description)
        Dim Inconnu = Client(0, "personne")
        Assert.False(Inconnu.GetSnmp(HOTE, DESCR, 3, 2000, 1))
        Assert.StartsWith("SNMPv3 report: 1.3.6.1.6.3.15.1.1.3.0 -> (Counter32) ", Inconnu.Erreur.Description)
        ' A failed SET gives the fixed text "wrong digest" instead of the report OID and counter
        ' that GetSnmp gives.
        Dim FauxSet = Client(2, "secret", "mauvais-motdepasse")
        Assert.False(FauxSet.SetSnmp(HOTE, VbLieu("Cave"), 3, 2000, 1))
        Assert.True(FauxSet.Erreur.Status)
        Assert.Equal("SNMPv3 report: wrong digest", FauxSet.Erreur.Description)
        Dim Lecteur = Client(0, "lecteur")
        Assert.True(Lecteur.GetSnmp(HOTE, LIEU, 3, 2000, 1))
        ' NotEqual is used instead of a fixed value because the stored location depends on whether
        ' the SET test ran first.
        Assert.NotEqual("Cave", Lecteur.Result(0).Value.ToString)
        Assert.False(Lecteur.GetSnmp(HOTE, "1.3.6.1.2.1.1.99.0", 3, 2000, 1))
        Assert.Equal("SNMP No-Such-Object", Lecteur.Erreur.Description)
        ' One noSuchObject varbind makes the whole multi-get return Nothing, even though sysDescr
        ' alone would succeed.
        Assert.Null(Lecteur.GetMultipleSnmp(HOTE, {"1.3.6.1.2.1.1.99.0", DESCR}, 3, 2000, 1))
    End Sub
End Class

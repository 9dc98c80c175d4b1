'----------------------------------------------------------------------------------------------------
'   Stand-in des produits reseau (Device) : le repondeur UDAP des produits simules. Il ecoute sur
'   0.0.0.0:17784 pour tous les produits et repond a l'adresse UDP de l'emetteur, une trame par
'   produit concerne : destination Ethernet = le produit de cette MAC ; destination RAW (decouverte)
'   = tous les produits, ou seulement celui dont elle porte l'IP (GetMAC). En-tete de la reponse :
'   destination 00 02 + IP et port de la source de la requete, source 00 01 + MAC du produit, type
'   C001 ; puis la methode de la requete et ses TLV (codes T_OptionUdap), fin par le code 0.
'   Methodes : 1 decouverte, 2 GET_IP, 3 SET_IP (utilisateur et MD5(mot de passe + sysHash) verifies,
'   ErrorCode 0 ou 1 ; la nouvelle adresse est alors servie aussi en SNMP), 10 identification (la
'   duree est rangee dans l'OID de suivi 28097.1.2.9.0). Valeurs : les donnees SNMP du produit, et ses
'   champs nom, mac et syshash pour DeviceType, la MAC et sysHash.
'----------------------------------------------------------------------------------------------------
Public Class C_RepondeurUdap
    Private Const E As String = "1.3.6.1.4.1.28097."
    Private ReadOnly _produits As List(Of C_ProduitSimule)
    Private _ecoute As C_EcouteUdp

    Public Sub New(ByVal Produits As List(Of C_ProduitSimule))
        _produits = Produits
    End Sub

    Public Sub Start()
        _ecoute = New C_EcouteUdp(AddressOf Repond)
        _ecoute.Start(New Net.IPEndPoint(Net.IPAddress.Any, 17784))
    End Sub

    Public Sub [Stop]()
        If _ecoute IsNot Nothing Then _ecoute.Stop()
        _ecoute = Nothing
    End Sub

    ''' <summary>
    ''' Les reponses (une par produit concerne) a une trame UDAP recue.
    ''' </summary>
    Public Function Repond(ByVal Trame As Byte()) As List(Of Byte())
        Dim Reponses As New List(Of Byte())
        Dim Requete As New C_Udap
        If Trame.Length < 27 Then Return Reponses
        Requete.setBytes(Trame)
        Dim Entete As UdapDatagram = Requete.UdapDatagram
        If Requete.getMethod <> 1 AndAlso Trame(1) <> UdapDatagram.AdrEncoding.Ethernet Then Return Reponses
        For Each p In _produits.ToArray
            Dim Ip As String = Entete.getDestinationAddress
            If Trame(1) = UdapDatagram.AdrEncoding.Ethernet Then
                If Entete.getDestinationMacAddress <> p.Champ("mac").ToUpper Then Continue For
            ElseIf Trame(1) <> UdapDatagram.AdrEncoding.RAW OrElse (Ip <> "0.0.0.0" AndAlso Ip <> p.Adresse.ToString) Then
                Continue For
            End If
            Dim Reponse As New C_Udap
            Reponse.UdapDatagram.setDestinationAddress(2, Entete.getSourceAddress, CUShort(Trame(14) * 256 + Trame(15)), False)
            Reponse.UdapDatagram.setSourceAddress(New Byte() {0, 1}.Concat(Mac(p)).ToArray)
            Reponse.UdapDatagram.setType(&HC001US)
            Reponse.UcpDatagram.Flags = &HFF
            Reponse.UcpDatagram.InterfaceClassNumber = &H10001UI
            Reponse.UcpDatagram.MethodeNumber = Requete.UcpDatagram.MethodeNumber
            Dim Args As C_Tlvs = Reponse.UcpDatagram.Arguments
            Select Case Requete.getMethod
                Case 1
                    Ajoute(Args, T_OptionUdap.DeviceType, Texte(p.Champ("nom")))
                    Ajoute(Args, T_OptionUdap.FirmwareVersion, Texte(p.Valeur("1.3.6.1.2.1.1.1.0").ToString))
                    Ajoute(Args, T_OptionUdap.sysLocation, Texte(p.Valeur("1.3.6.1.2.1.1.6.0").ToString))
                    Dim Code As Integer = CInt(p.Valeur(E & "3.0").ToString)
                    Ajoute(Args, T_OptionUdap.ProductCode, New Byte() {CByte(Code >> 8 And &HFF), CByte(Code And &HFF)})
                    AjouteIP(Args, p)
                    Ajoute(Args, T_OptionUdap.sysHash, Octets(p.Champ("syshash")))
                    Ajoute(Args, T_OptionUdap.MacAddress, Texte(p.Champ("mac").ToUpper))
                Case 2
                    AjouteIP(Args, p)
                    Ajoute(Args, T_OptionUdap.ErrorCode, New Byte() {0})
                Case 3
                    Ajoute(Args, T_OptionUdap.ErrorCode, New Byte() {SetIP(p, Trame)})
                Case 10
                    For Each a As C_Tlv In Requete.UcpDatagram.Arguments
                        If a.Code = 15 AndAlso a.Data.Length = 4 Then p.Valeur(E & "1.2.9.0") = New Integer32(CInt(a.Data(0)) << 24 Or CInt(a.Data(1)) << 16 Or CInt(a.Data(2)) << 8 Or a.Data(3))
                    Next
                    Ajoute(Args, T_OptionUdap.ErrorCode, New Byte() {0})
                Case Else
                    Continue For
            End Select
            Reponses.Add(Reponse.UdapDatagram.GetBytes.Concat(Reponse.UcpDatagram.getBytes_CAT).ToArray)
        Next
        Return Reponses
    End Function

    ' SET_IP : apres l'en-tete UCP, IP, masque, passerelle (4 octets chacun), DHCP (1 octet), puis
    ' les TLV 13 (utilisateur) et 14 (MD5 du mot de passe suivi du sysHash) ; rend l'ErrorCode
    Private Function SetIP(ByVal p As C_ProduitSimule, ByVal Trame As Byte()) As Byte
        If Trame.Length < 40 Then Return 1
        Dim Args As New UcpDatagram
        Args.SetBytes(Trame.Skip(20).Take(7).Concat(Trame.Skip(40)).ToArray)
        Dim Utilisateur As Byte() = Nothing, MotDePasse As Byte() = Nothing
        For Each a As C_Tlv In Args.Arguments
            If a.Code = 13 Then Utilisateur = a.Data
            If a.Code = 14 Then MotDePasse = a.Data
        Next
        Dim Attendu As Byte() = Security.Cryptography.MD5.Create.ComputeHash(Texte(p.Champ("udap_motdepasse")).Concat(Octets(p.Champ("syshash"))).ToArray)
        If Utilisateur Is Nothing OrElse MotDePasse Is Nothing OrElse Text.Encoding.UTF8.GetString(Utilisateur) <> p.Champ("udap_utilisateur") OrElse Not MotDePasse.SequenceEqual(Attendu) Then Return 1
        Dim Ip As New Net.IPAddress(Trame.Skip(27).Take(4).ToArray)
        p.Valeur(E & "1.5.1.0") = New Integer32(If(Trame(39) <> 0, 2, 1))
        p.Valeur(E & "1.5.2.0") = New SnmpSharpNet.IpAddress(Ip)
        p.Valeur(E & "1.5.3.0") = New SnmpSharpNet.IpAddress(New Net.IPAddress(Trame.Skip(31).Take(4).ToArray))
        p.Valeur(E & "1.5.4.0") = New SnmpSharpNet.IpAddress(New Net.IPAddress(Trame.Skip(35).Take(4).ToArray))
        p.ChangeAdresse(Ip)
        Return 0
    End Function

    ' Adresse, masque, passerelle et DHCP, tels que SNMP les sert (28097.1.5.x)
    Private Shared Sub AjouteIP(ByVal Args As C_Tlvs, ByVal p As C_ProduitSimule)
        Ajoute(Args, T_OptionUdap.IpAddress, p.Adresse.GetAddressBytes)
        Ajoute(Args, T_OptionUdap.IpMask, Net.IPAddress.Parse(p.Valeur(E & "1.5.3.0").ToString).GetAddressBytes)
        Ajoute(Args, T_OptionUdap.IpGateway, Net.IPAddress.Parse(p.Valeur(E & "1.5.4.0").ToString).GetAddressBytes)
        Ajoute(Args, T_OptionUdap.Dhcp, New Byte() {If(p.Valeur(E & "1.5.1.0").ToString = "2", 1, 0)})
    End Sub

    Private Shared Sub Ajoute(ByVal Args As C_Tlvs, ByVal Code As T_OptionUdap, ByVal Data As Byte())
        Args.Add(New C_Tlv With {.Code = Code, .Data = Data})
    End Sub

    Private Shared Function Texte(ByVal s As String) As Byte()
        Return Text.Encoding.UTF8.GetBytes(s)
    End Function

    ' Octets ecrits en hexa, separes par des espaces, ":" ou "-"
    Private Shared Function Octets(ByVal s As String) As Byte()
        Return s.Split(New Char() {" "c, ":"c, "-"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray
    End Function

    Private Shared Function Mac(ByVal p As C_ProduitSimule) As Byte()
        Return Octets(p.Champ("mac"))
    End Function
End Class

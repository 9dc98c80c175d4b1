'----------------------------------------------------------------------------------------------------
'   Remplace la bibliotheque SnmpSharpNet : codage BER (X.690) des messages SNMP,
'   ecrit d'apres les RFC 1157, 1905 et 3416 (formes de longueur courte et longue, entiers signes et
'   non signes en complement a deux, sous-identifiants d'OID en base 128).
'----------------------------------------------------------------------------------------------------
Friend Module Ber

    ' Ecrit type, longueur et contenu
    Friend Function Tlv(ByVal Tag As Byte, ByVal Contenu As Byte()) As Byte()
        Dim Res As New List(Of Byte)
        Res.Add(Tag)
        Dim n As Integer = Contenu.Length
        If n < &H80 Then
            Res.Add(CByte(n))
        Else
            Dim Lg As New List(Of Byte)
            Do While n > 0
                Lg.Insert(0, CByte(n And &HFF))
                n >>= 8
            Loop
            Res.Add(CByte(&H80 Or Lg.Count))
            Res.AddRange(Lg)
        End If
        Res.AddRange(Contenu)
        Return Res.ToArray
    End Function

    ' Concatene des TLV deja codes
    Friend Function Joint(ByVal ParamArray Parts As Byte()()) As Byte()
        Dim Res As New List(Of Byte)
        For Each p In Parts
            Res.AddRange(p)
        Next
        Return Res.ToArray
    End Function

    ' Lit l'en-tete du TLV en Pos (Fin exclue) : rend la longueur, Pos pointe ensuite sur le contenu
    Friend Function Lit(ByVal Buf As Byte(), ByRef Pos As Integer, ByVal Fin As Integer, ByRef Tag As Byte) As Integer
        If Pos + 2 > Fin Then Throw New SnmpDecodingException("BER : message tronque")
        Tag = Buf(Pos)
        Dim n As Integer = Buf(Pos + 1)
        Pos += 2
        If n = &H80 Then Throw New SnmpDecodingException("BER : longueur indefinie")
        If n > &H80 Then
            Dim Cpt As Integer = n And &H7F
            If Cpt > 3 OrElse Pos + Cpt > Fin Then Throw New SnmpDecodingException("BER : longueur invalide")
            n = 0
            For i = 1 To Cpt
                n = (n << 8) Or Buf(Pos)
                Pos += 1
            Next
        End If
        If Pos + n > Fin Then Throw New SnmpDecodingException("BER : longueur au-dela du message")
        Return n
    End Function

    ' Lit un TLV du type attendu et rend son contenu
    Friend Function LitAttendu(ByVal Buf As Byte(), ByRef Pos As Integer, ByVal Fin As Integer, ByVal Attendu As Byte) As Byte()
        Dim Tag As Byte
        Dim n As Integer = Lit(Buf, Pos, Fin, Tag)
        If Tag <> Attendu Then Throw New SnmpDecodingException(String.Format("BER : type {0:X2} au lieu de {1:X2}", Tag, Attendu))
        Dim Res(n - 1) As Byte
        Array.Copy(Buf, Pos, Res, 0, n)
        Pos += n
        Return Res
    End Function

    ' Entier signe, sur le moins d'octets possible
    Friend Function EntierSigne(ByVal v As Long) As Byte()
        Dim b As New List(Of Byte)(Enumerable.Reverse(BitConverter.GetBytes(v)))
        Do While b.Count > 1 AndAlso ((b(0) = 0 AndAlso (b(1) And &H80) = 0) OrElse (b(0) = &HFF AndAlso (b(1) And &H80) <> 0))
            b.RemoveAt(0)
        Loop
        Return b.ToArray
    End Function

    ' Entier non signe : un 0 de tete si le bit de poids fort est a 1
    Friend Function EntierNonSigne(ByVal v As ULong) As Byte()
        Dim b As New List(Of Byte)(Enumerable.Reverse(BitConverter.GetBytes(v)))
        b.Insert(0, 0)
        Do While b.Count > 1 AndAlso b(0) = 0 AndAlso (b(1) And &H80) = 0
            b.RemoveAt(0)
        Loop
        Return b.ToArray
    End Function

    Friend Function LitSigne(ByVal Contenu As Byte(), ByVal Max As Integer) As Long
        If Contenu.Length < 1 OrElse Contenu.Length > Max Then Throw New SnmpDecodingException("BER : entier de taille invalide")
        Dim v As Long = If((Contenu(0) And &H80) <> 0, -1L, 0L)
        For Each o In Contenu
            v = (v << 8) Or o
        Next
        Return v
    End Function

    Friend Function LitNonSigne(ByVal Contenu As Byte(), ByVal Max As Integer) As ULong
        Dim n As Integer = Contenu.Length
        If n < 1 OrElse n > Max + 1 OrElse (n = Max + 1 AndAlso Contenu(0) <> 0) Then Throw New SnmpDecodingException("BER : entier non signe de taille invalide")
        Dim v As ULong = 0
        For Each o In Contenu
            v = (v << 8) Or o
        Next
        Return v
    End Function

    ' OID : les deux premiers arcs en 40*X+Y, puis chaque arc en base 128
    Friend Function CodeOid(ByVal Arcs As UInteger()) As Byte()
        Dim Res As New List(Of Byte)
        Dim Premier As ULong = If(Arcs.Length > 0, Arcs(0) * 40UL, 0UL) + If(Arcs.Length > 1, CULng(Arcs(1)), 0UL)
        SousIdentifiant(Res, Premier)
        For i = 2 To Arcs.Length - 1
            SousIdentifiant(Res, Arcs(i))
        Next
        Return Res.ToArray
    End Function

    Private Sub SousIdentifiant(ByVal Res As List(Of Byte), ByVal v As ULong)
        Dim Tmp As New List(Of Byte) From {CByte(v And &H7FUL)}
        v >>= 7
        Do While v > 0
            Tmp.Insert(0, CByte((v And &H7FUL) Or &H80UL))
            v >>= 7
        Loop
        Res.AddRange(Tmp)
    End Sub

    Friend Function LitOid(ByVal Contenu As Byte()) As UInteger()
        Dim Arcs As New List(Of UInteger)
        Dim v As ULong = 0
        For i = 0 To Contenu.Length - 1
            v = (v << 7) Or CULng(Contenu(i) And &H7F)
            If v > &H1FFFFFFFFUL Then Throw New SnmpDecodingException("BER : sous-identifiant trop grand")
            If (Contenu(i) And &H80) = 0 Then
                If Arcs.Count = 0 Then
                    Dim x As ULong = Math.Min(v \ 40UL, 2UL)
                    Arcs.Add(CUInt(x))
                    Arcs.Add(CUInt(v - x * 40UL))
                Else
                    Arcs.Add(CUInt(v))
                End If
                v = 0
            ElseIf i = Contenu.Length - 1 Then
                Throw New SnmpDecodingException("BER : OID tronque")
            End If
        Next
        Return Arcs.ToArray
    End Function
End Module

''' <summary>
''' Message SNMP illisible.
''' </summary>
Public Class SnmpDecodingException
    Inherits SnmpException
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

''' <summary>
''' Erreur SNMP (delai depasse, version non prise en charge, ...).
''' </summary>
Public Class SnmpException
    Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

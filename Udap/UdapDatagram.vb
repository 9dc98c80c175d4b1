' Holds the 20-byte UDAP header and converts it to and from bytes: an 8-byte destination address,
' an 8-byte source address, then a sequence number and a type, each two bytes big-endian. Callers
' fill it either through the setDestinationAddress and setSourceAddress overloads, which encode a
' RAW, Ethernet or UDP address into the 8-byte fields, or by passing received bytes to SetBytes.
' SetBytes decodes the address types and fills the string properties, and GetBytes then lays the
' fields out in order. Within each address, bytes 2 to 7 carry the address itself. The destination
' keeps a broadcast flag in byte 0 and the type in byte 1, while the source stores its type as a
' two-byte big-endian value.
Imports System

Public Class UdapDatagram

    Public Const UDAP_DEFAULT_PORT As UInt16 = 17784
    Public Const UDAP_TYPE_HOMEPLUG As UInt16 = 34939
    Public Const UDAP_TYPE_UCP As UInt16 = 49153

    ''' <summary>
    ''' Value stored with an address field to say how its bytes 2 to 7 are read: RAW as plain bytes,
    ''' Ethernet as a MAC, UDP as an IPv4 address plus port.
    ''' </summary>
    Public Enum AdrEncoding
        RAW = 0
        Ethernet = 1
        UDP = 2
    End Enum


    Structure UdapStruct
        Public DestinationAdresse() As Byte
        Public SourceAdresse() As Byte
        Public SequenceNumber As UInt16
        Public Type As UInt16
    End Structure

    ''' <summary>
    ''' Both address arrays are sized to 8 bytes by the constructor and by SetBytes, and the fixed
    ''' offsets in every other method rely on that size.
    ''' </summary>
    Private Buffer As UdapStruct


    '===  properties
    Private _BroadcastFlag As Boolean = False
    ''' <summary>
    ''' The type and address-string fields are written only by SetBytes or their own property
    ''' setters; the encoding setters such as setDestinationAddress leave them unchanged.
    ''' </summary>
    Private _TypeSource As Integer
    Private _TypeDestination As Integer
    Private _IPSource As String = ""
    Private _IPDestination As String = ""
    Private _MACSource As String = ""
    Private _MACDestination As String = ""

    Public Property BroadcastFlag() As Boolean
        Get
            Return _BroadcastFlag
        End Get
        Set(value As Boolean)
            _BroadcastFlag = value
        End Set
    End Property

    Public Property AdresseSource() As String
        Get
            Return _IPSource
        End Get
        Set(value As String)
            _IPSource = value
        End Set
    End Property

    Public Property AdresseDestination() As String
        Get
            Return _IPDestination
        End Get
        Set(value As String)
            _IPDestination = value
        End Set
    End Property

    Public Property MACAdresseDestination() As String
        Get
            Return _MACDestination
        End Get
        Set(value As String)
            _MACDestination = value
        End Set
    End Property

    Public Property MACAdresseSource() As String
        Get
            Return _MACSource
        End Get
        Set(value As String)
            _MACSource = value
        End Set
    End Property

    Public Property TypeSource() As Integer
        Get
            Return _TypeSource
        End Get
        Set(value As Integer)
            _TypeSource = value
        End Set
    End Property

    Public Property TypeDestination() As Integer
        Get
            Return _TypeDestination
        End Get
        Set(value As Integer)
            _TypeDestination = value
        End Set
    End Property

    Sub New()
        ReDim Buffer.DestinationAdresse(7)
        ReDim Buffer.SourceAdresse(7)
    End Sub

    ''' <summary>
    ''' Buf must hold at least 20 bytes: destination address 0 to 7, source address 8 to 15,
    ''' sequence number 16 and 17, type 18 and 19.
    ''' </summary>
    Public Sub SetBytes(Buf As Byte())
        Dim i As Integer = 0
        Dim valueBytes As Byte()
        ReDim valueBytes(1)
        ReDim Buffer.DestinationAdresse(7)
        ReDim Buffer.SourceAdresse(7)
        Array.Copy(Buf, 0, Buffer.DestinationAdresse, 0, Buffer.DestinationAdresse.Count)

        i = Buffer.DestinationAdresse.Count
        Array.Copy(Buf, i, Buffer.SourceAdresse, 0, Buffer.SourceAdresse.Count)
        i = i + Buffer.SourceAdresse.Count

        ' The sequence number and type are big-endian, as GetBytes writes them.
        Buffer.SequenceNumber = CUShort(Buf(i) * 256 + Buf(i + 1))
        ' Len of a UInt16 is 2, so the type starts two bytes after the sequence number.
        i = i + Len(Buffer.SequenceNumber)

        ' Bytes 12 34, for example, give 0x1234 = 4660.
        Buffer.Type = CUShort(Buf(i) * 256 + Buf(i + 1))

        ' Byte 0 is the destination broadcast flag and byte 1 the type, so only byte 1 is read:
        ' 00 02 and 01 02 both give 2 (UDP).
        valueBytes(0) = 0
        valueBytes(1) = Buffer.DestinationAdresse(1)

        ' Reversing on little-endian machines makes ToUInt16 read the pair as big-endian, so the
        ' result equals byte 1 alone.
        If BitConverter.IsLittleEndian Then
            Array.Reverse(valueBytes)
        End If

        _TypeDestination = BitConverter.ToUInt16(valueBytes, 0)

        ' Only the string for the decoded type is refreshed; the other address strings keep
        ' whatever they held before. A type outside 0 to 2 updates none of them.
        Select Case _TypeDestination
            Case AdrEncoding.UDP
                _IPDestination = getDestinationAddress()
            Case AdrEncoding.Ethernet
                _MACDestination = getDestinationMacAddress()
            Case AdrEncoding.RAW

        End Select

        ' The source type spans bytes 0 and 1 as a big-endian value, matching what
        ' setSourceAddress writes, e.g. 00 01 gives 1 (Ethernet).
        valueBytes(0) = Buffer.SourceAdresse(0)
        valueBytes(1) = Buffer.SourceAdresse(1)
        If BitConverter.IsLittleEndian Then
            Array.Reverse(valueBytes)
        End If
        _TypeSource = BitConverter.ToUInt16(valueBytes, 0)

        Select Case _TypeSource
            Case AdrEncoding.UDP
                _IPSource = getSourceAddress()
            Case AdrEncoding.Ethernet
                _MACSource = getSourceMacAddress()
            Case AdrEncoding.RAW

        End Select

    End Sub

    Public Function getDestinationAddress() As String
        Dim bIP(3) As Byte

        bIP(0) = Buffer.DestinationAdresse(2)
        bIP(1) = Buffer.DestinationAdresse(3)
        bIP(2) = Buffer.DestinationAdresse(4)
        bIP(3) = Buffer.DestinationAdresse(5)

        Return New System.Net.IPAddress(bIP).ToString()


    End Function

    Public Function getSourceAddress() As String
        Dim bIP(3) As Byte

        bIP(0) = Buffer.SourceAdresse(2)
        bIP(1) = Buffer.SourceAdresse(3)
        bIP(2) = Buffer.SourceAdresse(4)
        bIP(3) = Buffer.SourceAdresse(5)

        Return New System.Net.IPAddress(bIP).ToString()


    End Function

    ''' <summary>
    ''' Formats bytes 2 to 7 as six colon-separated hex pairs. Hex drops leading zeros, so single
    ''' digits are padded: 0x0A becomes "0A", giving strings such as 00:0A:1B:2C:3D:4E.
    ''' </summary>
    Public Function getSourceMacAddress() As String
        Dim sb As New System.Text.StringBuilder
        Dim bs As String


        For i As Integer = 2 To 7
            bs = Hex(Buffer.SourceAdresse(i))
            If bs.Length = 1 Then
                sb.Append("0")
            End If
            sb.Append(bs)
            If i <> 7 Then
                sb.Append(":")
            End If
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Same formatting as getSourceMacAddress, applied to the destination field.
    ''' </summary>
    Public Function getDestinationMacAddress() As String

        Dim sb As New System.Text.StringBuilder
        Dim bs As String

        For i As Integer = 2 To 7
            bs = Hex(Buffer.DestinationAdresse(i))
            If bs.Length = 1 Then
                sb.Append("0")
            End If
            sb.Append(bs)
            If i <> 7 Then
                sb.Append(":")
            End If
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Copies the first 8 bytes as given, so the array needs at least 8 bytes, and its bytes 0 and
    ''' 1 become the flag and type unchanged.
    ''' </summary>
    Public Sub setDestinationAddress(Addresse As Byte())
        For i = 0 To 7
            Buffer.DestinationAdresse(i) = Addresse(i)
        Next
    End Sub

    ''' <summary>
    ''' Byte 0 gets the broadcast flag (1 or 0) and byte 1 the address type, then bytes 2 to 7 are
    ''' filled according to that type; Port is used only for UDP.
    ''' </summary>
    Public Sub setDestinationAddress(TypeAddr As Integer, Adresse As String, Port As UInt16, Broadcast As Boolean)
        Dim prt As Byte()
        Dim parts As String()

        Dim i As Integer = 0

        _BroadcastFlag = Broadcast

        If _BroadcastFlag Then
            Buffer.DestinationAdresse(i) = 1
        Else
            Buffer.DestinationAdresse(i) = 0
        End If
        i = i + 1
        Buffer.DestinationAdresse(i) = CByte(TypeAddr)
        i = i + 1

        Select Case TypeAddr

            Case AdrEncoding.RAW

                ' Up to six dot-separated decimal parts fill bytes 2 onward, and missing parts or
                ' an empty string leave zeros, e.g. "1.2" gives 01 02 00 00 00 00.
                ReDim prt(5)
                If Adresse <> "" Then
                    parts = Adresse.Split(New Char() {"."c})
                    For j = 0 To parts.Count - 1
                        prt(j) = CByte(parts(j))
                    Next
                End If

                For j = 0 To 5
                    Buffer.DestinationAdresse(i + j) = prt(j)
                Next


            Case AdrEncoding.Ethernet

                ReDim prt(7)
                Dim mac As String = ""

                ' Colons, dashes and spaces are stripped so the MAC parses as a single hexadecimal
                ' number.
                mac = Adresse.Replace(":", "")
                mac = mac.Replace("-", "")
                mac = mac.Replace(" ", "")

                If mac <> "" Then
                    prt = BitConverter.GetBytes(Long.Parse(mac, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.CurrentCulture.NumberFormat))
                    If BitConverter.IsLittleEndian Then Array.Reverse(prt)
                End If

                ' After the reversal to big-endian, the MAC sits in the last six of the Long's
                ' eight bytes, e.g. 00:1A:2B:3C:4D:5E gives 00 00 00 1A 2B 3C 4D 5E, and bytes 2
                ' to 7 are copied. An empty string keeps the zeroed array from the ReDim.
                For j = 0 To 5
                    Buffer.DestinationAdresse(i + j) = prt(j + 2)
                Next

            Case AdrEncoding.UDP

                ReDim prt(3)

                If Adresse <> "" Then
                    parts = Adresse.Split(New Char() {"."c})
                    For j = 0 To parts.Count - 1
                        prt(j) = CByte(parts(j))
                    Next
                End If

                ' The four octets fill bytes 2 to 5, and i advances past them so the port follows
                ' directly.
                For j = 0 To 3
                    Buffer.DestinationAdresse(i) = prt(j)
                    i = i + 1
                Next
                ' The port goes into bytes 6 and 7 big-endian, e.g. 17784 (0x4578) becomes 45 78.
                prt = BitConverter.GetBytes(Port)
                If BitConverter.IsLittleEndian Then
                    Array.Reverse(prt)
                End If
                For j = 0 To prt.Count - 1
                    Buffer.DestinationAdresse(i + j) = prt(j)
                Next

        End Select

    End Sub

    ''' <summary>
    ''' Copies the first 8 bytes as given into the source field, so the array needs at least 8
    ''' bytes.
    ''' </summary>
    Public Sub setSourceAddress(Addresse As Byte())
        For i = 0 To 7
            Buffer.SourceAdresse(i) = Addresse(i)
        Next
    End Sub

    ''' <summary>
    ''' Unlike the destination, the source has no broadcast flag: bytes 0 and 1 hold the type as a
    ''' big-endian UInt16, so type 2 becomes 00 02. Bytes 2 to 7 follow the same per-type layout as
    ''' setDestinationAddress.
    ''' </summary>
    Public Sub setSourceAddress(TypeAddr As Integer, Adresse As String, Port As UInt16)
        Dim prt As Byte()
        Dim i As Integer = 0

        prt = BitConverter.GetBytes(CUShort(TypeAddr))
        If BitConverter.IsLittleEndian Then
            Array.Reverse(prt)
        End If
        For j = 0 To prt.Count - 1
            Buffer.SourceAdresse(i + j) = prt(j)
        Next
        i = i + prt.Count

        Select Case TypeAddr

            Case AdrEncoding.RAW

                ' Dot-separated decimal parts fill bytes 2 onward, and any parts not given stay
                ' zero.
                Dim parts As String() = Adresse.Split(New Char() {"."c})
                ReDim prt(5)
                For j = 0 To parts.Count - 1
                    prt(j) = CByte(parts(j))
                Next
                For j = 0 To 5
                    Buffer.SourceAdresse(i + j) = prt(j)
                Next

            Case AdrEncoding.Ethernet

                ' Each colon-separated part is a hex pair such as 1A.
                Dim parts As String() = Adresse.Split(New Char() {":"c})
                ReDim prt(5)
                For j = 0 To parts.Count - 1
                    prt(j) = Convert.ToByte(parts(j), 16)
                Next
                For j = 0 To 5
                    Buffer.SourceAdresse(i + j) = prt(j)
                Next

            Case AdrEncoding.UDP

                Dim parts As String() = Adresse.Split(New Char() {"."c})
                ReDim prt(3)
                For j = 0 To parts.Count - 1
                    prt(j) = CByte(parts(j))
                Next
                For j = 0 To 3
                    Buffer.SourceAdresse(i + j) = prt(j)
                Next
                ' The address took four bytes, so the big-endian port lands in bytes 6 and 7.
                i = i + 4
                prt = BitConverter.GetBytes(Port)
                If BitConverter.IsLittleEndian Then
                    Array.Reverse(prt)
                End If
                For j = 0 To prt.Count - 1
                    Buffer.SourceAdresse(i + j) = prt(j)
                Next
        End Select

    End Sub

    ''' <summary>
    ''' Stored as given; GetBytes writes it big-endian at bytes 16 and 17.
    ''' </summary>
    Public Sub setSequenceNumber(Sequence As UInt16)
        Buffer.SequenceNumber = Sequence
    End Sub

    ''' <summary>
    ''' Stored as given; GetBytes writes it big-endian at bytes 18 and 19.
    ''' </summary>
    Public Sub setType(Type As UInt16)
        Buffer.Type = Type
    End Sub

    Public Function GetBytes() As Byte()
        Dim rs As Byte()
        Dim i As Integer = 0
        Dim valueBytes As Byte()
        ' The length is 8 + 8 + 2 + 2 = 20 bytes because Len of each UInt16 field is 2. This is
        ' the header size C_Udap.setBytes assumes when it splits a received buffer.
        ReDim rs(Buffer.DestinationAdresse.Count + Buffer.SourceAdresse.Count + Len(Buffer.SequenceNumber) + Len(Buffer.Type) - 1)
        For j = 0 To Buffer.DestinationAdresse.Count - 1
            rs(i) = Buffer.DestinationAdresse(j)
            i = i + 1
        Next
        For j = 0 To Buffer.SourceAdresse.Count - 1
            rs(i) = Buffer.SourceAdresse(j)
            i = i + 1
        Next
        ' Each 16-bit field is reversed on little-endian machines so it goes out big-endian, e.g.
        ' sequence 1 becomes 00 01 and type 49153 (0xC001) becomes C0 01.
        valueBytes = BitConverter.GetBytes(Buffer.SequenceNumber)
        If BitConverter.IsLittleEndian Then
            Array.Reverse(valueBytes)
        End If
        For j = 0 To valueBytes.Count - 1
            rs(i) = valueBytes(j)
            i = i + 1
        Next
        valueBytes = BitConverter.GetBytes(Buffer.Type)
        If BitConverter.IsLittleEndian Then
            Array.Reverse(valueBytes)
        End If
        For j = 0 To valueBytes.Count - 1
            rs(i) = valueBytes(j)
            i = i + 1
        Next
        Return rs

    End Function


End Class

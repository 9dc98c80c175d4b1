''' <summary>
''' The method payload that follows the 20-byte UdapDatagram header. Wire format, big-endian like
''' the header:
'''   [0]     Flags (1 byte, 0xFF in requests)
'''   [1-4]   InterfaceClassNumber (UInt32, 0x00010001)
'''   [5-6]   MethodeNumber (UInt16: 1 discover, 2 GET_IP, 3 SET_IP, 10 identify, 11 SET_CAT, 12 SET_CAT_LOC)
'''   [7-...] arguments, each a TLV: [code, 1 byte][length, 1 byte][data, length bytes]
''' A code 0 ends the arguments, as does the end of the buffer, because receivers pass their whole
''' zero-padded buffer. getBytes emits only the first 7 bytes: SET_IP and identify append their own
''' bytes after it. SET_CAT and SET_CAT_LOC carry Arguments as TLVs, then the code 0.
''' </summary>
Public Class UcpDatagram

    Public Const HEADER_LENGTH As Integer = 7

    Private _Flags As Byte
    Private _InterfaceClassNumber As UInt32
    Private _MethodeNumber As UInt16
    Private _Arguments As New C_Tlvs

    Public Property Flags() As Byte
        Get
            Return _Flags
        End Get
        Set(value As Byte)
            _Flags = value
        End Set
    End Property

    Public Property InterfaceClassNumber() As UInt32
        Get
            Return _InterfaceClassNumber
        End Get
        Set(value As UInt32)
            _InterfaceClassNumber = value
        End Set
    End Property

    Public Property MethodeNumber() As UInt16
        Get
            Return _MethodeNumber
        End Get
        Set(value As UInt16)
            _MethodeNumber = value
        End Set
    End Property

    Public ReadOnly Property Arguments() As C_Tlvs
        Get
            Return _Arguments
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Function getBytes() As Byte()
        Dim rs(HEADER_LENGTH - 1) As Byte
        Dim valueBytes As Byte()

        rs(0) = _Flags
        valueBytes = BitConverter.GetBytes(_InterfaceClassNumber)
        If BitConverter.IsLittleEndian Then Array.Reverse(valueBytes)
        Array.Copy(valueBytes, 0, rs, 1, 4)
        valueBytes = BitConverter.GetBytes(_MethodeNumber)
        If BitConverter.IsLittleEndian Then Array.Reverse(valueBytes)
        Array.Copy(valueBytes, 0, rs, 5, 2)

        Return rs
    End Function

    ''' <summary>
    ''' SET_CAT: the header, then every argument as a TLV and the end code 0.
    ''' </summary>
    Public Function getBytes_CAT() As Byte()
        Dim rs As New List(Of Byte)(getBytes())

        For Each Argument As C_Tlv In _Arguments
            rs.Add(Argument.Code)
            rs.Add(CByte(Argument.Data.Length))
            rs.AddRange(Argument.Data)
        Next
        rs.Add(0)

        Return rs.ToArray()
    End Function

    ''' <summary>
    ''' SET_CAT_LOC: the same layout as SET_CAT; the location travels as a sysLocation argument.
    ''' </summary>
    Public Function getBytes_loc_CAT() As Byte()
        Return getBytes_CAT()
    End Function

    ''' <summary>
    ''' Reads the 7-byte header, then the TLVs into a new Arguments list, so a list handed out
    ''' before stays as it was. A TLV whose data runs past the buffer is dropped and ends the
    ''' parse. A buffer shorter than the header throws.
    ''' </summary>
    Public Sub SetBytes(Buf As Byte())
        Dim valueBytes(3) As Byte
        Dim i As Integer = HEADER_LENGTH
        Dim Argument As C_Tlv

        If Buf.Length < HEADER_LENGTH Then
            Throw New ArgumentException("UCP payload shorter than " & HEADER_LENGTH & " bytes")
        End If

        _Flags = Buf(0)
        Array.Copy(Buf, 1, valueBytes, 0, 4)
        If BitConverter.IsLittleEndian Then Array.Reverse(valueBytes)
        _InterfaceClassNumber = BitConverter.ToUInt32(valueBytes, 0)
        ReDim valueBytes(1)
        Array.Copy(Buf, 5, valueBytes, 0, 2)
        If BitConverter.IsLittleEndian Then Array.Reverse(valueBytes)
        _MethodeNumber = BitConverter.ToUInt16(valueBytes, 0)

        _Arguments = New C_Tlvs
        Do While i + 1 < Buf.Length AndAlso Buf(i) <> 0
            If i + 2 + Buf(i + 1) > Buf.Length Then Exit Do
            Argument = New C_Tlv
            Argument.Code = Buf(i)
            Argument.Data = New Byte(Buf(i + 1) - 1) {}
            Array.Copy(Buf, i + 2, Argument.Data, 0, Argument.Data.Length)
            _Arguments.Add(Argument)
            i = i + 2 + Argument.Data.Length
        Loop
    End Sub

    ''' <summary>
    ''' The text of the DeviceType argument, or "" when the frame has none.
    ''' </summary>
    Public Function getDeviceName() As String
        For Each Argument As C_Tlv In _Arguments
            If Argument.Code = T_OptionUdap.DeviceType Then
                Return System.Text.Encoding.UTF8.GetString(Argument.Data)
            End If
        Next
        Return ""
    End Function

End Class

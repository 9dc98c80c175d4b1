''' <summary>
''' One UCP argument: a code (T_OptionUdap) and its data.
''' </summary>
Public Class C_Tlv

    Private _Code As Byte
    Private _Data As Byte() = New Byte() {}

    Public Property Code() As Byte
        Get
            Return _Code
        End Get
        Set(value As Byte)
            _Code = value
        End Set
    End Property

    Public Property Data() As Byte()
        Get
            Return _Data
        End Get
        Set(value As Byte())
            _Data = value
        End Set
    End Property

End Class

''' <summary>
''' The arguments of a UCP frame, in frame order.
''' </summary>
Public Class C_Tlvs
    Inherits List(Of C_Tlv)

End Class

''' <summary>
''' Argument codes. 13 (user name), 14 (password) and 15 (identify duration) are written by hand
''' by the callers, and 0 ends the list.
''' </summary>
Public Enum T_OptionUdap As Byte
    DeviceType = 1
    FirmwareVersion = 2
    sysLocation = 3
    ProductCode = 4
    IpAddress = 5
    IpMask = 6
    IpGateway = 7
    Dhcp = 8
    ErrorCode = 9
    sysHash = 10
    MacAddress = 11
    sysBinary = 12
    paStart = 16
    paStop = 17
    paState = 18
    paDemo = 19
    paDeploy = 20
End Enum

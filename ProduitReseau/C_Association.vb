''' <summary>
''' One client associated with a wireless function; every field starts at zero or an empty string.
''' </summary>
Public Class C_Association
    ''' <summary>
    ''' Index is stored as given. Nothing in this class or in C_Associations keeps it in step with
    ''' the item's position in a list.
    ''' </summary>
    Private _Index As Integer = 0
    Private _MACAddress As String = ""
    Private _BSSID As String = ""
    Private _SSID As String = ""
    Private _Libelle As String = ""
    Private _SignaldBm As Integer = 0
    Private _SignalPrct As Integer = 0

    Public Property Index() As Integer
        Get
            ' Assigning to the property name sets the getter's result, the same as Return _Index.
            Index = _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property

    ''' <summary>
    ''' MACAddress is kept exactly as set, with no format check or change of case.
    ''' </summary>
    Public Property MACAddress() As String
        Get
            MACAddress = _MACAddress
        End Get
        Set(value As String)
            _MACAddress = value
        End Set
    End Property

    Public Property BSSID() As String
        Get
            BSSID = _BSSID
        End Get
        Set(value As String)
            _BSSID = value
        End Set
    End Property

    Public Property SSID() As String
        Get
            SSID = _SSID
        End Get
        Set(value As String)
            _SSID = value
        End Set
    End Property

    Public Property Libelle() As String
        Get
            Libelle = _Libelle
        End Get
        Set(value As String)
            _Libelle = value
        End Set
    End Property

    ''' <summary>
    ''' SignaldBm and SignalPrct are separate fields. Setting one never updates the other, so a
    ''' caller that fills only one leaves the other at 0.
    ''' </summary>
    Public Property SignaldBm() As Integer
        Get
            SignaldBm = _SignaldBm
        End Get
        Set(value As Integer)
            _SignaldBm = value
        End Set
    End Property

    Public Property SignalPrct() As Integer
        Get
            SignalPrct = _SignalPrct
        End Get
        Set(value As Integer)
            _SignalPrct = value
        End Set
    End Property

End Class

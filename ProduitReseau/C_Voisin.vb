''' <summary>
''' One mesh neighbour entry; every field starts at zero, an empty string or False until it is set.
''' </summary>
Public Class C_Voisin
    ''' <summary>
    ''' Index is stored as given; this class does not compare it with other entries, so duplicate or
    ''' zero values are kept.
    ''' </summary>
    Private _Index As Integer = 0
    ''' <summary>
    ''' It starts as an empty string and the setter cannot store Nothing, so MACAddress never
    ''' returns Nothing.
    ''' </summary>
    Private _MACAddress As String = ""
    Private _NextHop As String = ""
    Private _Phy As Integer = 0
    Private _Metric As Integer = 0
    Private _DiscoveryTimeOut As Integer = 0
    Private _DiscoveryRetries As Integer = 0
    Private _StateActive As Boolean = False
    Private _StateResolving As Boolean = False
    Private _DNSValid As Boolean = False
    Private _StateFixed As Boolean = False
    Private _StateResolved As Boolean = False
    Private _MeshId As String = ""
    Private _WlanIndex As Integer = 0

    Public Property Index() As Integer
        Get
            Index = _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property

    Public Property MACAddress() As String
        Get
            MACAddress = _MACAddress
        End Get
        Set(value As String)
            ' Spaces and dashes both become colons, so "00 1a-2b" is stored as "00:1a:2b"; digits
            ' and letter case are kept. Assigning Nothing throws, because Replace is called on the
            ' value.
            Dim tmp As String = value.Replace(" ", ":")
            ' Only spaces and dashes are rewritten, so other separators stay: "001a.2b3c" is
            ' stored unchanged.
            _MACAddress = tmp.Replace("-", ":")
        End Set
    End Property

    ''' <summary>
    ''' Unlike MACAddress, NextHop is stored verbatim: dashes or spaces are kept, and Nothing is
    ''' accepted and returned as is.
    ''' </summary>
    Public Property NextHop() As String
        Get
            NextHop = _NextHop
        End Get
        Set(value As String)
            _NextHop = value
        End Set
    End Property

    ''' <summary>
    ''' Phy and Metric accept any Integer, negatives included, with no range check.
    ''' </summary>
    Public Property Phy() As Integer
        Get
            Phy = _Phy
        End Get
        Set(value As Integer)
            _Phy = value
        End Set
    End Property

    Public Property Metric() As Integer
        Get
            Metric = _Metric
        End Get
        Set(value As Integer)
            _Metric = value
        End Set
    End Property

    ''' <summary>
    ''' DiscoveryTimeOut and DiscoveryRetries are only stored; nothing in this class uses them to
    ''' time or repeat any request.
    ''' </summary>
    Public Property DiscoveryTimeOut() As Integer
        Get
            DiscoveryTimeOut = _DiscoveryTimeOut
        End Get
        Set(value As Integer)
            _DiscoveryTimeOut = value
        End Set
    End Property

    Public Property DiscoveryRetries() As Integer
        Get
            DiscoveryRetries = _DiscoveryRetries
        End Get
        Set(value As Integer)
            _DiscoveryRetries = value
        End Set
    End Property
    ''' <summary>
    ''' The state flags are independent fields, and nothing here keeps them consistent, so
    ''' StateActive and StateResolving can both be True.
    ''' </summary>
    Public Property StateActive() As Boolean
        Get
            StateActive = _StateActive
        End Get
        Set(value As Boolean)
            _StateActive = value
        End Set
    End Property

    Public Property StateResolving() As Boolean
        Get
            StateResolving = _StateResolving
        End Get
        Set(value As Boolean)
            _StateResolving = value
        End Set
    End Property
    Public Property DNSValid() As Boolean
        Get
            DNSValid = _DNSValid
        End Get
        Set(value As Boolean)
            _DNSValid = value
        End Set
    End Property
    Public Property StateFixed() As Boolean
        Get
            StateFixed = _StateFixed
        End Get
        Set(value As Boolean)
            _StateFixed = value
        End Set
    End Property
    Public Property StateResolved() As Boolean
        Get
            StateResolved = _StateResolved
        End Get
        Set(value As Boolean)
            _StateResolved = value
        End Set
    End Property
    ''' <summary>
    ''' MeshId, like NextHop, keeps Nothing if it is assigned, so readers may need a null check.
    ''' </summary>
    Public Property MeshId() As String
        Get
            MeshId = _MeshId
        End Get
        Set(value As String)
            _MeshId = value
        End Set
    End Property
    ''' <summary>
    ''' WlanIndex reads 0 when it was never set, and the class cannot tell that apart from an
    ''' explicit 0.
    ''' </summary>
    Public Property WlanIndex() As Integer
        Get
            WlanIndex = _WlanIndex
        End Get
        Set(value As Integer)
            _WlanIndex = value
        End Set
    End Property

End Class

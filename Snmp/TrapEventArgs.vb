' Event data for an SNMP trap: the constructor sets a message and a variable binding collection
' once, and read-only properties expose them.
Imports SnmpSharpNet

Public Class TrapEventArgs
    Inherits EventArgs
    Private myMsg As String = Nothing
    Private myOidList As VbCollection

    Public ReadOnly Property Msg() As String
        Get
            Return myMsg
        End Get
    End Property

    Public ReadOnly Property OidList As VbCollection
        Get
            Return myOidList
        End Get
    End Property

    ''' <summary>
    ''' The collection reference is kept as passed, so the caller's later changes show through
    ''' OidList.
    ''' </summary>
    Public Sub New(ByVal theEventText As String, OidList As VbCollection)
        myMsg = theEventText
        myOidList = OidList
    End Sub
End Class

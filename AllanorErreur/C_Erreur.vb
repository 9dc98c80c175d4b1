'----------------------------------------------------------------------------------------------------
'   C_Erreur
'
'   Description :
'   Etat de la derniere operation : Status = True en cas d'erreur, avec sa description et sa source
'----------------------------------------------------------------------------------------------------
<Serializable>
Public Class C_Erreur
    ''' <summary>
    ''' Status starts False, so a new instance reports no error. Nothing here clears it again, so a
    ''' reused instance keeps its last error until a caller writes False back.
    ''' </summary>
    Private _status As Boolean = False
    Private _description As String = ""
    Private _source As String = ""
    Public Property Status() As Boolean
        Get
            Return _status
        End Get
        Set(ByVal Value As Boolean)
            _status = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    Public Property Source() As String
        Get
            Return _source
        End Get
        Set(ByVal Value As String)
            _source = Value
        End Set
    End Property
    ''' <summary>
    ''' Leaves all three fields at their initial values.
    ''' </summary>
    Public Sub New()

    End Sub
End Class

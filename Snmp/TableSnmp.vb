''' <summary>
''' Pairs an OID string with its value string; Dim makes both fields public.
''' </summary>
Public Structure TableSnmp
    Dim Oid As String
    Dim Valeur As String
End Structure

''' <summary>
''' Declares internal comparison and cloning contracts and enums classifying alarms and logs;
''' TypeLog numbering starts at 1, ending at Alarme 4.
''' </summary>
Friend Interface IComparable
	Function Compare(a As Object) As Boolean
End Interface
Friend Interface ICloneable
	Function Clone() As Object
End Interface
Public Enum CategorieAlarme
	Trace
	Poll
End Enum
Public Enum TypeAlarme
	NoAccessPoint
	NoReachable
	HighThreshold
	LowThreshold
	Roaming
End Enum
Public Enum TypeLog
	Config = 1
	Erreur
	Trap
	Alarme
End Enum

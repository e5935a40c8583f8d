''' <summary>
''' Two grouping kinds, numbered from 1, so no member has the value 0.
''' </summary>
Public Enum GroupType
	Combined = 1
	TreeAssignDispatcher = 2
End Enum

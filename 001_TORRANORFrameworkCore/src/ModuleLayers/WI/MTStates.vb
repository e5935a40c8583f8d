' Maintenance state codes; sparse values declared out of numeric order, so position carries no
' meaning.
Namespace ModuleLayers.WI
	''' <summary>
	''' Mögliche Stati einer Wartung
	''' </summary>
	Public Enum MTStates
		Undefined = 0
		[Opened] = 10
		Canceled = 20
		Incomplete = 70
		Closed = 90
		[Inactive] = 30
		[Suspended] = 40
		Exceeded = 50
		Queued = 60
		OptionalCompleted = 80
		FollowAfterExecution = 110
    End Enum
End Namespace

' Test kind codes: electrical is 0 and mechanical is 1.
Namespace ModuleLayers.WI
	Public Enum GePruefArt
		Elektrisch = 0
		Mechanisch = 1
    End Enum
End Namespace

' Test reasons with implicit values 0, 1 and 2 in declaration order.
Namespace ModuleLayers.WI
	Public Enum GePruefGrund
        Eingangspruefung
        Wiederkehrend
        Instandsetzung
    End Enum
End Namespace

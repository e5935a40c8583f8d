Namespace ModuleLayers.WI
	''' <summary>
	''' Groups string key constants; callers reach them through the type name, since instances carry
	''' no data of their own.
	''' </summary>
	Public Structure ExtendedAssignKeys
        ''' <summary>
        ''' Required because a Visual Basic Structure must have an instance member.
        ''' </summary>
        Private m_Dummy As Integer
        ''' <summary>
        ''' Declared without As, each constant takes the String type of its literal, and through
        ''' ExterneWartungsID each value equals its name, so renaming a constant alone keeps the key
        ''' text.
        ''' </summary>
        Public Const Auftraggeber = "Auftraggeber"
        Public Const AuftrAnsprId = "AuftrAnsprId"
        Public Const AuftrPostId = "AuftrPostId"
        Public Const Firma = "Firma"
        Public Const FirmaAnsprId = "FirmaAnsprId"
        Public Const FirmaPostId = "FirmaPostId"
        Public Const Endzeit = "Endzeit"
        Public Const Zeit = "Zeit"
        Public Const ExterneWartungsID = "ExterneWartungsID"
        ''' <summary>
        ''' The value differs from the constant name: ProzessVerantwortung, and
        ''' OperativeDurchfuehrung below.
        ''' </summary>
        Public Const Verantwortungstraeger = "ProzessVerantwortung"
        Public Const Aufgabentraeger = "OperativeDurchfuehrung"
        Public Const Funktionstraeger = "Funktionstraeger"
        Public Const Durchfuehrender = "Durchfuehrender"
        Public Const EXT_COMMENT = "EXT_COMMENT"
        Public Const ATV_Kategorie = "ATV_Kategorie"
        Public Const ATV_Bereich = "ATV_Bereich"
        ''' <summary>
        ''' These four keys share the ADE_Field prefix and, like the others after the two renamed
        ''' keys, keep values equal to their names.
        ''' </summary>
        Public Const ADE_Field_CycleValue = "ADE_Field_CycleValue"
        Public Const ADE_Field_Threshold = "ADE_Field_Threshold"
        Public Const ADE_Field_SetDateTime = "ADE_Field_SetDateTime"
        Public Const ADE_Field_SetUserId = "ADE_Field_SetUserId"
    End Structure
End Namespace

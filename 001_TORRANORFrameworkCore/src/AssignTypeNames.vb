''' <summary>
''' Holds three shared string codes used as assignment type names: Standort, Versorgung and
''' Objektbaum.
''' </summary>
Public Structure AssignTypeNames
	Public Shared Standort As String = "HID2ROOM"
	Public Shared Versorgung As String = "HID2ROOM2"
	Public Shared Objektbaum As String = "HID2HID"
End Structure

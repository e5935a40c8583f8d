''' <summary>
''' HID types (PIDX.HID_TYPEID) of the IT documentation's tree: a room holds workplaces (APs), an AP
''' holds the device components.
''' </summary>
Public Enum FixedObjectTypeIDs
    GerätKomponente = 1
    Room = 2
    AP = 3
End Enum

' Contract for device records: type UID, UID, name, a HID of the aliased ISH type, nullable dates
' and text attributes.
Imports HID = ISH.Type.Classes.HID

Public Interface ITGADevice
    Property TypeUID As Guid
    Property UID As Guid
    Property Name As String
    Property HID As HID
    Property Anschaffungsdatum As Date?
    Property Baujahr As Date?
    Property Inbetriebnahme As Date?
    Property Typenbezeichnung As String
    Property Hersteller As String
    Property TechLebensende As Date?
    Property Kostenstelle As String
    Property Pruefnummer As String
End Interface

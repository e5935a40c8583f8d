''' <summary>
''' Shows the HID of the element whose row is the inherited DataContext, for editing with the row.
''' </summary>
Public Class HIDEditor
End Class

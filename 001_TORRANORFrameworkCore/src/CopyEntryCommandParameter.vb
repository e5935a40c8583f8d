''' <summary>
''' Holds a source HID and a destination HID, set once by the constructor and exposed only through
''' read-only properties.
''' </summary>
Public Class CopyEntryCommandParameter
  Private m_Source As HID
  Private m_Dest As HID

  Public Sub New(ByVal source As HID, ByVal dest As HID)
    m_Source = source
    m_Dest = dest
  End Sub

  Public ReadOnly Property Source() As HID
    Get
      Return m_Source
    End Get
  End Property

  Public ReadOnly Property Dest() As HID
    Get
      Return m_Dest
    End Get
  End Property
End Class

' Declares a Prism aggregator event whose payload names a changed field and a hid. Both values are
' set only through the constructor and read back through read-only properties.
Namespace Events
Public Class ADEFieldValueChangedEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of ADEFieldValueChangedEventArgs)
End Class
Public Class ADEFieldValueChangedEventArgs
    Private m_FieldName As String
    Private m_Hid As String
    Private m_AssignUid As String
    Public ReadOnly Property FieldName As String
        Get
            Return Me.m_FieldName
        End Get
    End Property
    Public ReadOnly Property Hid As String
        Get
            Return Me.m_Hid
        End Get

    End Property


    Public Sub New(ByVal fieldName As String, ByVal hid As String)
        Me.m_FieldName = fieldName
        Me.m_Hid = hid
    End Sub
End Class
End Namespace

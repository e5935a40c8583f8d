' Stand-in for the host's configuration properties (ISH.PropertyService) and the published property values (ISH.PropertyValue).
' The host (or a test) sets the properties; Get answers a set value converted to the asked type, else the given default.
Namespace ISH

    Public Class PropertyService

        Private Shared ReadOnly m_Properties As New Dictionary(Of String, Object)

        Public Shared Sub [Set](key As String, value As Object)
            SyncLock m_Properties
                m_Properties(key) = value
            End SyncLock
        End Sub

        Public Shared Function [Get](key As String, Optional defaultValue As Object = Nothing) As Object
            SyncLock m_Properties
                Dim value As Object = Nothing
                Return If(m_Properties.TryGetValue(key, value), value, defaultValue)
            End SyncLock
        End Function

        Public Shared Function [Get](Of T)(key As String, defaultValue As T) As T
            Return CType(Convert.ChangeType([Get](key, CObj(defaultValue)), GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function

    End Class

    ''' <summary>A value that a plug-in publishes to the host's drawings: name, value and how to show it.</summary>
    Public Class PropertyValue

        Public Sub New(name As String, value As Object, Optional displayName As String = "", Optional category As String = "", Optional description As String = "", Optional typeName As String = "System.String", Optional converter As Object = Nothing)
            Me.Name = name
            Me.Value = value
            Me.DisplayName = displayName
            Me.Category = category
            Me.Description = description
            Me.TypeName = typeName
            Me.Converter = converter
        End Sub

        Public Property Name As String
        Public Property Value As Object
        Public Property DisplayName As String
        Public Property Category As String
        Public Property Description As String
        Public Property TypeName As String
        Public Property Converter As Object
    End Class

End Namespace

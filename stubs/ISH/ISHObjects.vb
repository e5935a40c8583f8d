' Stand-in for the host's view-model notice (ISH.ISHObjects.NotifyEventArgs).
Namespace ISH.ISHObjects

    ''' <summary>A view model's notice to its view: a property name and its new value.</summary>
    Public Class NotifyEventArgs(Of T)
        Inherits EventArgs

        Public Sub New(propertyName As String, value As T)
            Me.PropertyName = propertyName
            Me.Value = value
        End Sub

        Public ReadOnly Property PropertyName As String
        Public ReadOnly Property Value As T
    End Class

End Namespace

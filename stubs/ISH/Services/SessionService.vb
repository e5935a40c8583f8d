' Stand-in for the host's session service (ISH.SessionService): named values shared by the host and its plug-ins;
' every change is announced through SessionValueChanged.
Namespace ISH

    Public Class SessionService

        Private Shared ReadOnly m_Values As New Dictionary(Of String, Object)

        Public Shared Event SessionValueChanged(sender As Object, e As SessionValueChangedEventArgs)

        Public Shared Function [Get](key As String, Optional defaultValue As Object = Nothing) As Object
            SyncLock m_Values
                Dim value As Object = Nothing
                Return If(m_Values.TryGetValue(key, value), value, defaultValue)
            End SyncLock
        End Function

        Public Shared Sub [Set](key As String, value As Object)
            [Set](String.Empty, key, value)
        End Sub

        ''' <param name="sender">Who sets the value; listeners may skip their own changes.</param>
        Public Shared Sub [Set](sender As String, key As String, value As Object)
            Dim oldValue As Object
            SyncLock m_Values
                oldValue = [Get](key)
                m_Values(key) = value
            End SyncLock
            RaiseEvent SessionValueChanged(Nothing, New SessionValueChangedEventArgs(sender, key, oldValue, value))
        End Sub

    End Class

    Public Class SessionValueChangedEventArgs
        Inherits EventArgs

        Public Sub New(sender As String, key As String, oldValue As Object, newValue As Object)
            Me.Sender = sender
            Me.Key = key
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub

        Public ReadOnly Property Sender As String
        Public ReadOnly Property Key As String
        Public ReadOnly Property OldValue As Object
        Public ReadOnly Property NewValue As Object
    End Class

End Namespace

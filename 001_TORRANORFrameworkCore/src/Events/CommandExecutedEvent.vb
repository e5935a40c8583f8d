' Defines two Prism events: one reporting a UICommand together with a parameter, and one reporting
' a boolean dirty state for a sender. The command payload is read-only after construction, while
' the dirty-state payload keeps its sender and state in settable properties.
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core.Events

Namespace Events
Public Class CommandExecutedEvent
    Inherits CompositePresentationEvent(Of CommandExecutedEventArgs)
End Class

Public Class EditingDirtyStateChanged
    Inherits CompositePresentationEvent(Of EditingDirtyStateChangedEventArgs)
End Class


Public Class CommandExecutedEventArgs
    Private m_Param As Object
    Private m_Command As UICommand
    Public Sub New(ByVal Param As Object, ByVal Command As UICommand)
        Me.m_Param = Param
        Me.m_Command = Command
    End Sub

    ReadOnly Property Command As UICommand
        Get
            Return Me.m_Command
        End Get
    End Property

    ReadOnly Property Param As Object
        Get
            Return Me.m_Param
        End Get
    End Property
End Class

Public Class EditingDirtyStateChangedEventArgs


    Property Sender As Object
    Property State As Boolean


    Sub New(sender As Object, state As Boolean)
        Me.Sender = sender
        Me.State = state
    End Sub

End Class
End Namespace

Namespace Events

Public Class ObjectListUpgradeDataEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of ObjectListUpgradeDataEventArgs)
End Class

''' <summary>
''' Carries the publisher's DataTable itself, so subscribers see and can change the same table.
''' </summary>
Public Class ObjectListUpgradeDataEventArgs
    Private m_dt As Data.DataTable
    Public Sub New(ByVal dt As Data.DataTable)
        Me.m_dt = dt
    End Sub

    ReadOnly Property Table As Data.DataTable
        Get
            Return Me.m_dt
        End Get
    End Property
End Class

End Namespace

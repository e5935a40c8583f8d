' Defines a Prism event whose payload wraps one DataTable, set in the constructor and returned
' as-is by the read-only Table property.
Namespace Events

Public Class ObjectListUpgradeDataEvent
    Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of ObjectListUpgradeDataEventArgs)
End Class

Public Class ObjectListUpgradeDataEventArgs
    Private m_dt As System.Data.DataTable
    Public Sub New(ByVal dt As System.Data.DataTable)
        Me.m_dt = dt
    End Sub

    ReadOnly Property Table As System.Data.DataTable
        Get
            Return Me.m_dt
        End Get
    End Property
End Class

End Namespace

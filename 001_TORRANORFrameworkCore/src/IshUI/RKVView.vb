Imports System.Windows
Imports System.Windows.Controls

Namespace Global.IshUI.RKVView

    ''' <summary>
    ''' The location view of a data sheet; ShowOnlyStandort limits it to sites.
    ''' </summary>
    Public Class RKVView
        Inherits ContentControl

        Public Shared ReadOnly ShowOnlyStandortProperty As DependencyProperty = DependencyProperty.Register("ShowOnlyStandort", GetType(Boolean), GetType(RKVView), New PropertyMetadata(False))

        Public Property ShowOnlyStandort As Boolean
            Get
                Return CBool(GetValue(ShowOnlyStandortProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowOnlyStandortProperty, value)
            End Set
        End Property

    End Class

End Namespace

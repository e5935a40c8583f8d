' Holds the view given at construction and returns it through View as a DependencyObject.
Imports System.Windows

Public Class AppSpacePresenter
    Private m_View As IAppSpaceView
    Public Sub New(view As IAppSpaceView)
        m_View = view
    End Sub

    Public ReadOnly Property View As DependencyObject
        Get
            Return m_View
        End Get
    End Property
End Class

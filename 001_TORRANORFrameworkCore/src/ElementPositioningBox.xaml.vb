Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Unity

Public Class ElementPositioningBox
    Inherits UserControl

#Region "Members"
    Private m_ViewModel As ElementPositioningBoxViewModel
#End Region

#Region "Ctor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Loaded can fire again when the control is re-added to the tree, so the view model is
    ''' resolved once and reused.
    ''' </summary>
    Private Sub ElementPositioningBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'First check if loaded... additional instances will crash the UI
        If m_ViewModel Is Nothing Then
            Dim regionManager As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
            ' Without a region manager the DataContext stays unset, and the next Loaded tries
            ' again.
            If regionManager IsNot Nothing Then

                m_ViewModel = regionManager.AppSpace.UnityContainer.Resolve(Of ElementPositioningBoxViewModel)()
                Me.DataContext = m_ViewModel
            End If
        Else
            ' Puts this box's own view model back if the DataContext was replaced in the meantime.
            If Not Object.Equals(Me.DataContext, m_ViewModel) Then
                Me.DataContext = m_ViewModel
            End If
        End If
    End Sub

#End Region

End Class

Imports ISH.Wpf.Controls
Imports Microsoft.Practices.Unity

Public Class DataEditingPanel


    ''' <summary>
    ''' Stays Nothing until the Loaded handler resolves it from the container of the region manager
    ''' found for this panel.
    ''' </summary>
    Private m_ViewModel As DataEditingPanelViewModel

    ''' <summary>
    ''' Event Handler der beim Loaded-Event ausgelöst wird.
    ''' </summary>
    ''' <param name="sender">Das aufrufenende Objekt.</param>
    ''' <param name="e">Die Event-Argumente.</param>
    Private Sub DataEditingPanel_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            Dim regionManager As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
            ' Without a region manager the view model is never resolved and the DataContext is
            ' left unchanged.
            If Not regionManager Is Nothing Then
                m_ViewModel = regionManager.AppSpace.UnityContainer.Resolve(Of DataEditingPanelViewModel)()
                ' The view model gets the spanMain element before becoming the DataContext.
                m_ViewModel.ParentControl = spanMain
                DataContext = m_ViewModel
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class

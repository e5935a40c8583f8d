' Code-behind for the UwmReg view. When the DataContext changes, the PropertyChanged subscription
' moves from the old UwmRegViewModel to the new one. The handler is then called once with the name
' "uwmreg" so it sees the new view model immediately.
Imports System.ComponentModel
Imports System.Windows.Controls

Partial Public Class UwmReg
    Inherits UserControl

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub UwmReg_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        '----------------------------------------
        If TypeOf e.OldValue Is UwmRegViewModel Then
            ' Detaching from the old view model stops it from notifying this control after it has
            ' been replaced.
            RemoveHandler DirectCast(e.OldValue, UwmRegViewModel).PropertyChanged, AddressOf OnViewModelPropertyChanged
        End If
        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is UwmRegViewModel Then
            Dim viewModel As UwmRegViewModel = DirectCast(Me.DataContext, UwmRegViewModel)
            AddHandler viewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged

            ' Initial call so the handler runs once for a newly attached view model without
            ' waiting for a property change.
            OnViewModelPropertyChanged(Me, New PropertyChangedEventArgs("uwmreg"))
        End If
    End Sub

    Private Sub OnViewModelPropertyChanged(ByVal sender As System.Object, ByVal e As PropertyChangedEventArgs)
    End Sub
End Class

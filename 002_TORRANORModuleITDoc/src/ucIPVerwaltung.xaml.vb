Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for ucIPVerwaltung.xaml
''' </summary>
Partial Public Class ucIPVerwaltung
    Inherits UserControl

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        Me.InitializeComponent()

    End Sub

    Private Sub ucIPVerwaltung_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not Me.DataContext Is Nothing AndAlso TypeOf (Me.DataContext) Is IPVerwaltungViewModel Then
            ' Command states are only queried again once the bound view model is in place.
            CType(Me.DataContext, IPVerwaltungViewModel).RaiseCanExecuteChanged()
        End If
    End Sub
End Class

''' <summary>
''' The buttons only raise Save or Cancel; the control handles nothing else itself.
''' </summary>
Public Class Pruefbericht
    Inherits System.Windows.Controls.UserControl

    Public Event Save()

	Public Event Cancel()

	Public Sub New()

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

	End Sub

	Private Sub Button_Click_1(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		RaiseEvent Save()
	End Sub

	Private Sub Button_Click_2(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		RaiseEvent Cancel()
	End Sub
End Class

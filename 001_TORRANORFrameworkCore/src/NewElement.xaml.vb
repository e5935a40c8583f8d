' Dialog part for a new element that remembers where its hosting FDialog stood when it closed. The
' next instance moves back to that spot, because the position field is Shared by all instances.
Imports System.Windows
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Commands


Public Class NewElement : Inherits DialogUIPart

	Private Shared m_DialogPosition As Point

	Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
		RaiseDialogCloseEvent(sender, EventArgs.Empty)
	End Sub

	Private Sub NewElement_CloseDialog(sender As Object, e As System.EventArgs) Handles Me.CloseDialog

		'STORE POSITION OF WINDOW
		If TypeOf (Parent) Is FDialog Then
			Dim dialog As FDialog = CType(Parent, FDialog)
			m_DialogPosition = New Point(dialog.Left, dialog.Top)
		End If

	End Sub

	Private Sub NewElement_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

		'START OF DIALOG SHIFT TO IT'S REMEMBERD POSITION
		If m_DialogPosition.X <> 0.0 Then
			If TypeOf (Parent) Is FDialog Then
				Dim dialog As FDialog = CType(Parent, FDialog)
				dialog.Left = m_DialogPosition.X
				dialog.Top = m_DialogPosition.Y
			End If
		End If

	End Sub

End Class

' Dialog content that stores its hosting FDialog's position on close in a Shared field and
' restores it when the next instance loads, so all instances of this class share one remembered
' place.
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core

Public Class NewTermin
	Inherits DialogUIPart

	Private Shared m_DialogPosition As Point
	Sub New()
		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()
		Me.Width = 380
		Me.Height = 270
	End Sub

	Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
		' Goes through the close event, so cancelling also records the dialog position.
		RaiseDialogCloseEvent(sender, EventArgs.Empty)
	End Sub

	Private Sub NewElement_CloseDialog(sender As Object, e As EventArgs) Handles Me.CloseDialog
		If TypeOf Me.Parent Is TORRANOR.Framework.Core.FDialog Then
			Dim Dialog As TORRANOR.Framework.Core.FDialog = DirectCast(Me.Parent, TORRANOR.Framework.Core.FDialog)
			m_DialogPosition = New Point(Dialog.Left, Dialog.Top)
		End If
	End Sub

	Private Sub NewElement_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		' X = 0 means no position saved yet.
		If Not m_DialogPosition.X = 0 Then
			If TypeOf Me.Parent Is TORRANOR.Framework.Core.FDialog Then
				Dim Dialog As TORRANOR.Framework.Core.FDialog = DirectCast(Me.Parent, TORRANOR.Framework.Core.FDialog)
				Dialog.Left = m_DialogPosition.X
				Dialog.Top = m_DialogPosition.Y
			End If
		End If
	End Sub
End Class

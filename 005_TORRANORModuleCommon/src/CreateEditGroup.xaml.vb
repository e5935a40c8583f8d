Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core

Partial Public Class CreateEditGroup
	Inherits DialogUIPart

	#Region "Declarations"
	#End Region

	Public Sub New()
		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	#Region "Events"

 	''' <summary>
 	''' Closes without setting DialogResult, and passes the button as sender rather than the
 	''' dialog.
 	''' </summary>
 	Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
 		RaiseDialogCloseEvent(sender, EventArgs.Empty)
 	End Sub


	#End Region
End Class

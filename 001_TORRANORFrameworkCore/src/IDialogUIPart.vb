Imports System.ComponentModel

''' <summary>
''' Dieses Interface ist für alle diejenigen UIParts, die in einem Dialog angezeigt werden sollen
''' </summary>
''' <remarks></remarks>
Public Interface IDialogUIPart
	Inherits IUIPart
	''' <summary>
	''' Wird ausgelöst, wenn das das UI-Part den Dialog schliessen will
	''' </summary>
	''' <remarks></remarks>
	Event CloseDialog As EventHandler

	''' <summary>
	''' DialogResult des UI-Parts
	''' </summary>
	''' <remarks></remarks>
       Property DialogResult As Boolean?

	''' <summary>
	''' Wenn True, wird der Dialog automatisch geschlossen, wenn das ViewModel.Ok ausgelöst wird
	''' </summary>
	''' <remarks></remarks>
	Property CloseOnOK As Boolean

	''' <summary>
	''' Muss im Closing-Event der View aufgerufen werden
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
       Sub DialogClosing(sender As Object, e As CancelEventArgs)
   End Interface

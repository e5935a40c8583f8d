''' <summary>
''' Basis-Interface für ViewModels von Dialogen
''' </summary>
''' <remarks></remarks>
Public Interface IDialogViewModel

	''' <summary>
	''' Wird ausgelöst, wenn der Dialog mit OK geschlossen wird
	''' </summary>
	Event Ok As EventHandler(Of EventArgs)

	''' <summary>
	''' Wird ausgelöst, wenn der Dialog mit Cancel geschlossen wird
	''' </summary>
	Event Cancel As EventHandler(Of EventArgs)

       ''' <summary>
       ''' Read-only here, while IDialogUIPart declares a settable CloseOnOK.
       ''' </summary>
       ReadOnly Property CloseOnOK As Boolean

       ''' <summary>
       ''' Non-nullable here, whereas IDialogUIPart.DialogResult is Boolean?, so there is no "not
       ''' set" state.
       ''' </summary>
       ReadOnly Property DialogResult As Boolean

End Interface

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Basis der UI-Parts, die in einem FDialog angezeigt werden. The view model is the DataContext;
''' when it is an IDialogViewModel, its Ok and Cancel close the dialog.
''' </summary>
Public Class DialogUIPart
    Inherits UserControl
    Implements IDialogUIPart

    Protected m_DialogResult As Boolean?
    Protected m_CloseOnOK As Boolean = True

    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return DataContext
        End Get
        Set(value As Object)
            DataContext = value
        End Set
    End Property

    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
        Get
            Return m_DialogResult
        End Get
        Set(value As Boolean?)
            m_DialogResult = value
        End Set
    End Property

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
        Get
            Return m_CloseOnOK
        End Get
        Set(value As Boolean)
            m_CloseOnOK = value
        End Set
    End Property

    Public Overridable Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub

    Protected Sub RaiseDialogCloseEvent(sender As Object, e As EventArgs)
        RaiseEvent CloseDialog(sender, e)
    End Sub

    ''' <summary>
    ''' Sets the result True and closes the dialog when CloseOnOK is set.
    ''' </summary>
    Protected Sub OnOK(sender As Object, e As EventArgs)
        If RunsViewModelCommand(sender) Then Return
        m_DialogResult = True
        If m_CloseOnOK Then RaiseDialogCloseEvent(sender, e)
    End Sub

    Protected Sub OnCancel(sender As Object, e As EventArgs)
        If RunsViewModelCommand(sender) Then Return
        m_DialogResult = False
        RaiseDialogCloseEvent(sender, e)
    End Sub

    ''' <summary>
    ''' A button bound to a command of a dialog view model leaves the result and the closing to
    ''' that command, which ends in the view model's Ok or Cancel event.
    ''' </summary>
    Private Function RunsViewModelCommand(sender As Object) As Boolean
        Return TypeOf DataContext Is IDialogViewModel AndAlso TypeOf sender Is ICommandSource AndAlso CType(sender, ICommandSource).Command IsNot Nothing
    End Function

    Private Sub DialogUIPart_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim oldViewModel = TryCast(e.OldValue, IDialogViewModel)
        If oldViewModel IsNot Nothing Then
            RemoveHandler oldViewModel.Ok, AddressOf OnViewModelOk
            RemoveHandler oldViewModel.Cancel, AddressOf OnViewModelCancel
        End If
        Dim newViewModel = TryCast(e.NewValue, IDialogViewModel)
        If newViewModel IsNot Nothing Then
            AddHandler newViewModel.Ok, AddressOf OnViewModelOk
            AddHandler newViewModel.Cancel, AddressOf OnViewModelCancel
        End If
    End Sub

    ''' <summary>
    ''' The view model's result and CloseOnOK decide.
    ''' </summary>
    Private Sub OnViewModelOk(sender As Object, e As EventArgs)
        Dim viewModel = CType(DataContext, IDialogViewModel)
        m_DialogResult = viewModel.DialogResult
        If viewModel.CloseOnOK Then RaiseDialogCloseEvent(Me, e)
    End Sub

    Private Sub OnViewModelCancel(sender As Object, e As EventArgs)
        m_DialogResult = CType(DataContext, IDialogViewModel).DialogResult
        RaiseDialogCloseEvent(Me, e)
    End Sub

End Class

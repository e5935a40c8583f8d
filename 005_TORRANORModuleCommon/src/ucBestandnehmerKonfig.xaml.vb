Imports System.ComponentModel
Imports TORRANOR.Framework.Core

''' <summary>
''' Dialog part of the holder settings; ViewModel is the DataContext.
''' </summary>
Public Class ucBestandnehmerKonfig
    Implements IDialogUIPart

    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog
    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult

    Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
    End Sub

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return Me.DataContext
        End Get
        Set(value As Object)
            Me.DataContext = value
        End Set
    End Property
End Class

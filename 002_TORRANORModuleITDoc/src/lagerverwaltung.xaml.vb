' Code-behind for a dialog view that fulfils the framework's dialog interface. The view model is
' kept as the control's DataContext so that XAML bindings reach it, and closing needs no extra
' handling.
Imports TORRANOR.Framework.Core
Imports System.Windows.Controls
Imports System.ComponentModel

''' <summary>
''' Interaktionslogik für Lagerverwaltung.xaml
''' </summary>
Public Class Lagerverwaltung
    Implements IDialogUIPart

    Public Event CloseDialog(sender As Object, e As EventArgs) Implements IDialogUIPart.CloseDialog

    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK

    Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
        'nichts zu tun
    End Sub

    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return Me.DataContext
        End Get
        Set(value As Object)
            Me.DataContext = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub
End Class

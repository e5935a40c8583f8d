' User control shown as a dialog part. Its ViewModel is the control's DataContext. Any property
' change on the location selector copies that selector's RKVID into the view model's Room. Closing
' works only through the CloseDialog event, which the hosting dialog has to handle.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core

Public Class VELDALIXCreateInventar
    Inherits UserControl
    Implements IDialogUIPart

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        AddHandler ucStandortSelector.PropertyChanged, AddressOf OnStandortSelectorPropertyChanged
    End Sub

    Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
    Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK

    Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
        Get
            Return DataContext
        End Get
        Set(value As Object)
            DataContext = value

        End Set
    End Property

    Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

    ''' <summary>
    ''' Empty handler, so closing is never cancelled here.
    ''' </summary>
    Public Sub DialogClosing(ByVal sender As Object, ByVal e As CancelEventArgs) Implements IDialogUIPart.DialogClosing

    End Sub

    ''' <summary>
    ''' Passes Nothing as event args, while the cancel button passes its own sender and args.
    ''' </summary>
    Public Overloads Sub Close()
        RaiseEvent CloseDialog(Me, Nothing)
    End Sub


    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent CloseDialog(sender, e)
    End Sub

    ''' <summary>
    ''' This runs on every property change from the selector, whatever the property name. It does
    ''' nothing unless DataContext is a VELDALIXCreateInventarViewModel.
    ''' </summary>
    Private Sub OnStandortSelectorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If TypeOf ViewModel Is VELDALIXCreateInventarViewModel Then
            DirectCast(ViewModel, VELDALIXCreateInventarViewModel).Room = ucStandortSelector.RKVID
        End If
    End Sub

End Class

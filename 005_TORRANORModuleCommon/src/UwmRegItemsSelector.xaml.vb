' Lets a dialog host show the register item selector and be told when to close. The ViewModel
' setter stores the given object as DataContext, and the getter always returns Nothing. The close
' button raises CloseDialog for the host. When the object-type tree control loads, its node lists
' are handed to the view model, provided the DataContext is already a
' UwmRegItemsSelectorViewModel.
Imports System.ComponentModel
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports ISH.Wpf.Controls

''' <summary>
''' Interaktionslogik für UwmRegItemsSelector.xaml
''' </summary>
Partial Public Class UwmRegItemsSelector
  Inherits System.Windows.Controls.UserControl
  Implements IDialogUIPart

  Public Sub New(container As IUnityContainer)
    MyBase.New()

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

  End Sub

  Public Property CloseOnOK As Boolean Implements IDialogUIPart.CloseOnOK
    Get
    End Get
    Set(value As Boolean)
    End Set
  End Property

  Public Sub DialogClosing(sender As Object, e As CancelEventArgs) Implements IDialogUIPart.DialogClosing
  End Sub

  Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
    Get
    End Get
    Set(value As Boolean?)
    End Set
  End Property

  Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
    Get
      Return Nothing
    End Get
    Set(value As Object)
      Me.DataContext = value
    End Set
  End Property

  ''' <summary>
  ''' Raised only by the close button handler, which passes on the button and its routed event args.
  ''' </summary>
  Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog

  Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
    RaiseEvent CloseDialog(sender, e)
  End Sub

  ''' <summary>
  ''' The view model subscribes to CheckedNodes changes in its setter, so this handoff is what ties
  ''' tree checks to assignment writes. It takes effect only if the DataContext is already set when
  ''' the tree loads.
  ''' </summary>
  Private Sub ucOtChecked_Loaded(sender As Object, e As RoutedEventArgs) Handles ucOtChecked.Loaded
    If TypeOf Me.DataContext Is UwmRegItemsSelectorViewModel Then
      DirectCast(Me.DataContext, UwmRegItemsSelectorViewModel).AllObjectTypeNodes = Me.ucOtChecked.AllObjectTypeNodes
      DirectCast(Me.DataContext, UwmRegItemsSelectorViewModel).ObjectTypeCheckedNodes = Me.ucOtChecked.CheckedNodes
    End If
  End Sub

  Private Sub UwmRegItemsSelector_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
  End Sub

End Class

Imports System.Windows
Imports System.Windows.Controls

Namespace GenericControls.Behaviors
''' <summary> Enables binding of an Password to a PasswordBox </summary>
Public Class PasswordBoxBindingBehavior
  ''' <summary> Property holding the Attached Control of the Behavior. </summary>
  Public Shared ReadOnly AttachProperty As DependencyProperty = DependencyProperty.RegisterAttached("Attach", GetType(PasswordBox), GetType(PasswordBoxBindingBehavior), New PropertyMetadata(Nothing, AddressOf OnAttachPropertyChanged))

  ''' <summary> Property holding the Password to bind </summary>
  Public Shared ReadOnly PasswordProperty As DependencyProperty = DependencyProperty.RegisterAttached("Password", GetType(String), GetType(PasswordBoxBindingBehavior), New PropertyMetadata(Nothing, AddressOf OnPasswordPropertyChanged))

  ''' <summary>
  ''' One flag shared by all PasswordBoxes. It breaks the loop in which writing Password raises
  ''' PasswordChanged, and PasswordChanged writes Password back.
  ''' </summary>
  Private Shared _isUpdating As Boolean

  ''' <summary> Handles a change of the Attached Property </summary>
  ''' <param name="d"> The sender </param>
  ''' <param name="e"> The Change EventArgs </param>
  Private Shared Sub OnAttachPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim pb As PasswordBox = TryCast(d, PasswordBox)
    If pb IsNot Nothing Then
      ' Attach must be set for edits in the box to reach the bound Password property. Without it,
      ' only property-to-box updates happen.
      pb.AddHandler(PasswordBox.PasswordChangedEvent, New RoutedEventHandler(AddressOf element_PasswordChanged))
    End If
  End Sub

  ''' <summary> Handles a change of the Password Property </summary>
  ''' <param name="d"> The Sender </param>
  ''' <param name="e"> The EventArgs </param>
  Private Shared Sub OnPasswordPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    If Not _isUpdating Then
      _isUpdating = True
      Dim pb As PasswordBox = TryCast(d, PasswordBox)
      Dim newPassword As String = TryCast(e.NewValue, String)
      If pb IsNot Nothing Then
        ' The handler is detached while the box is written, so the write does not echo back
        ' through PasswordChanged.
        pb.RemoveHandler(PasswordBox.PasswordChangedEvent, New RoutedEventHandler(AddressOf element_PasswordChanged))
        pb.Password = newPassword
        pb.AddHandler(PasswordBox.PasswordChangedEvent, New RoutedEventHandler(AddressOf element_PasswordChanged))
      End If
      _isUpdating = False
    End If
  End Sub

  ''' <summary> Handles the Change of the Password in the PasswordBox </summary>
  ''' <param name="sender"> The sender </param>
  ''' <param name="e"> The EventArgs </param>
  Private Shared Sub element_PasswordChanged(sender As Object, e As RoutedEventArgs)
    Dim pb As PasswordBox = TryCast(sender, PasswordBox)
    ' Detached so that SetPassword, which re-enters OnPasswordPropertyChanged, cannot trigger this
    ' handler again.
    pb.RemoveHandler(PasswordBox.PasswordChangedEvent, New RoutedEventHandler(AddressOf element_PasswordChanged))
    If Not _isUpdating Then
      _isUpdating = True
      ' Writes to the attached property, which its binding then passes on to the bound source.
      SetPassword(pb, pb.Password)
      _isUpdating = False
      pb.AddHandler(PasswordBox.PasswordChangedEvent, New RoutedEventHandler(AddressOf element_PasswordChanged))
    End If
  End Sub

  ''' <summary> Gets the Password </summary>
  ''' <param name="element"> The DependencyObject on which the Password is attached to </param>
  <AttachedPropertyBrowsableForType(GetType(PasswordBox))>
  Public Shared Function GetPassword(element As UIElement) As String
    ' Returns Nothing until a value is set, because the default metadata value is Nothing.
    Return CStr(element.GetValue(PasswordProperty))
  End Function

  ''' <summary> Sets the Password </summary>
  ''' <param name="element"> The DependencyObject on which the Password should be attached to </param>
  ''' <param name="value"> The Password </param>
  <AttachedPropertyBrowsableForType(GetType(PasswordBox))>
  Public Shared Sub SetPassword(element As UIElement, value As String)
    element.SetValue(PasswordProperty, value)
  End Sub

  ''' <summary> Gets the AttachedProperty </summary>
  ''' <param name="element"> The DependencyObject </param>
  <AttachedPropertyBrowsableForType(GetType(PasswordBox))>
  Public Shared Function GetAttach(element As UIElement) As PasswordBox
    Return DirectCast(element.GetValue(AttachProperty), PasswordBox)
  End Function

  ''' <summary> Sets the AttachedProperty </summary>
  ''' <param name="element"> The DependencyObject </param>
  ''' <param name="value"> The to be attached Passwordbox </param>
  <AttachedPropertyBrowsableForType(GetType(PasswordBox))>
  Public Shared Sub SetAttach(element As UIElement, value As PasswordBox)
    element.SetValue(AttachProperty, value)
  End Sub
End Class
End Namespace

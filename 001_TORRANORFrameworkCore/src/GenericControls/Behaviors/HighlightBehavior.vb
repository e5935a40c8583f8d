Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media


Namespace GenericControls.Behaviors
''' <summary>
''' Attached brush shown as the background while a control has focus. The original background is
''' kept in the control's Tag, so the control's own Tag is overwritten.
''' </summary>
Public Class HighlightBehavior
  ''' <summary> Property holding the HighlightOnFocus Brush. </summary>
  Public Shared ReadOnly HighlightOnFocusProperty As DependencyProperty = DependencyProperty.RegisterAttached("HighlightOnFocus", GetType(Brush), GetType(HighlightBehavior), New PropertyMetadata(Nothing, AddressOf OnHighlightOnFocusPropertyChanged))

  ''' <summary> Gets the highlightonfocus brush. </summary>
  ''' <param name = "element">The element.</param>
  ''' <returns>The highlight brush.</returns>
  Public Shared Function GetHighlightOnFocus(element As UIElement) As Brush
    Return DirectCast(element.GetValue(HighlightOnFocusProperty), Brush)
  End Function

  ''' <summary> Sets the highlightonfocus brush. </summary>
  ''' <param name = "element">The element.</param>
  ''' <param name = "value">The highlight brush.</param>
  Public Shared Sub SetHighlightOnFocus(element As UIElement, value As Brush)
    element.SetValue(HighlightOnFocusProperty, value)
  End Sub

  ''' <summary> Changes HighlightOnFocus Dependencyproperty. </summary>
  ''' <param name = "d">the dependency object.</param>
  ''' <param name = "e">the event args.</param>
  Private Shared Sub OnHighlightOnFocusPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim b As Brush = TryCast(e.NewValue, Brush)
    Dim c As Control = TryCast(d, Control)
    If c IsNot Nothing AndAlso b IsNot Nothing Then
      ' Template parts such as the ComboBox text box or the PasswordBox border exist only after
      ' loading, so attaching waits for Loaded.
      If c.IsLoaded Then
        AddFocusHandler(c, New RoutedEventArgs())
      Else
        c.AddHandler(FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf AddFocusHandler))
      End If
    End If

    If b Is Nothing Then
      ' A new delegate to the same shared method compares equal, so these calls remove the
      ' handlers added earlier.
      c.RemoveHandler(FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf AddFocusHandler))
      c.RemoveHandler(UIElement.GotFocusEvent, New RoutedEventHandler(AddressOf OnGotFocus))
      c.RemoveHandler(UIElement.LostFocusEvent, New RoutedEventHandler(AddressOf OnLostFocus))
      c.Tag = Nothing
    End If
  End Sub

  ''' <summary> Adds the GotFocus and LostFocus EventHandler and saves the default Background to Tag. </summary>
  ''' <param name = "sender">The sender.</param>
  ''' <param name = "e">The <see cref = "RoutedEventArgs" /> instance containing the event data.</param>
  Private Shared Sub AddFocusHandler(sender As Object, e As RoutedEventArgs)
    Dim ctrl As Control = TryCast(sender, Control)
    If ctrl Is Nothing Then
      Return
    End If

    If TypeOf ctrl Is ComboBox Then
      Dim t As TextBoxBase = GetTextBox(ctrl)
      If t IsNot Nothing Then
        ' The visible background of a ComboBox edit area is on the Border around its text box, so
        ' that brush is saved instead of the ComboBox's own.
        Dim border As Border = TryCast(VisualTreeHelper.GetParent(t), Border)
        If border IsNot Nothing Then
          ctrl.Tag = border.Background
        End If
      End If
    ElseIf TypeOf ctrl Is PasswordBox Then
      Dim b As Border = TryCast(ctrl.Template.FindName("border", ctrl), Border)
      If b IsNot Nothing Then
        ctrl.Tag = b.Background
      End If
    ElseIf TypeOf ctrl Is RichTextBox Then
      ctrl.Tag = ctrl.Background
    Else
      ' For DatePicker and TextBox, the handlers go on the inner text box, so it becomes the
      ' sender in the focus handlers. If no text box is found, nothing is attached.
      ctrl = GetTextBox(ctrl)
      If ctrl IsNot Nothing Then
        ctrl.Tag = ctrl.Background
      End If
    End If

    If ctrl IsNot Nothing Then
      ctrl.RemoveHandler(UIElement.GotFocusEvent, New RoutedEventHandler(AddressOf OnGotFocus))
      ctrl.RemoveHandler(UIElement.LostFocusEvent, New RoutedEventHandler(AddressOf OnLostFocus))
      ctrl.AddHandler(UIElement.GotFocusEvent, New RoutedEventHandler(AddressOf OnGotFocus))
      ctrl.AddHandler(UIElement.LostFocusEvent, New RoutedEventHandler(AddressOf OnLostFocus))
    End If
  End Sub

  ''' <summary>
  '''   Handles the GotFocus event of the control. The default BackgroundBrush of the Control is saved to
  '''   Tag.
  ''' </summary>
  ''' <param name = "sender">The source of the event.</param>
  ''' <param name = "e">The <see cref = "RoutedEventArgs" /> instance containing the event data.</param>
  Private Shared Sub OnGotFocus(sender As Object, e As RoutedEventArgs)
    Dim c As Control = TryCast(sender, Control)
    ' A disabled control keeps its background.
    If c IsNot Nothing AndAlso c.IsEnabled Then
      ' The inner text box of a DatePicker has no brush of its own, so the brush is read from the
      ' DatePicker around it.
      If TypeOf c Is DatePickerTextBox Then
        Dim dp As DatePicker = ElementHelper.GetParent(Of DatePicker)(c)
        If dp IsNot Nothing Then
          Dim brush As Brush = GetHighlightOnFocus(dp)
          SetBackground(c, brush)
        End If
      Else
        Dim brush As Brush = GetHighlightOnFocus(c)
        SetBackground(c, brush)
      End If
    End If
  End Sub

  ''' <summary>
  '''   Handles the LostFocus event of the control. The Background is reset to the saved BackgroundBrush
  '''   of the Control.
  ''' </summary>
  ''' <param name = "sender">The source of the event.</param>
  ''' <param name = "e">The <see cref = "RoutedEventArgs" /> instance containing the event data.</param>
  Private Shared Sub OnLostFocus(sender As Object, e As RoutedEventArgs)
    SetBackground(TryCast(sender, Control), TryCast(TryCast(sender, Control).Tag, Brush))
    If TryCast(TryCast(sender, Control).Tag, Brush) Is Nothing Then SetBackground(TryCast(sender, Control), Brushes.White)
  End Sub

  ''' <summary> Sets the background of the Control. </summary>
  ''' <param name = "element">The element.</param>
  ''' <param name = "brush">The BackgroundBrush.</param>
  Private Shared Sub SetBackground(element As Control, brush As Brush)
    ' A Nothing brush leaves the background unchanged.
    If element IsNot Nothing AndAlso brush IsNot Nothing Then
      If TypeOf element Is ComboBox Then
        Dim txt As TextBoxBase = ElementHelper.GetTextBox(element)
        If txt IsNot Nothing Then
          Dim border As Border = TryCast(LogicalTreeHelper.GetParent(txt), Border)
          If border IsNot Nothing Then
            border.Background = brush
          End If
        End If
      ElseIf TypeOf element Is DatePicker Then
        Dim txt As TextBoxBase = ElementHelper.GetTextBox(element)
        If txt IsNot Nothing Then
          txt.Background = brush
        End If
      ElseIf (TypeOf element Is TextBoxBase AndAlso Not (TryCast(element, TextBoxBase)).IsReadOnly) OrElse TypeOf element Is PasswordBox OrElse TypeOf element Is RichTextBox OrElse TypeOf element Is DatePicker Then
        element.Background = brush
      End If
    End If
  End Sub
End Class
End Namespace

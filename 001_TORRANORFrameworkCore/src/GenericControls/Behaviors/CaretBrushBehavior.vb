' Adds an attached CaretBrush property that colours the caret of a text input. The target is the
' text box ElementHelper.GetTextBox returns for the element, or the element itself when it is a
' PasswordBox or RichTextBox. A brush set on an element that is not yet loaded is applied from its
' Loaded event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace GenericControls.Behaviors
Public Class CaretBrushBehavior

  Public Shared ReadOnly CaretBrushProperty As DependencyProperty =
           DependencyProperty.RegisterAttached("CaretBrush", GetType(Brush), GetType(CaretBrushBehavior),
                                               New PropertyMetadata(Nothing, AddressOf OnCaretBrushPropertyChanged))

  ''' <summary>
  ''' A non-brush or Nothing value only detaches the Loaded handler; a caret brush already applied
  ''' stays unchanged.
  ''' </summary>
  Private Shared Sub OnCaretBrushPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim _NewBrush As Brush = TryCast(e.NewValue, Brush)
    Dim _frameWorkElement As FrameworkElement = TryCast(d, FrameworkElement)

    If _NewBrush IsNot Nothing AndAlso _frameWorkElement IsNot Nothing Then

      ' Check whether the target element is already loaded.
      If _frameWorkElement.IsLoaded Then
        SetBrush(_frameWorkElement, New RoutedEventArgs())
      Else
        ' If the element is not loaded yet, we set the caret brush when it is loaded.
        _frameWorkElement.AddHandler(FrameworkElement.LoadedEvent,
            New RoutedEventHandler(AddressOf SetBrush))

      End If
    ElseIf _frameWorkElement IsNot Nothing Then
      _frameWorkElement.RemoveHandler(FrameworkElement.LoadedEvent,
            New RoutedEventHandler(AddressOf SetBrush))
    End If
  End Sub

  ''' <summary>
  ''' Reads the brush from the sender, the element carrying the attached property, not from the
  ''' inner text box; the Loaded handler stays attached, so the brush is reapplied on every load.
  ''' </summary>
  Private Shared Sub SetBrush(sender As Object, e As RoutedEventArgs)
    Dim _TextBox = ElementHelper.GetTextBox(TryCast(sender, DependencyObject))

    If _TextBox IsNot Nothing Then
      _TextBox.CaretBrush = GetCaretBrush(TryCast(sender, UIElement))
    ElseIf TypeOf sender Is PasswordBox Then
      CType(sender, PasswordBox).CaretBrush = GetCaretBrush(TryCast(sender, UIElement))
    ElseIf TypeOf sender Is RichTextBox Then
      CType(sender, RichTextBox).CaretBrush = GetCaretBrush(TryCast(sender, UIElement))
    End If
  End Sub

  Public Shared Function GetCaretBrush(element As UIElement) As Brush
    Return CType(element.GetValue(CaretBrushProperty), Brush)
  End Function

  Public Shared Sub SetCaretBrush(element As UIElement, value As Brush)
    element.SetValue(CaretBrushProperty, value)
  End Sub

End Class
End Namespace

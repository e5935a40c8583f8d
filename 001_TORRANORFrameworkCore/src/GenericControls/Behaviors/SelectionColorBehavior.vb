' Applies a Brush from the SelectionColor attached property as the selection highlight of a text
' input. On a loaded element the brush is set at once; otherwise SetBrush runs when Loaded fires.
' Setting the property to Nothing only removes that pending Loaded handler and leaves the current
' highlight in place.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Namespace GenericControls.Behaviors
Public Class SelectionColorBehavior

    Public Shared ReadOnly SelectionColorProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("SelectionColor", GetType(Brush), GetType(SelectionColorBehavior), _
            New PropertyMetadata(Nothing, AddressOf OnSelectionColorPropertyChanged))

    Private Shared Sub OnSelectionColorPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Get the new selection Brush
        Dim newBrush = TryCast(e.NewValue, Brush)
        Dim fe = TryCast(d, FrameworkElement)

        If newBrush IsNot Nothing AndAlso fe IsNot Nothing Then
            ' applies the brush now if the Framework element is loaded, otherwise once it is loaded
            If fe.IsLoaded Then
                SetBrush(fe, New RoutedEventArgs())
            Else
                AddHandler fe.Loaded, AddressOf SetBrush
            End If
        ElseIf fe IsNot Nothing Then
            RemoveHandler fe.Loaded, AddressOf SetBrush
        End If
    End Sub
    Private Shared Sub SetBrush(sender As Object, e As RoutedEventArgs)
        'Checks for FrameWorkElement type and gets the selection color used
        Dim textInput As TextBoxBase = ElementHelper.GetTextBox(TryCast(sender, DependencyObject))
        If textInput IsNot Nothing Then
            ' The brush is read from textInput itself, so it is the value attached to that element
            ' that gets applied.
            textInput.SelectionBrush = GetSelectionColor(textInput)
        ElseIf TypeOf sender Is PasswordBox Then
            CType(sender, PasswordBox).SelectionBrush = GetSelectionColor(TryCast(sender, UIElement))
        ElseIf TypeOf sender Is RichTextBox Then
            CType(sender, RichTextBox).SelectionBrush = GetSelectionColor(TryCast(sender, UIElement))
        End If
    End Sub

    Public Shared Function GetSelectionColor(element As DependencyObject) As Brush
        ' Returns Nothing until a brush has been set on this element, since the registered default
        ' is Nothing.
        Return DirectCast(element.GetValue(SelectionColorProperty), Brush)
    End Function

    Public Shared Sub SetSelectionColor(element As DependencyObject, value As Brush)
        element.SetValue(SelectionColorProperty, value)
    End Sub
End Class
End Namespace

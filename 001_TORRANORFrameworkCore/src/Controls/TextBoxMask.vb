Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Controls

    ''' <summary>
    ''' Attached input mask of a TextBox: "0" takes a digit, any other character stands for itself,
    ''' so "00.00" takes two digits, a point and two digits. Typed text that does not fit is refused.
    ''' </summary>
    Public Class TextBoxMask

        Public Shared ReadOnly MaskProperty As DependencyProperty = DependencyProperty.RegisterAttached("Mask", GetType(String), GetType(TextBoxMask), New PropertyMetadata(String.Empty, AddressOf OnMaskChanged))

        Public Shared Function GetMask(obj As DependencyObject) As String
            Return CStr(obj.GetValue(MaskProperty))
        End Function

        Public Shared Sub SetMask(obj As DependencyObject, value As String)
            obj.SetValue(MaskProperty, value)
        End Sub

        Private Shared Sub OnMaskChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = TryCast(d, TextBox)
            If box Is Nothing Then Return
            RemoveHandler box.PreviewTextInput, AddressOf OnPreviewTextInput
            If CStr(e.NewValue) <> String.Empty Then
                AddHandler box.PreviewTextInput, AddressOf OnPreviewTextInput
                box.MaxLength = CStr(e.NewValue).Length
            End If
        End Sub

        Private Shared Sub OnPreviewTextInput(sender As Object, e As TextCompositionEventArgs)
            Dim box = DirectCast(sender, TextBox)
            Dim text As String = box.Text.Remove(box.SelectionStart, box.SelectionLength).Insert(box.SelectionStart, e.Text)
            e.Handled = Not Fits(text, GetMask(box))
        End Sub

        ''' <summary>
        ''' True when the text is the mask's beginning: each character a digit where the mask has
        ''' "0", else the mask's own character.
        ''' </summary>
        Public Shared Function Fits(text As String, mask As String) As Boolean
            If text.Length > mask.Length Then Return False
            For i As Integer = 0 To text.Length - 1
                If If(mask(i) = "0"c, Not Char.IsDigit(text(i)), text(i) <> mask(i)) Then Return False
            Next
            Return True
        End Function

    End Class

End Namespace

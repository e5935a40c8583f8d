Imports System.Windows

''' <summary>
''' Attached IsFocused: setting it to True moves the keyboard focus to the element.
''' </summary>
Public Class FocusExtension

    ''' <summary>
    ''' Defaults to False. The callback runs only on an actual change, so setting True while it is
    ''' already True does not refocus. To focus the element again, the value must go back to False
    ''' first.
    ''' </summary>
    Public Shared ReadOnly IsFocusedProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsFocused", GetType(Boolean), GetType(FocusExtension), New UIPropertyMetadata(False, AddressOf OnIsFocusedPropertyChanged))

    Public Shared Function GetIsFocused(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(IsFocusedProperty))
    End Function

    Public Shared Sub SetIsFocused(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsFocusedProperty, value)
    End Sub

    Private Shared Sub OnIsFocusedPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, UIElement)
        ' Going to False does not remove the focus. Targets that are not UIElements are ignored.
        If element IsNot Nothing AndAlso CBool(e.NewValue) Then
            element.Focus()
        End If
    End Sub

End Class

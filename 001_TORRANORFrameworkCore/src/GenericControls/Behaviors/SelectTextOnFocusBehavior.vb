' Makes a PasswordBox select all its text when it gains focus, switched on and off through the
' SelectTextOnFocus attached property. Turning it on wires a GotFocus handler at once if the
' element is loaded, otherwise on its Loaded event. Turning it off removes the Loaded and GotFocus
' handlers from the element itself.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace GenericControls.Behaviors
Public Class SelectTextOnFocusBehavior

    Public Shared ReadOnly SelectTextOnFocusProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached("SelectTextOnFocus", GetType(Boolean), GetType(SelectTextOnFocusBehavior), _
            New PropertyMetadata(False, AddressOf OnSelectTextOnFocusPropertyChanged))

    Public Shared Function GetSelectTextOnFocus(element As UIElement) As Boolean
        Return CBool(element.GetValue(SelectTextOnFocusProperty))
    End Function

    Public Shared Sub SetSelectTextOnFocus(element As UIElement, value As Boolean)
        element.SetValue(SelectTextOnFocusProperty, value)
    End Sub
    ' Registers the event handlers when enabled and removes them when disabled
    Private Shared Sub OnSelectTextOnFocusPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Dim fe = TryCast(d, FrameworkElement)
        Dim selectTextOnFocus = CBool(e.NewValue)

        If fe IsNot Nothing Then
            If selectTextOnFocus Then
                ' A loaded element is wired straight away with a fresh RoutedEventArgs, which
                ' RegisterHandler never reads.
                If fe.IsLoaded Then
                    RegisterHandler(fe, New RoutedEventArgs())
                Else
                    AddHandler fe.Loaded, AddressOf RegisterHandler
                End If
            Else
                RemoveHandler fe.Loaded, AddressOf RegisterHandler
                RemoveHandler fe.GotFocus, AddressOf OnFocus
            End If
        End If
    End Sub
    Private Shared Sub RegisterHandler(sender As Object, e As RoutedEventArgs)
        ' Adds handler to the FrameworkElement
        Dim fe = TryCast(sender, FrameworkElement)
        ' The control that gets the GotFocus handler is whatever ElementHelper.GetTextBox returns,
        ' except that a PasswordBox always uses itself.
        Dim focusControl As Control = ElementHelper.GetTextBox(fe)
        If TypeOf fe Is PasswordBox Then
            focusControl = TryCast(fe, Control)
        End If
        If focusControl IsNot Nothing Then
            AddHandler focusControl.GotFocus, AddressOf OnFocus
        End If
    End Sub
    Private Shared Sub OnFocus(sender As Object, e As RoutedEventArgs)
        ' select the Focused element in case of Password Box
        If Not (TypeOf sender Is TextBoxBase) AndAlso TypeOf sender Is PasswordBox Then
            CType(sender, PasswordBox).SelectAll()
        End If
    End Sub


End Class
End Namespace

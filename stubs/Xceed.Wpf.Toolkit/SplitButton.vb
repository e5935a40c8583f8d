' Stand-in for Xceed's WPF toolkit: the split button. A button that opens its DropDownContent
' below itself when clicked.
Imports System.Windows.Controls.Primitives

Namespace Xceed.Wpf.Toolkit

    Public Class SplitButton
        Inherits Button

        Public Shared ReadOnly DropDownContentProperty As DependencyProperty = DependencyProperty.Register("DropDownContent", GetType(Object), GetType(SplitButton),
            New PropertyMetadata(Nothing, AddressOf OnDropDownContentChanged))

        Private ReadOnly m_Popup As New Popup With {.StaysOpen = False, .Placement = PlacementMode.Bottom}

        Public Sub New()
            m_Popup.PlacementTarget = Me
        End Sub

        Public Property DropDownContent As Object
            Get
                Return GetValue(DropDownContentProperty)
            End Get
            Set(value As Object)
                SetValue(DropDownContentProperty, value)
            End Set
        End Property

        Private Shared Sub OnDropDownContentChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim button = DirectCast(d, SplitButton)
            button.m_Popup.Child = If(TryCast(e.NewValue, UIElement), New ContentControl With {.Content = e.NewValue})
        End Sub

        ''' <summary>
        ''' The toolkit's split button raises Click from its main part and opens the drop-down only
        ''' from its arrow; this stub opens it on every click.
        ''' </summary>
        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            m_Popup.IsOpen = m_Popup.Child IsNot Nothing
        End Sub

    End Class

End Namespace

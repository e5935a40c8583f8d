' Stand-in for MahApps.Metro: the metro tab control and tab item, and the header font size that
' ControlsHelper attaches to a headered control.
Namespace MahApps.Metro.Controls

    Public Class MetroTabControl
        Inherits TabControl
    End Class

    Public Class MetroTabItem
        Inherits TabItem
    End Class

    Public NotInheritable Class ControlsHelper

        Private Sub New()
        End Sub

        Public Shared ReadOnly HeaderFontSizeProperty As DependencyProperty = DependencyProperty.RegisterAttached("HeaderFontSize", GetType(Double), GetType(ControlsHelper),
            New PropertyMetadata(SystemFonts.MessageFontSize, AddressOf OnHeaderFontSizeChanged))

        Public Shared Function GetHeaderFontSize(ByVal element As UIElement) As Double
            Return CDbl(element.GetValue(HeaderFontSizeProperty))
        End Function

        Public Shared Sub SetHeaderFontSize(ByVal element As UIElement, ByVal value As Double)
            element.SetValue(HeaderFontSizeProperty, value)
        End Sub

        ''' <summary>
        ''' A headered control shows its header as text of the attached size.
        ''' </summary>
        Private Shared Sub OnHeaderFontSizeChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim control = TryCast(d, HeaderedContentControl)
            If control Is Nothing Then Return
            Dim text As New FrameworkElementFactory(GetType(TextBlock))
            text.SetBinding(TextBlock.TextProperty, New Binding())
            text.SetValue(TextBlock.FontSizeProperty, e.NewValue)
            control.HeaderTemplate = New DataTemplate With {.VisualTree = text}
        End Sub

    End Class

End Namespace

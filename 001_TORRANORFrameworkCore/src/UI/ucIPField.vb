Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace UI

''' <summary>
''' Input of an IPv4 address in four boxes of up to three digits; Value is the dotted address.
''' </summary>
Public Class ucIPField
    Inherits UserControl

    Private ReadOnly m_Parts(3) As TextBox

    Public Sub New()
        Dim panel As New StackPanel With {.Orientation = Orientation.Horizontal}
        For i As Integer = 0 To 3
            If i > 0 Then panel.Children.Add(New TextBlock With {.Text = ".", .VerticalAlignment = VerticalAlignment.Bottom})
            m_Parts(i) = New TextBox With {.MaxLength = 3, .Width = 32, .HorizontalContentAlignment = HorizontalAlignment.Center}
            AddHandler m_Parts(i).PreviewTextInput, AddressOf OnPartTextInput
            panel.Children.Add(m_Parts(i))
        Next
        Content = panel
    End Sub

    ''' <summary>
    ''' The four parts joined by dots; a set value is split at its dots.
    ''' </summary>
    Public Property Value As String
        Get
            Return String.Join(".", m_Parts.Select(Function(part) part.Text))
        End Get
        Set(value As String)
            Dim parts = If(value, "").Split("."c)
            For i As Integer = 0 To 3
                m_Parts(i).Text = If(i < parts.Length, parts(i), String.Empty)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Only digits are taken; a dot moves on to the next part.
    ''' </summary>
    Private Sub OnPartTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim index = Array.IndexOf(m_Parts, sender)
        If e.Text = "." AndAlso index < 3 Then m_Parts(index + 1).Focus()
        e.Handled = Not e.Text.All(Function(c) Char.IsDigit(c))
    End Sub

End Class

End Namespace

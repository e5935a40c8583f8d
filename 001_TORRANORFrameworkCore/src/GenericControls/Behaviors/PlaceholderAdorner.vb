Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Namespace GenericControls.Behaviors
''' <summary>
''' Draws the placeholder text in grey over an empty text box, password box or combo box.
''' </summary>
Public Class PlaceholderAdorner
  Inherits Adorner

  Private ReadOnly m_Text As String

  Public Sub New(adornedElement As UIElement, text As String)
    MyBase.New(adornedElement)
    m_Text = text
    ' Clicks pass through the placeholder to the control underneath.
    IsHitTestVisible = False
    ' Typing or losing the focus may show or hide the text.
    If TypeOf adornedElement Is TextBox Then AddHandler DirectCast(adornedElement, TextBox).TextChanged, AddressOf OnContentChanged
    If TypeOf adornedElement Is PasswordBox Then AddHandler DirectCast(adornedElement, PasswordBox).PasswordChanged, AddressOf OnContentChanged
    If TypeOf adornedElement Is ComboBox Then AddHandler DirectCast(adornedElement, ComboBox).SelectionChanged, AddressOf OnContentChanged
  End Sub

  Private Sub OnContentChanged(sender As Object, e As RoutedEventArgs)
    ' InvalidateVisual makes WPF call OnRender again, which re-checks IsEmpty.
    InvalidateVisual()
  End Sub

  Private ReadOnly Property IsEmpty As Boolean
    Get
      Select Case True
        Case TypeOf AdornedElement Is TextBox
          Return DirectCast(AdornedElement, TextBox).Text = String.Empty
        Case TypeOf AdornedElement Is PasswordBox
          Return DirectCast(AdornedElement, PasswordBox).Password = String.Empty
        Case TypeOf AdornedElement Is ComboBox
          ' A combo box counts as empty only with no selected item and no text, so typed text in
          ' an editable box hides the placeholder.
          Return DirectCast(AdornedElement, ComboBox).SelectedItem Is Nothing AndAlso DirectCast(AdornedElement, ComboBox).Text = String.Empty
      End Select
      ' Any other element never counts as empty, so nothing is drawn over it.
      Return False
    End Get
  End Property

  Protected Overrides Sub OnRender(drawingContext As DrawingContext)
    If Not IsEmpty OrElse String.IsNullOrEmpty(m_Text) Then Return
    Dim control = TryCast(AdornedElement, Control)
    ' Uses the control's font family and size in italics. When the adorned element is not a
    ' Control, it falls back to the system message font.
    Dim typeface As New Typeface(If(control IsNot Nothing, control.FontFamily, SystemFonts.MessageFontFamily), FontStyles.Italic, FontWeights.Normal, FontStretches.Normal)
    Dim size As Double = If(control IsNot Nothing, control.FontSize, SystemFonts.MessageFontSize)
    Dim text As New FormattedText(m_Text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, typeface, size, Brushes.Gray)
    ' Drawn 4 units from the left and centred vertically. For example, a 24-high box with 16-high
    ' text puts the text at y 4. Max keeps the text from going above the top when it is taller
    ' than the box.
    drawingContext.DrawText(text, New Point(4, Math.Max(0, (AdornedElement.RenderSize.Height - text.Height) / 2)))
  End Sub
End Class
End Namespace

' Limits the keys typed into tbCombinePercent to digits, or to a single culture-specific decimal
' separator or currency symbol.
Imports System.Globalization
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.[Shared].Database
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ucSummary

    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub PieSeries_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

    End Sub
    Private Sub tbCombinePercent_PreviewTextInput(sender As Object, e As Input.TextCompositionEventArgs) Handles tbCombinePercent.PreviewTextInput
        ' Setting Handled to True stops a rejected character from reaching the text box. The check
        ' runs on each piece of typed input, not on the resulting full text.
        e.Handled = Not AreAllValidNumericChars(e.Text)
        MyBase.OnPreviewTextInput(e)
    End Sub
    Private Function AreAllValidNumericChars(str As String) As Boolean
        ' Starting at True lets the loop AND each digit test into the result, so an empty string
        ' counts as valid.
        Dim ReturnValue As Boolean = True

        'Special acception for decimal separator, currency symbol, percent symbol, ...
        If str = NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator _
            Or str = NumberFormatInfo.CurrentInfo.CurrencySymbol _
            Or str = NumberFormatInfo.CurrentInfo.NumberDecimalSeparator _
            Or str = NumberFormatInfo.CurrentInfo.PercentDecimalSeparator _
            Then Return ReturnValue

        For i As Integer = 0 To str.Length - 1
            Dim c As Char = str(i)
            ' Char.IsDigit accepts any Unicode decimal digit, not just 0 to 9.
            ReturnValue = ReturnValue And Char.IsDigit(c)
        Next i

        Return ReturnValue
    End Function
    Private Sub tbCombinePercent_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbCombinePercent.TextChanged
    End Sub

    Private Sub ucSummary_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    End Sub


End Class

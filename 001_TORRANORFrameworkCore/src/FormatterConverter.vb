Imports System.Windows.Data

''' <summary>
''' Formats a number with the format of the parameter ("0000" shows 7 as "0007"); text that is no
''' number stays as it is, both ways.
''' </summary>
Public Class FormatterConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim number As Decimal
        If parameter IsNot Nothing AndAlso value IsNot Nothing AndAlso Decimal.TryParse(value.ToString(), number) Then
            Return number.ToString(parameter.ToString(), culture)
        End If
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

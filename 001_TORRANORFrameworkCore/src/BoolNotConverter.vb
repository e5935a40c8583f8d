' WPF binding converter that returns the negation of the bound value in both directions, so a
' Boolean source can drive an inverted Boolean target and be written back.
Imports System.Windows.Data

Public Class BoolNotConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return Not value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not value
    End Function
End Class

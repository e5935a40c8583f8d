Imports System.Globalization
Imports System.Windows.Data

Namespace Converter

    ''' <summary>
    ''' Shows a date as text (the format is the parameter, the short date by default) and reads
    ''' text back as a date; empty text is no date.
    ''' </summary>
    Public Class DateValueConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Date Then
                Return CDate(value).ToString(If(parameter Is Nothing, "d", parameter.ToString()), culture)
            End If
            Return String.Empty
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim result As Date
            If value IsNot Nothing AndAlso Date.TryParse(value.ToString(), culture, DateTimeStyles.None, result) Then
                Return result
            End If
            Return Nothing
        End Function

    End Class

End Namespace

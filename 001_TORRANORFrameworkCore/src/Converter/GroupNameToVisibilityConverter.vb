Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converter

    ''' <summary>
    ''' Visible when the group name equals the parameter (ignoring case), or, without a parameter,
    ''' when there is a group name at all.
    ''' </summary>
    Public Class GroupNameToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim name As String = If(value Is Nothing OrElse IsDBNull(value), String.Empty, value.ToString())
            Dim visible As Boolean
            If parameter Is Nothing Then
                visible = name <> String.Empty
            Else
                visible = String.Equals(name, parameter.ToString(), StringComparison.OrdinalIgnoreCase)
            End If
            Return If(visible, Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function

    End Class

End Namespace

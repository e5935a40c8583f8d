Imports System.Globalization
Imports System.Windows.Data

Namespace Commands

    ''' <summary>
    ''' Hands an event's arguments on as a command parameter: the property named by the parameter,
    ''' or the arguments themselves without one.
    ''' </summary>
    Public Class EventArgsConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing OrElse parameter Is Nothing Then Return value
            Dim prop = value.GetType().GetProperty(parameter.ToString())
            Return If(prop Is Nothing, Nothing, prop.GetValue(value, Nothing))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function

    End Class

End Namespace

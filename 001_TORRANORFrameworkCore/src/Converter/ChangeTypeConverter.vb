Imports System.Globalization
Imports System.Windows.Data

Namespace Converter

    ''' <summary>
    ''' Converts the value to the target type of the binding, both ways.
    ''' </summary>
    Public Class ChangeTypeConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return ChangeType(value, targetType, culture)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return ChangeType(value, targetType, culture)
        End Function

        ''' <summary>
        ''' Both directions share ChangeType, so a value read back from the target is converted to
        ''' the source type by the same rules.
        ''' </summary>
        Friend Shared Function ChangeType(value As Object, targetType As Type, culture As CultureInfo) As Object
            ' Nothing, DBNull and an Object target pass through unchanged.
            If value Is Nothing OrElse IsDBNull(value) OrElse targetType Is GetType(Object) Then Return value
            ' For a nullable target such as Integer?, the conversion aims at Integer, since
            ' Convert.ChangeType cannot produce a Nullable type.
            Dim underlying As Type = If(Nullable.GetUnderlyingType(targetType), targetType)
            ' Empty text for a non-string target becomes Nothing instead of failing to parse, so
            ' clearing an Integer? box gives no value.
            If TypeOf value Is String AndAlso CStr(value) = String.Empty AndAlso underlying IsNot GetType(String) Then Return Nothing
            ' Other values are converted with the binding's culture; text that does not parse
            ' makes this throw.
            Return System.Convert.ChangeType(value, underlying, culture)
        End Function

    End Class

End Namespace

' Formats a 14-character yyyyMMddHHmmss string for WPF display, using the binding parameter as the
' format, or dd.MM.yyyy when the parameter is empty.
Imports System.Globalization


Public Class X14DateConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Dim format As Object = If(parameter <> String.Empty, parameter, "dd.MM.yyyy")
		Dim _in As String = ""
		' DBNull and values of any other length yield an empty string. Digits that form no valid
		' date also yield one, because the exception is swallowed.
		If Not IsDBNull(value) AndAlso value <> String.Empty AndAlso value.ToString.Length = 14 Then _in = value
		If _in <> String.Empty Then
			Try
				Return (New Date(CInt(_in.Substring(0, 4)), _
													CInt(_in.Substring(4, 2)), _
													CInt(_in.Substring(6, 2)), _
													CInt(_in.Substring(8, 2)), _
													CInt(_in.Substring(10, 2)), _
													CInt(_in.Substring(12, 2)))).ToString(format)
			Catch ex As Exception

			End Try
		End If
		Return String.Empty
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotSupportedException()
	End Function
End Class

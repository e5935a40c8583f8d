' Maps a device main-group key to its German display name for bindings. DBNull, Nothing and any
' unlisted key give an empty string, and ConvertBack throws, so the converter works one way only.
Imports System.Globalization

Public Class MGDMainGroupConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		If IsDBNull(value) = False AndAlso value Is Nothing = False Then
			' The Object is compared with each string key; for example "MGD_LABORATORY" yields
			' "Laborgeräte".
			Select Case value
				Case "MGD_THERAPY"
					Return "Therapiegeräte"
				Case "MGD_DIAGNOSE"
					Return "Diagnosegeräte"
				Case "MGD_FACILITY"
					Return "Medizinische Einrichtung"
				Case "MGD_LABORATORY"
					Return "Laborgeräte"
				Case "MGD_EMERGENCY"
					Return "Notfallgeräte"
			End Select
		End If
		Return ""
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New System.NotImplementedException()
	End Function
End Class

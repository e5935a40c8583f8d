' Picks a background brush for a bound row value, returning Nothing when the value is Nothing or
' no rule matches; only Convert is usable, since ConvertBack throws.
Imports System.Globalization
Imports System.Windows.Media
Imports TORRANOR.Framework.Core

Public Class DefectToColorValueConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Dim color As SolidColorBrush = Nothing

		If value IsNot Nothing Then
			Dim e As New MGDElement(Nothing, value)
			If e.DefectPatched = False Then
				Select Case e.fkenn_147
					Case "b"
						color = Brushes.LightGoldenrodYellow
					Case "c"
						color = Brushes.LightSalmon
					Case "xx"
						color = Brushes.LightCoral
				End Select
			End If

			' Checked after the fkenn_147 codes, so any pidx_state other than None overrides their
			' colour, even for a patched defect or an unlisted code.
			If e.Row("pidx_state") <> PIDXEntryState.None Then color = Brushes.LightSteelBlue
		End If

		Return color
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New System.NotImplementedException()
	End Function
End Class

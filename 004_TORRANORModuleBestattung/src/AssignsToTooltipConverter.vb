' Turns a semicolon-separated list of grave keys into multi-line text by running each entry
' through GrabConverter on its own and joining the results with line breaks.
Imports System.Windows.Data
Imports System.Globalization

Public Class AssignsToTooltipConverter
    Implements IValueConverter

#Region "IValueConverter Members"

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim Conv As New GrabConverter
        Dim retString As String = ""
        ' A DBNull, Nothing or empty value returns Nothing instead of an empty string.
        If Not IsDBNull(value) AndAlso value <> String.Empty Then
            Dim WertListe() As String = value.ToString.Split(";")
            For Each Wert As String In WertListe
                retString &= Conv.Convert(Wert, targetType, parameter, culture) & vbCrLf
            Next
            ' Strips the line break after the last entry, along with any CR or LF characters at
            ' the end of the last converted text.
            retString = retString.TrimEnd(vbCrLf.ToCharArray)
            Return retString
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

#End Region
End Class

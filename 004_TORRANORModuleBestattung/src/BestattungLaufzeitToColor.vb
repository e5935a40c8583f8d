' Maps a remaining-time TimeSpan to the marker string "Ablaufend" when it is under five years, and
' to an empty string otherwise, including for Nothing and DBNull.
Imports System.Windows.Data
Imports System.Globalization
Public Class BestattungLaufzeitToColor
    Implements IValueConverter

#Region "IValueConverter Members"

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If Not value Is Nothing AndAlso Not IsDBNull(value) Then
            ' The limit is 1825 days, with leap days ignored; negative spans also count as below
            ' it, and a value that is not a TimeSpan makes CType throw.
            If CType(value, TimeSpan) < New TimeSpan(365 * 5, 0, 0, 0) Then
                Return "Ablaufend"
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' One-way converter, so nothing is written back.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

#End Region
End Class

' Labels an ID by its last two characters: "40" gives Kunde, "50" gives Interessent and "60" gives
' Bestatteter, while anything else gives an empty string.
Imports System.Windows.Data
Public Class XIDConverter
    Implements IValueConverter

#Region "IValueConverter Members"

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A Nothing value throws on ToString, and the Catch turns that into an empty string; Right
        ' returns the whole text when it is shorter than two characters, so "5" gives an empty
        ' string.
        Try
            Select Case Right(value.ToString, 2)
                Case "40"
                    Return "Kunde"

                Case "50"
                    Return "Interessent"

                Case "60"
                    Return "Bestatteter"

            End Select
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' One-way converter; writing back throws.
        Throw New NotImplementedException()
    End Function

#End Region


End Class

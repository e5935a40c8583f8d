' Value converter whose Convert returns Nothing for any input, so a binding through it shows no
' value. ConvertBack throws NotImplementedException.
Imports ISH.IO
Imports System.Data.Common
Imports System.Windows.Data

''' <summary>
''' Konvertiert Rechtegruppen in einen Klartext.
''' </summary>
''' <remarks></remarks>   
Public Class RightGroupsToStringConverter
     Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Imports System.IO
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

''' <summary>
''' Shows the image file a path names; a path that is no readable image shows nothing.
''' </summary>
Public Class ImagePathConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Null and DBNull become an empty path, which returns Nothing before any file access.
        Dim path As String = If(value Is Nothing OrElse IsDBNull(value), String.Empty, value.ToString())
        If path = String.Empty OrElse Not File.Exists(path) Then Return Nothing
        Try
            Dim image As New BitmapImage
            image.BeginInit()
            ' OnLoad reads the whole file during EndInit, so the file is not kept open afterwards
            ' and decoding errors surface inside this Try.
            image.CacheOption = BitmapCacheOption.OnLoad
            ' Decodes to 80 pixels wide, with the height scaled to keep the aspect ratio.
            image.DecodePixelWidth = 80
            image.UriSource = New Uri(path)
            image.EndInit()
            Return image
        Catch ex As NotSupportedException
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Binding.DoNothing leaves the source unchanged, so the image is display-only.
        Return Binding.DoNothing
    End Function
End Class

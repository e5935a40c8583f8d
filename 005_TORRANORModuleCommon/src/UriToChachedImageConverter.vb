' Turns a bound value into a WPF BitmapImage loaded from the URI given by the value's string form.
' A null value or an empty string gives Nothing. Any failure while building or decoding the image
' is logged with the path. In that case, the DocumentDefault resource image is returned instead,
' so the binding still shows a picture. Converting back always throws, so the converter only suits
' one-way bindings.
Imports System.Windows.Data
Imports TORRANOR.Framework.Core
Imports System.IO
Imports ISH.LogHandler

Public Class UriToChachedImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        If value Is Nothing Then Return Nothing
        Try
            If value.ToString() <> String.Empty Then
                Dim image As New System.Windows.Media.Imaging.BitmapImage()
                image.BeginInit()
                image.UriSource = New System.Uri(value.ToString())
                ' With OnLoad the whole image is read during EndInit, so decode errors are raised
                ' inside this Try and reach the fallback.
                image.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                image.EndInit()
                Return image
            End If
        Catch ex As Exception
            ' Workaround: Es scheint in der UriSource ein Fehler bei der Lib zu sein. Daher hier die kurzfristige Lösung.
            LogError(GetType(UriToChachedImageConverter), "Path: " & value.ToString() & vbNewLine & ex.ToString, ex)

            Dim image As New System.Windows.Media.Imaging.BitmapImage()
            Dim stream As New IO.MemoryStream
            ' The resource is a System.Drawing image, so it is re-encoded as PNG into memory for
            ' WPF to decode.
            My.Resources.Resources.DocumentDefault.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
            ' Save leaves the position at the end of the stream; without rewinding, the decoder
            ' would read nothing and EndInit would fail.
            stream.Position = 0
            image.BeginInit()
            image.StreamSource = stream
            image.EndInit()
            Return image
        End Try
        ' Reached only when the value's string form is empty.
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException("Canvert back is not supported.")
    End Function

End Class

' Converts a System.Drawing image into a WPF ImageSource by encoding it as PNG in memory and
' loading a BitmapImage from those bytes.
Imports System.Data.Common
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Windows.Media


Module ModCommon

    Private Function BitmapToWPFBitmap(ByVal image As System.Drawing.Image) As ImageSource
        Dim ms As New MemoryStream()
        image.Save(ms, System.Drawing.Imaging.ImageFormat.Png)

        Dim bi As New BitmapImage()
        bi.BeginInit()
        ' A fresh stream over a copy of the bytes starts at position zero, whereas ms sits at its
        ' end after Save.
        bi.StreamSource = New MemoryStream(ms.ToArray())
        bi.EndInit()
        Return bi
    End Function

End Module

' Stand-in for the host's QR code helper (ISH.QRCode.QRCode): the code is made by the QRCoder package.
Namespace ISH.QRCode

    Public Class QRCode

        ''' <summary>The quiet zone around the code.</summary>
        Public Enum BorderSize
            None
            Two
        End Enum

        ''' <summary>The text as a QR code of size x size pixels.</summary>
        Public Shared Function GetQRCode(text As String, size As Integer, Optional border As BorderSize = BorderSize.None) As System.Drawing.Bitmap
            Using generator As New QRCoder.QRCodeGenerator, data = generator.CreateQrCode(text, QRCoder.QRCodeGenerator.ECCLevel.Q), code As New QRCoder.QRCode(data)
                Using image = code.GetGraphic(10, System.Drawing.Color.Black, System.Drawing.Color.White, border <> BorderSize.None)
                    Return New System.Drawing.Bitmap(image, size, size)
                End Using
            End Using
        End Function

    End Class

End Namespace

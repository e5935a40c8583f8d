' Stand-in for the host's image helpers (ISH.XMLStructure.DataImages).
Namespace ISH.XMLStructure

    Public Class DataImages

        ''' <summary>The bitmap as a window icon.</summary>
        Public Shared Function GetIcon(image As System.Drawing.Bitmap) As System.Drawing.Icon
            Return System.Drawing.Icon.FromHandle(image.GetHicon)
        End Function

    End Class

End Namespace

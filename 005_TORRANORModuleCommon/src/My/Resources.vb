Namespace My.Resources

    ''' <summary>
    ''' The module's images: blank placeholders under Resources/, embedded as
    ''' TORRANOR.Module.Common.&lt;name&gt;.png.
    ''' </summary>
    Friend Module Resources

        ''' <summary>
        ''' Each call opens the embedded stream and builds a new Bitmap, so the caller owns every
        ''' returned image. A name with no matching resource gives a Nothing stream, and the Bitmap
        ''' constructor then throws.
        ''' </summary>
        Private Function LoadImage(name As String) As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("TORRANOR.Module.Common." & name & ".png"))
        End Function

        ''' <summary>
        ''' Each read of this or the other image properties creates a separate Bitmap, so repeated
        ''' reads never share one instance.
        ''' </summary>
        Public ReadOnly Property LocationPin() As Global.System.Drawing.Bitmap
            Get
                Return LoadImage("LocationPin")
            End Get
        End Property

        Public ReadOnly Property schaukasten() As Global.System.Drawing.Bitmap
            Get
                Return LoadImage("schaukasten")
            End Get
        End Property

        Public ReadOnly Property schild() As Global.System.Drawing.Bitmap
            Get
                Return LoadImage("schild")
            End Get
        End Property

        ''' <summary>
        ''' Same loading path as the properties above; only the resource name differs.
        ''' </summary>
        Public ReadOnly Property DocumentDefault() As Global.System.Drawing.Bitmap
            Get
                Return LoadImage("DocumentDefault")
            End Get
        End Property

    End Module

End Namespace

Namespace My.Resources

    ''' <summary>
    ''' The module's resources: the dialog button texts of My/Resources.resx and the image
    ''' Resources/verschieben.png.
    ''' </summary>
    Public Module Resources

        Private m_ResourceManager As Global.System.Resources.ResourceManager

        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If m_ResourceManager Is Nothing Then
                    m_ResourceManager = New Global.System.Resources.ResourceManager("TORRANOR.Module.WI.Resources", GetType(Resources).Assembly)
                End If
                Return m_ResourceManager
            End Get
        End Property

        Public ReadOnly Property General_OK() As String
            Get
                Return ResourceManager.GetString("General_OK")
            End Get
        End Property

        Public ReadOnly Property General_Abort() As String
            Get
                Return ResourceManager.GetString("General_Abort")
            End Get
        End Property

        Public ReadOnly Property verschieben() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("TORRANOR.Module.WI.verschieben.png"))
            End Get
        End Property

    End Module

End Namespace

''' <summary>
''' Event data carrying the path of a drawing to open, set once in the constructor.
''' </summary>
Public Class OpenDrawingEventArgs
    Inherits EventArgs

    Private m_DrawingPath As String
    Public ReadOnly Property DrawingPath As String
        Get
            Return m_DrawingPath
        End Get
    End Property

    Public Sub New(Path As String)
        m_DrawingPath = Path
    End Sub

End Class

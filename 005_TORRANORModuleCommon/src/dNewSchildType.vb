''' <summary>
''' Asks for the name of a new sign type.
''' </summary>
Public Class dNewSchildType
    Inherits System.Windows.Forms.Form

    Private m_SchildType As New System.Windows.Forms.TextBox With {.Width = 236}

    Public Sub New()
        dVerrechnen.LayOut(Me, "Neuer Schildtyp ...", m_SchildType)
    End Sub

    Public Property SchildType As String
        Get
            Return m_SchildType.Text
        End Get
        Set(value As String)
            m_SchildType.Text = value
        End Set
    End Property
End Class

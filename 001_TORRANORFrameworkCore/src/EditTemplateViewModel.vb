''' <summary>
''' Holds a list of TypeEdit edit templates that is filled once when the view model is built and can
''' be replaced later through the EditTemplates property.
''' </summary>
Public Class EditTemplateViewModel
    Inherits ViewModelBase

    Private m_EditTemplates As List(Of TypeEdit)
    Public Property EditTemplates As List(Of TypeEdit)
        Get
            Return m_EditTemplates
        End Get
        Set(value As List(Of TypeEdit))
            m_EditTemplates = value
        End Set
    End Property
    Public Sub New(ByVal AppSpace As ApplicationSpace)


        ' Fills the list at construction, so it is ready before any caller reads EditTemplates.
        m_EditTemplates = DataTypes.SelectEdits(m_ds, Nothing, Nothing, Nothing)

    End Sub

    Friend Sub EditTemplate()
    End Sub

End Class

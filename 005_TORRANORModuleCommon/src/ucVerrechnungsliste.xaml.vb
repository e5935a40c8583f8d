''' <summary>
''' Billing list of the sign-posts; the view model it is given is its DataContext.
''' </summary>
Public Class ucVerrechnungsliste
    Private m_ViewModel As VerrechnungslisteViewModel

    Public Property ViewModel As VerrechnungslisteViewModel
        Get
            Return m_ViewModel
        End Get
        Set(value As VerrechnungslisteViewModel)
            m_ViewModel = value
            DataContext = value
        End Set
    End Property
End Class

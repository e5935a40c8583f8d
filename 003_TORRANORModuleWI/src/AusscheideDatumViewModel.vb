' Holds an optional date for a dialog and raises a change notification on every assignment so
' bound controls refresh.
Imports TORRANOR.Framework.Core
Public Class AusscheideDatumViewModel
    Inherits DialogViewModel

    Private m_DateNextLast As Date?
    Public Property DateNextLast As Date?
        Get
            Return m_DateNextLast
        End Get
        Set(ByVal value As Date?)
            m_DateNextLast = value
            OnPropertyChanged("DateNextLast")
        End Set
    End Property

End Class

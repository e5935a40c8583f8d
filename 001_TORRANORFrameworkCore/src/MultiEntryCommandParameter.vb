''' <summary>
''' Hilfsobjekt für Befehle und Ereignisse mit mehreren Elementen, z.B. die Auswahl im Objektbaum.
''' </summary>
Public Class MultiEntryCommandParameter

    Private m_Entries As PIDXEntry()

    Public Sub New(ByVal Entries As PIDXEntry())
        m_Entries = Entries
    End Sub

    ''' <summary>
    ''' The array itself, not a copy, so callers may replace single entries.
    ''' </summary>
    Public ReadOnly Property PIDXEntries As PIDXEntry()
        Get
            Return m_Entries
        End Get
    End Property

End Class

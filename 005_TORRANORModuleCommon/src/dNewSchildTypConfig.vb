''' <summary>
''' Asks for the year of a new sign type configuration.
''' </summary>
Public Class dNewSchildTypConfig
    Inherits dVerrechnen

    Public Sub New()
        Me.Text = "Neue Konfiguration ..."
    End Sub
End Class

''' <summary>
''' Window that only runs its designer initialization.
''' </summary>
Public Class InventarMainList
    Sub New()
        InitializeComponent()
    End Sub

End Class

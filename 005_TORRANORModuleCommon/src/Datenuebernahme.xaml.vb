''' <summary>
''' View of the sign-post data take-over; its DataContext is the DatenuebernahmeViewModel.
''' </summary>
Public Class Datenuebernahme
End Class

''' <summary>
''' Code-behind whose Loaded event handler runs no code at all.
''' </summary>
Public Class MGDListDetail

  
    Private Sub MGDListDetail_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class

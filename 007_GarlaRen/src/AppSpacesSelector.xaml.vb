''' <summary>
''' The user's application spaces as a list of buttons; a click asks the panel to open the space
''' that the button carries in its Tag.
''' </summary>
Public Class AppSpacesSelector

    Public Event OpenAppSpace(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Private Sub AppSpaceButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent OpenAppSpace(sender, e)
    End Sub

End Class

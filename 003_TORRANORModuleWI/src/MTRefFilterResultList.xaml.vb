' Code-behind for a dialog part that sends its close button to the inherited OnCancel handler.
Imports System.Windows
Imports TORRANOR.Framework.Core
Public Class MTRefFilterResultList
    Inherits DialogUIPart

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        OnCancel(sender, EventArgs.Empty)
    End Sub
End Class

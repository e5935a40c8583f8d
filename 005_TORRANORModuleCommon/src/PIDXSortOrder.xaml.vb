' Code-behind for a dialog part whose OK and Cancel buttons pass their sender to the inherited
' OnOK and OnCancel with empty event arguments.
Imports TORRANOR.Framework.Core

''' <summary>
''' Interaction logic for PIDXSortOrder.xaml
''' </summary>
Partial Public Class PIDXSortOrder
    Inherits DialogUIPart

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        Me.OnOK(sender, EventArgs.Empty)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.OnCancel(sender, EventArgs.Empty)
    End Sub
End Class

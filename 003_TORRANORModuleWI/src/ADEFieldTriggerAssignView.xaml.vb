' Code-behind for a list view: a row double-click is forwarded to the view model, and ending any
' cell edit marks the view model dirty.
Imports ISH.Wpf.Controls
Partial Public Class ADEFieldTriggerAssignView

    Private Sub lstListView_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Me.DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is ucVertragAssignViewModel Then
            CType(DataContext, ucVertragAssignViewModel).Row_DoubleClick()
        End If
    End Sub

    Private Sub lstListView_CellEditEnding(sender As Object, e As ISH.Wpf.Controls.DataGridCellEditEndingEventArgs) Handles lstListView.CellEditEnding
        ' Assumes DataContext is an ADEFieldTriggerAssignViewModel; any other type makes CType
        ' throw.
        CType(DataContext, ADEFieldTriggerAssignViewModel).IsDirty = True
    End Sub
End Class

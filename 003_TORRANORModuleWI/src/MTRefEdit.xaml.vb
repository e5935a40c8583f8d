' Code-behind for a reference-edit dialog part: OK forwards to the inherited OnOK with empty event
' arguments, and remove-filter runs the view model's command.
Imports System.Windows.Controls
Imports system.windows
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Mvvm

Partial Public Class MTRefEdit
    Inherits DialogUIPart

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        OnOK(sender, EventArgs.Empty)
    End Sub

    Private Sub cmdRemoveFilter_Click(sender As Object, e As RoutedEventArgs)
        ' Requires ViewModel to be an MTRefEditViewModel, otherwise CType throws
        ' InvalidCastException.
        CType(ViewModel, MTRefEditViewModel).CommandRemoveFilter.Execute(Nothing)
    End Sub

    Private Sub tabControl1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabFilter.SelectionChanged

    End Sub
End Class

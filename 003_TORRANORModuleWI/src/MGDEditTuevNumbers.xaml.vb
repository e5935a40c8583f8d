' Code-behind that hands the grid's selected rows to its MGDEditTuevNumbersViewModel.
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports ISH.Wpf.Controls

Public Class MGDEditTuevNumbers
    Inherits TORRANOR.Framework.Core.DialogUIPart


    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub DataGrid_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The setter there re-evaluates the deactivate and reactivate commands.
        If TryCast(Me.DataContext, MGDEditTuevNumbersViewModel) IsNot Nothing Then
            CType(Me.DataContext, MGDEditTuevNumbersViewModel).SelectedRows = dgNumbers.SelectedItems
        End If

    End Sub
End Class

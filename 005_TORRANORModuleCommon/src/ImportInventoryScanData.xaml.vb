' A dialog part for importing inventory scan data that passes the grid's current selection to its
' view model whenever that selection changes.
Imports TORRANOR.Framework.Core
Imports System.Windows.Controls

Public Class ImportInventoryScanData
    Inherits DialogUIPart

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

#Region "Listview"
    Private Sub dgImport_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgImport.SelectionChanged
        If TypeOf DataContext Is ImportInventoryScanDataViewModel Then
            ' OfType passes on only DataRowView items and skips any other selected item types.
            DirectCast(DataContext, ImportInventoryScanDataViewModel).SelectedImportRows = dgImport.SelectedItems.OfType(Of System.Data.DataRowView)()
        End If
    End Sub
#End Region

End Class

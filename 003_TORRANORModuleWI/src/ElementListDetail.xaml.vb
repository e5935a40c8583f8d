' Lets files be dragged from the shell onto rows of the maintenance history grid. DragEnter marks
' file drops with the Link effect. Drop finds the history row under the pointer and, when the
' DataContext is an MTTreeViewModel, passes each file to that view model's add-document command
' for that row. Drops outside a row, or with any other DataContext, do nothing.
Imports TORRANOR.Framework.Core
Imports System.Windows

Partial Public Class ElementListDetail

    Private Sub docViewer_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles docViewer.DataContextChanged

    End Sub

    Private Sub dgMaintainHistorie_DragEnter(sender As Object, e As DragEventArgs)
        Dim dataobject As IDataObject = e.Data
        If (dataobject.GetFormats().Contains("FileDrop")) Then
            e.Effects = DragDropEffects.Link
        End If
    End Sub

    'Wird beim Ablegen auf dem Drop-Ziel ausgeführt
    Private Sub dgMaintainHistorie_Drop(sender As Object, e As DragEventArgs)
        Dim dataobject As IDataObject = e.Data
        If (dataobject.GetFormats().Contains("FileDrop")) Then
            Dim afiledroplist As String() = CType(dataobject.GetData("FileDrop"), String())
            Dim screenPos As Point = e.GetPosition(sender)
            ' The hit element is usually content inside a cell; only when its logical parent is a
            ' DataGridCell is a target row found.
            Dim myHitTest As IInputElement = dgMaintainHistorie.InputHitTest(screenPos)
            Dim oTargetHistoryRow As DataRowView = Nothing

            If myHitTest IsNot Nothing Then
                Dim targetCell As ISH.Wpf.Controls.DataGridCell = TryCast(LogicalTreeHelper.GetParent(myHitTest), ISH.Wpf.Controls.DataGridCell)
                If (targetCell Is Nothing = False) Then
                    oTargetHistoryRow = CType(CType(targetCell.Row, Controls.DataGridRow).DataContext, DataRowView)
                End If
            End If

            If TypeOf DataContext Is MTTreeViewModel AndAlso oTargetHistoryRow Is Nothing = False Then

                Dim oMTTreeviewmodel As MTTreeViewModel = CType(DataContext, MTTreeViewModel)
                ' Each dropped file is added to the row in its own document dialog.
                For Each sFile As String In afiledroplist
                    ' The file name travels through the view model property, so it must be set
                    ' before the command runs for each file.
                    oMTTreeviewmodel.HistoryDocumentFileName = sFile
                    oMTTreeviewmodel.CMD("CommandAddDocumentToHistory").Execute(oTargetHistoryRow)
                Next

            End If
        End If
    End Sub


End Class

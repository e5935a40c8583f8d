' Handles dropping tree nodes onto a component grid that is split into a left zone (the first
' three displayed columns) and a right zone. While dragging, two overlay grids highlight the zone
' under the pointer. On drop, that zone decides which side the nodes go to in the
' ChangeComponentViewModel taken from DataContext. Nodes dropped outside any row become new rows,
' while nodes dropped on a row fill that row and possibly the rows after it. After every drop the
' table's changes are accepted and the view model validates.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TORRANOR.Framework.Core

Public Class ucMultiChangeComponent
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ucMultiChangeComponent_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private m_InDragOver As Boolean = False

    Private Sub dgComponents_DragEnter(sender As Object, e As DragEventArgs) Handles dgComponents.DragEnter
        m_InDragOver = True
    End Sub

    Private Sub dgComponents_DragLeave(sender As Object, e As DragEventArgs) Handles dgComponents.DragLeave
        m_InDragOver = False
        ' Hiding both overlays when the pointer leaves the grid clears whatever highlight DragOver
        ' last showed.
        grdLeft.Visibility = Visibility.Hidden
        grdRight.Visibility = Visibility.Hidden

    End Sub
    Private Sub dgComponents_DragOver(sender As Object, e As DragEventArgs) Handles dgComponents.DragOver


        Dim pos As Point = e.GetPosition(dgComponents)
        Dim leftDrop As Boolean = IsLeftSide(pos)
        Dim row As DataGridRow = GetParent(Of DataGridRow)(e.OriginalSource)

        grdLeft.Visibility = If(leftDrop, Visibility.Visible, Visibility.Hidden)
        grdRight.Visibility = If(leftDrop = False, Visibility.Visible, Visibility.Hidden)

        ' This is the same sum that IsLeftSide uses, so the highlight always matches the side the
        ' drop will use; e.g. column widths 80, 120 and 50 give 250, so the left overlay is 250
        ' wide and the right overlay starts 250 from the left edge.
        Dim width As Double = dgComponents.Columns.Where(Function(tCol) tCol.DisplayIndex < 3).Select(Function(tCol) tCol.ActualWidth).Sum
        grdLeft.Width = width
        grdRight.Margin = New Thickness(width, 0, 0, 0)
        ' Both branches allow Copy, so a drop is accepted over rows and over empty grid area
        ' alike.
        If row IsNot Nothing Then
            e.Effects = DragDropEffects.Copy

        Else
            e.Effects = DragDropEffects.Copy

        End If
    End Sub

    Private Sub dgComponents_Drop(sender As Object, e As DragEventArgs) Handles dgComponents.Drop
        grdLeft.Visibility = Visibility.Hidden
        grdRight.Visibility = Visibility.Hidden


        Dim row As DataGridRow = GetParent(Of DataGridRow)(e.OriginalSource)
        Dim pos As Point = e.GetPosition(sender)

        Dim leftDrop As Boolean = IsLeftSide(pos)

        ' The prefix selects the column pair for the chosen side, e.g. Left_Num.
        Dim side As String = If(leftDrop, "Left_", "Right_")

        Dim vm As ChangeComponentViewModel = DirectCast(DataContext, ChangeComponentViewModel)

        ' The drag payload is read as a TreeNode array, and each element is cast to PIDXNode. A
        ' payload of anything else, such as a file or text, changes nothing.
        Dim Nodes() As ISH.Wpf.Controls.VTreeView.TreeNode = DirectCast(e.Data.GetData(GetType(ISH.Wpf.Controls.VTreeView.TreeNode())), ISH.Wpf.Controls.VTreeView.TreeNode())
        If Nodes Is Nothing Then Exit Sub
        Dim newNodes As List(Of PIDXNode) = Nodes.Select(Function(tNode) CType(tNode, PIDXNode)).ToList()

        If row Is Nothing Then 'Neue Zeile einfügen dazu einfügen
            vm.AddMultiChangeNodes(leftDrop, newNodes.ToArray)
        Else
            ' A single node always overwrites the target row, even when that row's side number is
            ' already set.
            If newNodes.Count = 1 Then
                Dim drv As DataRowView = DirectCast(row.DataContext, DataRowView)
                vm.UpdateMultiChangeNodeRow(leftDrop, drv.Row, newNodes(0))

            ElseIf newNodes.Count > 1 Then
                ' Several nodes fill rows one by one, starting at the target row itself. E.g.
                ' dropping 3 nodes on row 2 of a 4-row grid, where rows 2 and 3 have empty
                ' numbers, fills both rows; the third node finds index 4 past the end and is added
                ' as a new row. If the target row already has a number, all nodes become new rows.
                Dim index As Integer = row.GetIndex()

                ' The loop walks over a copy, so removing assigned nodes from newNodes inside it
                ' is allowed.
                For Each node As PIDXNode In newNodes.ToArray
                    If index < dgComponents.Items.Count Then
                        Dim drv As DataRowView = DirectCast(dgComponents.Items(index), DataRowView)

                        If IsDBNull(drv($"{side}Num")) = False Then Exit For 'SChon eine Zeichnungsnummer vorhanden -> neue Zeile!
                        vm.UpdateMultiChangeNodeRow(leftDrop, drv.Row, node)
                        newNodes.Remove(node) 'Der Node wurde schon zugewiesen, daher aus der Liste entfernen.

                    End If
                    index += 1
                Next

                If newNodes.Count > 0 Then
                    'Es wurden mehr Nodes gedroppt als in der Liste noch Zeichnungsnummer Freie Zeilen übrig blieben -> neue Zeilen dazu
                    vm.AddMultiChangeNodes(leftDrop, newNodes.ToArray)
                End If


            End If

        End If


        ' The view model is updated first, then AcceptChanges marks every row unchanged, and only
        ' then does Validation run.
        vm.MultiChangeComponentTable.AcceptChanges()
        vm.Validation()

    End Sub
    ''' <summary>
    ''' Walks up the visual tree recursively and returns the first ancestor of type T, not counting
    ''' Child itself. It returns Nothing once the root is passed.
    ''' </summary>
    Private Function GetParent(Of T As DependencyObject)(Child As DependencyObject) As T
        Dim retval As T = Nothing

        If (Child IsNot Nothing) Then
            Dim targetParent As DependencyObject = VisualTreeHelper.GetParent(Child)

            If (TypeOf targetParent Is T) Then
                retval = DirectCast(targetParent, T)
            Else
                retval = GetParent(Of T)(targetParent)
            End If
        End If

        Return retval
    End Function
    Private Function IsLeftSide(pos As Point) As Boolean
        ' A point exactly on the boundary counts as the right side.
        Return pos.X < dgComponents.Columns.Where(Function(tCol) tCol.DisplayIndex < 3).Select(Function(tCol) tCol.ActualWidth).Sum
    End Function

End Class

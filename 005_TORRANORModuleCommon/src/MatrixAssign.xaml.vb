' Code-behind of a matrix dialog. It mirrors the view model's column collection into the dgMatrix
' grid and forwards the set and unset menu actions, together with the grid's selected cells, to
' the view model.
Imports System.Windows
Imports System.Windows.FrameworkElement
Imports System.Windows.Controls
Imports ISH.Wpf.Controls
Imports TORRANOR.Framework.Core

Partial Public Class MatrixAssign
    Inherits DialogUIPart

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' When a MatrixAssignViewModel becomes the DataContext, its current columns are copied into
    ''' the grid. A handler then passes the first changed column of each add or remove event on to
    ''' the grid, and a reset clears the grid's columns.
    ''' </summary>
    Private Sub MatrixAssign_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If (TypeOf (DataContext) Is MatrixAssignViewModel) Then
            With CType(DataContext, MatrixAssignViewModel)
                For i As Integer = 0 To .Columns.Count - 1
                    dgMatrix.Columns.Add(.Columns(i))
                Next
                AddHandler .Columns.CollectionChanged, Sub(s As Object, e2 As Specialized.NotifyCollectionChangedEventArgs)
                                                           Select Case e2.Action
                                                               Case Specialized.NotifyCollectionChangedAction.Add
                                                                   dgMatrix.Columns.Add(e2.NewItems(0))
                                                               Case Specialized.NotifyCollectionChangedAction.Remove
                                                                   dgMatrix.Columns.Remove(e2.OldItems(0))
                                                               Case Specialized.NotifyCollectionChangedAction.Reset
                                                                   dgMatrix.Columns.Clear()
                                                           End Select
                                                       End Sub
            End With

        End If
    End Sub

    ''' <summary>
    ''' Shared by both menu items: the clicked item's name sets the flag, True for mnuSetValue and
    ''' False for mnuUnsetValue. The grid's current selection is handed to the view model first so
    ''' that SetUnsetCellValues acts on it.
    ''' </summary>
    Private Sub mnuSetValue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuSetValue.Click, mnuUnsetValue.Click
        Try
            If (TypeOf (DataContext) Is MatrixAssignViewModel) Then
                With CType(DataContext, MatrixAssignViewModel)
                    .SelectedCells = dgMatrix.SelectedCells
                    .SetUnsetCellValues(CType(sender, MenuItem).Name = mnuSetValue.Name)
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class

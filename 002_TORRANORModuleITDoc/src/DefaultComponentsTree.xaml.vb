''' <summary>
''' Lets the tree's selected items be dragged out as a copy: on load the tree registers with the
''' drag-drop handler, whose value callback packages the current selection with a callback that
''' forwards it to the view model.
''' </summary>
Public Class DefaultComponentsTree

    Public ReadOnly Property ViewModel As DefaultComponentsTreeViewModel
        Get
            ' CType throws if DataContext holds another type, and returns Nothing when DataContext
            ' is Nothing.
            Return CType(DataContext, DefaultComponentsTreeViewModel)
        End Get
    End Property

    Private Sub DefaultComponentsTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        TORRANOR.Framework.Core.DragDropHandler.Register(trvDefaultComponents.TreeView,
                                                AddressOf OnGetValueCallbck, False,
                                                DragDropEffects.Copy,
                                                GetType(TORRANOR.Framework.Core.TORRANORDropEventData))
    End Sub

    Private Function OnGetValueCallbck(d As Object) As Object
        ' DirectCast throws unless the tree view derives from ListBox.
        Return New Framework.Core.TORRANORDropEventData(DirectCast(trvDefaultComponents.TreeView, ListBox).SelectedItems,
                                                   GetType(Framework.Core.PIDXNode()),
                                                   AddressOf OnDropCallback)
    End Function

    Private Sub OnDropCallback(data As Framework.Core.TORRANORDropEventData)
        CType(DataContext, DefaultComponentsTreeViewModel).OnDropCallback(data)
    End Sub

End Class

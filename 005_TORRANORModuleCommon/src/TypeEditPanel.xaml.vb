' Code-behind for a WPF dialog part that edits object types and their groups through a group tree,
' a type data grid and a detail area. Selecting a group in the tree hands it to the view model's
' SelectedGroup and shows the details tab, and selecting a type enables the detail grid. Two text
' boxes filter the grid and the tree by name through their default collection views. Dragging a
' type onto a group, or a group onto another group or onto empty tree space, first stores the move
' through DataTypes or DataTypeGroups using the shared data source and application space. It then
' changes the in-memory group dictionaries to match. Closing asks for confirmation only when the
' view model reports unsaved changes.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports ISH.Wpf.Controls
Imports Microsoft.Practices.Unity
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Xaml
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows

Partial Public Class TypeEditPanel
    Inherits TORRANOR.Framework.Core.DialogUIPart

#Region "   Private member "

    ''' <summary>
    ''' Data source passed to every persistence call in trvGroups_Drop.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Application space shared with the drop handler, which edits its RootGroups, and with the
    ''' template window, which resolves its region manager from its Unity container.
    ''' </summary>
    Private m_AppSpace As ApplicationSpace

    ''' <summary>
    ''' Only the data grid's drag uses this guard; the group tree's drag has none.
    ''' </summary>
    Private m_IsInDragDrop As Boolean = False


#End Region


#Region "Event Handler"


    ''' <summary>
    ''' The data source comes from the Unity container through the Dependency attribute; both values
    ''' are kept for the drag/drop and template handlers.
    ''' </summary>
    Public Sub New(<Dependency()> ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace)

        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_ds = ds
        m_AppSpace = appSpace

    End Sub

    Private Sub TypeEditPanel_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' The detail grid stays disabled until dgTypes_SelectionChanged sees a selected type.
        grdDetails.IsEnabled = False

    End Sub


#End Region

#Region "Radolan"

    Private Sub trvGroups_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        ' A tree selection always switches to the details tab before the view model learns of the
        ' new group.
        TabDetails.IsSelected = True
        CType(DataContext, TypeEditPanelViewModel).SelectedGroup = CType(e.NewValue, ObjectTypeGroup)
    End Sub

#End Region

    Private Sub dgTypes_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgTypes.SelectionChanged

        ' Clearing the grid selection, for example after filtering, disables the details again.
        grdDetails.IsEnabled = dgTypes.SelectedItem IsNot Nothing

    End Sub

    Private Sub cmdDetails_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The sender is a CheckBox inside a grid row, and its checked state decides whether that
        ' row's details are shown or collapsed; outside a row nothing happens.
        Dim r As ISH.Wpf.Controls.DataGridRow = ISH.Wpf.Controls.DataGridRow.GetRowContainingElement(CType(sender, FrameworkElement))
        Dim btn As CheckBox = CType(sender, CheckBox)

        If r IsNot Nothing Then
            If btn.IsChecked Then
                r.DetailsVisibility = Windows.Visibility.Visible
            Else
                r.DetailsVisibility = Windows.Visibility.Collapsed
            End If
        End If


    End Sub

#Region "   Filter"

    Private Sub txtTypeFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        ' Filtern der DataGrid mit Name
        Dim view As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(dgTypes.ItemsSource)

        If view IsNot Nothing Then
            ' An empty text removes the filter so that every type shows again, instead of testing
            ' each item against an empty string.
            If txtTypeFilter.Text = String.Empty Then
                view.Filter = Nothing
            Else
                view.Filter = AddressOf FilterTypes
            End If
        End If

    End Sub

    Private Sub txtGroupFilter_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        ' Filtern der TreeView mit Name
        Dim view As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(trvGroups.ItemsSource)

        ' Same rule as the type filter, applied to the group tree's default view.
        If txtGroupFilter.Text = String.Empty Then
            view.Filter = Nothing
        Else
            view.Filter = AddressOf FilterGroups
        End If

    End Sub

    Private Function FilterGroups(ByVal Group As ObjectTypeGroup) As Boolean

        ' The match is a case-insensitive substring test, so the filter text "pu" keeps a group
        ' named "Pumpen".
        Return Group.Name.ToLower.Contains(txtGroupFilter.Text.ToLower)

    End Function


    Private Function FilterTypes(ByVal Type As ObjectTypeViewModel) As Boolean

        ' The view calls this for each type, reading the current filter text each time.
        Return Type.Name.ToLower.Contains(txtTypeFilter.Text.ToLower)

    End Function

#End Region


    Private Sub cmdClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdClose.Click

        Dim result As Boolean = False

        ' Only a TypeEditPanelViewModel with HasChanges leads to a question; any other view model
        ' closes at once, and answering No keeps the dialog open.
        If TypeOf (Me.ViewModel) Is TypeEditPanelViewModel Then
            If CType(Me.ViewModel, TypeEditPanelViewModel).HasChanges Then
                If MsgBox("Wollen Sie die Bearbeitung schliessen ohne zu speichern?", MsgBoxStyle.YesNo Or MsgBoxStyle.Information, "Schliessen...") = MsgBoxResult.Yes Then
                    result = True
                End If
            Else
                result = True
            End If
        Else
            result = True
        End If

        If result Then
            ' Das Fernster wird geschlossen
            Me.RaiseDialogCloseEvent(Me, System.EventArgs.Empty)
        End If

    End Sub


#Region "DragAndDrop"

    Private Sub dgTypes_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgTypes.PreviewMouseDown

        m_IsInDragDrop = False

    End Sub

    Private Sub dgTypes_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles dgTypes.MouseUp

    End Sub

    Private Sub dgTypes_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles dgTypes.MouseMove

        Try

            ' DoDragDrop blocks until the drop ends. The flag stops a second drag from
            ' starting in the same mouse press and is cleared only on the next mouse press.
            If Not m_IsInDragDrop Then
                If e.LeftButton = MouseButtonState.Pressed Then
                    Dim item As FrameworkElement = GetItemAtPosition(sender, e.GetPosition(CType(sender, IInputElement)))
                    ' A press inside an expanded details area does not start a drag, so the
                    ' controls there can still be used with the mouse.
                    If item IsNot Nothing AndAlso Not IsInRowDetails(item) Then
                        Dim row As ISH.Wpf.Controls.DataGridRow = ISH.Wpf.Controls.DataGridRow.GetRowContainingElement(item)
                        ' The carried data is the grid's SelectedItem, not the item under the
                        ' mouse. A drag starts only when that selection is an ObjectTypeViewModel
                        ' and the hit row is not being edited.
                        If (row IsNot Nothing) AndAlso (Not row.IsEditing) AndAlso (item IsNot Nothing) AndAlso (TypeOf item.DataContext Is ObjectTypeViewModel) AndAlso Not ((dgTypes.SelectedItem Is Nothing) OrElse Not TypeOf (dgTypes.SelectedItem) Is ObjectTypeViewModel) Then
                            m_IsInDragDrop = True
                            ' trvGroups_Drop reads this payload back with
                            ' GetData(GetType(ObjectTypeViewModel)).
                            DragDrop.DoDragDrop(dgTypes, dgTypes.SelectedItem, DragDropEffects.Move)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(TORRANOR.Framework.Core.TypeEdit), "Fehler beim Drag/Drop Vorgang.", ex)
        End Try

    End Sub

    Private Function IsInRowDetails(ByVal Element As FrameworkElement) As Boolean

        ' Walks up the visual parents until it reaches a details presenter, which gives True, or
        ' the root, which gives False.
        If TypeOf (Element) Is ISH.Wpf.Controls.Primitives.DataGridDetailsPresenter Then
            Return True
        Else
            Dim parent As DependencyObject = VisualTreeHelper.GetParent(Element)
            If parent IsNot Nothing Then
                Return IsInRowDetails(parent)
            Else
                Return False
            End If
        End If


    End Function


    Private Sub trvGroups_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)

        Try

            If e.LeftButton = MouseButtonState.Pressed Then
                Dim item As FrameworkElement = GetItemAtPosition(sender, e.GetPosition(CType(sender, IInputElement)))

                ' As with types, the dragged data is the tree's SelectedItem, checked to be an
                ' ObjectTypeGroup.
                If (item IsNot Nothing) AndAlso (TypeOf item.DataContext Is ObjectTypeGroup) AndAlso Not ((trvGroups.SelectedItem Is Nothing) OrElse Not TypeOf (trvGroups.SelectedItem) Is ObjectTypeGroup) Then
                    DragDrop.DoDragDrop(trvGroups, trvGroups.SelectedItem, DragDropEffects.Move)
                End If

            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(TORRANOR.Framework.Core.TypeEdit), "Fehler beim Drag/Drop Vorgang.", ex)
        End Try

    End Sub

    Private Sub trvGroups_Drop(ByVal sender As Object, ByVal e As DragEventArgs)

        Try

            ' Types verschieben
            Dim GroupDropTarget As ObjectTypeGroup
            ' GetData returns Nothing when the payload is not of the asked type, so each drop
            ' takes either the type branch or the group branch.
            Dim Typ As ObjectTypeViewModel = CType(e.Data.GetData(GetType(ObjectTypeViewModel)), ObjectTypeViewModel)

            If Typ IsNot Nothing Then
                Dim vElement As FrameworkElement = GetItemAtPosition(sender, e.GetPosition(CType(sender, IInputElement)))

                If (vElement IsNot Nothing) AndAlso (TypeOf vElement.DataContext Is ObjectTypeGroup) Then
                    GroupDropTarget = CType(vElement.DataContext, ObjectTypeGroup)

                    ' The move is persisted before the in-memory objects change, so an exception
                    ' here leaves them untouched and only gets logged.
                    DataTypes.UpdateTypeGroup(m_ds, m_AppSpace, Typ.Id, GroupDropTarget.Id)

                    ' A target group with an empty Id stands for no group: the type keeps Nothing
                    ' as GroupId and is not added to that group's Types.
                    If GroupDropTarget.Id = Guid.Empty Then
                        Typ.ObjectType.GroupId = Nothing
                    Else
                        Typ.ObjectType.GroupId = GroupDropTarget.Id
                    End If

                    ' The type is removed only from the currently selected group's Types, and the
                    ' empty-Id group is skipped.
                    If Not CType(DataContext, TypeEditPanelViewModel).SelectedGroup.Id = Guid.Empty Then
                        CType(DataContext, TypeEditPanelViewModel).SelectedGroup.Types.Remove(Typ.Id)
                    End If

                    If Not GroupDropTarget.Id = Guid.Empty AndAlso Not GroupDropTarget.Types.ContainsKey(Typ.Id) Then
                        GroupDropTarget.Types.Add(Typ.Id, Typ.ObjectType)
                    End If

                    ' Assigning the unchanged SelectedGroup runs its setter again after its Types
                    ' dictionary was changed.
                    CType(DataContext, TypeEditPanelViewModel).SelectedGroup = CType(DataContext, TypeEditPanelViewModel).SelectedGroup

                End If
            End If

            ' Groups verschieben
            Dim Group As ObjectTypeGroup = CType(e.Data.GetData(GetType(ObjectTypeGroup)), ObjectTypeGroup)
            If Group IsNot Nothing Then
                Dim vElement As FrameworkElement = GetItemAtPosition(sender, e.GetPosition(CType(sender, IInputElement)))

                If (vElement IsNot Nothing) AndAlso (TypeOf vElement.DataContext Is ObjectTypeGroup) Then
                    GroupDropTarget = CType(vElement.DataContext, ObjectTypeGroup)

                    ' Moves are refused when the target is the group itself or its current parent,
                    ' when either Id is empty, or when the target lies below the dragged group, so
                    ' that the tree cannot form a loop.
                    If Group IsNot GroupDropTarget AndAlso Not Group.Parent Is GroupDropTarget AndAlso _
                       (Not Group.Id = Guid.Empty AndAlso Not GroupDropTarget.Id = Guid.Empty) AndAlso Not IsChild(GroupDropTarget, Group) Then

                        DataTypeGroups.MoveGroupToGroup(m_ds, Group.Id, GroupDropTarget.Id)

                        ' The group is taken out of its parent's ChildGroups, or out of RootGroups
                        ' for a top-level group, before being added under the target.
                        If Group.HasParent Then
                            Group.Parent.ChildGroups.Remove(Group.Id)
                        Else
                            m_AppSpace.RootGroups.Remove(Group.Id)
                        End If

                        GroupDropTarget.ChildGroups.Add(Group.Id, Group)
                        Group.Parent = GroupDropTarget
                        Group.RefGroupId = GroupDropTarget.Id
                        ' Re-reads the tree's ItemsSource binding so that the changed dictionaries
                        ' show in the tree.
                        trvGroups.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()

                    End If

                ElseIf Group.HasParent Then

                    ' Reached when the drop point is not over a group element: a group that has a
                    ' parent becomes a root group, stored with Nothing as target. A root group
                    ' dropped there is left alone.
                    DataTypeGroups.MoveGroupToGroup(m_ds, Group.Id, Nothing)

                    Group.Parent.ChildGroups.Remove(Group.Id)
                    m_AppSpace.RootGroups.Add(Group.Id, Group)
                    Group.Parent = Nothing
                    Group.RefGroupId = Nothing
                    trvGroups.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
                End If

            End If

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(TORRANOR.Framework.Core.TypeEdit), "Fehler beim Drag/Drop Vorgang.", ex)
        End Try


    End Sub

    Private Function GetItemAtPosition(ByVal source As Visual, ByVal pos As Point) As FrameworkElement

        ' The hit is the top-most visual at the point, often a text element inside a row or tree
        ' item; its inherited DataContext is what the callers test for the bound item.
        Dim result As HitTestResult = VisualTreeHelper.HitTest(source, pos)
        If result IsNot Nothing AndAlso (TypeOf result.VisualHit Is FrameworkElement) Then
            Return CType(result.VisualHit, FrameworkElement)
        Else
            Return Nothing
        End If

    End Function

    Private Function IsChild(ByVal Child As ObjectTypeGroup, ByVal Parent As ObjectTypeGroup)

        ' Example: with groups A > B > C, IsChild(C, A) finds that C's parent B is not A, then
        ' checks B, whose parent is A, and returns True, so dropping A onto C is refused.
        If Child.HasParent Then
            If Child.Parent Is Parent Then
                Return True
            Else
                Return IsChild(Child.Parent, Parent)
            End If
        Else
            Return False
        End If

    End Function

#End Region

    Private Sub cmdShwoTemplates_Click(sender As Object, e As RoutedEventArgs)

        Dim dlg As New Window
        Dim tv As New TemplateObjectTree

        dlg.Content = tv

        Dim RM As TORRANORRegionManager = m_AppSpace.UnityContainer.Resolve(Of TORRANORRegionManager)()
        ' The region manager from the application's Unity container is attached to the new window
        ' before it is shown non-modally with the template tree as its content.
        TORRANORRegionManager.SetRegionManager(dlg, RM)
        dlg.Show()

    End Sub

End Class

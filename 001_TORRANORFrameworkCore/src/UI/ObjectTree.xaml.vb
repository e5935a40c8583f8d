' Code-behind for a WPF control that shows a view model's nodes in a virtualized tree beside a
' grid of search results, and keeps the selection in both in step with the view model. On Loaded
' it resolves a view model from the region manager's Unity container if none was given, records
' itself in the shared Instances registry, sets the DataContext and registers drag sources.
' Setting the DataContext hooks the view model's SelectedNodeChanged event, whose handler finds
' nodes by HID, expands their ancestors and selects them. Choosing a search result goes through
' that same handler. Selecting in one tree clears the selection of every other registered tree in
' the same application space. Drops go to the view model first and fall back to built-in handling
' only when it declines them.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports TORRANOR.DragDropHandling
Imports System.Linq
Imports ISH.Wpf.Controls.VTreeView
Imports TORRANOR.Framework.Core.UI
Imports Microsoft.Practices.Unity

Namespace UI

Partial Public Class ObjectTree
    ''' <summary>
    ''' ViewModel
    ''' </summary>
    Protected m_ViewModel As ObjectTreeViewModel
    ''' <summary>
    ''' When True and no view model has been assigned by the time the control loads, Loaded resolves
    ''' one from the container; the constructor sets it to True.
    ''' </summary>
    Protected m_AttachDefaultViewModel As Boolean

    Public ReadOnly Property TreeView As VTreeView
        Get
            Return trvObjectsVirtual
        End Get
    End Property

    Public Property ViewModel As ObjectTreeViewModel
        Get
            Return m_ViewModel
        End Get
        Set(value As ObjectTreeViewModel)
            Me.m_ViewModel = value
            ' Before loading, only the field is stored; Loaded later copies m_ViewModel into the
            ' DataContext.
            If Me.IsLoaded Then
                Me.DataContext = value
            End If
        End Set
    End Property

    Public Property AttachDefaultViewModel As Boolean
        Get
            Return m_AttachDefaultViewModel
        End Get
        Set(value As Boolean)
            m_AttachDefaultViewModel = value
        End Set
    End Property


    ''' <summary>
    ''' Registry keyed first by application space and then by view name, which is an empty string
    ''' for view models that are not ObjectViewTreeViewModel; only the first tree loaded under a
    ''' given key is recorded, and selection changes use it to clear the other trees.
    ''' </summary>
    Public Shared Property Instances As New Dictionary(Of ApplicationSpace, Dictionary(Of String, ObjectTree))

#Region "Constructor and loading stuff"
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        m_AttachDefaultViewModel = True
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    Private Sub ObjectTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Skipped in the designer, where no region manager or container exists.
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            If m_ViewModel Is Nothing AndAlso Me.AttachDefaultViewModel Then
                Dim parent As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
                If parent IsNot Nothing Then
                    ' If no region manager is found, m_ViewModel stays Nothing and the check below
                    ' ends loading without registering or binding.
                    m_ViewModel = parent.AppSpace.UnityContainer.Resolve(Of ObjectTreeViewModel)()
                End If
            End If
            Dim viewName As String = ""
            If TypeOf m_ViewModel Is ObjectViewTreeViewModel Then
                viewName = DirectCast(m_ViewModel, ObjectViewTreeViewModel).ViewName
            End If
            If m_ViewModel Is Nothing Then
                Return
            End If
            If Not Instances.ContainsKey(ViewModel.AppSpace) Then
                Instances.Add(ViewModel.AppSpace, New Dictionary(Of String, ObjectTree))
            End If
            ' A later tree with the same application space and view name is not added, so the
            ' entry keeps pointing at the first one.
            If Not Instances(ViewModel.AppSpace).ContainsKey(viewName) Then
                Instances(ViewModel.AppSpace).Add(viewName, Me)
            End If
            ' Assigning the DataContext raises DataContextChanged, which wires the selection
            ' event, the context menu and TreeData.
            DataContext = m_ViewModel

            ' The tree is registered three times, for ObjectTypeNode, TreeNode() and
            ' TORRANORDropEventData payloads, and the search grid once for PIDXEntry; the
            ' callbacks below and the view model's function supply the dragged values.
            If m_ViewModel.DragDropAllowed Then
                DragDropHandler.Register(Me.trvObjectsVirtual, ListBox.SelectedItemsProperty, True, DragDropEffects.Copy, GetType(ObjectTypeNode), GetType(TORRANORDropEventData))
                DragDropHandler.Register(trvObjectsVirtual, AddressOf OnGetValueCallbck, True, DragDropEffects.Copy, GetType(TreeNode()))

                DragDropHandler.Register(dgSearchResults, AddressOf OnGetSearchValueCallback, False, DragDropEffects.Copy, GetType(PIDXEntry))
                DragDropHandler.Register(trvObjectsVirtual, AddressOf m_ViewModel.DragDropHandlerGetValueFunc, True, DragDropEffects.Copy, GetType(TORRANORDropEventData))
            End If

            ' Removing before adding keeps a single subscription when Loaded fires again, which
            ' WPF does each time the control is re-attached to the visual tree.
            RemoveHandler trvObjectsVirtual.ContextMenuOpening, AddressOf OnInternalContextMenuOpening
            AddHandler trvObjectsVirtual.ContextMenuOpening, AddressOf OnInternalContextMenuOpening
        End If

    End Sub

    ''' <summary>
    ''' m_ViewModel is taken from the new DataContext only when it is still Nothing, while the event
    ''' subscription always follows the DataContext object itself.
    ''' </summary>
    Private Sub ObjectTree_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf e.OldValue Is ObjectTreeViewModel Then
            RemoveHandler DirectCast(e.OldValue, ObjectTreeViewModel).SelectedNodeChanged, AddressOf OnSelectedNodeChanged
        End If
        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is ObjectTreeViewModel Then
            If m_ViewModel Is Nothing Then
                m_ViewModel = CType(Me.DataContext, ObjectTreeViewModel)
            End If
            AddHandler DirectCast(Me.DataContext, ObjectTreeViewModel).SelectedNodeChanged, AddressOf OnSelectedNodeChanged
            ' cmnuTree_Loaded is attached to ContextMenuOpening only when the view model supplies
            ' a menu, and it is removed first so repeated context changes do not stack handlers.
            trvObjectsVirtual.ContextMenu = m_ViewModel.ContextMenu
            RemoveHandler trvObjectsVirtual.ContextMenuOpening, AddressOf cmnuTree_Loaded
            If trvObjectsVirtual.ContextMenu IsNot Nothing Then
                AddHandler trvObjectsVirtual.ContextMenuOpening, AddressOf cmnuTree_Loaded
            End If
            ' Hands the tree's item collection to the view model so that it works on the same data
            ' the tree displays.
            m_ViewModel.TreeData = trvObjectsVirtual.Data
        End If

    End Sub

    Private Sub OnInternalContextMenuOpening(ByVal sender As Object, ByVal e As ContextMenuEventArgs)
        ' Records the element that was right-clicked; a source that is not a FrameworkElement
        ' yields Nothing.
        m_ViewModel.ClickedItem = TryCast(e.OriginalSource, FrameworkElement)
    End Sub

#End Region

#Region "Event handlers treeview"
    ''' <summary>
    ''' Set while an Enter-triggered search runs, so a further Enter is ignored until PerformSearch
    ''' returns.
    ''' </summary>
    Private m_SearchActive As Boolean = False


    Protected Overridable Sub trvObjectsVirtual_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If trvObjectsVirtual.SelectedItem IsNot Nothing Then
            ' Skips reassigning SelectedNode when it already matches; the selected item is cast to
            ' PIDXNode.
            If Not Equals(m_ViewModel.SelectedNode, trvObjectsVirtual.SelectedItem) Then
                m_ViewModel.SelectedNode = DirectCast(trvObjectsVirtual.SelectedItem, PIDXNode)
            End If
            DragDropHandler.SetHandlerState(trvObjectsVirtual, True)
        End If
        m_ViewModel.SelectedNodes = trvObjectsVirtual.SelectedItems
        Try
            If dgSearchResults.SelectedItem IsNot Nothing Then
                ' UIDs are compared case-insensitively; any exception, such as SelectedNode being
                ' Nothing, also clears the grid selection in the Catch.
                If trvObjectsVirtual.SelectedItem Is Nothing OrElse DirectCast(dgSearchResults.SelectedItem, DataElements.FoundElement).UID.ToLower <> m_ViewModel.SelectedNode.UID.ToLower Then
                    dgSearchResults.UnselectAllCells()
                End If
            End If
        Catch ex As Exception
            dgSearchResults.UnselectAllCells()
        End Try
        Dim RegionManager = DirectCast(Microsoft.Practices.Prism.Regions.RegionManager.GetRegionManager(Me), TORRANORRegionManager)
        ' Template regions and empty selections do not clear other trees, so only a real selection
        ' in a non-template region becomes the single selection across the application space.
        If RegionManager IsNot Nothing AndAlso Not RegionManager.IsTemplateRegion AndAlso trvObjectsVirtual.SelectedItem IsNot Nothing Then
            ' Relies on Loaded having created the registry entry for this application space.
            For Each OtherTree As ObjectTree In Instances(m_ViewModel.AppSpace).Values
                If OtherTree IsNot Me Then
                    OtherTree.trvObjectsVirtual.UnselectAll()
                    If OtherTree.ViewModel.SelectedNode IsNot Nothing Then
                        OtherTree.ViewModel.SelectedNode = Nothing
                    End If
                End If
            Next

        End If
    End Sub

    Private Sub cmnuTree_Loaded(sender As Object, e As RoutedEventArgs)
        m_ViewModel.RaiseCanExecuteChanged()

    End Sub

    ''' <summary>
    ''' Handled in the tunnelling preview phase, so the named command runs before the tree processes
    ''' the double click; it is looked up on each click and receives Nothing as its parameter.
    ''' </summary>
    Private Sub trvObjectsVirtual_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles trvObjectsVirtual.PreviewMouseDoubleClick
        Me.ViewModel.AppSpace.GetCommand("TORRANOR_ObjectTreeDoubleClick").Execute(Nothing)
    End Sub

    Private Sub trvObjectsVirtual_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles trvObjectsVirtual.MouseDoubleClick

    End Sub

    Private Sub trvObjectsVirtual_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles trvObjectsVirtual.MouseDown
        ' Refreshes command availability on every mouse press so menus and bindings reflect the
        ' current selection.
        m_ViewModel.RaiseCanExecuteChanged()
    End Sub

    Private Sub trvObjectsVirtual_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)

    End Sub

    Private Function ExpanderGotFocus(sender As Object, e As RoutedEventArgs)
        ' sender is typed Object, so IsExpanded is resolved by late binding at run time.
        Dim expander = sender
        If Not expander.IsExpanded Then
            expander.IsExpanded = True
        End If
    End Function

    Private Function ControlIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Keyboard.Focus(DirectCast(sender, IInputElement))
    End Function

    ''' <summary>
    ''' Entries are de-duplicated by HID string; each is looked up first among the tree's flat items
    ''' and, if not found there, found by descending from the top-level node whose HID equals the
    ''' entry's first HID part.
    ''' </summary>
    Private Sub OnSelectedNodeChanged(sender As Object, e As SelectedNodeChangedEventArgs)
        Dim lst = New Dictionary(Of String, PIDXNode)
        For Each entry In e.Entry
            If Not lst.ContainsKey(entry.HID.ToString()) Then
                Dim firstLevelHID As String = HID.GetHIDPart(entry.HID, 0)
                Dim n As PIDXNode = Nothing
                For Each itm As PIDXNode In trvObjectsVirtual.Data.Items
                    ' An item whose HID cannot be converted is skipped rather than aborting the
                    ' lookup.
                    Try
                        If CType(itm.HID, HID) = entry.HID Then
                            n = itm
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                Next
                If n Is Nothing Then
                    For Each nparent As PIDXNode In trvObjectsVirtual.Data.Items
                        If nparent.Level = 0 AndAlso nparent.HID = firstLevelHID Then
                            n = FindNodeInTree(nparent, entry)
                            ' The top-level node is expanded only when a match was found below it,
                            ' whereas FindNodeInTree expands each intermediate node as it
                            ' descends.
                            If n IsNot Nothing AndAlso Not nparent.IsExpanded Then
                                nparent.IsExpanded = True
                            End If
                            Exit For
                        End If
                    Next
                End If
                If n IsNot Nothing Then
                    lst.Add(entry.HID.ToString(), n)
                End If
            End If
        Next

        ' The first node enumerated becomes SelectedItem and is scrolled into view; every further
        ' node is added to SelectedItems so a multi-entry event yields a multi-selection.
        If lst.Count > 0 Then
            Dim first As Boolean = False
            For Each n In lst.Values
                n.IsSelected = True
                If Not first Then
                    trvObjectsVirtual.ScrollIntoView(n)
                    trvObjectsVirtual.SelectedItem = n
                    first = True
                Else
                    trvObjectsVirtual.SelectedItems.Add(n)
                End If
            Next
        End If
    End Sub

    Private Function FindNodeInTree(parent As PIDXNode, entry As PIDXEntry) As PIDXNode
        ' Example: an entry with Intend 2 under a top-level parent with Intend 0 passes this
        ' check, so nextHID is the parent's HID combined with the entry's HID part 1; the matching
        ' child is expanded and searched with Intend 1, where the entry's own HID is matched. An
        ' entry shallower than parent Intend plus one returns Nothing.
        If entry.Intend >= parent.PIDXElement.Intend + 1 Then
            Dim nextHID As HID = HID.Combine(parent.HID, HID.GetHIDPart(entry.HID, parent.PIDXElement.Intend + 1))
            Dim n As PIDXNode
            n = Nothing
            For Each itm As PIDXNode In parent.Children
                If CType(itm.HID, HID) = entry.HID Then
                    Return itm
                ElseIf CType(itm.HID, HID) = nextHID Then
                    If Not itm.IsExpanded Then
                        itm.IsExpanded = True
                    End If
                    n = FindNodeInTree(itm, entry)
                    If n IsNot Nothing Then
                        Return n
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

#End Region

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        ' Enter is marked handled so the text box does not process it further.
        If Not m_SearchActive AndAlso e.Key = Key.Enter Then
            e.Handled = True
            m_SearchActive = True
            m_ViewModel.PerformSearch()
            m_SearchActive = False
        End If
    End Sub

    ''' <summary>
    ''' Iterates backwards so that removing a child does not shift the indexes still to be visited;
    ''' children are pruned first, so a parent whose children were all removed becomes a leaf and is
    ''' removed too unless its UID is in FoundElements. Example: children X (found) and Y (a leaf,
    ''' not found) leave only X.
    ''' </summary>
    Private Sub SetNodeVisibility(ParentNode As PIDXNode, FoundElements As HashSet(Of String))
        If ParentNode.HasChildren Then
            For i As Integer = ParentNode.Children.Count - 1 To 0 Step -1
                Dim Node As PIDXNode = ParentNode.Children(i)
                If Node.HasChildren Then
                    SetNodeVisibility(Node, FoundElements)
                End If
                If Node.Children.Count = 0 AndAlso Not FoundElements.Contains(Node.UID) Then
                    ParentNode.Children.Remove(Node)
                End If
            Next
        End If
    End Sub

    Private Sub lstSearchResults_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgSearchResults.PreviewMouseDoubleClick
        Me.ViewModel.AppSpace.GetCommand("TORRANOR_ObjectTreeDoubleClick").Execute(Nothing)
    End Sub

    Private Sub lstSearchResults_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgSearchResults.SelectionChanged
        ' Only FoundElement selections are handled; any other item type leaves the tree untouched.
        If TypeOf dgSearchResults.SelectedItem Is DataElements.FoundElement Then
            For Each itm As DataElements.FoundElement In dgSearchResults.SelectedItems
                If itm.Entry Is Nothing Then
                    ' Entries are loaded lazily on first selection, using the same view name rule
                    ' as the Instances key.
                    itm.Entry = DataElements.SelectElement(m_ViewModel.DataSource, itm.UID, If(TypeOf ViewModel Is ObjectViewTreeViewModel, DirectCast(ViewModel, ObjectViewTreeViewModel).ViewName, ""))
                End If
            Next
            If dgSearchResults.SelectedItems IsNot Nothing AndAlso dgSearchResults.SelectedItems.Count > 0 Then
                Dim n As DataElements.FoundElement = DirectCast(dgSearchResults.SelectedItems.Item(0), DataElements.FoundElement)
                If n.Entry IsNot Nothing Then
                    Dim lstEntry As PIDXEntry = n.Entry
                    ' Reuses the tree's selection handler with only the first selected result, so
                    ' the tree shows that one node even when several rows are selected.
                    OnSelectedNodeChanged(Me, New SelectedNodeChangedEventArgs({lstEntry}))
                    DragDropHandler.SetHandlerState(dgSearchResults, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the entry of the first selected result, which is Nothing when nothing is selected.
    ''' </summary>
    Private Function OnGetSearchValueCallback(d As Object) As Object
        ' Every selected row is copied, but only the first one's Entry is returned, and it can
        ' still be Nothing if that entry was never loaded.
        Dim lst As New List(Of DataElements.FoundElement)
        If dgSearchResults.SelectedItems IsNot Nothing AndAlso dgSearchResults.SelectedItems.Count > 0 Then
            For Each itm In dgSearchResults.SelectedItems
                lst.Add(itm)
            Next
        End If
        Return If(lst.Count > 0, lst(0).Entry, Nothing)
    End Function

    ''' <summary>
    ''' Returns all selected tree items as a TreeNode array, which is empty when nothing is
    ''' selected; each item is converted to TreeNode as it is added.
    ''' </summary>
    Private Function OnGetValueCallbck(d As Object) As Object
        Dim lst As New List(Of TreeNode)
        If TreeView.SelectedItems IsNot Nothing AndAlso TreeView.SelectedItems.Count > 0 Then
            For Each itm In TreeView.SelectedItems
                lst.Add(itm)
            Next
        End If
        Return lst.ToArray
    End Function

    ''' <summary>
    ''' Lets hit testing call DragEventArgs.GetPosition relative to each candidate container.
    ''' </summary>
    Public Delegate Function GetPositionDelegate(ByVal element As IInputElement) As Point

    ''' <summary>
    ''' DragEnter and DragOver are both forwarded to the view model, which decides the drag effect.
    ''' </summary>
    Private Sub trvObjectsVirtual_DragEnter(sender As Object, e As DragEventArgs) Handles trvObjectsVirtual.DragEnter, trvObjectsVirtual.DragOver
        If m_ViewModel IsNot Nothing Then
            m_ViewModel.OnDragEnterOver(e)
        End If
    End Sub

    Private Sub trvObjectsVirtual_Drop(sender As Object, e As DragEventArgs)
        Dim n As PIDXNode = Nothing
        ' n stays Nothing when the pointer is over no realized item, which the code below treats
        ' as a drop on empty space.
        Dim index As Integer = Me.GetCurrentIndex(New GetPositionDelegate(AddressOf e.GetPosition), CType(trvObjectsVirtual, ListView))
        If index > -1 Then
            Dim item As ListViewItem = Me.GetListViewItem(index, CType(trvObjectsVirtual, ListView))
            n = TryCast(trvObjectsVirtual.ItemContainerGenerator.ItemFromContainer(item), PIDXNode)
        End If
        ' The view model gets the first chance. Only when it does not handle the drop do the
        ' built-in cases run, with ObjectTypeNode taking precedence over TORRANORDropEventData.
        If m_ViewModel IsNot Nothing AndAlso Not m_ViewModel.OnDropLowLevel(n, e) Then
            Dim typeNode As ObjectTypeNode = e.Data.GetData(GetType(ObjectTypeNode))
            Dim dropEventData As TORRANORDropEventData = e.Data.GetData(GetType(TORRANORDropEventData))
            If n IsNot Nothing AndAlso (typeNode IsNot Nothing OrElse dropEventData IsNot Nothing) Then
                If typeNode IsNot Nothing Then
                    m_ViewModel.OnDrop(typeNode, n)
                ElseIf dropEventData IsNot Nothing Then
                    dropEventData.DropTargets.Add("ParentNode", n)
                    dropEventData.HandleDropCallback(sender, e)
                End If
            ElseIf n Is Nothing AndAlso dropEventData IsNot Nothing AndAlso m_ViewModel.AppSpace.GetCommand("TORRANOR_Object_AddRoot").CanExecute(Nothing) Then
                dropEventData.HandleDropCallback(sender, e)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Linear scan returning the first item whose container contains the pointer, or -1; items
    ''' whose containers are not realized (Nothing) are skipped.
    ''' </summary>
    Private Function GetCurrentIndex(getPosition As GetPositionDelegate, lst As ListView) As Integer
        Dim index As Integer = -1

        For i As Integer = 0 To lst.Items.Count - 1
            Dim item As ListViewItem = Me.GetListViewItem(i, lst)
            If item IsNot Nothing AndAlso Me.IsMouseOverTarget(item, getPosition) Then
                index = i
                Exit For
            End If
        Next

        Return index
    End Function

    Private Function IsMouseOverTarget(ByVal target As Visual, getPosition As GetPositionDelegate) As Boolean
        ' Both the bounds and the pointer position are relative to the target, so Contains
        ' compares them in the same coordinate space.
        Dim bounds As Rect = VisualTreeHelper.GetDescendantBounds(target)
        Dim mousePos As Point = getPosition.Invoke(target)
        Return bounds.Contains(mousePos)
    End Function

    Private Function GetListViewItem(ByVal index As Integer, lst As ListView) As ListViewItem
        ' Until container generation has finished no container is returned, so a drop at that
        ' moment resolves to no item.
        If lst.ItemContainerGenerator.Status <> Primitives.GeneratorStatus.ContainersGenerated Then
            Return Nothing
        End If
        Return TryCast(lst.ItemContainerGenerator.ContainerFromIndex(index), ListViewItem)
    End Function
End Class

End Namespace

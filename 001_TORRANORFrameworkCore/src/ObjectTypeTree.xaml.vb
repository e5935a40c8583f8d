' Shows the object types of an ApplicationSpace as a virtualized tree of type groups, with
' optional checkboxes and filtering by name. Assigning AppSpace, which happens from a
' ViewModelBase data context or from a region manager on load, rebuilds every root node and
' empties CheckedNodes. Each node gets one shared callback, so checking or unchecking any node
' adds it to or removes it from CheckedNodes. A selection in the tree flows out through the
' two-way SelectedElement dependency property. Typing in the group filter box hides nodes when
' neither their own name nor any descendant's name matches.
#Region "Imports"

Imports ISH.Wpf.Controls.VTreeView
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports ISH.Wpf.Controls
Imports Microsoft.Practices.Prism.Regions

#End Region

Public Class ObjectTypeTree
    Inherits UserControl

#Region "Fields and Properties"

    ''' <summary>
    ''' Registered to bind two-way by default, so a bound view model receives the node picked in the
    ''' tree without declaring Mode=TwoWay.
    ''' </summary>
    Public Shared SelectedElementProperty As DependencyProperty =
     DependencyProperty.Register(
    "SelectedElement",
    GetType(Object),
    GetType(ObjectTypeTree),
        New FrameworkPropertyMetadata(
            Nothing,
        FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Read only when nodes are built in LoadObjectTypeRootGroups; no change callback is
    ''' registered, so changing it later leaves existing nodes as they were.
    ''' </summary>
    Public Shared ReadOnly ShowCheckBoxesProperty As DependencyProperty = _
        DependencyProperty.Register("ShowCheckBoxes", _
            GetType(Boolean), GetType(ObjectTypeTree), New PropertyMetadata(False))

    <Category("SelectedElement Category"),
    Description("SelectedElement"), Browsable(True),
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property SelectedElement() As Object
        Get
            Return GetValue(SelectedElementProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(SelectedElementProperty, value)
        End Set
    End Property
    Private Shared Sub OnSelectedElementChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub
    Private Shared Function CoerceSelectedElement(d As DependencyObject, value As Object) As Object
        Return Nothing

    End Function
    Public Property ShowCheckBoxes() As Boolean
        Get
            Return GetValue(ShowCheckBoxesProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowCheckBoxesProperty, value)
        End Set
    End Property

    Private m_AppSpace As ApplicationSpace

    Public Property AppSpace() As ApplicationSpace
        Get
            Return m_AppSpace
        End Get
        Set(ByVal value As ApplicationSpace)
            ' Every assignment, even of the same space, rebuilds the whole tree and clears
            ' CheckedNodes, so earlier check marks are lost.
            m_AppSpace = value
            LoadObjectTypeRootGroups()
        End Set
    End Property

    ''' <summary>
    ''' Kept in step only by OnTreeNodeIsCheckedChanged; reloads clear this instance rather than
    ''' replace it, so bindings to CheckedNodes stay attached.
    ''' </summary>
    Private m_CheckedNodes As New ObservableCollection(Of ObjectTypeNode)

    Public ReadOnly Property CheckedNodes As ObservableCollection(Of ObjectTypeNode)
        Get
            Return m_CheckedNodes
        End Get
    End Property

    Public ReadOnly Property AllObjectTypeNodes As List(Of ObjectTypeNode)
        Get

            ' Starting from the root items, the selector yields Children for group nodes and
            ' Nothing for any other node; only ObjectTypeNode entries are kept, and a new list is
            ' built on each read.
            Return trvObjectsVirtual.Data.Items.IterH(Function(node) TryCast(node, ObjectTypeGroupNode)?.Children) _
            .Where(Function(node) TypeOf node Is ObjectTypeNode) _
            .Select(Function(node) DirectCast(node, ObjectTypeNode)).ToList

        End Get
    End Property

#End Region

    ''' <summary>
    ''' One delegate instance, passed to every group node created in LoadObjectTypeRootGroups.
    ''' </summary>
    Private m_NodeIsCheckedChangedCallback As TreeNode.NodeIsCheckedChangedEventHandler = AddressOf OnTreeNodeIsCheckedChanged

#Region "Constructor"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

    Private Sub LoadObjectTypeRootGroups()

        m_CheckedNodes.Clear()

        ' Root groups are sorted by name; the extra group built below is inserted at index 0
        ' afterwards, so it comes first whatever its name.
        Dim rootGroupNodes = (From group In m_AppSpace.RootGroups.Values Select New ObjectTypeGroupNode(group, ShowCheckBoxes, m_NodeIsCheckedChangedCallback)) _
                        .OrderBy(Function(groupNode) groupNode.Name).ToList

        Dim allgemeinGroup = New ObjectTypeGroup(Guid.Empty, "(Allgemein)", String.Empty, String.Empty, Nothing)

        ' Types with no GroupId belong to no root group, so they are gathered here in name order.
        For Each type In (From t In m_AppSpace.ObjectTypes.Values Select t Where t.GroupId Is Nothing Order By t.Name)
            allgemeinGroup.Types.Add(type.TypeId, type)
        Next

        Dim allgemeinGroupNode As ObjectTypeGroupNode = New ObjectTypeGroupNode(allgemeinGroup, ShowCheckBoxes, m_NodeIsCheckedChangedCallback)

        rootGroupNodes.Insert(0, allgemeinGroupNode)

        ' Old items are cleared before the new roots are added, so nodes from a previous space do
        ' not remain beside the new ones.
        trvObjectsVirtual.Data.ClearAll()
        trvObjectsVirtual.Data.AddRootItems(rootGroupNodes.ToArray)

    End Sub
    Private Sub txtTypeFilter_TextChanged(sender As Object, e As TextChangedEventArgs)

    End Sub

    Private Sub txtGroupFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        For Each node As TreeNode In trvObjectsVirtual.Data.Items
            ' The text is lowered here because Filter lowers node names but compares them against
            ' FilterText exactly as given.
            Filter(node, txtGroupFilter.Text.ToLower())
        Next
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As TextChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Returns whether Node ends up visible. A node is visible if its own name or any descendant's
    ''' name contains the text; with filter "abc", a group "Misc" is first collapsed, but its child
    ''' "ABCType" matches and returns True, so the group is shown again. Every child is visited even
    ''' after a match, so each child's own visibility gets set.
    ''' </summary>
    Public Function Filter(ByVal Node As TreeNode, FilterText As String) As Boolean
        ' Empty text resets the whole subtree to visible.
        If FilterText = String.Empty Then
            Node.Visibility = Visibility.Visible
            If Node.HasChildren Then
                For Each child As TreeNode In Node.Children
                    Filter(child, FilterText)
                Next
            End If
            Return True
        End If

        Node.Visibility = If(Node.Name.ToLower.Contains(FilterText), Visibility.Visible, Visibility.Collapsed)

        If Node.Children.Count > 0 Then
            For Each child As TreeNode In Node.Children
                If Filter(child, FilterText) = True Then
                    Node.Visibility = Visibility.Visible
                End If
            Next
        End If

        Return Node.Visibility = Visibility.Visible
    End Function

    Private Function FilterGroups(Group As ObjectTypeGroup) As Boolean
        Return Group.Name.ToLower.Contains(txtGroupFilter.Text.ToLower)
    End Function

    Private Sub trvObjectsVirtual_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Only the first added item is published; when nothing is added, the property is cleared.
        If e.AddedItems IsNot Nothing AndAlso e.AddedItems.Count > 0 Then
            WPFBindingExtensions.SetPropertyValue(SelectedElementProperty, Me, e.AddedItems(0))

        Else
            SetValue(SelectedElementProperty, Nothing)
        End If
    End Sub

    Private Sub OnTreeNodeIsCheckedChanged(sender As Object, e As ISH.Wpf.Controls.VTreeView.IsCheckedChangedEventArgs)
        ' Any state other than True removes the node from the list.
        If e.TreeNode.IsChecked = True Then
            m_CheckedNodes.Add(e.TreeNode)
        Else
            m_CheckedNodes.Remove(e.TreeNode)
        End If
    End Sub

    Private Sub ObjectTypeTree_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Only a ViewModelBase data context supplies an AppSpace; any other data context leaves
        ' the tree unchanged.
        If TypeOf DataContext Is ViewModelBase Then
            Dim vm As ViewModelBase = DataContext
            AppSpace = vm.AppSpace
        End If
    End Sub

    Private Sub ObjectTypeTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Prüfen, ob wir direkt über eine Region geladen werden
        Try
            ' When the control is hosted in a region, that region manager's AppSpace is assigned,
            ' which rebuilds the tree again even if the data context already set one.
            Dim appRegionManager As TORRANORRegionManager = RegionManager.GetRegionManager(Me)
            If Not appRegionManager Is Nothing Then
                Me.AppSpace = appRegionManager.AppSpace
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class

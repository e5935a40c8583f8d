' Stand-in for the host's virtualised tree of ISH.Wpf.Controls.VTreeView: a ListView over the
' visible rows of a TreeData (roots and the children of expanded nodes, in tree order), with
' plain working tree nodes (children, expansion, check state, selection).
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace ISH.Wpf.Controls.VTreeView

    Public Class IsCheckedChangedEventArgs
        Inherits EventArgs

        Public Sub New(node As TreeNode)
            TreeNode = node
        End Sub

        Public ReadOnly Property TreeNode As TreeNode
    End Class

    Public Class TreeNode
        Implements INotifyPropertyChanged

        Public Delegate Sub NodeIsCheckedChangedEventHandler(sender As Object, e As IsCheckedChangedEventArgs)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event NodeIsCheckedChanged As NodeIsCheckedChangedEventHandler

        Private ReadOnly m_Children As New List(Of TreeNode)
        Private m_Name As String
        Private m_ToolTipTitle As String
        Private m_ToolTip As String
        Private m_IsChecked As Boolean
        Private m_IsExpanded As Boolean
        Private m_IsSelected As Boolean
        ' Kept as numbers, so that a node loads where WPF is missing (the tests under Mono).
        Private m_Visibility As Integer = 0
        Private m_CheckBoxVisibility As Integer = 2

        Public Overridable Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = value
                RaisePropertyChanged("Name")
            End Set
        End Property

        Public Overridable ReadOnly Property Children As ICollection(Of TreeNode)
            Get
                Return m_Children
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Children IsNot Nothing AndAlso Children.Count > 0
            End Get
        End Property

        ''' <summary>The node above this one, set when the tree data lays out the rows.</summary>
        Public Property Parent As TreeNode

        ''' <summary>Depth below the roots (0 for a root), set with Parent.</summary>
        Public Property Level As Integer

        Public Property TreeData As TreeData

        Public Overridable ReadOnly Property Image As ImageSource
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property ImageVisibility As Visibility
            Get
                Return If(Image Is Nothing, Visibility.Collapsed, Visibility.Visible)
            End Get
        End Property

        Public Overridable ReadOnly Property ShowToolTip As Visibility
            Get
                Return If(String.IsNullOrEmpty(ToolTip), Visibility.Hidden, Visibility.Visible)
            End Get
        End Property

        Public Overridable Property ToolTipTitle As String
            Get
                Return m_ToolTipTitle
            End Get
            Set(value As String)
                m_ToolTipTitle = value
                RaisePropertyChanged("ToolTipTitle")
            End Set
        End Property

        Public Overridable Property ToolTip As String
            Get
                Return m_ToolTip
            End Get
            Set(value As String)
                m_ToolTip = value
                RaisePropertyChanged("ToolTip")
            End Set
        End Property

        Public Property CheckBoxVisibility As Visibility
            Get
                Return CType(m_CheckBoxVisibility, Visibility)
            End Get
            Set(value As Visibility)
                m_CheckBoxVisibility = value
                RaisePropertyChanged("CheckBoxVisibility")
            End Set
        End Property

        ''' <summary>False when the node is hidden or collapsed.</summary>
        Friend ReadOnly Property IsShown As Boolean
            Get
                Return m_Visibility = 0
            End Get
        End Property

        ''' <summary>A collapsed node and its subtree leave the visible rows.</summary>
        Public Property Visibility As Visibility
            Get
                Return CType(m_Visibility, Visibility)
            End Get
            Set(value As Visibility)
                If m_Visibility = value Then Return
                m_Visibility = value
                RaisePropertyChanged("Visibility")
                If TreeData IsNot Nothing Then TreeData.Refresh()
            End Set
        End Property

        Public Property IsChecked As Boolean
            Get
                Return m_IsChecked
            End Get
            Set(value As Boolean)
                If m_IsChecked = value Then Return
                m_IsChecked = value
                RaisePropertyChanged("IsChecked")
                RaiseEvent NodeIsCheckedChanged(Me, New IsCheckedChangedEventArgs(Me))
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return m_IsExpanded
            End Get
            Set(value As Boolean)
                If m_IsExpanded = value Then Return
                m_IsExpanded = value
                RaisePropertyChanged("IsExpanded")
                If TreeData IsNot Nothing Then TreeData.UpdateChildren(Me)
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return m_IsSelected
            End Get
            Set(value As Boolean)
                m_IsSelected = value
                RaisePropertyChanged("IsSelected")
            End Set
        End Property

        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' The roots (Items) and, as the collection itself, the visible rows: every visible root and,
    ''' below an expanded node, its visible children.
    ''' </summary>
    Public Class TreeData
        Inherits ObservableCollection(Of TreeNode)

        Public Shadows ReadOnly Property Items As New List(Of TreeNode)

        ''' <summary>Child counts by key, filled by the owner of the tree.</summary>
        Public Property ChildCountDictionary As Dictionary(Of String, Integer)

        Public Sub AddRootItem(node As TreeNode)
            Items.Add(node)
            node.Parent = Nothing
            AddRows(node, 0, Count)
        End Sub

        Public Sub AddRootItems(nodes As IEnumerable(Of TreeNode))
            For Each node In nodes
                AddRootItem(node)
            Next
        End Sub

        Public Sub ClearAll()
            Items.Clear()
            Clear()
        End Sub

        ''' <summary>Lays out the rows below the node again, after its children or expansion changed.</summary>
        Public Sub UpdateChildren(node As TreeNode)
            Dim index = IndexOf(node)
            If index < 0 Then Return
            While index + 1 < Count AndAlso Me(index + 1).Level > node.Level
                RemoveAt(index + 1)
            End While
            If node.IsExpanded AndAlso node.Children IsNot Nothing Then
                Dim position = index + 1
                For Each child In node.Children
                    child.Parent = node
                    position = AddRows(child, node.Level + 1, position)
                Next
            End If
        End Sub

        ''' <summary>Lays out all rows again.</summary>
        Public Sub Refresh()
            Clear()
            For Each root In Items
                AddRows(root, 0, Count)
            Next
        End Sub

        Private Function AddRows(node As TreeNode, level As Integer, position As Integer) As Integer
            node.TreeData = Me
            node.Level = level
            If Not node.IsShown Then Return position
            Insert(position, node)
            position += 1
            If node.IsExpanded AndAlso node.Children IsNot Nothing Then
                For Each child In node.Children
                    child.Parent = node
                    position = AddRows(child, level + 1, position)
                Next
            End If
            Return position
        End Function
    End Class

    ''' <summary>
    ''' A ListView over a TreeData. Data is the tree shown; binding ItemsSource to a TreeData makes
    ''' that the shown tree. SelectedItemsSource mirrors the selected rows.
    ''' </summary>
    Public Class VTreeView
        Inherits ListView

        Public Shared ReadOnly SelectedItemsSourceProperty As DependencyProperty =
            DependencyProperty.Register("SelectedItemsSource", GetType(IList), GetType(VTreeView),
                                        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

        Private m_Data As TreeData

        Public Sub New()
            Data = New TreeData()
        End Sub

        Public Property Data As TreeData
            Get
                Return m_Data
            End Get
            Set(value As TreeData)
                m_Data = value
                If ItemsSource IsNot value Then ItemsSource = value
            End Set
        End Property

        Public Property SelectedItemsSource As IList
            Get
                Return CType(GetValue(SelectedItemsSourceProperty), IList)
            End Get
            Set(value As IList)
                SetValue(SelectedItemsSourceProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnItemsSourceChanged(oldValue As IEnumerable, newValue As IEnumerable)
            MyBase.OnItemsSourceChanged(oldValue, newValue)
            If TypeOf newValue Is TreeData Then m_Data = CType(newValue, TreeData)
        End Sub

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            For Each node In e.RemovedItems.OfType(Of TreeNode)()
                node.IsSelected = False
            Next
            For Each node In e.AddedItems.OfType(Of TreeNode)()
                node.IsSelected = True
            Next
            SelectedItemsSource = SelectedItems.Cast(Of Object)().ToList()
            MyBase.OnSelectionChanged(e)
        End Sub
    End Class

End Namespace

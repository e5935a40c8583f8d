' Stand-in for the host's tree grid of ISH.Wpf.Controls.TreeGrid: a ListView with a GridView
' view, and plain working tree nodes (children with their parent, expansion, selection, hiding),
' among them a node tree built from the rows of a DataView.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace ISH.Wpf.Controls.TreeGrid

    Public Class TreeView
        Inherits ListView
    End Class

    Public Class TreeGridView
        Inherits GridView
    End Class

    ''' <summary>A grid view column whose x:Name is kept in Name.</summary>
    <System.Windows.Markup.RuntimeNameProperty("Name")>
    Public Class ExtendedGridViewColumn
        Inherits GridViewColumn

        Public Property Name As String
    End Class

    ''' <summary>The children of a node: adding a node makes the owner its parent.</summary>
    Public Class TreeNodeCollection
        Inherits ObservableCollection(Of TreeNode)

        Private ReadOnly m_Owner As TreeNode

        Public Sub New(owner As TreeNode)
            m_Owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As TreeNode)
            item.Parent = m_Owner
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As TreeNode)
            item.Parent = m_Owner
            MyBase.SetItem(index, item)
        End Sub
    End Class

    Public Class TreeNode
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private ReadOnly m_Children As TreeNodeCollection
        Private m_IsExpanded As Boolean
        Private m_IsSelected As Boolean
        Private m_IsHidden As Boolean

        Public Sub New()
            m_Children = New TreeNodeCollection(Me)
        End Sub

        Public ReadOnly Property Children As TreeNodeCollection
            Get
                Return m_Children
            End Get
        End Property

        Public Property Parent As TreeNode

        ''' <summary>Depth below the top node (0 for a node without parent).</summary>
        Public ReadOnly Property Level As Integer
            Get
                Return If(Parent Is Nothing, 0, Parent.Level + 1)
            End Get
        End Property

        ''' <summary>All nodes below this one, depth first.</summary>
        Public ReadOnly Property Descendants As IEnumerable(Of TreeNode)
            Get
                Return m_Children.SelectMany(Function(child) {child}.Concat(child.Descendants))
            End Get
        End Property

        Public Overridable ReadOnly Property Text As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property ShowIcon As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property Icon As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return m_IsExpanded
            End Get
            Set(value As Boolean)
                m_IsExpanded = value
                RaisePropertyChanged("IsExpanded")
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

        Public Property IsHidden As Boolean
            Get
                Return m_IsHidden
            End Get
            Set(value As Boolean)
                m_IsHidden = value
                RaisePropertyChanged("IsHidden")
            End Set
        End Property

        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    Public Class GetNodeIconEventArgs
        Inherits EventArgs

        Public Sub New(node As HierachicalDataViewTreeNode)
            Me.Node = node
        End Sub

        Public ReadOnly Property Node As HierachicalDataViewTreeNode
        Public Property Icon As Object
    End Class

    Public Delegate Sub GetNodeIconEventHandler(sender As Object, e As GetNodeIconEventArgs)

    ''' <summary>
    ''' A tree over the rows of a DataView: the top node has no row; a row whose parent column
    ''' holds the root parent value (or no known id) sits below the top node, every other row
    ''' below the row whose id column holds that value.
    ''' </summary>
    Public Class HierachicalDataViewTreeNode
        Inherits TreeNode

        Private ReadOnly m_Row As DataRow
        Private ReadOnly m_IdColumn As String
        Private ReadOnly m_TextColumn As String
        Private ReadOnly m_GetIcon As GetNodeIconEventHandler
        Private ReadOnly m_NodesDict As Dictionary(Of String, HierachicalDataViewTreeNode)

        Public Sub New(view As DataView, idColumn As String, parentIdColumn As String, textColumn As String,
                       rootParentId As String, getIcon As GetNodeIconEventHandler)
            Me.New(Nothing, idColumn, textColumn, getIcon, New Dictionary(Of String, HierachicalDataViewTreeNode))
            Dim rows = view.Cast(Of DataRowView)().Select(Function(r) r.Row).ToList()
            For Each dataRow In rows
                m_NodesDict(Convert.ToString(dataRow(idColumn))) = New HierachicalDataViewTreeNode(dataRow, idColumn, textColumn, getIcon, m_NodesDict)
            Next
            For Each dataRow In rows
                Dim parentId = Convert.ToString(dataRow(parentIdColumn))
                Dim parent As HierachicalDataViewTreeNode = Nothing
                If parentId = rootParentId OrElse Not m_NodesDict.TryGetValue(parentId, parent) Then parent = Me
                parent.Children.Add(m_NodesDict(Convert.ToString(dataRow(idColumn))))
            Next
        End Sub

        Private Sub New(row As DataRow, idColumn As String, textColumn As String, getIcon As GetNodeIconEventHandler,
                        nodesDict As Dictionary(Of String, HierachicalDataViewTreeNode))
            m_Row = row
            m_IdColumn = idColumn
            m_TextColumn = textColumn
            m_GetIcon = getIcon
            m_NodesDict = nodesDict
        End Sub

        Public ReadOnly Property Row As DataRow
            Get
                Return m_Row
            End Get
        End Property

        ''' <summary>The row's id (the id column as text); Nothing for the top node.</summary>
        Public ReadOnly Property Id As String
            Get
                Return If(m_Row Is Nothing, Nothing, Convert.ToString(m_Row(m_IdColumn)))
            End Get
        End Property

        Default Public Property Item(columnName As String) As Object
            Get
                Return m_Row(columnName)
            End Get
            Set(value As Object)
                m_Row(columnName) = value
            End Set
        End Property

        ''' <summary>Every row node of the tree by its id.</summary>
        Public ReadOnly Property NodesDict As Dictionary(Of String, HierachicalDataViewTreeNode)
            Get
                Return m_NodesDict
            End Get
        End Property

        Public Overrides ReadOnly Property Text As Object
            Get
                Return If(m_Row Is Nothing, Nothing, m_Row(m_TextColumn))
            End Get
        End Property

        Public Overrides ReadOnly Property ShowIcon As Boolean
            Get
                Return m_GetIcon IsNot Nothing AndAlso m_Row IsNot Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property Icon As Object
            Get
                If Not ShowIcon Then Return Nothing
                Dim e As New GetNodeIconEventArgs(Me)
                m_GetIcon(Me, e)
                Return e.Icon
            End Get
        End Property
    End Class

End Namespace

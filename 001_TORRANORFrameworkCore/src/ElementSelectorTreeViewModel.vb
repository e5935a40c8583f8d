Imports ISH.Wpf.Controls.VTreeView
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events

''' <summary>
''' Object tree of the element selector dialog: its nodes have check boxes, the checked nodes are
''' the choice. Selecting a node here leaves the app space's data sheet and selection alone.
''' </summary>
Public Class ElementSelectorTreeViewModel
    Inherits ObjectTreeViewModel

    ''' <summary>
    ''' Keyed by UID, so checking the same element again keeps a single entry.
    ''' </summary>
    Private ReadOnly m_CheckedNodes As New Dictionary(Of String, PIDXNode)

    Public Event CheckedNodesChanged(sender As Object, e As IsCheckedChangedEventArgs)

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace, treeData As TreeData, ev As IEventAggregator, container As IUnityContainer)
        MyBase.New(ds, appSpace, treeData, ev, container)
        DragDropAllowed = False
    End Sub

    ''' <summary>
    ''' The checked nodes by element UID.
    ''' </summary>
    Public ReadOnly Property CheckedNodes As Dictionary(Of String, PIDXNode)
        Get
            Return m_CheckedNodes
        End Get
    End Property

    Protected Overrides ReadOnly Property ShowCheckBoxes As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub LoadTreeData()
        ' Cleared before the base reload, so entries from a previous load do not carry over into
        ' the new tree.
        m_CheckedNodes.Clear()
        MyBase.LoadTreeData()
        If TreeData Is Nothing Then Return
        For Each node As PIDXNode In TreeData.Items
            ' Each loaded node reports its check changes here, which keeps m_CheckedNodes in step
            ' with the check boxes.
            node.NodeCheckedCallback = AddressOf OnNodeIsCheckedChanged
        Next
    End Sub

    Private Sub OnNodeIsCheckedChanged(sender As Object, e As IsCheckedChangedEventArgs)
        ' DirectCast throws if the event carries a node that is not a PIDXNode.
        Dim node = DirectCast(e.TreeNode, PIDXNode)
        If e.TreeNode.IsChecked Then
            ' Indexer assignment instead of Add, so a repeated check of the same UID overwrites
            ' instead of throwing. Removing a UID that is not present just returns False.
            m_CheckedNodes(node.UID) = node
        Else
            m_CheckedNodes.Remove(node.UID)
        End If
        ' Raised after the dictionary is updated, so listeners already see the new set of checked
        ' nodes.
        RaiseEvent CheckedNodesChanged(Me, e)
    End Sub

    Public Overrides Property SelectedNode As PIDXNode
        Get
            Return m_SelectedNode
        End Get
        Set(value As PIDXNode)
            ' Only stores the node and notifies bindings; no other work is done on selection.
            m_SelectedNode = value
            OnPropertyChanged("SelectedNode")
        End Set
    End Property

    Public Overrides Property SelectedNodes As IList
        Get
            Return m_SelectedNodes
        End Get
        Set(value As IList)
            ' No change notification is raised for SelectedNodes.
            m_SelectedNodes = value
        End Set
    End Property

    Public Overrides ReadOnly Property ContextMenu As Windows.Controls.ContextMenu
        Get
            Return Nothing
        End Get
    End Property

End Class

Imports ISH.Wpf.Controls.VTreeView
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core

''' <summary>
''' Element tree of the reference filter dialog (MTRefEdit): the maintained element and the elements
''' below it, with check boxes. Each checked node is an HID filter of the maintenance assign;
''' MTRefEditViewModel writes or deletes the filter when CheckedNodesChanged is raised.
''' </summary>
Public Class MTRefEditSelectionTreeViewModel
    Inherits ObjectTreeViewModel

    Private m_RootElement As PIDXEntry
    ''' <summary>
    ''' Set while SetCheckedNodes ticks the stored filters, so that they are not written again.
    ''' </summary>
    Private m_SettingCheckedNodes As Boolean

    Public Event CheckedNodesChanged(ByVal sender As Object, ByVal e As IsCheckedChangedEventArgs)

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace, treeData As TreeData, ev As IEventAggregator, container As IUnityContainer)
        MyBase.New(ds, appSpace, treeData, ev, container)
    End Sub

    Protected Overrides ReadOnly Property ShowCheckBoxes As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Shows the given element as the only root; Nothing empties the tree.
    ''' </summary>
    Public Sub SetTreeRootElement(ByVal entry As PIDXEntry)
        m_RootElement = entry
        LoadTreeData()
    End Sub

    Public Overrides Sub LoadTreeData()
        If TreeData Is Nothing Then Return
        TreeData.ClearAll()
        If m_RootElement Is Nothing Then Return
        Dim root As New PIDXNode(m_RootElement, Nothing, m_ds, m_AppSpace, ShowCheckBoxes) With {.NodeCheckedCallback = AddressOf OnNodeIsCheckedChanged}
        root.TreeData = TreeData
        TreeData.AddRootItem(root)
    End Sub

    ''' <summary>
    ''' Ticks the nodes whose HID is in a row's HID_FILTER; only the branches that lead to such a
    ''' node are opened.
    ''' </summary>
    Public Sub SetCheckedNodes(ByVal filters As DataView)
        If TreeData Is Nothing Then Return
        Dim hids = (From row As DataRowView In filters Select hid = row("HID_FILTER").ToString).ToList
        m_SettingCheckedNodes = True
        Try
            For Each node As PIDXNode In TreeData.Items
                CheckNodes(node, hids)
            Next
        Finally
            m_SettingCheckedNodes = False
        End Try
    End Sub

    Private Sub CheckNodes(ByVal node As PIDXNode, ByVal hids As List(Of String))
        node.IsChecked = hids.Contains(node.HID)
        If Not hids.Any(Function(h) h.StartsWith(node.HID & "-")) Then Return
        For Each child As PIDXNode In node.Children
            CheckNodes(child, hids)
        Next
    End Sub

    Private Sub OnNodeIsCheckedChanged(ByVal sender As Object, ByVal e As IsCheckedChangedEventArgs)
        If Not m_SettingCheckedNodes Then RaiseEvent CheckedNodesChanged(sender, e)
    End Sub

End Class

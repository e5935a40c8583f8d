' Turns an object type group into a tree node whose children are all built in the constructor:
' subgroup nodes first, then type nodes, each set sorted by name. Subgroup nodes are built the
' same way, so the whole hierarchy is expanded recursively, and every level receives the same
' check box visibility and checked-changed callback.
Imports TORRANOR.Framework.Core.ObjectTypeNode
Imports ISH.Wpf.Controls.VTreeView
Imports System.Windows

Public Class ObjectTypeGroupNode
    Inherits TreeNode
    Private m_Children As List(Of TreeNode) = New List(Of TreeNode)
    Private m_Group As ObjectTypeGroup
    Private m_ShowTypeCheckBoxes As Visibility
    Private m_NodeCheckedCallback As TreeNode.NodeIsCheckedChangedEventHandler

    Public Sub New(ByVal Group As ObjectTypeGroup, ByVal showTypeCheckBoxes As Boolean, ByVal callback As TreeNode.NodeIsCheckedChangedEventHandler)
        m_Group = Group
        m_ShowTypeCheckBoxes = If(showTypeCheckBoxes, Visibility.Visible, Visibility.Collapsed)
        m_NodeCheckedCallback = callback

        ' Must run after the fields are set, because AddChildren reads the group, the visibility
        ' and the callback.
        AddChildren()
    End Sub

    Private Sub AddChildren()
        If m_Group.HasChilds Then
            ' The visibility is turned back into a Boolean so that each subgroup node gets the
            ' same check box setting as this one.
            Dim sortedGroups = m_Group.ChildGroups.Values.Select(Function(group) New ObjectTypeGroupNode(group, m_ShowTypeCheckBoxes = Visibility.Visible, m_NodeCheckedCallback)).OrderBy(Function(groupNode) groupNode.Name)
            m_Children.AddRange(sortedGroups.ToArray())
        End If

        If m_Group.Types.Count > 0 Then
            Dim sortedTypeNodes = m_Group.Types.Values.Select(Function(type) New ObjectTypeNode(type) With {.CheckBoxVisibility = m_ShowTypeCheckBoxes}).OrderBy(Function(typeNode) typeNode.Name).ToArray
            For Each node In sortedTypeNodes
                ' Only type nodes subscribe the callback; group nodes just pass it on to deeper
                ' levels.
                AddHandler node.NodeIsCheckedChanged, m_NodeCheckedCallback
            Next
            m_Children.AddRange(sortedTypeNodes.ToArray())
        End If
    End Sub

    Public Overrides Property Name As String
        Get
            Return m_Group.Name
        End Get
        Set(value As String)
            ' NOP
        End Set
    End Property

    Public Overrides ReadOnly Property Children As ICollection(Of TreeNode)
        Get
            Return m_Children
        End Get
    End Property


End Class

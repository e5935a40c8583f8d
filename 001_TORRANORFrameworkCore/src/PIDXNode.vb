Imports System.Windows
Imports ISH.Wpf.Controls.VTreeView
Imports ISH.XMLStructure

''' <summary>
''' Tree node of one PIDX element. Its child nodes are read through the element's LoadChildren
''' when they are first asked for, and every new node and every reload is handed to the scripts.
''' </summary>
Public Class PIDXNode
    Inherits TreeNode

    Private m_Element As PIDXEntry
    Private ReadOnly m_Parent As PIDXNode
    Private ReadOnly m_ds As ISHDataSource
    Private ReadOnly m_AppSpace As ApplicationSpace
    Private ReadOnly m_ShowCheckBox As Boolean
    Private ReadOnly m_LoadChildren As Boolean
    Private m_Children As List(Of TreeNode)
    Private m_NodeCheckedCallback As NodeIsCheckedChangedEventHandler

    ''' <summary>
    ''' With loadChildren False the node stays a leaf: it stands alone, outside any tree.
    ''' </summary>
    Public Sub New(element As PIDXEntry, parent As PIDXNode, ds As ISHDataSource, appSpace As ApplicationSpace, showCheckBox As Boolean, Optional loadChildren As Boolean = True)
        m_Element = element
        m_Parent = parent
        m_ds = ds
        m_AppSpace = appSpace
        m_ShowCheckBox = showCheckBox
        m_LoadChildren = loadChildren
        CheckBoxVisibility = If(showCheckBox, Visibility.Visible, Visibility.Collapsed)
        If parent IsNot Nothing Then TreeData = parent.TreeData
        ScriptExecutor.Instance.OnNodeCreate(Me)
    End Sub

    Public ReadOnly Property PIDXElement As PIDXEntry
        Get
            Return m_Element
        End Get
    End Property

    Public Shadows ReadOnly Property Parent As PIDXNode
        Get
            Return If(m_Parent, TryCast(MyBase.Parent, PIDXNode))
        End Get
    End Property

    Public ReadOnly Property HID As String
        Get
            Return m_Element.HID.ToString()
        End Get
    End Property

    Public ReadOnly Property UID As String
        Get
            Return m_Element.GUID
        End Get
    End Property

    Public Overrides Property Name As String
        Get
            Return m_Element.Name
        End Get
        Set(value As String)
            m_Element.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded children count; before loading, the tree's child counts answer, or else the database.
    ''' </summary>
    Public Shadows ReadOnly Property HasChildren As Boolean
        Get
            If Not m_LoadChildren Then Return False
            If m_Children IsNot Nothing Then Return m_Children.Count > 0
            If TreeData IsNot Nothing AndAlso TreeData.ChildCountDictionary IsNot Nothing AndAlso TreeData.ChildCountDictionary.ContainsKey(HID) Then
                Return TreeData.ChildCountDictionary(HID) > 0
            End If
            Return DataElements.HasChilds(m_ds, m_Element.HID) > 0
        End Get
    End Property

    Public Overrides ReadOnly Property Children As ICollection(Of TreeNode)
        Get
            If m_Children Is Nothing Then
                m_Children = New List(Of TreeNode)
                If m_LoadChildren Then AddChildNodes(False)
            End If
            Return m_Children
        End Get
    End Property

    ''' <summary>
    ''' Told when the check box of this node or of a child node loaded later changes.
    ''' </summary>
    Public Property NodeCheckedCallback As NodeIsCheckedChangedEventHandler
        Get
            Return m_NodeCheckedCallback
        End Get
        Set(value As NodeIsCheckedChangedEventHandler)
            If m_NodeCheckedCallback IsNot Nothing Then RemoveHandler NodeIsCheckedChanged, m_NodeCheckedCallback
            m_NodeCheckedCallback = value
            If value IsNot Nothing Then AddHandler NodeIsCheckedChanged, value
        End Set
    End Property

    ''' <summary>
    ''' Takes the element's new data, e.g. after it was saved.
    ''' </summary>
    Public Sub UpdateElement(entry As PIDXEntry)
        m_Element = entry
    End Sub

    ''' <summary>
    ''' Reads the children again from the database.
    ''' </summary>
    Public Sub UpdateChildren()
        If m_Children Is Nothing Then m_Children = New List(Of TreeNode)
        m_Children.Clear()
        If m_LoadChildren Then AddChildNodes(True)
        ScriptExecutor.Instance.OnNodeUpdateChildren(Me)
    End Sub

    Private Sub AddChildNodes(force As Boolean)
        ' Entries whose children were read before keep them, unless a reload is asked for.
        If force OrElse m_Element.Children.Count = 0 Then m_Element.LoadChildren(m_ds, m_AppSpace, True)
        For Each child As PIDXEntry In m_Element.Children.Values
            m_Children.Add(New PIDXNode(child, Me, m_ds, m_AppSpace, m_ShowCheckBox) With {.NodeCheckedCallback = m_NodeCheckedCallback})
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class

' Shows a single object type as a tree node whose name and tooltip text come from the type, with
' the tooltip shown only when the description is non-empty. Nothing in the class adds to its
' children list, so the node stays a leaf.
Imports ISH.Wpf.Controls.VTreeView
Imports System.Windows

Public Class ObjectTypeNode
    Inherits TreeNode
    Private m_Type As ObjectType
    Private m_Children As List(Of TreeNode) = New List(Of TreeNode)
    Private m_ShowTypeCheckBoxes As Boolean
    Public Sub New(ByVal Type As ObjectType)
        m_Type = Type
    End Sub

    Public Overrides Property Name As String
        Get
            Return m_Type.Name
        End Get
        Set(value As String)
            ' NOP
        End Set
    End Property

    Public ReadOnly Property Type As ObjectType
        Get
            Return m_Type
        End Get
    End Property

    Public Overrides ReadOnly Property ShowToolTip As Visibility
        Get
            ' With an empty description the tooltip is hidden, so only types that have text show
            ' one.
            If m_Type.Description = String.Empty Then
                Return Visibility.Hidden
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public Overrides Property ToolTipTitle As String
        Get
            Return "Beschreibung"
        End Get
        Set(value As String)
            ' The getter ignores this stored base value, so assigning a title has no visible
            ' effect through this property.
            MyBase.ToolTipTitle = value
        End Set
    End Property

    Public Overrides Property ToolTip As String
        Get
            Return m_Type.Description
        End Get
        Set(value As String)
            ' As with the title, the getter always returns the type's description, so a value
            ' stored here is never read back.
            MyBase.ToolTip = value
        End Set
    End Property

    Public Overrides ReadOnly Property Children As ICollection(Of TreeNode)
        Get
            Return m_Children
        End Get
    End Property

End Class

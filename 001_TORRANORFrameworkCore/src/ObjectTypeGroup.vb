''' <summary>
''' Models one node in a tree of object type groups, holding child groups and object types keyed by
''' Guid. FromRow builds a group from a data row but stores only the parent's Guid in RefGroupId.
''' The Parent reference is linked afterwards, either directly or by UpdateFromRow looking it up in
''' the application space's Groups. FullPath reads those links, so it is complete only once they are
''' made.
''' </summary>
Public Class ObjectTypeGroup
    Private m_Id As Guid
    Private m_Name As String
    Private m_Description As String
    Private m_Comment As String
    Private m_RefGroupId As System.Nullable(Of Guid)
    Private m_Parent As ObjectTypeGroup
    Private m_ChildGroups As Dictionary(Of Guid, ObjectTypeGroup)
    Private m_Types As Dictionary(Of Guid, ObjectType)

    Public Sub New(Id As Guid, Name As String, Description As String, Comment As String, RefGroupId As System.Nullable(Of Guid))
        m_Id = Id
        m_Name = Name
        m_Description = Description
        m_Comment = Comment
        m_RefGroupId = RefGroupId
    End Sub

#Region "Properties"

    Public ReadOnly Property Id As Guid
        Get
            Return m_Id
        End Get
    End Property

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property

    Public Property Comment As String
        Get
            Return m_Comment
        End Get
        Set(value As String)
            m_Comment = value
        End Set
    End Property

    Public Property RefGroupId As System.Nullable(Of Guid)
        Get
            Return m_RefGroupId
        End Get
        Set(value As System.Nullable(Of Guid))
            m_RefGroupId = value
        End Set
    End Property

    Public ReadOnly Property FullPath As String
        Get
            ' Walks up the Parent links, putting each ancestor's name in front. A group Leaf under
            ' Sub under Root yields "Root / Sub / Leaf".
            Dim lPath As String = Name

            Dim lParent As ObjectTypeGroup = Parent
            While lParent IsNot Nothing
                lPath = lParent.Name + " / " + lPath
                lParent = lParent.Parent
            End While

            Return lPath
        End Get
    End Property

    Public ReadOnly Property HasParent As Boolean
        Get
            ' Reflects only whether a parent id is stored, so it can be True while Parent is still
            ' Nothing.
            Return m_RefGroupId.HasValue
        End Get
    End Property

    Public ReadOnly Property HasChilds As Boolean
        Get
            ' Reads the field directly, so the check does not create the dictionary.
            Return Me.m_ChildGroups IsNot Nothing AndAlso m_ChildGroups.Count > 0
        End Get
    End Property

    Public Property Parent As ObjectTypeGroup
        Get
            Return m_Parent
        End Get
        Set(value As ObjectTypeGroup)
            m_Parent = value
        End Set
    End Property

    Public ReadOnly Property ChildGroups As Dictionary(Of Guid, ObjectTypeGroup)
        Get
            ' The dictionary is created on first read, so callers can add to it without checking
            ' first; Types works the same way.
            If m_ChildGroups Is Nothing Then
                m_ChildGroups = New Dictionary(Of Guid, ObjectTypeGroup)
            End If
            Return m_ChildGroups
        End Get
    End Property

    Public ReadOnly Property ChildGroupsSorted As ObjectTypeGroup()
        Get
            ' Returns Nothing rather than an empty array when there are no child groups, so
            ' callers must check for it.
            If m_ChildGroups IsNot Nothing AndAlso m_ChildGroups.Count > 0 Then
                Return (From g As ObjectTypeGroup In Me.m_ChildGroups.Values Select g Order By g.Name).ToArray
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Types As Dictionary(Of Guid, ObjectType)
        Get
            If m_Types Is Nothing Then
                m_Types = New Dictionary(Of Guid, ObjectType)
            End If
            Return m_Types
        End Get
    End Property

#End Region

    Public Shared Function FromRow(dr As DataRow)
        ' Sets only the parent id, not Parent. Description and Comment pass through ToString, so a
        ' database null becomes an empty string. A null REF_GROUP_UID becomes a RefGroupId without
        ' a value.
        Return New ObjectTypeGroup(dr("GROUP_UID"),
                                   dr("NAME"),
                                   dr("DESCRIPTION").ToString,
                                   dr("COMMENT").ToString,
                                   If(IsDBNull(dr("REF_GROUP_UID")), Nothing, dr("REF_GROUP_UID")))
    End Function

    Friend Sub UpdateFromRow(dr As DataRow, appSpace As ApplicationSpace)
        m_Name = dr("NAME")
        m_Description = dr("DESCRIPTION").ToString
        m_Comment = dr("COMMENT").ToString
        m_RefGroupId = If(IsDBNull(dr("REF_GROUP_UID")), Nothing, dr("REF_GROUP_UID"))
        ' Parent is set only when the row carries a parent id; otherwise the earlier Parent is
        ' kept.
        If m_RefGroupId.HasValue Then
            m_Parent = appSpace.Groups(m_RefGroupId.Value)
        End If
    End Sub
End Class

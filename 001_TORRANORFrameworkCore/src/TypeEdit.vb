''' <summary>
''' Represents a Edit object
''' </summary>
''' <remarks></remarks>
Public Class TypeEdit

    Private m_Id As Guid

    Public Property Id() As Guid
        Get
            Return m_Id
        End Get
        Set(value As Guid)
            m_Id = value
        End Set
    End Property


    Private m_Name As String
    ''' <summary>
    ''' Resource Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    ''' <summary>
    ''' This is Nothing when the source row's TYPE_UID is NULL.
    ''' </summary>
    Private m_TypeId As Guid?
    ''' <summary>
    ''' Table Type ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TypeId() As Guid?
        Get
            Return m_TypeId
        End Get
        Set(ByVal value As Guid?)
            m_TypeId = value
        End Set
    End Property

    Private m_UserId As Integer?
    ''' <summary>
    ''' Table Edit User Profile
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserId() As Integer?
        Get
            Return m_UserId
        End Get
        Set(ByVal value As Integer?)
            m_UserId = value
        End Set
    End Property

    Private m_GroupId As Integer?
    ''' <summary>
    ''' Table Edit User Group
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GroupId() As Integer?
        Get
            Return m_GroupId
        End Get
        Set(ByVal value As Integer?)
            m_GroupId = value
        End Set
    End Property

    ''' <summary>
    ''' FromRow never leaves this as Nothing, since it stores an empty string for a NULL CONTENT.
    ''' The constructor and setter store whatever they are given.
    ''' </summary>
    Private m_Content As String
    ''' <summary>
    ''' Table Edit Content as XML
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Content() As String
        Get
            Return m_Content
        End Get
        Set(ByVal value As String)
            m_Content = value
        End Set
    End Property


    ''' <summary>
    ''' Stores each argument as given, without checks or defaults.
    ''' </summary>
    Public Sub New(Id As Guid, Name As String, TypeId As Guid?, UserId As Integer?, GroupId As Integer?, Content As String)
        m_Id = Id
        m_Name = Name
        m_TypeId = TypeId
        m_UserId = UserId
        m_GroupId = GroupId
        m_Content = Content
    End Sub

    ''' <summary>
    ''' Builds a TypeEdit from a row with the columns EDIT_UID, NAME, TYPE_UID, USER_ID, GROUP_ID
    ''' and CONTENT. The result is typed Object, so callers cast it back to TypeEdit.
    ''' </summary>
    Public Shared Function FromRow(ByVal dr As DataRow) As Object

        ' A DBNull column becomes Nothing, which CType turns into an empty nullable, so TypeId,
        ' UserId and GroupId are Nothing for SQL NULLs.
        Dim typeUid As Guid? = CType(If(IsDBNull(dr.Item("TYPE_UID")), Nothing, dr.Item("TYPE_UID")), Guid?)
        Dim userId As Integer? = CType(If(IsDBNull(dr.Item("USER_ID")), Nothing, dr.Item("USER_ID")), Integer?)
        Dim groupId As Integer? = CType(If(IsDBNull(dr.Item("GROUP_ID")), Nothing, dr.Item("GROUP_ID")), Integer?)

        ' NAME goes through ToString, so a DBNull name becomes an empty string, and a NULL CONTENT
        ' is likewise replaced by String.Empty. EDIT_UID is converted straight to the Guid
        ' parameter.
        Return New TypeEdit(dr.Item("EDIT_UID"), dr.Item("NAME").ToString, typeUid, userId, groupId, If(IsDBNull(dr.Item("CONTENT")), String.Empty, dr.Item("CONTENT")))

    End Function

End Class

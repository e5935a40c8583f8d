''' <summary>
''' Holds a security group's fixed identity (id, name, description, group type) along with its
''' command ids and tree assignments. Both collections start empty rather than Nothing. They can be
''' filled in place or swapped out through their setters.
''' </summary>
Public Class SecGroup
    ''' <summary>
    ''' Unique id of the group
    ''' </summary>
    Private m_Id As Integer

    ''' <summary>
    ''' Name of the group
    ''' </summary>
    Private m_Name As String

    ''' <summary>
    ''' Description of the group
    ''' </summary>
    Private m_Description As String


    Private m_GroupType As GroupType


    Public Sub New(Id As Integer, Name As String, Description As String, groupType As GroupType)
        MyBase.New
        m_Id = Id
        m_Name = Name
        m_Description = Description
        m_GroupType = groupType

    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return m_Description
        End Get
    End Property

    Public ReadOnly Property GroupType As GroupType
        Get
            Return m_GroupType
        End Get
    End Property

    ''' <summary>
    ''' Ids of the commands assigned to the group. 
    ''' </summary>
    Private m_Commands As HashSet(Of Integer) = New HashSet(Of Integer)
    ''' <summary>
    ''' A HashSet, so adding the same command id twice keeps one entry, and a membership test is a
    ''' direct lookup.
    ''' </summary>
    Public Property Commands As HashSet(Of Integer)
        Get
            Return m_Commands
        End Get
        Set(value As HashSet(Of Integer))
            m_Commands = value
        End Set
    End Property

    ''' <summary>
    ''' Each entry decides which tree nodes the group covers. The list may mix including scopes with
    ''' Exclude entries.
    ''' </summary>
    Private m_Assignments As List(Of SecTreeAssignment) = New List(Of SecTreeAssignment)
    Public Property Assignments As List(Of SecTreeAssignment)
        Get
            Return m_Assignments
        End Get
        Set(value As List(Of SecTreeAssignment))
            m_Assignments = value
        End Set
    End Property

End Class

''' <summary>
''' Carries an assignment command's type Guid, one first Id and an array of second Ids, all set in
''' the constructor and exposed read-only; the array is returned as stored.
''' </summary>
Public Class AssignCommandParameter
    Sub New(ByVal AssignType As Guid, ByVal Id1 As String, ByVal Id2() As String)
        m_AssignType = AssignType
        m_Id1 = Id1
        m_Id2 = Id2
    End Sub

    Private m_AssignType As Guid
    Public ReadOnly Property AssignType As Guid
        Get
            Return m_AssignType
        End Get
    End Property

    Private m_Id1 As String
    Public ReadOnly Property Id1 As String
        Get
            Return m_Id1
        End Get
    End Property

    Private m_Id2() As String
    Public ReadOnly Property Id2() As String()
        Get
            Return m_Id2
        End Get
    End Property

End Class

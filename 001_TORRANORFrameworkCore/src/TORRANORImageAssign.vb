' Links one image, by ImageId, to an element identified by XKey and XId, with a state string and
' an optional size. The image itself is not stored here. Each read looks it up in the Images
' dictionary of the InfrastructureContainer passed to the constructor, and falls back to a locally
' set image only when that id is absent.
Imports System.Windows

''' <summary>
''' Assignment of an image to an element.
''' </summary>
''' <remarks></remarks>
Public Class TORRANORImageAssign

    Private m_Id As Guid
    Private m_XKey As String
    Private m_ImageId As Guid
    Private m_XId As String
    Private m_ImageState As String
    ''' <summary>
    ''' This is Nothing when the constructor's optional argument is left out.
    ''' </summary>
    Private m_AssignedSize As Size?
    Private m_InfrastructureContainer As InfrastructureContainer
    Private m_TempTORRANORImage As TORRANORImage = Nothing

    Public Sub New(infrastructureContainer As InfrastructureContainer, id As Guid, imageId As Guid, xKey As String, xId As String, imageState As String, Optional assignedSize As Size? = Nothing)
        m_Id = id
        m_ImageId = imageId
        m_XKey = xKey
        m_XId = xId
        m_ImageState = imageState
        m_AssignedSize = assignedSize
        m_InfrastructureContainer = infrastructureContainer
    End Sub

    Public ReadOnly Property Id() As Guid
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property ImageId() As Guid
        Get
            Return m_ImageId
        End Get
    End Property

    Public ReadOnly Property XKey() As String
        Get
            Return m_XKey
        End Get
    End Property

    Public ReadOnly Property XId() As String
        Get
            Return m_XId
        End Get
    End Property

    Public ReadOnly Property ImageState() As String
        Get
            Return m_ImageState
        End Get
    End Property

    Public ReadOnly Property AssignedSize() As Size?
        Get
            Return m_AssignedSize
        End Get
    End Property

    ''' <summary>
    ''' The setter never writes into the container. Once the container holds ImageId, a value set
    ''' here is no longer returned. The getter needs a container that is not Nothing.
    ''' </summary>
    Public Property Image() As TORRANORImage
        Get
            If m_InfrastructureContainer.Images.ContainsKey(m_ImageId) Then
                Return m_InfrastructureContainer.Images(m_ImageId)
            Else
                Return m_TempTORRANORImage
            End If
        End Get
        Set(ByVal value As TORRANORImage)
            m_TempTORRANORImage = value
        End Set
    End Property
End Class

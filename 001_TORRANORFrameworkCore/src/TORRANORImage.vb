' Holds one image with its id, display size, name and file extension. The image comes either from
' a ready ImageSource or from a byte buffer decoded through a MemoryStream into a WPF BitmapImage
' at the pixel size given by size. Only Image can be replaced after construction.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Class that cares about the internal references to the imagedata.
''' </summary>
''' <remarks></remarks>
Public Class TORRANORImage

    Public Sub New(id As Guid, image As ImageSource, size As Size, name As String, extension As String)
        m_Id = id
        m_Image = image
        m_Size = size
        m_Name = name
        m_Extension = extension
    End Sub

    Public Sub New(id As Guid, buffer As Byte(), size As Size, name As String, extension As String)
        Dim memStream As New MemoryStream(buffer)
        Dim Src As New Imaging.BitmapImage()

        Try
            Src.BeginInit()
            ' CInt rounds halves to even, so a width of 100.5 decodes at 100 pixels and 101.5 at
            ' 102.
            Src.DecodePixelWidth = CInt(size.Width)
            Src.DecodePixelHeight = CInt(size.Height)
            Src.StreamSource = memStream
            Src.EndInit()
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(TORRANORImage), "Error loading TORRANOR Image.", ex)
        End Try

        m_Id = id
        m_Image = Src
        m_Size = size
        m_Name = name
        m_Extension = extension
    End Sub

    Private m_Id As Guid
    Private m_Image As ImageSource
    Private m_Size As Size
    Private m_Name As String
    Private m_Extension As String

    Public ReadOnly Property Id() As Guid
        Get
            Return m_Id
        End Get
    End Property

    Public Property Image() As ImageSource
        Get
            Return m_Image
        End Get
        Set(ByVal value As ImageSource)
            m_Image = value
        End Set
    End Property

    Public ReadOnly Property Size() As Size
        Get
            Return m_Size
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Extension() As String
        Get
            Return m_Extension
        End Get
    End Property
End Class

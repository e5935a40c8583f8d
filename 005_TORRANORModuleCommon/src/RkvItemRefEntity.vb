Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.RKVView.BLL
Imports ISH.XMLStructure

''' <summary>
''' Plain property holder for a drawing reference of an element, linking its HID to DWG/DWF names
''' and a drawing handle.
''' </summary>
Public Class RkvItemRefEntity
    ''' <summary>
    ''' Setters store the value exactly as given, with no validation, so an Id that was never
    ''' assigned reads as 0 and cannot be told apart from an explicit 0.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return m_Id
        End Get
        Set(value As Integer)
            m_Id = value
        End Set
    End Property
    Private m_Id As Integer

    ''' <summary>
    ''' An unset HID reads as Nothing rather than an empty string, so callers that compare it should
    ''' handle both cases.
    ''' </summary>
    Public Property HID() As String
        Get
            Return m_HID
        End Get
        Set(value As String)
            m_HID = value
        End Set
    End Property
    Private m_HID As String

    ''' <summary>
    ''' GewerkId and ConfigId, like Id, are Integers that default to 0 when unset.
    ''' </summary>
    Public Property GewerkId() As Integer
        Get
            Return m_GewerkId
        End Get
        Set(value As Integer)
            m_GewerkId = value
        End Set
    End Property
    Private m_GewerkId As Integer

    Public Property ConfigId() As Integer
        Get
            Return m_ConfigId
        End Get
        Set(value As Integer)
            m_ConfigId = value
        End Set
    End Property
    Private m_ConfigId As Integer

    ''' <summary>
    ''' RkvId is kept as a String even though the other ids are Integers, so nothing here parses it
    ''' or checks its range.
    ''' </summary>
    Public Property RkvId() As String
        Get
            Return m_RkvId
        End Get
        Set(value As String)
            m_RkvId = value
        End Set
    End Property
    Private m_RkvId As String


    ''' <summary>
    ''' DwgName and DwfName are independent, and setting one neither fills nor changes the other.
    ''' </summary>
    Public Property DwgName() As String
        Get
            Return m_DwgName
        End Get
        Set(value As String)
            m_DwgName = value
        End Set
    End Property
    Private m_DwgName As String

    Public Property DwfName() As String
        Get
            Return m_DwfName
        End Get
        Set(value As String)
            m_DwfName = value
        End Set
    End Property
    Private m_DwfName As String


    ''' <summary>
    ''' Drawing handle stored as text.
    ''' </summary>
    Public Property Handle() As String
        Get
            Return m_Handle
        End Get
        Set(value As String)
            ' The handle is stored as given, with no trimming or format check.
            m_Handle = value
        End Set
    End Property
    Private m_Handle As String

    ''' <summary>
    ''' The dates are kept as strings and are not parsed or checked here.
    ''' </summary>
    Public Property EndDate() As String
        Get
            Return m_EndDate
        End Get
        Set(value As String)
            m_EndDate = value
        End Set
    End Property
    Private m_EndDate As String

    ''' <summary>
    ''' UpdateDate is never compared with EndDate, so nothing here enforces any order between the
    ''' two dates.
    ''' </summary>
    Public Property UpdateDate() As String
        Get
            Return m_UpdateDate
        End Get
        Set(value As String)
            m_UpdateDate = value
        End Set
    End Property
    Private m_UpdateDate As String

End Class

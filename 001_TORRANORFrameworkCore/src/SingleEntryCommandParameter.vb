''' <summary>
''' Hilfsobjekt für die Befehle:
''' TORRANOR_Object_New
''' TORRANOR_Object_Edit
''' TORRANOR_Object_Copy
''' </summary>
''' <remarks></remarks>
Public Class SingleEntryCommandParameter

    Private m_GUID As String
    Private m_HID As HID
    Private m_Entry As PIDXEntry
    ''' <summary>
    ''' Defaults to True, so the three-argument constructor marks the command as user initiated;
    ''' only the four-argument constructor can set False.
    ''' </summary>
    Private m_IsUserInitiated As Boolean = True
    ''' <summary>
    ''' Neither constructor sets it; it starts empty and is left for callers to fill.
    ''' </summary>
    Property ValidationErrorText As String = String.Empty
    Public Sub New(ByVal HID As String, ByVal guid As String, ByVal Entry As PIDXEntry)
        ' The HID string is stored in an HID-typed field, relying on a conversion from String to
        ' HID.
        m_HID = HID
        m_GUID = guid
        m_Entry = Entry
    End Sub

    Public Sub New(ByVal HID As String, ByVal guid As String, ByVal Entry As PIDXEntry, ByVal IsUserInitiated As Boolean)
        m_HID = HID
        m_GUID = guid
        m_Entry = Entry
        m_IsUserInitiated = IsUserInitiated
    End Sub

    Public ReadOnly Property HID As HID
        Get
            Return m_HID
        End Get
    End Property

    Public ReadOnly Property GUID As String
        Get
            Return m_GUID
        End Get
    End Property

    Public ReadOnly Property PIDXEntry As PIDXEntry
        Get
            Return m_Entry
        End Get
    End Property

    Public ReadOnly Property IsUserInitiated As Boolean
        Get
            Return m_IsUserInitiated
        End Get
    End Property

End Class

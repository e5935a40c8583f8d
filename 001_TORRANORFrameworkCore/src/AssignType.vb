''' <summary>
''' A kind of assignment between two keys (row of PIDX_ASSIGN_TYPES), as an application space
''' offers it. LeftKey and RightKey name the kind of key on each side (AssignSideKeyTypes).
''' </summary>
Public Class AssignType

    ''' <summary>
    ''' Key kinds as stored in LEFT_KEY and RIGHT_KEY.
    ''' </summary>
    Public Structure AssignSideKeyTypes
        Const HID As String = "HID"
        Const RKV As String = "RKV"
        Const IFC As String = "IFC"
        Const LIEGID As String = "LIEGID"

        ''' <summary>
        ''' A VB Structure needs at least one instance member.
        ''' </summary>
        Private Dummy As Integer
    End Structure

    Private m_Id As Guid
    Private m_Name As String
    Private m_DisplayName As String
    Private m_LeftKey As String
    Private m_RightKey As String
    Private m_AppSpaceId As Guid

    Public Sub New(Id As Guid, Name As String, DisplayName As String, LeftKey As String, RightKey As String, AppSpaceId As Guid)
        m_Id = Id
        m_Name = Name
        m_DisplayName = DisplayName
        m_LeftKey = LeftKey
        m_RightKey = RightKey
        m_AppSpaceId = AppSpaceId
    End Sub

    Public ReadOnly Property Id As Guid
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return m_DisplayName
        End Get
    End Property

    Public ReadOnly Property LeftKey As String
        Get
            Return m_LeftKey
        End Get
    End Property

    Public ReadOnly Property RightKey As String
        Get
            Return m_RightKey
        End Get
    End Property

    ''' <summary>
    ''' Guid.Empty when the type is not bound to one application space.
    ''' </summary>
    Public ReadOnly Property AppSpaceId As Guid
        Get
            Return m_AppSpaceId
        End Get
    End Property

    ''' <summary>
    ''' The trades (Gewerk ids, each followed by ";") whose drawing objects may be assigned; empty
    ''' allows rooms only.
    ''' </summary>
    Public Property GewerkIds As String = String.Empty

    ''' <summary>
    ''' Builds the type from a row of DataElements.SelectAssignTypes.
    ''' </summary>
    Public Shared Function FromRow(dr As DataRow) As AssignType
        Return New AssignType(CType(dr("ID"), Guid), dr("NAME").ToString, dr("DISPLAY_NAME").ToString,
                              dr("LEFT_KEY").ToString, dr("RIGHT_KEY").ToString,
                              If(IsDBNull(dr("APPSPACE_UID")), Guid.Empty, CType(dr("APPSPACE_UID"), Guid))) With {
                                  .GewerkIds = If(dr.Table.Columns.Contains("GEWERK_IDS"), dr("GEWERK_IDS").ToString, String.Empty)}
    End Function

End Class

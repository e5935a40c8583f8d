''' <summary>
''' Request to step to the next or previous drawing element of one Gewerk, continuing from
''' LastValue.
''' </summary>
Public Class SelectNextPrevGraphicElementEventArgs
    Inherits EventArgs
    Private m_Direction As Integer
    Private m_GewerkId As Integer
    Private m_Fields As String
    Private m_Properties As String
    Private m_LastValue As String
    ''' <summary>
    ''' Ctor of class
    ''' </summary>
    ''' <param name="GewerkId">Gewerk ID</param>
    ''' <param name="LastValue">Last known value to start with</param>
    ''' <param name="Direction">Direction of the search</param>
    Public Sub New(ByVal GewerkId As Integer, LastValue As String, Direction As Integer)
        ' Only TGA fills Fields and Properties. For any other Gewerk both stay Nothing, so
        ' handlers must allow for that.
        Select Case GewerkId
            Case TORRANORGewerk.TGA
                ' Semicolon-separated field names; both the umlaut and the UE spelling are
                ' listed.
                m_Fields = "TÜRSCHILDNUMMER;TUERSCHILDNUMMER"
                m_Properties = "RKVId"
        End Select
        m_Direction = Direction
        m_LastValue = LastValue
        m_GewerkId = GewerkId
    End Sub
    ''' <summary>
    ''' Direction of the search
    ''' </summary>
    Public ReadOnly Property Direction As Integer
        Get
            Return m_Direction
        End Get
    End Property
    ''' <summary>
    ''' get the field which is taken as reference when matching
    ''' </summary>
    Public ReadOnly Property Fields As String
        Get
            Return m_Fields
        End Get
    End Property
    ''' <summary>
    ''' belonging to gewerk with ID
    ''' </summary>
    Public ReadOnly Property GewerkId As Integer
        Get
            Return m_GewerkId
        End Get
    End Property

    ''' <summary>
    ''' Value the search continues from.
    ''' </summary>
    Public ReadOnly Property LastValue As String
        Get
            Return m_LastValue
        End Get
    End Property

    ''' <summary>
    ''' Property name used for matching; set only for TGA.
    ''' </summary>
    Public ReadOnly Property Properties As String
        Get
            Return m_Properties
        End Get
    End Property
End Class

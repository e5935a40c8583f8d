' Wraps an ElementSelectorBox in a control and re-exposes its selection as strings. The inner box
' is only created in the Load handler. A start UID given earlier is stored and applied there,
' while one set later is pushed straight through. Its ElementChanged event is forwarded only after
' Load has finished. UID and HID reads return an empty string until the inner box exists.
Imports ISH.ObjectLibrary
Imports ISH.XMLStructure

Public Class ucElementSelectorBox

#Region "Members"

    ''' <summary>
    ''' Subscribers receive the UID and HID as strings, never Nothing, because the forwarding
    ''' handler converts them.
    ''' </summary>
    Public Delegate Sub ElementChangedEventHandler(ByVal elementUid As String, ByVal elementHid As String)

    ''' <summary>
    ''' Stays False until Load has finished, so changes the inner box raises while its start UID is
    ''' assigned are not forwarded.
    ''' </summary>
    Private m_AllowChanges As Boolean = False
    Private WithEvents m_ElementSelectorBox As ElementSelectorBox

#End Region

#Region "Events"
    Public Event ElementChanged As ElementChangedEventHandler

#End Region

#Region "Constructors, Desctructor"

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Sub New(ByVal startElementUid As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' No inner box exists yet at this point, so the property setter only stores the UID and
        ' Load applies it.
        Me.StartElementUid = startElementUid

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub ucElementSelectorBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Startelement-uid nicht angegeben
        'der Benutzer bestimmt den Startelement-uid (rootelement)

        m_ElementSelectorBox = New ElementSelectorBox()

        ' VB string equality treats Nothing as equal to String.Empty, so an unset start UID also
        ' takes this branch and the box starts with no element.
        If Me.m_StartElementUid = String.Empty Then
            m_ElementSelectorBox.ElementUid = Nothing
        Else
            m_ElementSelectorBox.ElementUid = Me.m_StartElementUid
        End If

        ehElementSelectorBox.Child = m_ElementSelectorBox

        m_AllowChanges = True

    End Sub

    Private m_StartElementUid As String

#End Region

    Public Property StartElementUid As String
        Get
            Return m_StartElementUid
        End Get
        Set(ByVal value As String)
            m_StartElementUid = value
            ' Before Load there is no inner box, so the value is only stored; afterwards it is
            ' applied immediately with the same empty-to-Nothing rule.
            If m_ElementSelectorBox IsNot Nothing Then
                If m_StartElementUid = String.Empty Then
                    m_ElementSelectorBox.ElementUid = Nothing
                Else
                    m_ElementSelectorBox.ElementUid = m_StartElementUid
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property ElementSelectorBox As ElementSelectorBox
        Get
            Return m_ElementSelectorBox
        End Get
    End Property

    Public ReadOnly Property ElementHID As String
        Get
            Dim sResult As String = String.Empty

            If m_ElementSelectorBox IsNot Nothing Then
                sResult = m_ElementSelectorBox.ElementHID.ToString
            End If

            Return sResult

        End Get
    End Property

    Public ReadOnly Property ElementUID As String
        Get
            Dim sResult As String = String.Empty

            If m_ElementSelectorBox IsNot Nothing Then
                ' A Nothing UID yields an empty string instead of calling ToString on it.
                If Not m_ElementSelectorBox.ElementUid Is Nothing Then
                    sResult = m_ElementSelectorBox.ElementUid.ToString
                End If
            End If

            Return sResult

        End Get
    End Property

    Private Sub m_ElementSelectorBox_ElementChanged(ByVal elementUid As Object, ByVal elementHid As Object) Handles m_ElementSelectorBox.ElementChanged
        If m_AllowChanges Then
            ' Nothing arguments become String.Empty; any other value is passed on through
            ' ToString.
            RaiseEvent ElementChanged(If(elementUid Is Nothing, String.Empty, elementUid.ToString), If(elementHid Is Nothing, String.Empty, elementHid.ToString))
        End If
    End Sub
End Class

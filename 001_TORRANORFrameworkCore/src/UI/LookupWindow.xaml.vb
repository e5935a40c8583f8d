' Shows a modal dialog that hosts a ucLookupField built from the given application space and data
' source. It can show a description text and returns OK or Cancel through DialogResult. LookupName
' reads and writes through the hosted field.
Imports ISH.XMLStructure

Imports System.Windows

Namespace UI
Public Class LookupWindow

#Region "Properties"
    ' Besondere public Properties verwalten

    Public Property LookupName() As String
        Get
            ' Precondition: the two-argument constructor must have run, since the parameterless
            ' one never creates m_LookupField.
            Return m_LookupField.LookupName
        End Get
        Set(ByVal Value As String)
            m_LookupField.LookupName = Value
        End Set
    End Property

    Private _LookupDescription As String
    Public Property LookupDescription() As String
        Get
            Return _LookupDescription
        End Get
        Set(ByVal Value As String)
            _LookupDescription = Value
        End Set
    End Property

#End Region

#Region "Attribute"
    ' Hier werden die privaten Attribute verwaltet

    Public m_LookupField As ucLookupField
    Dim m_ds As ISHDataSource
    Dim m_AppSpace As ApplicationSpace
    Dim m_RegionManager As TORRANORRegionManager

#End Region

#Region "Public Methoden"
    ' Hier werden die public Methoden ausprogrammiert

    Public Sub New()
        MyBase.New()
        'Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub
    Public Sub New(ByVal appSpace As ApplicationSpace, ByVal ds As ISHDataSource)
        ' Calls InitializeComponent first, so dockMain exists before the lookup field is added
        ' below.
        Me.New()
        m_ds = ds
        m_AppSpace = appSpace
        m_LookupField = New ucLookupField(m_AppSpace, m_ds)
        dockMain.Children.Add(m_LookupField)
    End Sub

#End Region

#Region "Ereigniss(e)/Event(s)"
    ' Hier werden die Ereigniss(e) ausprogrammiert

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        ' Setting DialogResult closes a window opened with ShowDialog, and ShowDialog then returns
        ' this value.
        Me.DialogResult = True
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub LookupWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' In VB, Nothing compares equal to String.Empty, so an unset description leaves txtInfo's
        ' designer text unchanged.
        If LookupDescription <> String.Empty Then
            txtInfo.Text = LookupDescription
        End If
    End Sub
#End Region

End Class
End Namespace

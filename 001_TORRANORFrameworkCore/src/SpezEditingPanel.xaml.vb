' Hosts an editing control built at run time from XAML stored for a data type. When the view model
' is assigned it receives panHost and the panel's DataContext, and its DataContext is kept in sync
' whenever the panel's DataContext changes. LoadEdit replaces the hosted control with the one
' defined for a type.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Public Class SpezEditingPanel
#Region " Member "
    Private m_ViewModel As SpezEditingPanelViewModel
#End Region

#Region " Properties "
    Public Property ViewModel As SpezEditingPanelViewModel
        Get
            Return m_ViewModel
        End Get
        Set(ByVal value As SpezEditingPanelViewModel)
            ' The value must not be Nothing, since its members are set right away.
            m_ViewModel = value
            m_ViewModel.HostPanel = panHost
            m_ViewModel.DataContext = DataContext
        End Set
    End Property
#End Region
    Public Sub New(ByVal appSpace As ApplicationSpace)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub SpezEditingPanel_DataContextChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If m_ViewModel IsNot Nothing Then
            m_ViewModel.DataContext = DataContext
        End If
    End Sub

#Region " Edit "
    Private Sub LoadEdit(ByVal typeUid As Guid)
        panHost.Children.Clear()

        Dim xaml As String = DataTypes.GetSpezEditXAMLForType(m_ViewModel.DataSource, typeUid)
        Dim newControl As FrameworkElement = Nothing

        ' When no XAML is stored for the type, the panel is left empty.
        If xaml <> String.Empty Then
            newControl = CreateControl(xaml)
            panHost.Children.Add(newControl)
            newControl.DataContext = DataContext
        End If

    End Sub

    Private Function CreateControl(ByVal XAML As String) As UserControl
        'Erzeugen
        Dim reader As New System.Windows.Markup.XamlReader
        Tools.FixPrismNamespaces(XAML)

        'Steuerelement über Arbeitsspeicher instanzieren
        Dim myMemoryStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(XAML))
        ' The XAML is parsed from a UTF-8 byte stream, and its root element has to be a
        ' UserControl for the result to be returned.
        Dim myUserControl As UserControl = System.Windows.Markup.XamlReader.Load(myMemoryStream)
        myMemoryStream.Close()
        myMemoryStream.Dispose()
        Return myUserControl
    End Function
#End Region
End Class

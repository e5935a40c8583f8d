' Hosts an item view: the VM setter makes the assigned model the control's DataContext, and the
' constructor keeps the data source and the current user's ID; the Loaded handler is empty.
Imports ISH.PlugInLib
Imports ISH.XMLStructure

Public Class RKVIItem
  Inherits System.Windows.Controls.UserControl
  Private m_ds As ISHDataSource
  Private m_UserId As Integer
  Private m_ViewModel As RKVIItemViewModel
  Public Property VM() As RKVIItemViewModel
    Get
      Return m_ViewModel
    End Get
    Set(ByVal value As RKVIItemViewModel)
      m_ViewModel = value
      ' Bindings in the view resolve against this model.
      Me.DataContext = m_ViewModel
    End Set
  End Property

  Public Sub New(ds As ISHDataSource)

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    m_ds = ds
    m_UserId = PlugInManager.Instance.SecurityProvider.CurrentUser.ID

  End Sub
#Region "Routed Events Handlers"
  Private Sub RKVIMain_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

  End Sub
#End Region


End Class

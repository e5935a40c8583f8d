' Hosts a version view whose VM setter makes the model the DataContext. If the control was built
' without a data source, Loaded takes one from the region's Unity container.
Imports TORRANOR.Framework.Core
Imports ISH.BLL
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Public Class RKVIVersion
  Inherits System.Windows.Controls.UserControl
  Private m_ds As ISHDataSource
  Private m_UserId As Integer
  Private m_ViewModel As RKVIVersionViewModel
  Public Property VM() As RKVIVersionViewModel
    Get
      Return m_ViewModel
    End Get
    Set(ByVal value As RKVIVersionViewModel)
      m_ViewModel = value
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

    ' Resolution runs only while m_ds is Nothing, so a later Loaded does not replace a source that
    ' is already set.
    If m_ds Is Nothing Then
      ' DirectCast throws if the region manager is of another type; when there is none it yields
      ' Nothing and the next check skips resolution.
      Dim manager = DirectCast(RegionManager.GetRegionManager(Me), TORRANORRegionManager)
      If manager IsNot Nothing Then
        m_ds = manager.AppSpace.UnityContainer.Resolve(Of ISHDataSource)()
        m_UserId = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
      End If
    End If

  End Sub
#End Region


End Class

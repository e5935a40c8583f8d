Imports System.Windows
Imports Microsoft.Practices.Unity

Public Class RKVIMain
    Private m_ds As ISH.XMLStructure.ISHDataSource
    Private m_UserId As Integer
    Private ReadOnly Property VM As RKVIMainViewModel
        Get
            ' Throws if DataContext holds another type.
            Return CType(DataContext, RKVIMainViewModel)
        End Get
    End Property


    Public Sub New(ByVal ds As ISH.XMLStructure.ISHDataSource)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        m_ds = ds
        m_UserId = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub RKVIMain_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded
        ' Only a view built with Nothing gets here, so a passed data source is never replaced.
        If m_ds Is Nothing Then
            ' The cast throws if the attached region manager is not a TORRANORRegionManager; without
            ' one the view keeps no data source.
            Dim regionManager As TORRANOR.Framework.Core.TORRANORRegionManager = CType(Microsoft.Practices.Prism.Regions.RegionManager.GetRegionManager(Me), TORRANOR.Framework.Core.TORRANORRegionManager)
            If regionManager IsNot Nothing Then
                m_ds = regionManager.AppSpace.UnityContainer.Resolve(Of ISH.XMLStructure.ISHDataSource)()
                m_UserId = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
            End If
        End If
        If m_ds IsNot Nothing Then

        End If

    End Sub
End Class

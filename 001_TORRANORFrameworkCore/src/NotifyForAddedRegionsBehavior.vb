' Prism region behavior that raises RegionAdded with its region when attached, so subscribers can
' fill that region. Attach reads m_Region, so Region must be set first. The Region setter gives
' the region the manager passed to the constructor when the region has none.
Imports Microsoft.Practices.Prism.Regions
''' <summary>
''' Diese Methode ist nur aufgrund einer fehlender sonst programmierungs-gegebenen
''' Eigenschaftshander implementiert.
''' </summary>
Public Class NotifyForAddedRegionsBehavior
    Implements IRegionBehavior

    Private m_Region As IRegion
    Private m_RegionManager As IRegionManager
    Private m_AppSpaceId As Guid

    Public Event RegionAdded As EventHandler(Of RegionAddedEventArgs)

    Public Sub New(regionmanager As IRegionManager, appSpaceId As Guid)

        m_RegionManager = regionmanager
        m_AppSpaceId = appSpaceId

    End Sub

    Public Sub Attach() Implements IRegionBehavior.Attach
        RaiseEvent RegionAdded(Me, New RegionAddedEventArgs(m_Region))
    End Sub

    Public Property Region As IRegion Implements IRegionBehavior.Region
        Get
            Return m_Region
        End Get
        Set(value As IRegion)
            m_Region = value
            If m_Region.RegionManager Is Nothing Then m_Region.RegionManager = m_RegionManager
        End Set
    End Property

End Class

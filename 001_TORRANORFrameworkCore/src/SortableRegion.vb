' Prism region whose views are held in a SortableViewsCollection that the region owns, bypassing
' the base view tracking. Add does not call the base implementation: it optionally creates a
' scoped region manager, attaches it to the view and appends the view to the inner list. Views and
' ViewsList return the same collection, the latter typed so callers reach InnerList.
Imports Microsoft.Practices.Prism.Regions
Imports System.Collections.ObjectModel

Public Class SortableRegion
    Inherits Region

    Private m_Views As SortableViewsCollection

    Public Sub New()
        m_Views = New SortableViewsCollection
    End Sub

    Public Overrides Function Add(ByVal view As Object, ByVal viewName As String, ByVal createRegionManagerScope As Boolean) As IRegionManager
        ' When createRegionManagerScope is False, the region's own RegionManager is returned and
        ' nothing is attached to the view.
        Dim manager As IRegionManager = If((createRegionManagerScope), RegionManager.CreateRegionManager, RegionManager)
        If createRegionManagerScope Then
            Dim dependencyObject As DependencyObject = TryCast(view, DependencyObject)
            If dependencyObject IsNot Nothing Then
                Microsoft.Practices.Prism.Regions.RegionManager.SetRegionManager(dependencyObject, manager)
            End If
        End If
        m_Views.InnerList.Add(view)

        Return manager
    End Function

    Public Overrides ReadOnly Property Views() As IViewsCollection
        Get
            Return m_Views
        End Get
    End Property

    Protected Overrides ReadOnly Property ItemMetadataCollection As ObservableCollection(Of ItemMetadata)
        Get
            Return MyBase.ItemMetadataCollection
        End Get
    End Property

    Public ReadOnly Property ViewsList As SortableViewsCollection
        Get
            Return m_Views
        End Get
    End Property

End Class

' Region-manager accessor whose lookups always return Nothing and which never raises
' UpdatingRegions itself, so a Prism component using it finds no region manager or region name on
' any element.
Imports System
Imports System.Windows
Imports Microsoft.Practices.Prism.Regions
Public Class TORRANORRegionManagerRegionAccessor
    Implements IRegionManagerAccessor

    Public Function GetRegionManager(element As DependencyObject) As IRegionManager Implements IRegionManagerAccessor.GetRegionManager
        Return Nothing
    End Function

    Public Function GetRegionName(element As DependencyObject) As String Implements IRegionManagerAccessor.GetRegionName
        Return Nothing
    End Function

    Public Event UpdatingRegions As EventHandler Implements IRegionManagerAccessor.UpdatingRegions
End Class

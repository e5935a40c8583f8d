' Stand-in for Prism 4 (Microsoft.Practices.Prism.Regions.Behaviors): not the real library, only what TORRANOR's files call.

Namespace Global.Microsoft.Practices.Prism.Regions.Behaviors

    ''' <summary>
    ''' A behavior that is told the control its region was made of.
    ''' </summary>
    Public Interface IHostAwareRegionBehavior
        Inherits IRegionBehavior
        Property HostControl As DependencyObject
    End Interface

    ''' <summary>
    ''' Registers its region with the manager found on its host control or above it. While none is
    ''' found, it tries again each time the regions are updated.
    ''' </summary>
    Public Class RegionManagerRegistrationBehavior
        Implements IHostAwareRegionBehavior

        Public Const BehaviorKey As String = "RegionManagerRegistration"

        Public Property Region As IRegion Implements IRegionBehavior.Region
        Public Property HostControl As DependencyObject Implements IHostAwareRegionBehavior.HostControl

        Public Sub Attach() Implements IRegionBehavior.Attach
            If Not TryRegister() Then AddHandler RegionManager.UpdatingRegions, AddressOf OnUpdatingRegions
        End Sub

        Private Sub OnUpdatingRegions(sender As Object, e As EventArgs)
            If TryRegister() Then RemoveHandler RegionManager.UpdatingRegions, AddressOf OnUpdatingRegions
        End Sub

        Private Function TryRegister() As Boolean
            Dim manager As IRegionManager = RegionManager.FindRegionManager(RegionManagerAccessor.Attached, HostControl)
            If manager Is Nothing Then Return False
            If Not manager.Regions.Contains(Region) Then manager.Regions.Add(Region)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Turns the control that carries a RegionName into a region, through the adapter mapped to the
    ''' control's type: when the control is loaded, or when the regions are updated and a manager is
    ''' found on it or above it. It does so once.
    ''' </summary>
    Public Class DelayedRegionCreationBehavior

        Private ReadOnly m_Mappings As RegionAdapterMappings
        Private m_Created As Boolean

        Public Sub New(regionAdapterMappings As RegionAdapterMappings)
            m_Mappings = regionAdapterMappings
            RegionManagerAccessor = Regions.RegionManagerAccessor.Attached
        End Sub

        Public Property RegionManagerAccessor As IRegionManagerAccessor
        Public Property TargetElement As DependencyObject

        Public Sub Attach()
            AddHandler RegionManagerAccessor.UpdatingRegions, AddressOf OnUpdatingRegions
            Dim element As FrameworkElement = TryCast(TargetElement, FrameworkElement)
            If element Is Nothing Then Return
            AddHandler element.Loaded, AddressOf OnLoaded
            If element.IsLoaded Then TryCreateRegion()
        End Sub

        Public Sub Detach()
            RemoveHandler RegionManagerAccessor.UpdatingRegions, AddressOf OnUpdatingRegions
            Dim element As FrameworkElement = TryCast(TargetElement, FrameworkElement)
            If element IsNot Nothing Then RemoveHandler element.Loaded, AddressOf OnLoaded
        End Sub

        Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
            TryCreateRegion()
        End Sub

        Private Sub OnUpdatingRegions(sender As Object, e As EventArgs)
            If RegionManager.FindRegionManager(RegionManagerAccessor, TargetElement) IsNot Nothing Then TryCreateRegion()
        End Sub

        Private Sub TryCreateRegion()
            Dim regionName As String = RegionManagerAccessor.GetRegionName(TargetElement)
            If m_Created OrElse String.IsNullOrEmpty(regionName) Then Return
            m_Created = True
            Detach()
            CreateRegion(TargetElement, regionName)
        End Sub

        Protected Overridable Function CreateRegion(targetElement As DependencyObject, regionName As String) As IRegion
            Return m_Mappings.GetMapping(targetElement.GetType()).Initialize(targetElement, regionName)
        End Function
    End Class

End Namespace

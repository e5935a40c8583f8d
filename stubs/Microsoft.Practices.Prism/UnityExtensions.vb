' Stand-in for Prism 4 (Microsoft.Practices.Prism.UnityExtensions) on Unity 5: not the real library, only what TORRANOR's files call.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.Regions.Behaviors
Imports Unity

Namespace Global.Microsoft.Practices.Prism.UnityExtensions

    ''' <summary>
    ''' Starts an application on a Unity container. Run goes: module catalog, container, container
    ''' configuration, region adapter mappings, default region behaviors, shell (which gets the
    ''' container's region manager, and the regions are updated), then each module that is not on
    ''' demand is resolved from the container and initialized.
    ''' </summary>
    Public MustInherit Class UnityBootstrapper

        Private m_Container As IUnityContainer
        Private m_ModuleCatalog As IModuleCatalog

        ''' <summary>
        ''' The container of the last bootstrapper that ran: controls given a RegionName get their
        ''' region creation behavior from it.
        ''' </summary>
        Friend Shared Property CurrentContainer As IUnityContainer

        Public ReadOnly Property Container As IUnityContainer
            Get
                Return m_Container
            End Get
        End Property

        Public Sub Run()
            m_ModuleCatalog = CreateModuleCatalog()
            m_Container = CreateContainer()
            ConfigureContainer()
            CurrentContainer = m_Container
            ConfigureRegionAdapterMappings()
            ConfigureDefaultRegionBehaviors()
            Dim shell As DependencyObject = CreateShell()
            If shell IsNot Nothing Then
                RegionManager.SetRegionManager(shell, Container.Resolve(Of IRegionManager)())
                RegionManager.UpdateRegions()
            End If
            InitializeModules()
        End Sub

        Protected Overridable Function CreateModuleCatalog() As IModuleCatalog
            Return New ModuleCatalog()
        End Function

        Protected Overridable Function CreateContainer() As IUnityContainer
            Return New UnityContainer()
        End Function

        ''' <summary>
        ''' Unity 5 builds a new object for a class that is not registered: the container and the
        ''' event aggregator are registered under their classes too, so that a constructor asking for
        ''' the class gets the same instance as one asking for the interface.
        ''' </summary>
        Protected Overridable Sub ConfigureContainer()
            Container.RegisterInstance(Of IModuleCatalog)(m_ModuleCatalog)
            Container.RegisterFactory(Of UnityContainer)(Function(c) c)
            Dim aggregator As New EventAggregator()
            Container.RegisterInstance(Of IEventAggregator)(aggregator)
            Container.RegisterInstance(aggregator)
            Container.RegisterSingleton(Of IRegionManager, RegionManager)()
            Container.RegisterSingleton(Of IRegionViewRegistry, RegionViewRegistry)()
            Container.RegisterSingleton(Of IRegionBehaviorFactory, RegionBehaviorFactory)()
            Container.RegisterSingleton(Of RegionAdapterMappings)()
        End Sub

        Protected Overridable Function ConfigureRegionAdapterMappings() As RegionAdapterMappings
            Dim mappings As RegionAdapterMappings = Container.Resolve(Of RegionAdapterMappings)()
            mappings.RegisterMapping(GetType(ItemsControl), Container.Resolve(Of ItemsControlRegionAdapter)())
            mappings.RegisterMapping(GetType(ContentControl), Container.Resolve(Of ContentControlRegionAdapter)())
            Return mappings
        End Function

        Protected Overridable Function ConfigureDefaultRegionBehaviors() As IRegionBehaviorFactory
            Dim factory As IRegionBehaviorFactory = Container.Resolve(Of IRegionBehaviorFactory)()
            factory.AddIfMissing(RegionManagerRegistrationBehavior.BehaviorKey, GetType(RegionManagerRegistrationBehavior))
            Return factory
        End Function

        Protected MustOverride Function CreateShell() As DependencyObject

        Protected Overridable Sub InitializeModules()
            m_ModuleCatalog.Initialize()
            For Each info As ModuleInfo In m_ModuleCatalog.Modules.Where(Function(m) m.InitializationMode = InitializationMode.WhenAvailable)
                Dim moduleType As Type = Type.GetType(info.ModuleType, AddressOf FindAssembly, Nothing, True)
                DirectCast(Container.Resolve(moduleType), IModule).Initialize()
            Next
        End Sub

        ''' <summary>
        ''' An assembly already loaded (a module assembly loaded from its folder, too) before one that
        ''' the runtime looks for.
        ''' </summary>
        Private Shared Function FindAssembly(name As AssemblyName) As Assembly
            Return If(AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.FullName = name.FullName), Assembly.Load(name))
        End Function
    End Class

    Public Module UnityContainerHelper
        ''' <summary>
        ''' The resolved instance, or Nothing when the container can't resolve T.
        ''' </summary>
        <Extension>
        Public Function TryResolve(Of T)(container As IUnityContainer) As T
            Try
                Return container.Resolve(Of T)()
            Catch ex As ResolutionFailedException
                Return Nothing
            End Try
        End Function
    End Module

End Namespace

' Boots one application space with Prism on a Unity container. The constructor stores the data
' source, plug-in manager, app space and a XAML string for the child control, and the
' UnityBootstrapper base then calls the overrides in its own order. CreateContainer hands the new
' container to the app space. ConfigureContainer registers the shared services and the region
' manager, and CreateModuleCatalog loads modules from a folder. CreateShell parses the XAML into a
' UserControl, fills its placeholders with UI parts and resolves an AppSpacePresenter whose view
' becomes the shell. Region-added notifications from a behavior are passed on through the
' RegionAdded event.
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.UnityExtensions
Imports System.Windows
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Regions.Behaviors

Public Class AppSpaceBootStrapper
    Inherits UnityBootstrapper

#Region " Constructors "


    ''' <summary>
    ''' ChildControlContent is the XAML text of the child control; an empty string makes CreateShell
    ''' use a blank UserControl instead.
    ''' </summary>
    Sub New(ByVal ds As ISHDataSource, ByVal pm As ISH.PlugInLib.PlugInManager, ByVal appSpace As ApplicationSpace, _
            ByVal ChildControlContent As String)
        MyBase.New()

        m_ds = ds
        m_AppSpace = appSpace
        m_ChildControlContent = ChildControlContent
        m_PluginManager = pm

    End Sub


#End Region


#Region " Private Member "

    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace
    ''' <summary>
    ''' Filled by Infrastructure.ReplacePlaceholdersByUIParts in CreateShell and registered in the
    ''' container under the name "UIParts".
    ''' </summary>
    Private m_UIParts As List(Of System.Windows.Controls.UserControl)
    Private m_ChildControlContent As String
    Private m_PluginManager As ISH.PlugInLib.PlugInManager
    Public Event RegionAdded As EventHandler(Of RegionAddedEventArgs)
    ''' <summary>
    ''' Created in ConfigureContainer; its RegionAdded event is relayed through this class's
    ''' RegionAdded event.
    ''' </summary>
    Private m_NotifyForRegionAdded As NotifyForAddedRegionsBehavior
    Private m_RegionManager As IRegionManager
    Private m_ModuleCatalog As IModuleCatalog
    ''' <summary>
    ''' Stays Nothing until the bootstrapper run reaches CreateShell; ShellView exposes it.
    ''' </summary>
    Private m_ShellView As DependencyObject
#End Region

#Region " BootStrapper Methods "

    Protected Overrides Function CreateModuleCatalog() As IModuleCatalog
        ' The catalog is built once and reused on later calls. Without a "TORRANORModules" folder next
        ' to the executable, an empty catalog is used so startup still succeeds with no plug-ins.
        If m_ModuleCatalog Is Nothing Then
            Dim moduleCatalogPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORRANORModules")
            If IO.Directory.Exists(moduleCatalogPath) Then
                m_ModuleCatalog = New SharedDirectoryModuleCatalog()
                CType(m_ModuleCatalog, SharedDirectoryModuleCatalog).ModulePath = moduleCatalogPath
                CType(m_ModuleCatalog, SharedDirectoryModuleCatalog).Load()
            Else
                m_ModuleCatalog = New ModuleCatalog()
            End If
        End If
        Return m_ModuleCatalog
    End Function

    Protected Overrides Sub ConfigureContainer()
        MyBase.ConfigureContainer()

        'Prepare Unity Dependency Injection
        Container.RegisterInstance(m_ds)
        Container.RegisterInstance(Me)
        Container.RegisterType(Of IRegionManagerAccessor, TORRANORRegionManagerRegionAccessor)()
        ' One region manager instance is registered under both IRegionManager and its concrete
        ' type, so either request resolves to the same object.
        m_RegionManager = New TORRANORRegionManager(m_AppSpace)
        Container.RegisterInstance(m_RegionManager)
        Container.RegisterInstance(CType(m_RegionManager, TORRANORRegionManager))
        Container.RegisterInstance(Of ISH.PlugInLib.PlugInManager)(m_PluginManager)

        ' IAppSpaceView resolves to the app space's TemplateType, so each space gets its own
        ' layout view type.
        Container.RegisterType(GetType(IAppSpaceView), m_AppSpace.TemplateType)
        ' Registering this instance means resolving NotifyForAddedRegionsBehavior, as the default
        ' region behaviors do, returns the object whose RegionAdded is handled below; the
        ' ApplicationSpace registered next is the entry from Infrastructure.AppSpaces, not the
        ' constructor argument.
        m_NotifyForRegionAdded = New NotifyForAddedRegionsBehavior(m_RegionManager, m_AppSpace.Id)
        Container.RegisterInstance(m_NotifyForRegionAdded)
        Container.RegisterType(Of DelayedRegionCreationBehavior, TORRANORDelayedRegionCreationBehavior)()
        'Register Instance of ApplicationSpace
        Container.RegisterInstance(Of ApplicationSpace)(Infrastructure.AppSpaces(m_AppSpace.Id))

        AddHandler m_NotifyForRegionAdded.RegionAdded, AddressOf OnRegionAdded
    End Sub


    Protected Overrides Function CreateContainer() As Unity.IUnityContainer
        ' The container is stored on the app space so code holding the app space can resolve from
        ' this space's container.
        m_AppSpace.UnityContainer = CType(MyBase.CreateContainer(), UnityContainer)
        Return m_AppSpace.UnityContainer
    End Function

    Protected Overrides Function CreateShell() As System.Windows.DependencyObject
        'Der ChildContol Xaml String gerede lesen (einlesen)
        'Daraus einen ChildControl erzeugen, welches in den Presenter gegeben wird und dort eingehängt werden kann

        Dim childControl As System.Windows.Controls.UserControl
        If m_ChildControlContent <> String.Empty Then
            'Replace TORRANOR.Core.Presentation --> Microsoft.Practices...
            Tools.FixPrismNamespaces(m_ChildControlContent)

            ' The XAML is encoded as UTF-8 for XamlReader.Load; its root element must be a
            ' UserControl, or the CType cast throws.
            Dim memStream As New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(m_ChildControlContent))
            childControl = CType(System.Windows.Markup.XamlReader.Load(memStream), System.Windows.Controls.UserControl)
            memStream.Close()
            memStream.Dispose()
        Else
            childControl = New System.Windows.Controls.UserControl()
        End If
        ' The core's styles of the layout's elements; the shell takes the child's merged dictionaries over.
        childControl.Resources.MergedDictionaries.Add(New System.Windows.ResourceDictionary With {.Source = New Uri("/TORRANOR.Framework.Core;component/Ressources/Styles.xaml", UriKind.Relative)})
        ' Name and Tag come from the space entry in Infrastructure.AppSpaces, looked up by the
        ' constructor argument's Id.
        Dim appSpace As ApplicationSpace = Infrastructure.AppSpaces(m_AppSpace.Id)
        Container.RegisterInstance(GetType(ApplicationSpace), String.Empty, appSpace)
        childControl.Name = appSpace.ComponentName
        childControl.Tag = appSpace.TabName

        m_UIParts = New List(Of System.Windows.Controls.UserControl)
        Infrastructure.ReplacePlaceholdersByUIParts(m_ds, childControl, m_UIParts, Container)

        'Register childControls and UIParts
        Container.RegisterInstance(m_UIParts.GetType, "UIParts", m_UIParts)
        Container.RegisterInstance(childControl.GetType, "ChildControl", childControl)

        ' Resolved after the named "UIParts" and "ChildControl" registrations, so those are
        ' already in the container when the presenter is built.
        Dim presenter As AppSpacePresenter = Container.Resolve(Of AppSpacePresenter)()
        Container.RegisterInstance(presenter.GetType, presenter)
        m_ShellView = presenter.View
        ' Attaching the manager to the view makes regions declared in the view's XAML register
        ' with this space's region manager.
        RegionManager.SetRegionManager(presenter.View, m_RegionManager)

        Return presenter.View

    End Function

    Protected Overrides Function ConfigureDefaultRegionBehaviors() As IRegionBehaviorFactory
        Dim factory As IRegionBehaviorFactory = MyBase.ConfigureDefaultRegionBehaviors()
        ' AddIfMissing leaves any behavior already registered under this key in place.
        factory.AddIfMissing("NotifyForAddedRegions", GetType(NotifyForAddedRegionsBehavior))
        Return factory
    End Function

    Protected Overrides Function ConfigureRegionAdapterMappings() As RegionAdapterMappings
        Dim mappings As RegionAdapterMappings = MyBase.ConfigureRegionAdapterMappings()
        ' Context menu regions keep their items in a SortableRegion, so modules can insert entries
        ' at a position.
        mappings.RegisterMapping(GetType(System.Windows.Controls.ContextMenu), Container.Resolve(Of ItemsControlRegionAdapterSortable)())
        Return mappings
    End Function

    Public ReadOnly Property ShellView As System.Windows.DependencyObject
        Get
            Return m_ShellView
        End Get
    End Property
#End Region

#Region " Events "

    ''' <summary>
    ''' Passes on the behavior's original sender and arguments unchanged.
    ''' </summary>
    Private Sub OnRegionAdded(ByVal sender As Object, ByVal e As RegionAddedEventArgs)
        RaiseEvent RegionAdded(sender, e)
    End Sub

#End Region

End Class

' Stand-in for Prism 4 (Microsoft.Practices.Prism.Regions): not the real library, only what TORRANOR's files call.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Regions.Behaviors
Imports Unity

Namespace Global.Microsoft.Practices.Prism.Regions

    Public Interface IRegionManager
        ReadOnly Property Regions As RegionCollection
        Function CreateRegionManager() As IRegionManager
    End Interface

    ''' <summary>
    ''' Holds the regions of one scope. A control that carries the attached RegionName becomes a
    ''' region once it is loaded, or earlier when the regions are updated and a manager is found on it
    ''' or above it; the attached RegionManager names the manager that the regions below an element
    ''' register with, and setting it updates the regions.
    ''' </summary>
    Public Class RegionManager
        Implements IRegionManager

        Private ReadOnly m_Regions As RegionCollection

        Public Sub New()
            m_Regions = New RegionCollection(Me)
        End Sub

        Public ReadOnly Property Regions As RegionCollection Implements IRegionManager.Regions
            Get
                Return m_Regions
            End Get
        End Property

        Public Function CreateRegionManager() As IRegionManager Implements IRegionManager.CreateRegionManager
            Return New RegionManager()
        End Function

        Public Shared ReadOnly RegionNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("RegionName", GetType(String), GetType(RegionManager), New PropertyMetadata(AddressOf OnSetRegionNameCallback))

        Public Shared Sub SetRegionName(regionTarget As DependencyObject, regionName As String)
            regionTarget.SetValue(RegionNameProperty, regionName)
        End Sub

        Public Shared Function GetRegionName(regionTarget As DependencyObject) As String
            Return CStr(regionTarget.GetValue(RegionNameProperty))
        End Function

        Public Shared ReadOnly RegionManagerProperty As DependencyProperty = DependencyProperty.RegisterAttached("RegionManager", GetType(IRegionManager), GetType(RegionManager), New PropertyMetadata(AddressOf OnSetRegionManagerCallback))

        Public Shared Sub SetRegionManager(target As DependencyObject, value As IRegionManager)
            target.SetValue(RegionManagerProperty, value)
        End Sub

        Public Shared Function GetRegionManager(target As DependencyObject) As IRegionManager
            Return CType(target.GetValue(RegionManagerProperty), IRegionManager)
        End Function

        ''' <summary>
        ''' Raised by UpdateRegions: controls waiting to become regions, and regions waiting for a
        ''' manager, try again.
        ''' </summary>
        Public Shared Event UpdatingRegions As EventHandler

        Public Shared Sub UpdateRegions()
            RaiseEvent UpdatingRegions(Nothing, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The region creation behavior comes from the container of the last bootstrapper that ran;
        ''' without one there are no adapters, and the control stays a plain control.
        ''' </summary>
        Private Shared Sub OnSetRegionNameCallback(element As DependencyObject, args As DependencyPropertyChangedEventArgs)
            Dim container As IUnityContainer = UnityExtensions.UnityBootstrapper.CurrentContainer
            If container Is Nothing OrElse DesignerProperties.GetIsInDesignMode(element) Then Return
            Dim behavior As DelayedRegionCreationBehavior = container.Resolve(Of DelayedRegionCreationBehavior)()
            behavior.TargetElement = element
            behavior.Attach()
        End Sub

        Private Shared Sub OnSetRegionManagerCallback(element As DependencyObject, args As DependencyPropertyChangedEventArgs)
            If args.NewValue IsNot Nothing Then UpdateRegions()
        End Sub

        ''' <summary>
        ''' The manager on the element or on the nearest element above it, logical parent first.
        ''' </summary>
        Friend Shared Function FindRegionManager(accessor As IRegionManagerAccessor, element As DependencyObject) As IRegionManager
            Do While element IsNot Nothing
                Dim manager As IRegionManager = accessor.GetRegionManager(element)
                If manager IsNot Nothing Then Return manager
                Dim parent As DependencyObject = LogicalTreeHelper.GetParent(element)
                If parent Is Nothing AndAlso TypeOf element Is Visual Then parent = VisualTreeHelper.GetParent(element)
                element = parent
            Loop
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The regions of one manager, each under a name of its own. Enumerating walks a copy, so a
    ''' region may be added or removed meanwhile.
    ''' </summary>
    Public Class RegionCollection
        Implements IEnumerable(Of IRegion)

        Private ReadOnly m_Manager As IRegionManager
        Private ReadOnly m_Regions As New List(Of IRegion)

        Friend Sub New(manager As IRegionManager)
            m_Manager = manager
        End Sub

        Public Sub Add(region As IRegion)
            If ContainsRegionWithName(region.Name) Then Throw New ArgumentException("A region named " & region.Name & " is already registered.")
            m_Regions.Add(region)
            region.RegionManager = m_Manager
        End Sub

        Public Function Remove(regionName As String) As Boolean
            Return m_Regions.RemoveAll(Function(r) r.Name = regionName) > 0
        End Function

        Public Function ContainsRegionWithName(regionName As String) As Boolean
            Return m_Regions.Any(Function(r) r.Name = regionName)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of IRegion) Implements IEnumerable(Of IRegion).GetEnumerator
            Return m_Regions.ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Interface IRegion
        Inherits INotifyPropertyChanged
        ReadOnly Property Views As IViewsCollection
        Property Name As String
        Property Context As Object
        Property RegionManager As IRegionManager
        ReadOnly Property Behaviors As RegionBehaviorCollection
        Function Add(view As Object) As IRegionManager
        Function Add(view As Object, viewName As String) As IRegionManager
        Function Add(view As Object, viewName As String, createRegionManagerScope As Boolean) As IRegionManager
        Sub Remove(view As Object)
    End Interface

    ''' <summary>
    ''' A region whose views are the items of its metadata collection, in the order they were added.
    ''' A new Context is reported through PropertyChanged.
    ''' </summary>
    Public Class Region
        Implements IRegion

        Private ReadOnly m_Items As New ObservableCollection(Of ItemMetadata)
        Private ReadOnly m_Behaviors As RegionBehaviorCollection
        Private m_Views As IViewsCollection

        Public Sub New()
            m_Behaviors = New RegionBehaviorCollection(Me)
        End Sub

        Private m_Context As Object

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Name As String Implements IRegion.Name

        Public Property Context As Object Implements IRegion.Context
            Get
                Return m_Context
            End Get
            Set(value As Object)
                m_Context = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Context"))
            End Set
        End Property

        Public Property RegionManager As IRegionManager Implements IRegion.RegionManager

        Public ReadOnly Property Behaviors As RegionBehaviorCollection Implements IRegion.Behaviors
            Get
                Return m_Behaviors
            End Get
        End Property

        Protected Overridable ReadOnly Property ItemMetadataCollection As ObservableCollection(Of ItemMetadata)
            Get
                Return m_Items
            End Get
        End Property

        Public Overridable ReadOnly Property Views As IViewsCollection Implements IRegion.Views
            Get
                If m_Views Is Nothing Then m_Views = New ViewsCollection(ItemMetadataCollection)
                Return m_Views
            End Get
        End Property

        Public Function Add(view As Object) As IRegionManager Implements IRegion.Add
            Return Add(view, Nothing, False)
        End Function

        Public Function Add(view As Object, viewName As String) As IRegionManager Implements IRegion.Add
            Return Add(view, viewName, False)
        End Function

        ''' <summary>
        ''' With createRegionManagerScope the view gets a new manager of its own, which is returned;
        ''' otherwise the region's manager is returned.
        ''' </summary>
        Public Overridable Function Add(view As Object, viewName As String, createRegionManagerScope As Boolean) As IRegionManager Implements IRegion.Add
            If view Is Nothing Then Throw New ArgumentNullException("view")
            If Views.Contains(view) Then Throw New InvalidOperationException("The view is already in region " & Name & ".")
            Dim manager As IRegionManager = RegionManager
            If createRegionManagerScope Then
                manager = RegionManager.CreateRegionManager()
                If TypeOf view Is DependencyObject Then Global.Microsoft.Practices.Prism.Regions.RegionManager.SetRegionManager(DirectCast(view, DependencyObject), manager)
            End If
            ItemMetadataCollection.Add(New ItemMetadata(view) With {.Name = viewName})
            Return manager
        End Function

        Public Overridable Sub Remove(view As Object) Implements IRegion.Remove
            Dim item As ItemMetadata = ItemMetadataCollection.FirstOrDefault(Function(m) m.Item Is view)
            If item Is Nothing Then Throw New ArgumentException("The view is not in region " & Name & ".")
            ItemMetadataCollection.Remove(item)
        End Sub
    End Class

    Public Class ItemMetadata
        Public Sub New(item As Object)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As Object
        Public Property Name As String
    End Class

    Public Interface IViewsCollection
        Inherits IEnumerable(Of Object), INotifyCollectionChanged
        Function Contains(value As Object) As Boolean
    End Interface

    ''' <summary>
    ''' The items of a region's metadata collection; its changes are reported with the views.
    ''' </summary>
    Friend Class ViewsCollection
        Implements IViewsCollection

        Private ReadOnly m_Items As ObservableCollection(Of ItemMetadata)

        Public Sub New(items As ObservableCollection(Of ItemMetadata))
            m_Items = items
            AddHandler m_Items.CollectionChanged, AddressOf OnItemsChanged
        End Sub

        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

        Public Function Contains(value As Object) As Boolean Implements IViewsCollection.Contains
            Return m_Items.Any(Function(m) m.Item Is value)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Object) Implements IEnumerable(Of Object).GetEnumerator
            Return m_Items.Select(Function(m) m.Item).ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private Sub OnItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(e.Action, ViewsOf(e.NewItems), e.NewStartingIndex))
                Case NotifyCollectionChangedAction.Remove
                    RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(e.Action, ViewsOf(e.OldItems), e.OldStartingIndex))
                Case Else
                    RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
            End Select
        End Sub

        Private Shared Function ViewsOf(items As IList) As IList
            Return items.Cast(Of ItemMetadata)().Select(Function(m) m.Item).ToList()
        End Function
    End Class

    ''' <summary>
    ''' The behaviors of one region by key; adding one gives it the region and attaches it.
    ''' </summary>
    Public Class RegionBehaviorCollection
        Private ReadOnly m_Region As IRegion
        Private ReadOnly m_Behaviors As New Dictionary(Of String, IRegionBehavior)

        Friend Sub New(region As IRegion)
            m_Region = region
        End Sub

        Public Sub Add(key As String, regionBehavior As IRegionBehavior)
            m_Behaviors.Add(key, regionBehavior)
            regionBehavior.Region = m_Region
            regionBehavior.Attach()
        End Sub

        Public Function ContainsKey(key As String) As Boolean
            Return m_Behaviors.ContainsKey(key)
        End Function
    End Class

    Public Interface IRegionBehavior
        Property Region As IRegion
        Sub Attach()
    End Interface

    ''' <summary>
    ''' The behaviors every new region gets, by key in the order they were added.
    ''' </summary>
    Public Interface IRegionBehaviorFactory
        Inherits IEnumerable(Of String)
        Sub AddIfMissing(behaviorKey As String, behaviorType As Type)
        Function CreateFromKey(key As String) As IRegionBehavior
    End Interface

    ''' <summary>
    ''' Creates each behavior through the container, so a behavior registered as an instance is
    ''' shared by all regions.
    ''' </summary>
    Public Class RegionBehaviorFactory
        Implements IRegionBehaviorFactory

        Private ReadOnly m_Container As IUnityContainer
        Private ReadOnly m_Types As New List(Of KeyValuePair(Of String, Type))

        Public Sub New(container As IUnityContainer)
            m_Container = container
        End Sub

        Public Sub AddIfMissing(behaviorKey As String, behaviorType As Type) Implements IRegionBehaviorFactory.AddIfMissing
            If Not m_Types.Any(Function(p) p.Key = behaviorKey) Then m_Types.Add(New KeyValuePair(Of String, Type)(behaviorKey, behaviorType))
        End Sub

        Public Function CreateFromKey(key As String) As IRegionBehavior Implements IRegionBehaviorFactory.CreateFromKey
            Return DirectCast(m_Container.Resolve(m_Types.First(Function(p) p.Key = key).Value), IRegionBehavior)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            Return m_Types.Select(Function(p) p.Key).ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Views that the modules register for regions; the modules place their views themselves.
    ''' </summary>
    Public Interface IRegionViewRegistry
    End Interface

    Public Class RegionViewRegistry
        Implements IRegionViewRegistry
    End Class

    ''' <summary>
    ''' How a behavior reads the attached region properties of an element.
    ''' </summary>
    Public Interface IRegionManagerAccessor
        Event UpdatingRegions As EventHandler
        Function GetRegionName(element As DependencyObject) As String
        Function GetRegionManager(element As DependencyObject) As IRegionManager
    End Interface

    ''' <summary>
    ''' Reads RegionManager's attached properties and passes on its UpdatingRegions.
    ''' </summary>
    Friend Class RegionManagerAccessor
        Implements IRegionManagerAccessor

        Public Shared ReadOnly Attached As New RegionManagerAccessor()

        Public Custom Event UpdatingRegions As EventHandler Implements IRegionManagerAccessor.UpdatingRegions
            AddHandler(value As EventHandler)
                AddHandler RegionManager.UpdatingRegions, value
            End AddHandler
            RemoveHandler(value As EventHandler)
                RemoveHandler RegionManager.UpdatingRegions, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
                RegionManager.UpdateRegions()
            End RaiseEvent
        End Event

        Public Function GetRegionName(element As DependencyObject) As String Implements IRegionManagerAccessor.GetRegionName
            Return RegionManager.GetRegionName(element)
        End Function

        Public Function GetRegionManager(element As DependencyObject) As IRegionManager Implements IRegionManagerAccessor.GetRegionManager
            Return RegionManager.GetRegionManager(element)
        End Function
    End Class

    ''' <summary>
    ''' Which adapter turns a control into a region: the one registered for its type or for the
    ''' nearest base type. Registering a type again replaces its adapter.
    ''' </summary>
    Public Class RegionAdapterMappings
        Private ReadOnly m_Mappings As New Dictionary(Of Type, IRegionAdapter)

        Public Sub RegisterMapping(controlType As Type, adapter As IRegionAdapter)
            m_Mappings(controlType) = adapter
        End Sub

        Public Function GetMapping(controlType As Type) As IRegionAdapter
            Dim current As Type = controlType
            Do While current IsNot Nothing
                If m_Mappings.ContainsKey(current) Then Return m_Mappings(current)
                current = current.BaseType
            Loop
            Throw New KeyNotFoundException("No region adapter is registered for " & controlType.FullName & ".")
        End Function
    End Class

    Public Interface IRegionAdapter
        Function Initialize(regionTarget As Object, regionName As String) As IRegion
    End Interface

    ''' <summary>
    ''' Makes the region, names it, joins it to the control and attaches the factory's behaviors.
    ''' </summary>
    Public MustInherit Class RegionAdapterBase(Of T As Class)
        Implements IRegionAdapter

        Protected Sub New(regionBehaviorFactory As IRegionBehaviorFactory)
            Me.RegionBehaviorFactory = regionBehaviorFactory
        End Sub

        Public ReadOnly Property RegionBehaviorFactory As IRegionBehaviorFactory

        Public Function Initialize(regionTarget As Object, regionName As String) As IRegion Implements IRegionAdapter.Initialize
            Dim target As T = DirectCast(regionTarget, T)
            Dim region As IRegion = CreateRegion()
            region.Name = regionName
            Adapt(region, target)
            AttachDefaultBehaviors(region, target)
            Return region
        End Function

        Protected MustOverride Sub Adapt(region As IRegion, regionTarget As T)

        Protected MustOverride Function CreateRegion() As IRegion

        Protected Overridable Sub AttachDefaultBehaviors(region As IRegion, regionTarget As T)
            For Each behaviorKey As String In RegionBehaviorFactory
                If Not region.Behaviors.ContainsKey(behaviorKey) Then
                    Dim behavior As IRegionBehavior = RegionBehaviorFactory.CreateFromKey(behaviorKey)
                    Dim hostAware As IHostAwareRegionBehavior = TryCast(behavior, IHostAwareRegionBehavior)
                    If hostAware IsNot Nothing Then hostAware.HostControl = TryCast(regionTarget, DependencyObject)
                    region.Behaviors.Add(behaviorKey, behavior)
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The control shows the region's views as its items; items written in the control become the
    ''' region's first views.
    ''' </summary>
    Public Class ItemsControlRegionAdapter
        Inherits RegionAdapterBase(Of ItemsControl)

        Public Sub New(regionBehaviorFactory As IRegionBehaviorFactory)
            MyBase.New(regionBehaviorFactory)
        End Sub

        Protected Overrides Sub Adapt(region As IRegion, regionTarget As ItemsControl)
            If regionTarget.ItemsSource Is Nothing Then
                Dim items As List(Of Object) = regionTarget.Items.Cast(Of Object)().ToList()
                regionTarget.Items.Clear()
                For Each item As Object In items
                    region.Add(item)
                Next
            End If
            regionTarget.ItemsSource = region.Views
        End Sub

        Protected Overrides Function CreateRegion() As IRegion
            Return New Region()
        End Function
    End Class

    ''' <summary>
    ''' The control shows the region's first view as its content.
    ''' </summary>
    Public Class ContentControlRegionAdapter
        Inherits RegionAdapterBase(Of ContentControl)

        Public Sub New(regionBehaviorFactory As IRegionBehaviorFactory)
            MyBase.New(regionBehaviorFactory)
        End Sub

        Protected Overrides Sub Adapt(region As IRegion, regionTarget As ContentControl)
            AddHandler region.Views.CollectionChanged, Sub(sender, e) regionTarget.Content = region.Views.FirstOrDefault()
        End Sub

        Protected Overrides Function CreateRegion() As IRegion
            Return New Region()
        End Function
    End Class

End Namespace

' Extends Prism's RegionManager to place views resolved from Unity into regions and to reuse them.
' Views are cached per view type (the Static methods) or per region name. Each kind has a separate
' cache for template regions, picked by the IsTemplateRegion flag of the manager that owns the
' event's region, not by this instance's flag. A cached view hosted by a ContentControl is
' detached before it is added again. A view model of the requested type is then resolved and wired
' unless the view already carries one. The Find helpers walk up logical parents, then visual
' parents, to read Prism's attached values.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Imports System.ComponentModel
Public Class TORRANORRegionManager
    Inherits RegionManager

    Private _AppSpace As ApplicationSpace
    Private _IsTemplateRegion As Boolean

    ''' <summary>
    ''' Cache for non-template regions holding one instance per view type across all regions, filled
    ''' by AddControlToRegionStatic.
    ''' </summary>
    Private m_RegionControls As New Dictionary(Of Type, Object)
    ''' <summary>
    ''' Cache for non-template regions keyed by region name, filled by AddControlToRegion. Because
    ''' the key is the name, the type argument only matters on the first call for that name.
    ''' </summary>
    Private m_RegionControlsMulti As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Template-region counterparts of the two caches above. Only these are detached by
    ''' ResetParentsFromTemplateControls.
    ''' </summary>
    Private m_RegionControlsTemplate As New Dictionary(Of Type, Object)
    Private m_RegionControlsMultiTemplate As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Returns the first region manager attached to hostcontrol or to an ancestor, taking the
    ''' logical parent and falling back to the visual parent at each step. For a view inside a
    ''' ContentControl inside a Window that holds the manager, it reads the view, then the
    ''' ContentControl, then the Window. Returns Nothing if no ancestor has one; hostcontrol itself
    ''' must not be Nothing.
    ''' </summary>
    Public Shared Function FindRegionManager(hostcontrol As DependencyObject) As IRegionManager
        Dim targetElement As DependencyObject = hostcontrol
        Dim regionmanager As IRegionManager

        Do
            regionmanager = CType(targetElement.GetValue(Microsoft.Practices.Prism.Regions.RegionManager.RegionManagerProperty), IRegionManager)
            Dim parent As DependencyObject = LogicalTreeHelper.GetParent(targetElement)
            If parent Is Nothing Then parent = (VisualTreeHelper.GetParent(targetElement))
            targetElement = parent
        Loop While regionmanager Is Nothing AndAlso Not targetElement Is Nothing
        Return regionmanager
    End Function

    ''' <summary>
    ''' Same upward walk, but for Prism's RegionName attached value; returns Nothing when no element
    ''' up to the root has one.
    ''' </summary>
    Public Shared Function FindRegionName(hostcontrol As DependencyObject) As String
        Dim targetElement As DependencyObject = hostcontrol
        Dim regionName As String

        Do
            regionName = CStr(targetElement.GetValue(Microsoft.Practices.Prism.Regions.RegionManager.RegionNameProperty))
            Dim parent As DependencyObject = LogicalTreeHelper.GetParent(targetElement)
            If parent Is Nothing Then parent = (VisualTreeHelper.GetParent(targetElement))
            targetElement = parent
        Loop While regionName Is Nothing AndAlso Not targetElement Is Nothing
        Return regionName
    End Function

    Public Shared Sub SetRegionManager(c As DependencyObject, r As IRegionManager)
        RegionManager.SetRegionManager(c, r)
    End Sub

#Region "DP RegionName"

    ''' <summary>
    ''' Attached string property. Unlike RegionConfig2, its accessors do not check the target and
    ''' fail inside GetValue or SetValue when given Nothing.
    ''' </summary>
    Public Shared ReadOnly RegionConfigProperty As DependencyProperty = DependencyProperty.RegisterAttached("RegionConfig", GetType(String), GetType(TORRANORRegionManager), New PropertyMetadata(New PropertyChangedCallback(AddressOf OnSetRegionConfigCallback)))

    Public Shared Sub SetRegionConfig(target As DependencyObject, value As String)
        target.SetValue(RegionConfigProperty, value)
    End Sub

    Public Shared Function GetRegionConfig(target As DependencyObject) As String
        Return CStr(target.GetValue(RegionConfigProperty))
    End Function

    Public Shared Sub OnSetRegionConfigCallback(element As DependencyObject, args As DependencyPropertyChangedEventArgs)
        element.SetValue(args.Property, args.NewValue)
    End Sub
#End Region

#Region "DP RegionName2"

    Public Shared ReadOnly RegionConfig2Property As DependencyProperty = DependencyProperty.RegisterAttached("RegionConfig2", GetType(String), GetType(TORRANORRegionManager), New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnSetRegionConfig2Callback)))

    Public Shared Function GetRegionConfig2(element As DependencyObject) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CStr(element.GetValue(RegionConfig2Property))
    End Function

    Public Shared Sub SetRegionConfig2(element As DependencyObject, value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(RegionConfig2Property, value)
    End Sub

    Public Shared Sub OnSetRegionConfig2Callback(element As DependencyObject, args As DependencyPropertyChangedEventArgs)
        element.SetValue(args.Property, args.NewValue)
    End Sub
#End Region

    Public Property AppSpace As ApplicationSpace
        Get
            Return _AppSpace
        End Get
        Set(value As ApplicationSpace)
            _AppSpace = value
        End Set
    End Property

    Public Property IsTemplateRegion As Boolean
        Get
            Return _IsTemplateRegion
        End Get
        Set(value As Boolean)
            _IsTemplateRegion = value
        End Set
    End Property

    ''' <summary>
    ''' Unity uses this constructor because of InjectionConstructor, so managers built by the
    ''' container start with IsTemplateRegion False.
    ''' </summary>
    <InjectionConstructor>
    Public Sub New(appSpace As ApplicationSpace)
        MyBase.New()
        Me.AppSpace = appSpace
    End Sub

    ''' <summary>
    ''' For building a template manager directly. The flag decides which caches views use and is
    ''' copied into view models.
    ''' </summary>
    Public Sub New(appSpace As ApplicationSpace, isTemplateRegion As Boolean)
        MyBase.New()
        Me.AppSpace = appSpace
        Me.IsTemplateRegion = isTemplateRegion
    End Sub

    ''' <summary>
    ''' Empties all four caches, so the next Add call resolves new instances. Cached controls stay
    ''' under whatever parents they have.
    ''' </summary>
    Public Sub ClearRegionCache()
        m_RegionControls.Clear()
        m_RegionControlsMulti.Clear()
        m_RegionControlsTemplate.Clear()
        m_RegionControlsMultiTemplate.Clear()
    End Sub

    'Diese sub wird verwendet, wenn die appSpace geclosed ist und für die die erneute Verwendung vorbereitet werden soll.
    'Beim erneuten Open, desselben views wird die sub AddControlToRegion aufgerufen.
    'Die Elemente sind sonst noch gleichzeitig Parents und keine weitere Wurzel. In diesem Fall werden sie aber als child angehängt, was laut
    'Fehlermeldung nicht sein darf: 'Specified element is already the logical child of another element. Disconnect it first.'
    Public Sub ResetParentsFromTemplateControls()
        ' Only the template caches are walked, and only entries that are Controls with a logical
        ' parent are touched.
        For Each contr As Object In m_RegionControlsTemplate.Values
            If TypeOf contr Is Control AndAlso Not CType(contr, Control).Parent Is Nothing Then
                RemoveChild(CType(contr, Control).Parent, TryCast(contr, UIElement))
            End If
        Next contr
        For Each contr As Object In m_RegionControlsMultiTemplate.Values
            If TypeOf contr Is Control AndAlso Not CType(contr, Control).Parent Is Nothing Then
                RemoveChild(CType(contr, Control).Parent, TryCast(contr, UIElement))
            End If
        Next contr
    End Sub

    ''' <summary>
    ''' Detaches child from a Panel, Decorator, ContentPresenter or ContentControl parent. With any
    ''' other parent type nothing happens and the child stays attached.
    ''' </summary>
    Private Sub RemoveChild(parent As DependencyObject, child As UIElement)
        Dim panel As Panel = TryCast(parent, Panel)
        If panel IsNot Nothing Then
            panel.Children.Remove(child)
            Return

        End If

        Dim decorator As Decorator = TryCast(parent, Decorator)
        If decorator IsNot Nothing Then
            ' Child and Content are cleared only while they still hold this child, so a host
            ' already showing another view keeps it.
            If decorator.Child Is child Then
                decorator.Child = Nothing
            End If
            Return
        End If

        Dim contentPresenter As ContentPresenter = TryCast(parent, ContentPresenter)
        If contentPresenter IsNot Nothing Then
            If contentPresenter.Content Is child Then
                contentPresenter.Content = Nothing
            End If
            Return
        End If

        Dim contentControl As ContentControl = TryCast(parent, ContentControl)
        If contentControl IsNot Nothing Then
            If contentControl.Content Is child Then
                contentControl.Content = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the single cached instance of T for this kind of region, resolving it from the
    ''' application space's container on first use, and places it in e.Region. e.Region's
    ''' RegionManager must be a TORRANORRegionManager, and T must resolve to a FrameworkElement, or
    ''' the casts throw.
    ''' </summary>
    Public Function AddControlToRegionStatic(Of T)(e As RegionAddedEventArgs, appSpace As ApplicationSpace) As FrameworkElement
        Dim vecCache As Dictionary(Of Type, Object)
        If CType(e.Region.RegionManager, TORRANORRegionManager).IsTemplateRegion Then
            vecCache = Me.m_RegionControlsTemplate
        Else
            vecCache = Me.m_RegionControls
        End If

        Dim Control As Object = Nothing
        If vecCache.ContainsKey(GetType(T)) Then
            Control = vecCache(GetType(T))
        Else
            'ELEMENT NEU ERZEUGEN UND FELD ZUWEISEN
            Control = appSpace.UnityContainer.Resolve(Of T)()
            vecCache.Add(GetType(T), Control)
        End If

        ' Where the control sits decides the step: an unattached view is added directly, a view
        ' hosted by a ContentControl is moved, and any other parent raises an exception.
        Dim parent As DependencyObject = LogicalTreeHelper.GetParent(CType(Control, DependencyObject))
        If parent Is Nothing Then
            e.Region.Add(Control)
        ElseIf TypeOf parent Is ContentControl Then
            ' Example: a view first added to region "Main" is requested for "Side". FindRegionName
            ' on its host returns "Main", which differs, so the view leaves that host and joins
            ' "Side". Requested again for "Main", the names match and nothing changes. A host
            ' without a name counts as different, because VB compares Nothing equal to
            ' String.Empty.
            Dim regionname As String = FindRegionName(parent)
            If regionname = String.Empty OrElse Not regionname = e.Region.Name Then
                If e.Region.Views.Contains(Control) Then e.Region.Remove(Control)
                CType(parent, ContentControl).Content = Nothing
                e.Region.Add(Control)
            End If
        Else
            Throw New Exception("Parent type unknown - " & parent.GetType().FullName)
        End If
        Return CType(Control, FrameworkElement)
    End Function

    Public Function AddControlToRegionStatic(Of TUIElement, TViewModel As ViewModelBase)(e As RegionAddedEventArgs, appSpace As ApplicationSpace) As FrameworkElement
        Dim Control As FrameworkElement = Me.AddControlToRegionStatic(Of TUIElement)(e, appSpace)
        'VM SETZEN
        SetControlViewModel(Of TViewModel)(Control, e, appSpace)
        Return Control
    End Function

    ''' <summary>
    ''' Adds the view only if at least one named command can execute now. An empty or Nothing list,
    ''' or no executable command, returns Nothing and leaves the region untouched. With "Save" and
    ''' "Print" where only "Print" can execute, the view is added.
    ''' </summary>
    Public Function AddControlToRegionStatic(Of TUIElement, TViewModel As ViewModelBase)(e As RegionAddedEventArgs, appSpace As ApplicationSpace, ParamArray dependsOnCommands() As String) As FrameworkElement
        Dim canExec As Boolean = False
        If Not dependsOnCommands Is Nothing AndAlso dependsOnCommands.Length > 0 Then
            For Each key As String In dependsOnCommands
                If appSpace.CanCommandExecute(key, Nothing) Then
                    canExec = True
                    Exit For
                End If
            Next key
        End If
        If canExec Then
            Dim Control As FrameworkElement = Me.AddControlToRegionStatic(Of TUIElement)(e, appSpace)
            'VM SETZEN
            SetControlViewModel(Of TViewModel)(Control, e, appSpace)
            Return Control
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Keeps one instance per region name. Unlike the Static variant, the view is always removed
    ''' and added again, even when it is already in this region.
    ''' </summary>
    Public Function AddControlToRegion(Of T)(e As RegionAddedEventArgs, appSpace As ApplicationSpace) As FrameworkElement
        Dim vecCache As Dictionary(Of String, Object)
        If CType(e.Region.RegionManager, TORRANORRegionManager).IsTemplateRegion Then
            vecCache = Me.m_RegionControlsMultiTemplate
        Else
            vecCache = Me.m_RegionControlsMulti
        End If

        Dim Control As Object = Nothing
        If vecCache.ContainsKey(e.Region.Name) Then
            'ELEMENT EXISTIERT, AUS SPEICHER ZUWEISEN
            Control = vecCache(e.Region.Name)
        Else
            'ELEMENT NEU ERZEUGEN UND FELD ZUWEISEN
            Control = appSpace.UnityContainer.Resolve(Of T)()
            vecCache.Add(e.Region.Name, Control)
        End If

        Dim parent As DependencyObject = LogicalTreeHelper.GetParent(CType(Control, DependencyObject))
        If e.Region.Views.Contains(Control) Then e.Region.Remove(Control)
        If parent Is Nothing Then
            e.Region.Add(Control)
        ElseIf TypeOf parent Is ContentControl Then
            ' The old ContentControl host is cleared even when it belongs to this same region.
            CType(parent, ContentControl).Content = Nothing
            e.Region.Add(Control)
        Else
            Throw New Exception("Parent type unknown - " & parent.GetType().FullName)
        End If
        Return CType(Control, FrameworkElement)
    End Function

    Public Function AddControlToRegion(Of TUIElement, TViewModel As ViewModelBase)(e As RegionAddedEventArgs, appSpace As ApplicationSpace) As FrameworkElement
        Dim Control As FrameworkElement = Me.AddControlToRegion(Of TUIElement)(e, appSpace)
        'VM SETZEN
        SetControlViewModel(Of TViewModel)(Control, e, appSpace)
        Return Control
    End Function

    Public Function AddControlToRegion(Of TUIElement, TViewModel As ViewModelBase)(e As RegionAddedEventArgs, appSpace As ApplicationSpace, ParamArray dependsOnCommands() As String) As FrameworkElement
        Dim canExec As Boolean = False
        If Not dependsOnCommands Is Nothing AndAlso dependsOnCommands.Length > 0 Then
            For Each key As String In dependsOnCommands
                If appSpace.CanCommandExecute(key, Nothing) Then
                    canExec = True
                    Exit For
                End If
            Next key
        End If
        If canExec Then
            Dim Control As FrameworkElement = Me.AddControlToRegion(Of TUIElement)(e, appSpace)
            'VM SETZEN
            SetControlViewModel(Of TViewModel)(Control, e, appSpace)
            Return Control
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A missing DataContext, or one of another type, is replaced by a new TViewModel wired to this
    ''' view and region. An existing TViewModel, such as one on a cached view placed again, only
    ''' gets its Region updated and keeps its earlier View and IsTemplateRegion.
    ''' </summary>
    Private Shared Sub SetControlViewModel(Of TViewModel As ViewModelBase)(Control As FrameworkElement, e As RegionAddedEventArgs, appSpace As ApplicationSpace)
        If Control.DataContext Is Nothing OrElse Not TypeOf Control.DataContext Is TViewModel Then
            'VM SETZEN
            Control.DataContext = appSpace.UnityContainer.Resolve(Of TViewModel)()
            WireViewModelBase(Control, DirectCast(Control.DataContext, ViewModelBase), e)
        ElseIf Not Control.DataContext Is Nothing Then
            'CONTROL HAT SCHON EINEN VM AUS DEM DESIGNER MITGEBRACHT
            SetViewModelBaseRegion(DirectCast(Control.DataContext, ViewModelBase), e)
        End If
    End Sub

    Private Shared Sub WireViewModelBase(view As DependencyObject, viewModel As ViewModelBase, e As RegionAddedEventArgs)
        viewModel.View = view
        ' The flag comes from the region's own manager, so view models in template regions get
        ' True even when this manager is not a template manager.
        viewModel.IsTemplateRegion = CType(e.Region.RegionManager, TORRANORRegionManager).IsTemplateRegion
        SetViewModelBaseRegion(viewModel, e)
    End Sub

    Private Shared Sub SetViewModelBaseRegion(viewModel As ViewModelBase, e As RegionAddedEventArgs)
        viewModel.Region = e.Region
    End Sub

    ''' <summary>
    ''' Sets only IsTemplateRegion on the resolved view model; View and Region are left as the
    ''' container created them.
    ''' </summary>
    Public Shared Function ResolveViewModel(Of T As ViewModelBase)(e As RegionAddedEventArgs, appSpace As ApplicationSpace) As T
        Dim viewModel As T
        viewModel = appSpace.UnityContainer.Resolve(Of T)()
        viewModel.IsTemplateRegion = CType(e.Region.RegionManager, TORRANORRegionManager).IsTemplateRegion
        Return viewModel
    End Function

End Class

' Base view model for Prism regions that turns application commands and object-tree selections
' into a shared selection record and follows the region's context. The constructor subscribes to
' the command-executed and tree-selection events through the event aggregator, then replays the
' application's command history so that a view model created after a command still reacts to it.
' Commands and tree selections both flow into CreateSelectionInfo, which rebuilds
' ElementSelectionInfo from the latest entries of each. Setting Region and View hooks the region
' context and the view's attached RegionContext value, and Dispose undoes the event subscriptions
' and the view hooks.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows
Imports Microsoft.Practices.Prism.Regions
Imports TORRANOR.Framework.Core.Events

Imports RKVView.BLL
Imports Microsoft.Practices.Unity
Imports ISH.ISHObjects
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events

Public MustInherit Class ViewModelBase
    Implements INotifyPropertyChanged, INotifyPropertyChanging, IDisposable

    ''' <summary>
    ''' Gets a fresh GUID string in both constructors, so every instance has a distinct id.
    ''' </summary>
    Protected m_Id As String
    Protected m_View As DependencyObject
    Protected m_Region As IRegion
    Protected m_Eventaggregator As IEventAggregator
    Protected m_AppSpace As ApplicationSpace
    Protected m_Container As IUnityContainer
    Protected m_ds As ISH.XMLStructure.ISHDataSource

    '' Properties used by the view 
    Protected m_IsReadOnly, m_EditMode As Boolean
    Protected m_SaveButtonEnabled, m_SaveButtonVisible As Boolean
    Protected m_ManualFilter As String
    Protected m_Text2Visible As Windows.Visibility
    Protected m_Text3Visible As Windows.Visibility
    Protected m_Text4Visible As Windows.Visibility
    Protected m_Text5Visible As Windows.Visibility
    Protected m_Text6Visible As Windows.Visibility

    ''' <summary>
    ''' The event and its subscription token are kept together so Dispose can unsubscribe with the
    ''' exact token it got.
    ''' </summary>
    Protected m_EventCommandExecuted As CommandExecutedEvent
    Protected m_EventTokenCommandExecuted As SubscriptionToken


    Protected m_EventObjectTreeSelectionChanged As ObjectTreeSelectionChangedEvent
    Protected m_EventTokenObjectTreeSelectionChanged As SubscriptionToken


    ''' <summary>
    ''' Two separate selection sources: the single entry comes from the last view or edit command,
    ''' and the array comes from the last object-tree selection.
    ''' </summary>
    Protected m_SelectedElement As PIDXEntry
    Protected m_SelectedElements() As PIDXEntry

    ''' <summary>
    ''' Backing field of IsTemplateRegion; it decides which history keys CheckCommandHistory
    ''' replays.
    ''' </summary>
    Protected m_IsTemplateRegion As Boolean


    ''' <summary>
    ''' Stays Nothing until the first object command or tree selection reaches this instance.
    ''' </summary>
    Private m_ElementSelectionInfo As ElementSelectionInfo

    ''' <summary>
    ''' Der Viewmodell sollte für einen Region Ausgelegt sein, 
    ''' also das Property überschreiben.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable Property View() As DependencyObject
        Get
            Return Me.m_View
        End Get
        Set(ByVal value As DependencyObject)
            If m_View IsNot Nothing Then
                ' Detaches from the old view before the swap, so a replaced view no longer raises
                ' OnRegionContextValueChanged through this instance.
                DependencyPropertyDescriptor.FromProperty(AttachedProperties.RegionContextProperty, m_View.GetType()).RemoveValueChanged(m_View, AddressOf OnRegionContextValueChangedInternal)
                If TypeOf m_View Is System.Windows.Controls.Control Then RemoveHandler CType(m_View, System.Windows.Controls.Control).Loaded, AddressOf View_Loaded
            End If
            m_View = value

            If m_View IsNot Nothing Then

                ' If the view is already loaded, the region-context hook is installed at once;
                ' otherwise it waits for the Loaded event.
                If (CType(m_View, System.Windows.Controls.Control).IsLoaded) Then
                    RegisterValueChangedRegionContext()
                Else

                    AddHandler CType(m_View, System.Windows.Controls.Control).Loaded,
                        AddressOf View_Loaded

                End If
            End If

        End Set
    End Property

    Private Sub View_Loaded(sender As Object, e As RoutedEventArgs)
        RegisterValueChangedRegionContext()
    End Sub

    Private Sub RegisterValueChangedRegionContext()
        ' Removing before adding keeps a single handler even when Loaded fires more than once for
        ' the same view.
        DependencyPropertyDescriptor.FromProperty(AttachedProperties.RegionContextProperty, m_View.GetType()).RemoveValueChanged(m_View, AddressOf OnRegionContextValueChangedInternal)
        DependencyPropertyDescriptor.FromProperty(AttachedProperties.RegionContextProperty, m_View.GetType()).AddValueChanged(m_View, AddressOf OnRegionContextValueChangedInternal)
        ' Runs the handler once right away, so subscribers see the value that was present before
        ' the hook existed.
        OnRegionContextValueChangedInternal(Me, EventArgs.Empty)
    End Sub


    ''' <summary>
    ''' Set by the region manager when the view is added; the region's context is followed from
    ''' then on.
    ''' </summary>
    Public Overridable Property Region As IRegion
        Get
            Return Me.m_Region
        End Get
        Set(value As IRegion)
            ' Unhooks the previous region so only the current one can notify this instance.
            If m_Region IsNot Nothing Then RemoveHandler m_Region.PropertyChanged, AddressOf Region_PropertyChanged
            m_Region = value
            If m_Region IsNot Nothing Then
                AddHandler m_Region.PropertyChanged, AddressOf Region_PropertyChanged
                ' Treats the new region's current context as if it had just changed, which
                ' attaches to it and raises OnRegionContextChanged without waiting for a real
                ' change.
                Region_PropertyChanged(m_Region, New PropertyChangedEventArgs("Context"))
            End If
        End Set
    End Property


    Public Overridable Property DataSource As ISH.XMLStructure.ISHDataSource
        Get
            Return m_ds
        End Get
        Set(value As ISH.XMLStructure.ISHDataSource)
            m_ds = value
        End Set
    End Property


    Public Property AppSpace() As ApplicationSpace
        Get
            Return m_AppSpace
        End Get
        Set(value As ApplicationSpace)
            m_AppSpace = value
        End Set
    End Property

    Public Overridable Property IsTemplateRegion() As Boolean
        Get
            Return m_IsTemplateRegion
        End Get
        Set(value As Boolean)
            ' Only an actual change of the flag raises PropertyChanged and scans the history
            ' again, because the flag selects which command keys are replayed.
            If Not m_IsTemplateRegion = value Then
                m_IsTemplateRegion = value
                Me.OnPropertyChanged("IsTemplateRegion")
                CheckCommandHistory(m_AppSpace)
            End If
        End Set
    End Property


    Public ReadOnly Property ElementSelection() As ElementSelectionInfo
        Get
            Return m_ElementSelectionInfo
        End Get
    End Property

    Public Overridable Property SuspendDataUpdates As Boolean


    Public Event OnRegionContextChanged As EventHandler

    Public Event OnRegionContextValueChanged As EventHandler

    ''' <summary>
    ''' Parameterless constructor: it subscribes to no events and replays no history, so such an
    ''' instance reacts only to what is set on it later.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Unique Id Generieren.
        m_Id = System.Guid.NewGuid().ToString()

    End Sub

    Public Sub New(eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISH.XMLStructure.ISHDataSource)
        'Unique Id Generieren.
        m_Id = System.Guid.NewGuid().ToString()
        m_Eventaggregator = eventaggregator
        m_AppSpace = appSpace
        m_Container = container

        m_ds = ds

        m_EventCommandExecuted = eventaggregator.GetEvent(Of CommandExecutedEvent)()
        ' Subscribes with keepSubscriberReferenceAlive False, so the aggregator holds this
        ' instance only weakly.
        m_EventTokenCommandExecuted = m_EventCommandExecuted.Subscribe(AddressOf OnCommandExecuted, False)


        m_EventObjectTreeSelectionChanged = eventaggregator.GetEvent(Of ObjectTreeSelectionChangedEvent)()
        m_EventTokenObjectTreeSelectionChanged = m_EventObjectTreeSelectionChanged.Subscribe(AddressOf OnObjectTreeSelectionChanged, False)

        'Bereits ausgeführte Kommandos prüfen.
        CheckCommandHistory(m_AppSpace)

    End Sub

    ''' <summary>
    ''' Scans the history from index zero and acts on the first entry whose key fits the current
    ''' mode, then stops; a matching entry with a null parameter also ends the scan without any
    ''' replay.
    ''' </summary>
    Protected Overridable Sub CheckCommandHistory(ByVal appSpace As ApplicationSpace)

        If appSpace Is Nothing Then Return

        For i = 0 To appSpace.CommandHistory.Count - 1

            If Me.IsTemplateRegion Then
                If appSpace.CommandHistory(i).Key = "TORRANOR_EditTemplates" _
                Or appSpace.CommandHistory(i).Key = "TORRANOR_ShowTemplates" Then
                    Dim p As SingleEntryCommandParameter = appSpace.CommandHistory(i).Value
                    If p Is Nothing Then Exit For
                    ' Template commands are replayed as TORRANOR_ShowTemplates and object commands
                    ' as TORRANOR_Object_View, whatever key was stored.
                    OnCommandExecuted(New Events.CommandExecutedEventArgs(p, appSpace.GetCommand("TORRANOR_ShowTemplates")))
                    Exit For
                End If
            Else
                ' Outside template regions only view and edit entries are considered, and template
                ' entries are skipped.
                If appSpace.CommandHistory(i).Key = "TORRANOR_Object_View" Or appSpace.CommandHistory(i).Key = "TORRANOR_Object_Edit" Then
                    Dim p As SingleEntryCommandParameter = appSpace.CommandHistory(i).Value
                    If p Is Nothing Then Exit For
                    OnCommandExecuted(New Events.CommandExecutedEventArgs(p, appSpace.GetCommand("TORRANOR_Object_View")))
                    Exit For
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Handles Events, 
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnCommandExecuted(e As CommandExecutedEventArgs)


        ' Only view and edit commands change the single selected entry; any other command name is
        ' ignored here, and derived classes add their own cases.
        Select Case e.Command.Name
            Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                m_SelectedElement = CType(e.Param, SingleEntryCommandParameter).PIDXEntry
                CreateSelectionInfo()

        End Select

    End Sub

    ''' <summary>
    ''' A tree selection replaces the whole array but leaves the single entry from the last command
    ''' unchanged.
    ''' </summary>
    Protected Overridable Sub OnObjectTreeSelectionChanged(e As MultiEntryCommandParameter)
        m_SelectedElements = e.PIDXEntries
        CreateSelectionInfo()
    End Sub

    Private Sub CreateSelectionInfo()
        ' Builds a new record from both current fields each time rather than updating the old one,
        ' so anyone holding the previous ElementSelection keeps a consistent snapshot.
        m_ElementSelectionInfo = New Framework.Core.ViewModelBase.ElementSelectionInfo(Me.m_SelectedElement, Me.m_SelectedElements)
    End Sub


    ''' <summary>
    ''' The RegionContext was set, thus we should be able to access it
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnRegionContextChangedInternal(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent OnRegionContextChanged(sender, e)
    End Sub

    Public Overridable Sub OnRegionContextPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Writes a named value into the shared region context; nothing happens when there is no region
    ''' or when its context is not a TORRANORRegionContext.
    ''' </summary>
    Protected Overridable Sub SetRegionContextProperty(ByVal name As String, ByVal value As Object)
        ' Does nothing when there is no region or its context is not a TORRANORRegionContext.
        If Me.Region IsNot Nothing AndAlso TypeOf Me.Region.Context Is TORRANORRegionContext Then
            CType(Me.Region.Context, TORRANORRegionContext).Item(name) = value
        End If
    End Sub

    ''' <summary>
    ''' Reads a named value from the region context under the same conditions as
    ''' SetRegionContextProperty, and returns Nothing when they are not met.
    ''' </summary>
    Protected Overridable Function GetRegionContextProperty(ByVal name As String) As Object
        If Me.Region IsNot Nothing AndAlso TypeOf Me.Region.Context Is TORRANORRegionContext Then
            Return CType(Me.Region.Context, TORRANORRegionContext).Item(name)
        End If

        Return Nothing
    End Function



    ''' <summary>
    ''' The RegionContext was set, thus we should be able to access it
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub OnRegionContextValueChangedInternal(ByVal sender As Object, ByVal e As EventArgs)

        RaiseEvent OnRegionContextValueChanged(sender, e)
    End Sub

    Private Sub Region_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Context" Then
            ' The TypeOf test also rules out a Nothing context. It subscribes
            ' OnRegionContextPropertyChanged to the context's own property changes.
            If m_Region IsNot Nothing AndAlso m_Region.Context IsNot Nothing AndAlso TypeOf m_Region.Context Is TORRANORRegionContext Then
                ' OnRegionContextChanged below is raised even when the new context is not a
                ' TORRANORRegionContext.
                AddHandler CType(m_Region.Context, TORRANORRegionContext).PropertyChanged, AddressOf OnRegionContextPropertyChanged
            End If
            OnRegionContextChangedInternal(Me, EventArgs.Empty)
        End If
    End Sub

#Region "Command Implementation"

    ''' <summary>
    ''' Maps command names to commands for the view, which reaches them through CMD by name.
    ''' </summary>
    Private m_Commands As New Dictionary(Of String, ICommand)

    Public ReadOnly Property CMD As Dictionary(Of String, ICommand)
        Get
            Return m_Commands
        End Get
    End Property

    Protected Sub RegisterCommand(cmd As ICommand, name As String)
        ' Names must be unique; a second registration under the same name throws
        ' InvalidOperationException, and the first command is kept.
        If m_Commands.ContainsKey(name) Then
            Throw New InvalidOperationException("Command already Registered")
        Else
            m_Commands.Add(name, cmd)
        End If
    End Sub

    ''' <summary>A command on Object parameters, for handlers given with AddressOf (their parameter type can't be inferred).</summary>
    Protected Sub RegisterCommand(name As String, exec As System.Action(Of Object), Optional canExec As Func(Of Object, Boolean) = Nothing)
        ' Forwards to the generic overload with T as Object; a Nothing canExec reaches the branch
        ' that builds a command without a can-execute test.
        RegisterCommand(Of Object)(name, exec, canExec)
    End Sub

    Protected Sub RegisterCommand(Of T)(name As String, exec As System.Action(Of T))
        RegisterCommand(Of T)(name, exec, Nothing)
    End Sub

    Protected Sub RegisterCommand(Of T)(name As String, exec As System.Action(Of T), canExec As Func(Of T, Boolean))
        Dim cmd As DelegateCommand(Of T)

        ' Without a predicate, Prism's DelegateCommand reports itself always executable.
        If canExec Is Nothing Then
            cmd = New DelegateCommand(Of T)(exec)
        Else
            cmd = New DelegateCommand(Of T)(exec, canExec)
        End If
        RegisterCommand(cmd, name)
    End Sub

    Protected Overridable Sub RaiseCanExecuteChanged()
        Try

            For Each cmd As Object In m_Commands.Values
                ' Late-bound call on each stored command. An exception from any command is caught
                ' below and logged, and the commands after it are not refreshed.
                cmd.RaiseCanExecuteChanged()
            Next

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ViewModelBase),
                        "Fehler beim prüfen der Ausführbarkeit von Kommandos.", ex)
        End Try
    End Sub


#End Region

#Region "Implementations of INotifyPropertyChanged/INotifyPropertyChanging"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Protected Overridable Sub OnPropertyChanging(propertyName As String)
        RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName))
    End Sub

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region
#Region "Implementation of IDisposable"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Immutable snapshot of the two selection sources; the array, when it is non-empty, takes
    ''' precedence over the single entry in every property below.
    ''' </summary>
    Public Class ElementSelectionInfo
        Public Property x As String

        Public ReadOnly Property SelectedElement As PIDXEntry
        Public ReadOnly Property SelectedElements As PIDXEntry()
        Public ReadOnly Property IsViewEntry As Boolean
            Get
                ' With a multiselection, only the first element decides whether the selection
                ' counts as a view entry.
                If Me.IsMultiselect Then Return TypeOf SelectedElements(0) Is PIDXViewEntry
                If SelectedElement IsNot Nothing AndAlso TypeOf SelectedElement Is PIDXViewEntry Then Return True
                Return False
            End Get
        End Property
        Public ReadOnly Property IsMultiselect As Boolean
            Get
                ' Counts as multiselect as soon as the array has one element, so a single tree
                ' selection also takes this path.
                Return Me.SelectedElements IsNot Nothing AndAlso Me.SelectedElements.Length > 0
            End Get
        End Property


        ''' <summary>
        ''' Returns the HID if selected Element
        ''' </summary>
        Public ReadOnly Property HID As String
            Get
                ' Uses the first array element when the array is non-empty and the single command
                ' entry otherwise; for example, an array of two entries and a command entry yields
                ' the HID of the array's first entry.
                Return (If(Me.IsMultiselect, Me.SelectedElements(0), Me.SelectedElement)).HID.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Returns the GUID if selected Element
        ''' </summary>
        Public ReadOnly Property UID As String
            Get
                Return (If(Me.IsMultiselect, Me.SelectedElements(0), Me.SelectedElement)).GUID
            End Get
        End Property

        ''' <summary>
        ''' Returns the HID if selected Element,
        ''' in case of a view entry the HID is only returned if only originial relation were
        ''' touched
        ''' </summary>
        Public ReadOnly Property OriginalHID As String
            Get
                Dim item As PIDXEntry

                ' Picks the item by the same rule as HID and UID, then returns the view entry's
                ' OriginalHID or the plain HID depending on IsViewEntry.
                item = If(Me.IsMultiselect, Me.SelectedElements(0), Me.SelectedElement)

                If Me.IsViewEntry Then
                    Return CType(item, PIDXViewEntry).OriginalHID
                Else
                    Return item.HID.ToString()
                End If

            End Get
        End Property


        Public Sub New(selectedElement As PIDXEntry, selectedElements As PIDXEntry())
            ' Assigns the compiler-generated backing fields, because the read-only auto-properties
            ' can be set only here.
            _SelectedElement = selectedElement
            _SelectedElements = selectedElements
        End Sub

    End Class

    ''' <summary>
    ''' Handles change notices from another model by property name; each case casts e.Value, so a
    ''' value of the wrong type throws InvalidCastException.
    ''' </summary>
    Public Sub ViewModel_CallBack(sender As Object, e As NotifyEventArgs(Of Object))
        Select Case e.PropertyName
            Case "IsReadOnly"
                ' Stores the negation of the incoming value, clears the edit mode, and writes the
                ' stored flag to the region context so other views sharing that context can read
                ' it.
                m_IsReadOnly = Not CType(e.Value, Boolean)
                m_EditMode = False ' Don't bother view
                Me.SetRegionContextProperty("IsReadOnly", m_IsReadOnly)
            Case "SaveButtonEnabled"
                m_SaveButtonEnabled = CType(e.Value, Boolean)
            Case "SaveButtonVisible"
                m_SaveButtonVisible = CType(e.Value, Boolean)
            Case "FAHL_TEXTE2"
                m_Text2Visible = CType(e.Value, Windows.Visibility)
            Case "FAHL_TEXTE3"
                m_Text3Visible = CType(e.Value, Windows.Visibility)
            Case "FAHL_TEXTE4"
                m_Text4Visible = CType(e.Value, Windows.Visibility)
            Case "FAHL_TEXTE5"
                m_Text5Visible = CType(e.Value, Windows.Visibility)
            Case "FAHL_TEXTE6"
                m_Text6Visible = CType(e.Value, Windows.Visibility)
            ' Matched on purpose, so FilterChanged leaves all fields unchanged.
            Case "FilterChanged"
        End Select
    End Sub

#End Region

    Public Overrides Function ToString() As String
        ' Returns an empty string, so any display that falls back on ToString shows no text for a
        ' view model.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Dispose(disposing As Boolean) executes in two distinct scenarios.
    ''' If disposing equals true, the method has been called directly
    ''' or indirectly by a user's code. Managed and unmanaged resources
    ''' can be disposed.
    ''' If disposing equals false, the method has been called by the
    ''' runtime from inside the finalizer and you should not reference
    ''' other objects. Only unmanaged resources can be disposed.
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)

        ' The guard makes repeated calls harmless, since the unsubscribe and detach steps run at
        ' most once.
        If Not Me.disposedValue Then
            If disposing Then

                ' Unsubscribes with the stored tokens and then drops them, so this instance stops
                ' receiving commands and tree selections.
                If m_EventCommandExecuted IsNot Nothing Then m_EventCommandExecuted.Unsubscribe(m_EventTokenCommandExecuted)
                m_EventTokenCommandExecuted = Nothing
                m_EventCommandExecuted = Nothing

                If m_EventObjectTreeSelectionChanged IsNot Nothing Then m_EventObjectTreeSelectionChanged.Unsubscribe(m_EventTokenObjectTreeSelectionChanged)
                m_EventTokenObjectTreeSelectionChanged = Nothing
                m_EventObjectTreeSelectionChanged = Nothing

                ' Goes through the View setter, which removes the region-context value hook and
                ' the Loaded handler from the current view.
                View = Nothing

            End If
        End If
        ' Set outside the disposing check, so a call with disposing False also marks the instance
        ' as disposed.
        Me.disposedValue = True

    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance, since cleanup is already
        ' done.
        GC.SuppressFinalize(Me)
    End Sub

End Class

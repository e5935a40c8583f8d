' Backs a tree-grid view of MT definitions and their instances. It holds the lists as DataViews,
' along with view-mode, status, interval and responsibility filter flags and a set of Excel export
' options. Setters on definition-level filters reload the tree through QueryMaintainNodes.
' Responsibility filters only rebuild the row filter through UpdateDataViewFilter. Setting
' SelectedMaintains refreshes history, sub-entries, document viewers and assignment view models.
' The constructor registers the commands and creates the child view models. OnCommandExecuted
' reacts to object view/edit and template commands by storing the selected element and querying
' again.
Imports TORRANOR.Framework.Core
Imports ISH
Imports ISH.BLL
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports ISH.Wpf.Controls.TreeGrid
Imports System.Windows

Partial Public Class MTTreeViewModel
    Inherits ViewModelBase

#Region "Variables"
    Private m_RootMaintainNode As ISH.Wpf.Controls.TreeGrid.TreeNode
    Private m_MaintainList As DataView
    Private m_MaintainHistoryList As DataView
    Private m_SubMaintainList As DataView
    Private m_SelectedMaintains As IList
    Private m_SelectedHistoryItem As DataRowView

    ''' <summary>
    ''' The single-definition and all-definitions modes are kept mutually exclusive by their
    ''' setters, which write each other's field directly. The class starts in all-definitions mode.
    ''' </summary>
    Private m_ShowSingleMTDefinitionView As Boolean = False
    Private m_ShowSingleMTDefinitionsRecursice As Boolean = False
    Private m_ShowAllMTDefinitionView As Boolean = True
    ''' <summary>
    ''' Status flags for instances. Only opened instances are shown at first; closed, aborted and
    ''' inactive start as False.
    ''' </summary>
    Private m_ShowOpened As Boolean = True
    Private m_ShowClosed As Boolean
    Private m_ShowAborted As Boolean
    Private m_ShowInactive As Boolean
    ''' <summary>
    ''' Interval flags are exclusive in one direction only. Turning either one on turns the other
    ''' off, but turning one off leaves the other unchanged.
    ''' </summary>
    Private m_ShowAllIntervalls As Boolean = True
    Private m_ShowIntervallOnlyDaily As Boolean
    Private m_ShowDeactivatedDefinitions As Boolean
    Private m_ShowExpiredDefinitions As Boolean
    Private m_ShowOnlyStartedDefinitions As Boolean
    Private m_FilterResponsible As Boolean
    ''' <summary>
    ''' The depth starts at 0 here, but the constructor sets it to 1 through the field, so no query
    ''' runs at construction.
    ''' </summary>
    Private m_InstancesElementNameAnchestorDepth As Integer

    ''' <summary>
    ''' Defaults for the Excel export dialog. The export filters by date and continues MTs, and it
    ''' hides deactivated and closed entries unless the user changes them.
    ''' </summary>
    Private m_ExportExcelShowOnlyNonDeactivated As Boolean = True
    Private m_ExportExcelContinueMTs As Boolean = True
    Private m_ExportExcelShowOnlyActive As Boolean = False
    Private m_ExportExcelShowVertrag As Boolean = False
    Private m_ExportExcelFilterDate As Boolean = True

    ''' <summary>
    ''' Each responsibility flag pairs with the matching _Value string below. A condition only
    ''' counts when its flag is on, and the value alone never triggers a filter update.
    ''' </summary>
    Private m_FilterAufgabentager As Boolean = False
    Private m_FilterVerantwortungstrager As Boolean = False
    Private m_FilterFunktionstrager As Boolean = False
    Private m_FilterFirma As Boolean = False
    Private m_FilterDurchfuehrender As Boolean = False

    Private m_FilterAufgabentager_Value As String = ""
    Private m_FilterVerantwortungstrager_Value As String = ""
    Private m_FilterFunktionstrager_Value As String = ""
    Private m_FilterFirma_Value As String = ""
    Private m_FilterDurchfuehrender_Value As String = ""

    Private m_ExportExcelHideClosed As Boolean = True
    Private m_ExportExcelShowClosedAll As Boolean = False
    Private m_ExportExcelIncludeVersorgung As Boolean = False
    Private m_ExportExcelShowClosedFromDate As Boolean = False
    Private m_ExportExcelIncludeOTData As Boolean = False
    Private m_ExportExcelIncludeLiegData As Boolean = False
    Private m_ExportExcelIncludeVorlageData As Boolean = False

    ''' <summary>
    ''' The export date range defaults to the whole current year, evaluated once per instance. An
    ''' instance built at any point in 2024 gets 1 January 2024 to 31 December 2024.
    ''' </summary>
    Private m_DTBeginn As DateTime = New Date(Now.Year, 1, 1)
    Private m_DTEnde As DateTime = New Date(Now.Year, 12, 31)

    Private m_Eventtoken As SubscriptionToken
    ''' <summary>
    ''' A single UShort counter shared by every MTTreeViewModel; each constructor call adds one to
    ''' it.
    ''' </summary>
    Private Shared m_InstanceCount As UShort
    Private m_SupressTreeSelectionChanged As Boolean = False

    Private m_DocumentViewerViewModelInstances As DocumentViewerViewModel
    Private m_DocumentViewerViewModelDefinitions As DocumentViewerViewModel

    Private m_VertragAssignViewModelDefinitions As ucVertragAssignViewModel
    Private m_AuftragTemplateAssignViewModel As ucAuftragTemplateAssignViewModel

    Private m_ADEFieldTriggerAssignViewModel As ADEFieldTriggerAssignViewModel

    Private m_AuflistungVorlagen As DataView
    Private m_SelectedVorlage As String

    Private m_IsLoadingMaintainNodes As Boolean
    Private m_DateFrom As Date
    Private m_DateTo As Date
    Private m_FilterWiRanges As DataView

    Private m_MaintainListFilterPrefix As String
    ''' <summary>
    ''' Task wrappers for the background node query and the Excel export, kept as fields so the
    ''' running task stays reachable from the instance.
    ''' </summary>
    Private m_TaskQueryMaintainNodes As TaskHelper(Of DataTable)
    Private m_IsMTListEnabled As Boolean = True
    Private m_TaskExportToExcel As TaskHelper(Of Object)
    Private lastError As Exception
#End Region


#Region "Shadowed properties"
    ''' <summary>
    ''' Forwards both get and set to the base class unchanged. OnCommandExecuted reads this flag to
    ''' decide which command names the instance reacts to.
    ''' </summary>
    Public Overrides Property IsTemplateRegion() As Boolean
        Get
            Return MyBase.IsTemplateRegion
        End Get
        Set(ByVal value As Boolean)
            MyBase.IsTemplateRegion = value
        End Set
    End Property

    Public Property MaintainList() As DataView
        Get
            Return m_MaintainList
        End Get
        Set(ByVal value As DataView)
            ' Assigning a new DataView raises MaintainList so bound lists rebind. Row changes
            ' inside the same view raise nothing from this setter.
            m_MaintainList = value
            OnPropertyChanged("MaintainList")
        End Set
    End Property
#End Region

#Region "Properties"

    Public Property MaintainHistoryList() As DataView
        Get
            Return m_MaintainHistoryList
        End Get
        Set(ByVal value As DataView)
            m_MaintainHistoryList = value
            OnPropertyChanged("MaintainHistoryList")
        End Set
    End Property


    Public Property SubMaintainList() As DataView
        Get
            Return m_SubMaintainList
        End Get
        Set(ByVal value As DataView)
            m_SubMaintainList = value
            OnPropertyChanged("SubMaintainList")
        End Set
    End Property

    ''' <summary>
    ''' Kategorienliste im Treestore
    ''' </summary>
    Public Property RootMaintainNode() As ISH.Wpf.Controls.TreeGrid.TreeNode
        Get
            Return m_RootMaintainNode
        End Get
        Set(ByVal value As ISH.Wpf.Controls.TreeGrid.TreeNode)
            m_RootMaintainNode = value
            OnPropertyChanged("RootMaintainNode")

        End Set
    End Property

    Public Property SelectedHistoryItem() As DataRowView
        Get
            Return m_SelectedHistoryItem
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedHistoryItem = value
            OnPropertyChanged("SelectedHistoryItem")
        End Set
    End Property

    ''' <summary>
    ''' Returns the row of the first selected item, or Nothing when the selection is Nothing or
    ''' empty. The item is read late-bound through Row, so entries in SelectedMaintains must expose
    ''' a Row member, as DataRowView does. With several items selected, only the first one's row is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property SelectedMaintain() As DataRow
        Get
            If SelectedMaintains IsNot Nothing AndAlso SelectedMaintains.Count > 0 Then
                Return SelectedMaintains(0).Row
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public Property SelectedMaintains() As IList
        Get
            Return m_SelectedMaintains
        End Get
        Set(ByVal value As IList)
            m_SelectedMaintains = value

            ' Every dependent part is refreshed from the new selection in a fixed order: history,
            ' sub-list, the keys of both document viewers, template assignments, then trigger
            ' assignments. RaiseCanExecuteChanged comes last, so command availability is judged
            ' only after all of these have run. No notification is raised for SelectedMaintains
            ' itself.
            QueryHistoryForSelectedElements()

            QuerySubMaintains()

            SetDocumentSub_Key_Value_Instances()
            SetDocumentSub_Key_Value_Definitions()

            SetATVTemplateAssignDefinitions()

            SetADEFieldTriggerAssignDefinitions()

            RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property DocumentViewerViewModelInstances() As DocumentViewerViewModel
        Get
            Return m_DocumentViewerViewModelInstances
        End Get
        Set(ByVal value As DocumentViewerViewModel)
            m_DocumentViewerViewModelInstances = value

            OnPropertyChanged("DocumentViewerViewModelInstances")
        End Set
    End Property

    Public Property DocumentViewerViewModelDefinitions() As DocumentViewerViewModel
        Get

            Return m_DocumentViewerViewModelDefinitions
        End Get
        Set(ByVal value As DocumentViewerViewModel)

            m_DocumentViewerViewModelDefinitions = value

            OnPropertyChanged("DocumentViewerViewModelDefinitions")
        End Set
    End Property

    Public Property VertragAssignViewModelDefinitions() As ucVertragAssignViewModel
        Get
            Return m_VertragAssignViewModelDefinitions
        End Get
        Set(ByVal value As ucVertragAssignViewModel)
            m_VertragAssignViewModelDefinitions = value
            OnPropertyChanged("VertragAssignViewModelDefinitions")
        End Set
    End Property

    Public Property AuftragTemplateAssignViewModel() As ucAuftragTemplateAssignViewModel
        Get
            Return m_AuftragTemplateAssignViewModel
        End Get
        Set(ByVal value As ucAuftragTemplateAssignViewModel)
            m_AuftragTemplateAssignViewModel = value
            OnPropertyChanged("AuftragTemplateAssignViewModel")
        End Set
    End Property

    Public Property ADEFieldTriggerAssignViewModel() As ADEFieldTriggerAssignViewModel
        Get
            Return m_ADEFieldTriggerAssignViewModel
        End Get
        Set(ByVal value As ADEFieldTriggerAssignViewModel)
            m_ADEFieldTriggerAssignViewModel = value
            OnPropertyChanged("ADEFieldTriggerAssignViewModel")
        End Set
    End Property

    Public Property AuflistungVorlagen() As DataView
        Get
            Return m_AuflistungVorlagen
        End Get
        Set(ByVal value As DataView)
            ' No change notification is raised here, so the view only picks up a value that is
            ' already in place when it binds.
            m_AuflistungVorlagen = value
        End Set
    End Property

    Public Property SelectedVorlage() As String
        Get
            Return m_SelectedVorlage
        End Get
        Set(ByVal value As String)
            m_SelectedVorlage = value

            OnPropertyChanged("SelectedVorlage")

        End Set
    End Property

    Public ReadOnly Property IsAuftragTemplateAssignVisible() As Visibility
        Get
            ' Recomputed on every read from whether the application space allows
            ' WI_AssignTemplateAuftrag with no parameter. Nothing here notifies the view when that
            ' permission changes.
            If Not m_AppSpace.CanCommandExecute(Commands.WI_AssignTemplateAuftrag, Nothing) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If

        End Get
    End Property

    Public Property IsLoadingMaintainNodes As Boolean
        Get
            Return m_IsLoadingMaintainNodes
        End Get
        Set(value As Boolean)
            m_IsLoadingMaintainNodes = value
            OnPropertyChanged("IsLoadingMaintainNodes")
        End Set
    End Property

    Public Property ShowSingleMTDefinitionView() As Boolean
        Get
            Return m_ShowSingleMTDefinitionView
        End Get
        Set(ByVal value As Boolean)
            ' Turning single view on clears the all-definitions field directly, without running
            ' that setter or notifying for it, and then reloads. Turning it off changes only this
            ' flag and queries nothing, so the all-definitions flag stays False until it is set on
            ' its own.
            m_ShowSingleMTDefinitionView = value
            If value = True Then m_ShowAllMTDefinitionView = False
            If value Then
                QueryMaintainNodes()
            End If

            RaiseCanExecuteChanged()
            OnPropertyChanged("ShowSingleMTDefinitionView")
        End Set
    End Property

    Public Property ShowSingleMTDefinitionsRecursive() As Boolean
        Get
            Return m_ShowSingleMTDefinitionsRecursice
        End Get
        Set(ByVal value As Boolean)
            m_ShowSingleMTDefinitionsRecursice = value

            ' Reloads on every assignment, even when the value is unchanged.
            QueryMaintainNodes()

            OnPropertyChanged("ShowSingleMTDefinitionsRecursive")
        End Set
    End Property


    Public Property ShowAllMTDefinitionView() As Boolean
        Get
            Return m_ShowAllMTDefinitionView
        End Get
        Set(ByVal value As Boolean)
            ' Mirrors ShowSingleMTDefinitionView: only True clears the other mode and reloads.
            ' This setter raises no change notification for its own name.
            m_ShowAllMTDefinitionView = value
            If value = True Then
                m_ShowSingleMTDefinitionView = False
                QueryMaintainNodes()
            End If
            RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property ShowClosed() As Boolean
        Get
            Return m_ShowClosed
        End Get
        Set(ByVal value As Boolean)
            m_ShowClosed = value
            ' The status flags store the value and raise notification under the name
            ' MaintainInstances, not their own names. They start no query, so the loaded node list
            ' stays as it is and only consumers of MaintainInstances re-read.
            OnPropertyChanged("MaintainInstances")
        End Set
    End Property

    Public Property ShowOpened() As Boolean
        Get
            Return m_ShowOpened
        End Get
        Set(ByVal value As Boolean)
            m_ShowOpened = value
            OnPropertyChanged("MaintainInstances")
        End Set
    End Property

    Public Property ShowAborted() As Boolean
        Get
            Return m_ShowAborted
        End Get
        Set(ByVal value As Boolean)
            m_ShowAborted = value
            OnPropertyChanged("MaintainInstances")
        End Set
    End Property

    Public Property ShowIntervallAll() As Boolean
        Get
            Return m_ShowAllIntervalls
        End Get
        Set(ByVal value As Boolean)
            m_ShowAllIntervalls = value
            ' Turning this on goes through the ShowIntervallOnlyDaily setter with False, which
            ' runs QueryMaintainNodes. Setting ShowIntervallAll to True therefore reloads once,
            ' while setting it to False reloads nothing.
            If value Then
                ShowIntervallOnlyDaily = False
            End If
            OnPropertyChanged("MaintainInstances")
            OnPropertyChanged("ShowIntervallAll")
        End Set
    End Property

    Public Property ShowIntervallOnlyDaily() As Boolean
        Get
            Return m_ShowIntervallOnlyDaily
        End Get
        Set(ByVal value As Boolean)
            m_ShowIntervallOnlyDaily = value
            ' Trace for True: the ShowIntervallAll setter runs with False, which raises
            ' MaintainInstances and ShowIntervallAll without recursing back here.
            ' QueryMaintainNodes then runs once. Setting this to False still reloads.
            If value Then
                ShowIntervallAll = False
            End If
            QueryMaintainNodes()
            OnPropertyChanged("ShowIntervallOnlyDaily")
        End Set
    End Property

    Public Property FilterResponsible() As Boolean
        Get
            Return m_FilterResponsible
        End Get
        Set(ByVal value As Boolean)
            m_FilterResponsible = value
            ' Reloads so that the responsibility restriction is applied by the query rather than
            ' by a local row filter.
            QueryMaintainNodes()
            OnPropertyChanged("FilterResponsible")
        End Set
    End Property

    Public Property InstancesElementNameAnchestorDepth() As Integer
        Get
            Return m_InstancesElementNameAnchestorDepth
        End Get
        Set(ByVal value As Integer)
            m_InstancesElementNameAnchestorDepth = value
            ' Changing the depth reloads the nodes because it feeds the query. The constructor
            ' bypasses this setter by writing the field.
            QueryMaintainNodes()
            OnPropertyChanged("InstancesElementNameAnchestorDepth")
        End Set
    End Property

    Public Property ExportExcelShowOnlyNonDeactivated() As Boolean
        Get
            Return m_ExportExcelShowOnlyNonDeactivated
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelShowOnlyNonDeactivated = value
            OnPropertyChanged("ExportExcelShowOnlyNonDeactivated")
        End Set
    End Property

    Public Property ExportExcelContinueMTs() As Boolean
        Get
            Return m_ExportExcelContinueMTs
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelContinueMTs = value

            ' Any assignment, True or False, forces ExportExcelFilterDate on if it was off, so
            ' continuing MTs always leaves the date filter enabled.
            If (Not ExportExcelFilterDate) Then
                ExportExcelFilterDate = True
            End If

            OnPropertyChanged("ExportExcelContinueMTs")
        End Set
    End Property

    Public Property ExportExcelShowOnlyActive() As Boolean
        Get
            Return m_ExportExcelShowOnlyActive
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelShowOnlyActive = value
            OnPropertyChanged("ExportExcelShowOnlyActive")
        End Set
    End Property

    Public Property ExportExcelFilterDate() As Boolean
        Get
            Return m_ExportExcelFilterDate
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelFilterDate = value
            OnPropertyChanged("ExportExcelFilterDate")
        End Set
    End Property

    Public Property ExportExcelHideClosed() As Boolean
        Get
            Return m_ExportExcelHideClosed
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelHideClosed = value
            OnPropertyChanged("ExportExcelHideClosed")
        End Set
    End Property

    Public Property ExportExcelShowClosedAll() As Boolean
        Get
            Return m_ExportExcelShowClosedAll
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelShowClosedAll = value
            OnPropertyChanged("ExportExcelShowClosedAll")
        End Set
    End Property

    Public Property ExportExcelShowClosedFromDate() As Boolean
        Get
            Return m_ExportExcelShowClosedFromDate
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelShowClosedFromDate = value
            OnPropertyChanged("ExportExcelShowClosedFromDate")
        End Set
    End Property

    Public Property ExportExcelIncludeOTData() As Boolean
        Get
            Return m_ExportExcelIncludeOTData
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelIncludeOTData = value
            OnPropertyChanged("ExportExcelIncludeOTData")
        End Set
    End Property

    Public Property ExportExcelShowVertrag() As Boolean
        Get
            Return m_ExportExcelShowVertrag
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelShowVertrag = value
            OnPropertyChanged("ExportExcelShowVertrag")
        End Set
    End Property

    Public Property ExportExcelIncludeLiegData() As Boolean
        Get
            Return m_ExportExcelIncludeLiegData
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelIncludeLiegData = value
            OnPropertyChanged("ExportExcelIncludeLiegData")
        End Set
    End Property

    Public Property ExportExcelIncludeVorlageData() As Boolean
        Get
            Return m_ExportExcelIncludeVorlageData
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelIncludeVorlageData = value
            OnPropertyChanged("ExportExcelIncludeVorlageData")
        End Set
    End Property

    Public Property ShowDeactivatedDefinitions() As Boolean
        Get
            Return m_ShowDeactivatedDefinitions
        End Get
        Set(ByVal value As Boolean)
            m_ShowDeactivatedDefinitions = value
            ' Each definition filter reloads nodes, refreshes command availability and then
            ' notifies. The constructor may set ShowOnlyStartedDefinitions from a stored setting,
            ' which starts a query during construction.
            QueryMaintainNodes()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ShowDeactivatedDefinitions")
        End Set
    End Property

    Public Property ShowExpiredDefinitions() As Boolean
        Get
            Return m_ShowExpiredDefinitions
        End Get
        Set(ByVal value As Boolean)
            m_ShowExpiredDefinitions = value
            QueryMaintainNodes()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ShowExpiredDefinitions")
        End Set
    End Property

    Public Property ShowOnlyStartedDefinitions() As Boolean
        Get
            Return m_ShowOnlyStartedDefinitions
        End Get
        Set(ByVal value As Boolean)
            m_ShowOnlyStartedDefinitions = value
            QueryMaintainNodes()
            RaiseCanExecuteChanged()
            OnPropertyChanged("ShowOnlyStartedDefinitions")
        End Set
    End Property

    Public Property ExportExcelIncludeVersorgung() As Boolean
        Get
            Return m_ExportExcelIncludeVersorgung
        End Get
        Set(ByVal value As Boolean)
            m_ExportExcelIncludeVersorgung = value
            OnPropertyChanged("ExportExcelIncludeVersorgung")
        End Set
    End Property

    Public Property DateFrom As Date
        Get
            Return Me.m_DateFrom
        End Get
        Set(value As Date)
            ' Only stores and notifies. Unlike the definition filters, changing the date range
            ' here does not reload any nodes.
            Me.m_DateFrom = value

            OnPropertyChanged("DateFrom")
        End Set
    End Property


    Public Property DateTo As Date
        Get
            Return Me.m_DateTo
        End Get
        Set(value As Date)
            Me.m_DateTo = value

            OnPropertyChanged("DateTo")
        End Set
    End Property

    Public Property FilterText As String
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property DTBeginn As DateTime
        Get
            Return m_DTBeginn
        End Get
        Set(value As DateTime)
            ' The export range fields only store the value and notify; they are read when the
            ' export runs.
            m_DTBeginn = value
            OnPropertyChanged("DTBeginn")
        End Set
    End Property

    Public Property DTEnde As DateTime
        Get
            Return m_DTEnde
        End Get
        Set(value As DateTime)
            m_DTEnde = value
            OnPropertyChanged("DTEnde")
        End Set
    End Property

    Public Property FilterWiRanges As DataView
        Get
            Return Me.m_FilterWiRanges
        End Get
        Set(value As DataView)

            ' The handler is detached from the old table before the reference is replaced. Without
            ' this, the old table would keep calling OnFilterWiRangesChanged and hold this
            ' instance alive. Assigning the same view again removes and re-adds the handler, so it
            ' stays attached once.
            If (Me.m_FilterWiRanges IsNot Nothing) Then
                RemoveHandler Me.m_FilterWiRanges.Table.RowChanged, AddressOf OnFilterWiRangesChanged
            End If

            Me.m_FilterWiRanges = value

            If (Me.m_FilterWiRanges IsNot Nothing) Then
                AddHandler Me.m_FilterWiRanges.Table.RowChanged, AddressOf OnFilterWiRangesChanged
            End If

            OnPropertyChanged("FilterWiRanges")
        End Set
    End Property

    Public Property MaintainListFilterPrefix As String
        Get
            Return Me.m_MaintainListFilterPrefix
        End Get
        Set(value As String)
            Me.m_MaintainListFilterPrefix = value

            ' While SuspendDataUpdates is True, the prefix changes silently and bindings keep
            ' showing the old value until something else notifies.
            If (Not Me.SuspendDataUpdates) Then
                OnPropertyChanged("MaintainListFilterPrefix")
            End If
        End Set
    End Property

    Public Property FilterAufgabentager As Boolean
        Get
            Return Me.m_FilterAufgabentager
        End Get
        Set(value As Boolean)
            Me.m_FilterAufgabentager = value
            OnPropertyChanged("FilterAufgabentager")
            ' Each responsibility flag notifies first and then rebuilds the row filter, whether it
            ' was switched on or off, so the filter is recomputed in both directions.
            UpdateDataViewFilter()
        End Set
    End Property
    Public Property FilterVerantwortungstrager As Boolean
        Get
            Return Me.m_FilterVerantwortungstrager
        End Get
        Set(value As Boolean)
            Me.m_FilterVerantwortungstrager = value
            OnPropertyChanged("FilterVerantwortungstrager")
            UpdateDataViewFilter()
        End Set
    End Property

    Public Property FilterFunktionstrager As Boolean
        Get
            Return Me.m_FilterFunktionstrager
        End Get
        Set(value As Boolean)
            Me.m_FilterFunktionstrager = value
            OnPropertyChanged("FilterFunktionstrager")
            UpdateDataViewFilter()
        End Set
    End Property

    Public Property FilterDurchfuehrender As Boolean
        Get
            Return Me.m_FilterDurchfuehrender
        End Get
        Set(value As Boolean)
            Me.m_FilterDurchfuehrender = value

            OnPropertyChanged("FilterDurchfuehrender")
            UpdateDataViewFilter()
        End Set
    End Property

    Public Property FilterFirma As Boolean
        Get
            Return Me.m_FilterFirma
        End Get
        Set(value As Boolean)
            Me.m_FilterFirma = value

            OnPropertyChanged("FilterFirma")
            UpdateDataViewFilter()
        End Set
    End Property

    Public Property FilterAufgabentagerValue As String
        Get
            Return Me.m_FilterAufgabentager_Value
        End Get
        Set(value As String)
            Me.m_FilterAufgabentager_Value = value
            OnPropertyChanged("FilterAufgabentagerValue")
            ' The Or evaluates both sides, and IsNot Nothing alone makes it pass. Any non-Nothing
            ' value, including "", triggers UpdateDataViewFilter when the flag is on. A Nothing
            ' value or a disabled flag only stores the value and notifies.
            If (value IsNot Nothing Or value <> "") AndAlso FilterAufgabentager Then
                UpdateDataViewFilter()
            End If
        End Set
    End Property

    Public Property FilterVerantwortungstragerValue As String
        Get
            Return Me.m_FilterVerantwortungstrager_Value
        End Get
        Set(value As String)
            Me.m_FilterVerantwortungstrager_Value = value
            OnPropertyChanged("FilterVerantwortungstragerValue")
            If (value IsNot Nothing Or value <> "") AndAlso FilterVerantwortungstrager Then
                UpdateDataViewFilter()
            End If
        End Set
    End Property

    Public Property FilterFunktionstragerValue As String
        Get
            Return Me.m_FilterFunktionstrager_Value
        End Get
        Set(value As String)
            Me.m_FilterFunktionstrager_Value = value
            OnPropertyChanged("FilterFunktionstragerValue")
            If (value IsNot Nothing Or value <> "") AndAlso FilterFunktionstrager Then
                UpdateDataViewFilter()
            End If
        End Set
    End Property

    Public Property FilterDurchfuehrenderValue As String
        Get
            Return Me.m_FilterDurchfuehrender_Value
        End Get
        Set(value As String)
            Me.m_FilterDurchfuehrender_Value = value
            OnPropertyChanged("FilterDurchfuehrenderValue")
            If (value IsNot Nothing Or value <> "") AndAlso FilterDurchfuehrender Then
                UpdateDataViewFilter()
            End If
        End Set
    End Property

    Public Property FilterFirmaValue As String
        Get
            Return Me.m_FilterFirma_Value
        End Get
        Set(value As String)
            Me.m_FilterFirma_Value = value
            OnPropertyChanged("FilterFirmaValue")
            If (value IsNot Nothing Or value <> "") AndAlso FilterFirma Then
                UpdateDataViewFilter()
            End If
        End Set
    End Property


    Public Sub New(ByVal eventaggregator As IEventAggregator,
                   ByVal appSpace As ApplicationSpace,
                   ByVal container As IUnityContainer,
                   ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Counts constructions across all instances through the shared UShort.
        m_InstanceCount += 1US
        ' Written through the field so the setter's QueryMaintainNodes does not run before the
        ' commands and child view models exist.
        m_InstancesElementNameAnchestorDepth = 1

        ' Each command is registered by name with an execute handler and a can-execute handler.
        ' The can-execute handlers are re-evaluated whenever RaiseCanExecuteChanged runs, for
        ' example after a selection change.
        RegisterCommand("CommandStartMT", AddressOf OnStartMT, AddressOf OnCanStartMT)
        RegisterCommand("CommandCloseMT", AddressOf OnCloseMT, AddressOf OnCanCloseMT)
        RegisterCommand("CommandAbortMT", AddressOf OnAbortMT, AddressOf OnCanAbortMT)
        RegisterCommand("CommandPerformMT", AddressOf OnPerformMT, AddressOf OnCanPerformMT)
        RegisterCommand("CommandEditComment", AddressOf OnEditComment, AddressOf OnCanEditComment)
        RegisterCommand("CommandEditMTRemindDT", AddressOf OnEditMTRemindDT, AddressOf OnCanEditMTRemindDT)
        RegisterCommand("CommandEditInstance", AddressOf OnEditInstance, AddressOf OnCanEditInstance)
        RegisterCommand("CommandCloseAllMT", AddressOf OnCloseAllMT, AddressOf OnCanCloseAllMT)
        RegisterCommand("CommandCreateMT", AddressOf OnCreateMT, AddressOf OnCanCreateMT)
        RegisterCommand("CommandEditMT", AddressOf OnEditMT, AddressOf OnCanEditMT)
        RegisterCommand("CommandDeleteMT", AddressOf OnDeleteMT, AddressOf OnCanDeleteMT)
        RegisterCommand(Of String)("CommandDeactivateMT", AddressOf OnDeactivateMT, AddressOf OnCanDeactivateMT)
        RegisterCommand(Of String)("CommandReactivateMT", AddressOf OnReactivateMT, AddressOf OnCanReactivateMT)
        RegisterCommand("CommandShowReport", AddressOf OnShowReport, AddressOf OnCanShowReport)
        ' Export, jump-to-element and qualification info are registered without a can-execute
        ' handler. The Of String, Of Object and Of DataRowView registrations pass a typed command
        ' parameter to their handlers.
        RegisterCommand("CommandExportToExcel", AddressOf OnExportToExcel)
        RegisterCommand("CommandExtendedAssigns", AddressOf OnExtendedAssigns, AddressOf OnCanExtendedAssigns)
        RegisterCommand("CommandJumpToElement", AddressOf OnJumpToElement)
        RegisterCommand("CommandCreateAuftrag", AddressOf OnCreateAuftrag, AddressOf OnCanCreateAuftrag)
        RegisterCommand(Of Object)("CommandShowQualInfo", AddressOf OnShowQualInfo)
        RegisterCommand(Of Object)("CommandPerformMTWithComment", AddressOf OnPerformMTWithComment, AddressOf OnCanPerformMTWithComment)
        RegisterCommand(Of DataRowView)("CommandAddDocumentToHistory", AddressOf OnAddDocumentToHistory, AddressOf OnCanAddDocumentToHistory)

        ' Two separate document viewers share the same services but use different Sub_Key_Type
        ' values. One is keyed by instance ID and one by definition assignment ID. The
        ' SetDocumentSub_Key_Value_* calls in the selection setter fill in the matching key.
        DocumentViewerViewModelInstances = New DocumentViewerViewModel(container, appSpace, eventaggregator, ds)
        With DocumentViewerViewModelInstances
            .Sub_Key_Type = "TORRANOR_WI_MT_INS_ID"
            .TabHeaderTemplateText = "Dokumente Instanzen"
        End With


        DocumentViewerViewModelDefinitions = New DocumentViewerViewModel(container, appSpace, eventaggregator, ds)
        With DocumentViewerViewModelDefinitions
            .Sub_Key_Type = "TORRANOR_WI_MT_ASSIGN_ID_PIDXUID"
            .TabHeaderTemplateText = "Dokumente Definitionen"
        End With

        ' The assignment view models must exist before any selection arrives, because the
        ' SelectedMaintains setter pushes the selection into them.
        VertragAssignViewModelDefinitions = New ucVertragAssignViewModel(eventaggregator, appSpace, container, ds)
        AuftragTemplateAssignViewModel = New ucAuftragTemplateAssignViewModel(eventaggregator, appSpace, container, ds)
        ADEFieldTriggerAssignViewModel = New ADEFieldTriggerAssignViewModel(eventaggregator, appSpace, container, ds)

        ' Compares case-insensitively against "true", so a stored "True" or "TRUE" enables the
        ' started-only filter. Because the property setter is used, a query runs here.
        If DataSettings.SelectSetting(m_ds, "MTTREE", "MTTREE_SHOWONLYSTARTED", appSpace.Id).ToLower = "true".ToLower Then
            ShowOnlyStartedDefinitions = True
        End If


        LoadFilterWiRanges()

        '--> muss vor der Anzeige im Modulefenster erfolgen, sonst nicht sichtbar
        LoadExcelTemplates()

    End Sub

    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)

        ' DirectCast throws InvalidCastException if Param is not a
        ' SingleEntryCommandParameter. That, and any other exception from the selection or
        ' query steps, is caught and written to the debug log.
        Try
            ' Every received command name is logged, whether or not it is handled below.
            LogHandler.LogDebug(GetType(MTTreeViewModel), "CommandExecuted: " + e.Command.Name)
            Select Case e.Command.Name
                Case "TORRANOR_Object_View"
                    ' Object view and edit are ignored in template regions. Outside them, both
                    ' commands store the element from the parameter, apply the region settings and
                    ' then reload. Region settings are applied before QueryMaintainNodes, which
                    ' runs with the newly stored m_SelectedElement.
                    If IsTemplateRegion Then Exit Select
                    m_SelectedElement = DirectCast(e.Param, SingleEntryCommandParameter).PIDXEntry

                    ApplyRegionSettings()
                    QueryMaintainNodes()

                Case "TORRANOR_Object_Edit"

                    If IsTemplateRegion Then Exit Select
                    m_SelectedElement = DirectCast(e.Param, SingleEntryCommandParameter).PIDXEntry

                    ApplyRegionSettings()
                    QueryMaintainNodes()

                Case "TORRANOR_EditTemplates", "TORRANOR_ShowTemplates"
                    ' Template commands are handled only in a template region and only when a
                    ' parameter is present. The element is looked up by the GUID from the
                    ' parameter rather than taken from a PIDXEntry.
                    If IsTemplateRegion AndAlso e.Param IsNot Nothing Then
                        Dim guid As String = DirectCast(e.Param, SingleEntryCommandParameter).GUID
                        m_SelectedElement = DataElements.SelectElement(m_ds, guid, Nothing)
                        QueryMaintainNodes()
                    End If
            End Select
        Catch ex As Exception
            LogHandler.LogDebug(GetType(MTTreeViewModel), "CommandExecuted failed: " + ex.ToString())
        End Try

    End Sub

#End Region

End Class

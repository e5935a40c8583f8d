' Hooks a maintenance module into the host shell: it places maintenance, device-check and RKVI
' views into named regions and adds toolbar buttons. It also connects to the shell's command and
' element events. Initialize registers the commands, then fills every region that already exists
' and every region created later through OnRegionAdded. Executed maintenance requests start, close
' or abort maintenance instances through DBLayerWI, and can-execute queries either block deletion
' of elements with active maintenance or allow the requests. Element state changes abort open
' instances. Field value changes that reach a stored threshold open a new instance and raise the
' threshold, and report data for nameplate reports gets a QR image per row.
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports System.Windows.Input
Imports Microsoft.Practices.Prism.Commands
Imports ISH.XMLStructure
Imports System.Windows
Imports System.Windows.Controls
Imports System.Drawing
Imports MahApps.Metro.Controls
Imports ISH.PlugInLib
Imports ISH.BLL.DRARALIO
Imports ISH.BLL.Reporting
Imports System.IO
Imports ISH.QRCode
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports System.Windows.Threading
Imports TORRANORRegions = TORRANOR.Framework.Core.Regions
''' <summary>
''' OnDemand:=False makes Prism load and initialize the module at startup, not on first request.
''' </summary>
<[Module](ModuleName:="WIModule", OnDemand:=False)>
Public Class WIModule
    Implements IModule

    ''' <summary>
    ''' Dependencies come from the constructor; m_Container resolves views and view models, and m_ds
    ''' is the data source handed to every DBLayerWI call in this class.
    ''' </summary>
    Private m_AppsSpace As ApplicationSpace
    Private m_Container As IUnityContainer
    Private m_Regionmanager As IRegionManager
    Private m_Registry As IRegionViewRegistry
    Private m_EventAggregator As IEventAggregator
    Private m_ds As ISHDataSource

    ''' <summary>
    ''' UpdateReportDataSet deletes and recreates this folder on each report data update, so nothing
    ''' in it survives from one report to the next.
    ''' </summary>
    Private m_TempImageFolder As String = Path.Combine(ISH.PlugInLib.PlugInManager.AppDataPath, "Reports\TempPfeilerImage\")

    ''' <summary>
    ''' The commands are built once in the constructor, so replaying the toolbar region reuses the
    ''' same instances and the Contains check in AddButtonToMainToolbar can skip a second
    ''' registration.
    ''' </summary>
    Private m_ShowResponsiblesCommand As DelegateCommand(Of Object)
    Private m_ShowMaintainCommand As DelegateCommand(Of Object)
    Private m_ShowReportsCommand As DelegateCommand(Of Object)
    Private m_ShowValSampleCommand As DelegateCommand(Of Object)
    Private m_ShowQualifiationsCommand As DelegateCommand(Of Object)
    Private m_HelpCommand As DelegateCommand(Of Object)

    ''' <summary>
    ''' The list container, MGDMain and MGDList are created once and moved between regions on later
    ''' calls; the other view fields are replaced by the new control on each call.
    ''' </summary>
    Private m_MTListView As MTTree
    Private m_MTListViewContainer As MTListListViewContainer
    Private m_MGDMain As MGDMain
    Private m_MGDList As MGDList

    Private m_RKVIItem As RKVIItem
    Private m_RKVIMain As RKVIMain
    Private m_RKVIVersion As RKVIVersion
    Private m_RKVIMerkmal As RKVIMerkmal
    Private m_RKVIGruppe As RKVIGruppe

    Private m_GeraetePruefung As GeraetePruefung
    Private m_GeraetAusscheiden As GeraetAusscheiden

    Private m_GeraeteFreigabe As GeraeteFreigabe


    ''' <summary>
    ''' Stores the injected services and wires each DelegateCommand to its handler; no UI or region
    ''' work happens until Initialize.
    ''' </summary>
    Public Sub New(ByVal container As IUnityContainer, ByVal appsSpace As ApplicationSpace, ByVal regionmanager As IRegionManager, ByVal registry As IRegionViewRegistry, ByVal eventaggregator As IEventAggregator, ByVal ds As ISHDataSource)
        m_Container = container
        m_AppsSpace = appsSpace
        m_Regionmanager = regionmanager
        m_Registry = registry
        m_EventAggregator = eventaggregator
        m_ShowResponsiblesCommand = New DelegateCommand(Of Object)(AddressOf OnResponsibles)
        m_ShowMaintainCommand = New DelegateCommand(Of Object)(AddressOf OnDefinitions)
        m_ShowReportsCommand = New DelegateCommand(Of Object)(AddressOf OnShowReports)
        m_ShowValSampleCommand = New DelegateCommand(Of Object)(AddressOf OnShowValSample)
        m_HelpCommand = New DelegateCommand(Of Object)(AddressOf OnShowHelp)
        m_ShowQualifiationsCommand = New DelegateCommand(Of Object)(AddressOf OnShowQualifications)
        m_ds = ds
    End Sub

    Public Sub Initialize() Implements IModule.Initialize
        ' Commands must be registered before regions are filled, because the toolbar case in
        ' OnRegionAdded looks them up with GetCommand and skips any it cannot find.
        Commands.RegisterCommands(m_ds, m_AppsSpace)

        Dim bootstrapper As AppSpaceBootStrapper = m_Container.Resolve(Of AppSpaceBootStrapper)()
        ' The handler is attached before the replay loop, so regions created later are populated
        ' the same way as the ones that already exist.
        AddHandler bootstrapper.RegionAdded, AddressOf OnRegionAdded

        ' Regions that existed before this module loaded never raise RegionAdded, so each one is
        ' passed to OnRegionAdded through a synthetic event argument.
        For Each reg As IRegion In m_Regionmanager.Regions
            OnRegionAdded(Nothing, New RegionAddedEventArgs(reg))
        Next

        'Subscribe to CanExecute of the ExecuteCommand
        m_EventAggregator.GetEvent(Of CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)
        ' The True argument keeps a strong reference to each handler, so the subscriptions are not
        ' dropped when nothing else holds the module.
        m_EventAggregator.GetEvent(Of CanCommandExecuteEvent).Subscribe(AddressOf OnCanCommandExecuted, True)
        m_EventAggregator.GetEvent(Of ElementStateChangedEvent).Subscribe(AddressOf OnElementStateChanged, True)
        m_EventAggregator.GetEvent(Of ADEFieldValueChangedEvent).Subscribe(AddressOf OnADEFieldValueChanged, True)
        RegisterSearchProvider()
    End Sub

    ''' <summary>
    ''' Creates one shared MaintenanceSearchProvider and adds it to the plug-in manager under its
    ''' Id. Without a plug-in manager or with no application spaces it returns silently. An existing
    ''' Instance is reused, so repeated calls do not add it twice. It reads from the active
    ''' project's default data source, not from m_ds.
    ''' </summary>
    Private Sub RegisterSearchProvider()
        If (PlugInManager.Instance Is Nothing OrElse Infrastructure.AppSpaces Is Nothing) Then Return
        If (Not Infrastructure.AppSpaces.Count > 0) Then Return
        If (MaintenanceSearchProvider.Instance Is Nothing) Then
            MaintenanceSearchProvider.Instance = New MaintenanceSearchProvider(ISH.XMLStructure.XMLProject.ActiveProject.DefaultDataSource)
            Call PlugInManager.Instance.SearchProviders.Add(MaintenanceSearchProvider.Instance.Id, MaintenanceSearchProvider.Instance)
        End If
    End Sub

    ''' <summary>
    ''' Chooses what to add by region name and ignores names it does not know. Any exception,
    ''' including a failed region-manager cast, is shown in a message box and not rethrown, so
    ''' during the replay in Initialize one failing region does not stop the others.
    ''' </summary>
    Private Sub OnRegionAdded(ByVal sender As Object, ByVal e As RegionAddedEventArgs)
        Try
            Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
            Select Case e.RegionName
                Case "WI_MTList"
                    AddMTList(e)
                Case "WI_MTListListViewContainer"
                    AddMTListListView(e)
                Case "WI_MGDMain"
                    AddMGDMain(e)
                Case "WI_MGDList"
                    AddMGDList(e)
                Case "WI_MGDJump"
                    rm.AddControlToRegionStatic(Of MGDJumpToList)(e, m_AppsSpace)
                Case "WI_GePruefList"
                    rm.AddControlToRegion(Of GePruefListView, GePruefListViewModel)(e, m_AppsSpace)
                Case "WI_GePruefList_Static"
                    rm.AddControlToRegionStatic(Of GePruefListView, GePruefListViewModel)(e, m_AppsSpace)
                Case "WI_GEPRUEF_Data_Static"
                    rm.AddControlToRegionStatic(Of GePruefElDataView, GePruefElDataViewModel)(e, m_AppsSpace)
                ' Each toolbar button appears only if its command exists and can execute (see
                ' AddButtonToMainToolbar); the help button appears only when a help link is set.
                Case TORRANORRegions.MainToolBar
                    AddButtonToMainToolbar(e.Region, m_AppsSpace.GetCommand(Commands.WI_Edit_Responsibles), m_ShowResponsiblesCommand)
                    AddButtonToMainToolbar(e.Region, m_AppsSpace.GetCommand(Commands.WI_Edit_MaintenaceDefs), m_ShowMaintainCommand)
                    AddButtonToMainToolbar(e.Region, m_AppsSpace.GetCommand(Commands.WI_Reports), m_ShowReportsCommand)
                    AddButtonToMainToolbar(e.Region, m_AppsSpace.GetCommand(Commands.WI_Qualifications), m_ShowQualifiationsCommand)
                    AddHelpButton(e.Region, m_HelpCommand)
                Case TORRANORRegions.TemplateObjectTreeTabControl
                    ' The definitions tab is added only when the security provider allows the
                    ' edit-definitions command; view and view model are resolved separately and
                    ' joined through DataContext.
                    If (m_AppsSpace.SecurityProvider.IsCommandAviable(Commands.WI_Edit_MaintenaceDefs)) Then
                        Dim tabctrl As New TabItem
                        tabctrl.Header = "Wartungsdefinitionen"
                        ControlsHelper.SetHeaderFontSize(tabctrl, 20)
                        Dim uc As MTDefinitionsTree = m_Container.Resolve(Of MTDefinitionsTree)()
                        uc.DataContext = m_Container.Resolve(Of MTDefinitionsTreeViewModel)()
                        tabctrl.Content = uc
                        e.Region.Add(tabctrl, "Wartungsdefinitionen")
                    End If
                Case "Geraeteliste"
                    rm.AddControlToRegionStatic(Of GeraeteList, GeraeteListViewModel)(e, m_AppsSpace)
                Case "IGP_GeraetePruefung"
                    AddGeraetePruefung(e)
                Case "IGP_GeraetAusscheiden"
                    AddGeraetAusscheiden(e)
                Case "IGP_GeraeteFreigabe"
                    AddGeraeteFreigabe(e)
                Case "RKVI_Main"
                    AddRKVIMain(e)
                Case "RKVI_Version"
                    AddRKVIVersion(e)
                Case "RKVI_Merkmal"
                    AddRKVIMerkmal(e)
                Case "RKVI_Item"
                    AddRKVIItem(e)
                Case "RKVI_Gruppe"
                    AddRKVIGruppe(e)
            End Select

        Catch ex As Exception
            MsgBox("Fehler beim auflösen einer Region." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    ''' <summary>
    ''' The button is bound straight to the DelegateCommand instead of going through a UICommand, so
    ''' no can-execute check of the application space applies to it.
    ''' </summary>
    Private Sub AddValSample(ByVal e As RegionAddedEventArgs)
        Dim btn As New Button()
        btn.Command = m_ShowValSampleCommand
        btn.Content = "Validierung"
        e.Region.Add(btn)
    End Sub

    ''' <summary>
    ''' The region manager creates view and view model; the view is then handed back to the view
    ''' model. The cast assumes the view's DataContext is an MTTreeViewModel.
    ''' </summary>
    Private Sub AddMTList(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        m_MTListView = CType(rm.AddControlToRegionStatic(Of MTTree, MTTreeViewModel)(e, m_AppsSpace), MTTree)
        CType(m_MTListView.DataContext, MTTreeViewModel).View = m_MTListView
    End Sub

    ''' <summary>
    ''' The first call resolves and adds the container. Later calls move the same instance: a WPF
    ''' element can have only one logical parent, so it is first removed from this region if
    ''' present, or detached from a ContentControl by clearing Content, and then added. Any other
    ''' parent type throws, and OnRegionAdded shows the error.
    ''' </summary>
    Private Sub AddMTListListView(ByVal e As RegionAddedEventArgs)
        If m_MTListViewContainer Is Nothing Then
            m_MTListViewContainer = m_Container.Resolve(Of MTListListViewContainer)()
            e.Region.Add(m_MTListViewContainer)
        Else
            Dim oparent = LogicalTreeHelper.GetParent(m_MTListViewContainer)
            If e.Region.Views.Contains(m_MTListViewContainer) Then e.Region.Remove(m_MTListViewContainer)
            If oparent Is Nothing Then
                e.Region.Add(m_MTListViewContainer)
            ElseIf TypeOf (oparent) Is ContentControl Then
                CType(oparent, ContentControl).Content = Nothing
                e.Region.Add(m_MTListViewContainer)
            Else
                Throw New Exception("Parent type unknown - " + oparent.GetType().FullName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same move logic as AddMTListListView, but resolving and moving are not exclusive, so a first
    ''' call also passes the parent check (parent Nothing, plain add).
    ''' </summary>
    Private Sub AddMGDMain(ByVal e As RegionAddedEventArgs)
        If m_MGDMain Is Nothing Then
            m_MGDMain = m_Container.Resolve(Of MGDMain)()
        End If
        Dim oparent = LogicalTreeHelper.GetParent(m_MGDMain)
        If e.Region.Views.Contains(m_MGDMain) Then e.Region.Remove(m_MGDMain)
        If oparent Is Nothing Then
            e.Region.Add(m_MGDMain)
        ElseIf TypeOf (oparent) Is ContentControl Then
            CType(oparent, ContentControl).Content = Nothing
            e.Region.Add(m_MGDMain)
        Else
            Throw New Exception("Parent type unknown - " + oparent.GetType().FullName)
        End If
    End Sub

    ''' <summary>
    ''' Same create-once-and-move logic as AddMGDMain, for MGDList.
    ''' </summary>
    Private Sub AddMGDList(ByVal e As RegionAddedEventArgs)
        If m_MGDList Is Nothing Then
            m_MGDList = m_Container.Resolve(Of MGDList)()
        End If
        Dim oparent = LogicalTreeHelper.GetParent(m_MGDList)
        If e.Region.Views.Contains(m_MGDList) Then e.Region.Remove(m_MGDList)
        If oparent Is Nothing Then
            e.Region.Add(m_MGDList)
        ElseIf TypeOf (oparent) Is ContentControl Then
            CType(oparent, ContentControl).Content = Nothing
            e.Region.Add(m_MGDList)
        Else
            Throw New Exception("Parent type unknown - " + oparent.GetType().FullName)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as AddMTList: the returned view is stored and handed to its own view model.
    ''' </summary>
    Private Sub AddRKVIMain(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        m_RKVIMain = CType(rm.AddControlToRegionStatic(Of RKVIMain, RKVIMainViewModel)(e, m_AppsSpace), RKVIMain)
        CType(m_RKVIMain.DataContext, RKVIMainViewModel).View = m_RKVIMain
    End Sub

    ''' <summary>
    ''' The view is added without a view model; the view model is resolved from the application
    ''' space's container, not m_Container, and set through the VM property. The Merkmal, Item and
    ''' Gruppe methods below work the same way.
    ''' </summary>
    Private Sub AddRKVIVersion(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        Me.m_RKVIVersion = CType(rm.AddControlToRegionStatic(Of RKVIVersion)(e, m_AppsSpace), RKVIVersion)
        Me.m_RKVIVersion.VM = m_AppsSpace.UnityContainer.Resolve(Of RKVIVersionViewModel)()
    End Sub

    Private Sub AddRKVIMerkmal(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        Me.m_RKVIMerkmal = CType(rm.AddControlToRegionStatic(Of RKVIMerkmal)(e, m_AppsSpace), RKVIMerkmal)
        Me.m_RKVIMerkmal.VM = m_AppsSpace.UnityContainer.Resolve(Of RKVIMerkmalViewModel)()
    End Sub

    Private Sub AddRKVIItem(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        Me.m_RKVIItem = CType(rm.AddControlToRegionStatic(Of RKVIItem)(e, m_AppsSpace), RKVIItem)
        Me.m_RKVIItem.VM = m_AppsSpace.UnityContainer.Resolve(Of RKVIItemViewModel)()
    End Sub

    Private Sub AddRKVIGruppe(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        Me.m_RKVIGruppe = CType(rm.AddControlToRegionStatic(Of RKVIGruppe)(e, m_AppsSpace), RKVIGruppe)
        Me.m_RKVIGruppe.VM = m_AppsSpace.UnityContainer.Resolve(Of RKVIGruppeViewModel)()
    End Sub

    ''' <summary>
    ''' Same view-to-view-model back reference as AddMTList; the field is replaced each time the
    ''' region is added.
    ''' </summary>
    Private Sub AddGeraetePruefung(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        m_GeraetePruefung = CType(rm.AddControlToRegionStatic(Of GeraetePruefung, GeraetePruefungViewModel)(e, m_AppsSpace), GeraetePruefung)
        CType(m_GeraetePruefung.DataContext, GeraetePruefungViewModel).View = m_GeraetePruefung
    End Sub

    Private Sub AddGeraetAusscheiden(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        m_GeraetAusscheiden = CType(rm.AddControlToRegionStatic(Of GeraetAusscheiden, GeraetAusscheidenViewModel)(e, m_AppsSpace), GeraetAusscheiden)
        CType(m_GeraetAusscheiden.DataContext, GeraetAusscheidenViewModel).View = m_GeraetAusscheiden
    End Sub

    Private Sub AddGeraeteFreigabe(ByVal e As RegionAddedEventArgs)
        Dim rm = CType(e.Region.RegionManager, TORRANORRegionManager)
        m_GeraeteFreigabe = CType(rm.AddControlToRegionStatic(Of GeraeteFreigabe, GeraeteFreigabeViewModel)(e, m_AppsSpace), GeraeteFreigabe)
        CType(m_GeraeteFreigabe.DataContext, GeraeteFreigabeViewModel).View = m_GeraeteFreigabe
    End Sub

    ''' <summary>
    ''' Handles three groups of executed commands: object view/edit refreshes regions, maintenance
    ''' requests change instances in the database, and the last-date query writes its result back
    ''' into the parameter. Errors are logged and not shown to the user.
    ''' </summary>
    Private Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    ' After an object is viewed or edited, only the listed regions that currently
                    ' exist are refilled; the toolbar and tab regions are left out, so their
                    ' buttons and tabs are not added twice.
                    For Each reg As IRegion In m_Regionmanager.Regions
                        Dim rae As New RegionAddedEventArgs(reg)
                        Select Case rae.RegionName
                            Case "WI_MTList", "WI_MTListListViewContainer", "WI_MGDJump", "WI_GePruefList", "WI_GePruefList_Static", "WI_GEPRUEF_Data_Static"
                                OnRegionAdded(Me, rae)
                            Case "IGP_GeraetePruefung"
                                AddGeraetePruefung(rae)
                            Case "IGP_GeraeteFreigabe"
                                AddGeraeteFreigabe(rae)
                        End Select
                    Next
                ' Each request reloads the element's maintenance rows and uses the first row whose
                ' DEF_UID matches the definition UID, formatted in lowercase for the filter. If
                ' there is no matching row, or the parameter is not an MTCommandParameter, nothing
                ' happens.
                Case "WI_Request_Start_MT", "WI_Request_Abort_MT", "WI_Request_Close_MT"
                    If (TypeOf (e.Param) Is MTCommandParameter) Then
                        Dim param = DirectCast(e.Param, MTCommandParameter)
                        Dim oData = DBLayerWI.SelectMaintainList(m_ds, param.Entry.TypeId, param.Entry.HID.ToString, False, False, True, True, False)
                        If (oData IsNot Nothing AndAlso oData.Rows.Count > 0) Then
                            Dim aryRes = oData.Select("DEF_UID = '" & param.DefinitionUID.ToString().ToLower() & "'", String.Empty, DataViewRowState.CurrentRows)
                            If (aryRes.Length > 0) Then
                                Dim drMT = aryRes(0)
                                ' INTERVALL and ITYPE_ID are the interval count and type that
                                ' CalculateNextDate uses to step from a date to the next due date.
                                Dim iCircle As Integer = CInt(drMT("INTERVALL"))
                                Dim itype As MTIntervalTypes = CInt(drMT("ITYPE_ID"))
                                ' Start: values from the parameter win; otherwise the last date is
                                ' now, the next date is calculated, and the reminder is 14 days
                                ' before the next date, e.g. a due date on day 100 gives a
                                ' reminder on day 86.
                                If (e.Command.Name = "WI_Request_Start_MT") Then
                                    Dim dtLast = If(param.DateLast.HasValue, param.DateLast.Value, Now)
                                    Dim dtNextMT As Date? = If(param.DateMT.HasValue, param.DateMT.Value, DBLayerWI.CalculateNextDate(m_ds, iCircle, itype, dtLast, "", ""))
                                    Dim dtRemind As DateTime = If(param.DateRemind.HasValue, param.DateRemind.Value, dtNextMT.Value.AddDays(-14))
                                    DBLayerWI.InsertMaintainInstance(m_ds, CType(drMT("ASSIGN_UID"), Guid), param.Entry.HID.ToString(), dtLast, dtNextMT.Value, dtRemind, String.Empty, String.Empty, String.Empty, 0, "MAN", CStr(0), 0)
                                ElseIf (e.Command.Name = "WI_Request_Close_MT") Then
                                    ' With no instance state on the row and no stop requested,
                                    ' there is nothing open to close, so a new cycle simply starts
                                    ' from the processed date (or now).
                                    If (IsDBNull(drMT("INS_STATE")) AndAlso Not param.StopMT) Then
                                        Dim noneStopDtLast As Date = If(param.DateProcessed.HasValue, param.DateProcessed.Value, Now)
                                        Dim noneStopDtNextMT = If(param.DateMT.HasValue, param.DateMT.Value, DBLayerWI.CalculateNextDate(m_ds, iCircle, itype, noneStopDtLast, "", ""))
                                        Dim noDtRemind As Date? = If(param.DateRemind.HasValue, param.DateRemind.Value, CType(noneStopDtNextMT.Value.AddDays(-14), Date?))

                                        DBLayerWI.InsertMaintainInstance(m_ds, CType(drMT("ASSIGN_UID"), Guid), param.Entry.HID.ToString(), noneStopDtLast, noneStopDtNextMT.Value, noDtRemind.Value, String.Empty, String.Empty, String.Empty, 0, "MAN", CStr(0), 0)
                                    Else
                                        'close careful the actual MT
                                        Dim CommentREM As String = If(drMT("INS_REMINDPNR").ToString <> String.Empty, drMT("INS_REMINDPNR").ToString, String.Empty)
                                        ' The reminder person and mail of the closed instance are
                                        ' carried over to the follow-up instance.
                                        Dim MailREM As String = If(drMT("INS_REMINDMAIL").ToString <> String.Empty, drMT("INS_REMINDMAIL").ToString, String.Empty)
                                        ' Without a given last date, the new cycle starts from the
                                        ' closed instance's stored due date, so the schedule keeps
                                        ' its rhythm even when work was done late.
                                        Dim dtLast = If(param.DateLast.HasValue, param.DateLast.Value, ISH.BLL.FMCommon.FromX14Date(drMT("INS_DATEMT")))
                                        Dim dtNextMT = If(param.DateMT.HasValue, param.DateMT.Value, DBLayerWI.CalculateNextDate(m_ds, iCircle, itype, dtLast, "", ""))
                                        ' Without a given reminder, the stored reminder date is
                                        ' moved forward by one interval, so the follow-up keeps
                                        ' roughly the same lead time before its due date.
                                        Dim dtRemind = If(param.DateRemind.HasValue, CType(param.DateRemind.Value, Date?), DBLayerWI.CalculateNextDate(m_ds, iCircle, itype, ISH.BLL.FMCommon.FromX14Date(drMT("INS_DATEREMIND")), "", ""))

                                        Dim dtProcessed As DateTime = If(param.DateProcessed.HasValue, param.DateProcessed.Value, Now)
                                        ' The current instance is closed with the processed date,
                                        ' which is now when the parameter has none.
                                        DBLayerWI.CloseMaintainInstance(m_ds, CInt(drMT("INS_ID")), False, dtProcessed)

                                        ' StopMT closes the current instance without creating a
                                        ' successor, which ends the cycle.
                                        If (Not param.StopMT) Then
                                            DBLayerWI.InsertMaintainInstance(m_ds, CType(drMT("ASSIGN_UID"), Guid), param.Entry.HID.ToString(), dtLast, dtNextMT.Value, dtRemind.Value, CommentREM, MailREM, String.Empty, 0, "MAN", CStr(0), 0)
                                        End If
                                    End If
                                ElseIf (e.Command.Name = "WI_Request_Abort_MT") Then
                                    ' OnCanCommandExecuted enables abort only when the row has an
                                    ' INS_ID whose state is Opened.
                                    DBLayerWI.AbortMaintainInstance(m_ds, CType(drMT("INS_ID"), Integer))
                                End If
                            End If
                        End If
                    End If
                ' Works as a query: param.DateProcessed is set from the newest history entry with
                ' state 90; with none, from the current instance's INS_DATELAST; otherwise it is
                ' left unchanged.
                Case "WI_Get_LastDateProcessed"
                    If (TypeOf (e.Param) Is MTCommandParameter) Then
                        Dim param = DirectCast(e.Param, MTCommandParameter)
                        If (param.Entry IsNot Nothing) Then
                            Dim oData = DBLayerWI.SelectMaintainList(m_ds, param.Entry.TypeId, param.Entry.HID.ToString, False, False, True, True, False)
                            If (oData IsNot Nothing AndAlso oData.Rows.Count > 0) Then
                                Dim aryRes = oData.Select("DEF_UID = '" & param.DefinitionUID.ToString().ToLower() & "'", String.Empty, DataViewRowState.CurrentRows)
                                If (aryRes.Length > 0) Then
                                    Dim dtHist = DBLayerWI.SelectMaintainHistory(m_ds, param.Entry.HID.ToString, CType(aryRes(0)("ASSIGN_UID"), Guid), False)
                                    Dim dvWork As DataView = Nothing
                                    If (dtHist IsNot Nothing AndAlso dtHist.Rows.Count > 0) Then
                                        ' Sorting by INS_DATESTART descending puts the most
                                        ' recently started matching entry first, and only that
                                        ' entry is read.
                                        dvWork = New DataView(dtHist, "INS_STATE = 90", "INS_DATESTART DESC", DataViewRowState.CurrentRows)
                                    End If
                                    If (dvWork IsNot Nothing AndAlso dvWork.Count > 0) Then
                                        param.DateProcessed = ISH.BLL.FMCommon.FromX14Date(dvWork(0)("INS_DATEPROCESSED").ToString())
                                    ElseIf (Not IsDBNull(aryRes(0)("INS_ID"))) Then
                                        param.DateProcessed = ISH.BLL.FMCommon.FromX14Date(aryRes(0)("INS_DATELAST").ToString())
                                    End If
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(WIModule), "OnCommandExecuted", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the module veto commands: deletion-like commands are blocked for elements with active
    ''' maintenance, and WI_Request commands are enabled only under the conditions below.
    ''' </summary>
    Private Sub OnCanCommandExecuted(ByVal e As CanCommandExecuteEventsArgs)
        If (e.CommandName = "TORRANOR_Object_Remove" OrElse
            e.CommandName = "TORRANOR_Object_Delete" OrElse
            e.CommandName = "TORRANOR_DeactivateElement" OrElse
            e.CommandName = "TORRANOR_ChangeType" OrElse
            e.CommandName = "TORRANOR_CreateSuccessorElement") Then

            Try
                ' With no parameter the method returns and CanExecute keeps whatever value it had.
                If (e.Param Is Nothing) Then Return
                Dim list As List(Of SingleEntryCommandParameter)
                If (TypeOf (e.Param) Is List(Of SingleEntryCommandParameter)) Then
                    list = CType(e.Param, List(Of SingleEntryCommandParameter))
                ElseIf (TypeOf (e.Param) Is SingleEntryCommandParameter) Then
                    list = New List(Of SingleEntryCommandParameter)
                    list.Add(CType(e.Param, SingleEntryCommandParameter))
                Else
                    ' Any other parameter type throws; the error is shown and CanExecute is left
                    ' unchanged.
                    Throw New InvalidOperationException("Invalid CommandParameter.")
                End If
                For Each param In list
                    ' Each element with active instances adds its own reason, so three such
                    ' elements give three identical reasons.
                    If (DBLayerWI.HasElementMaintainInstances(m_ds, param.HID.ToString, True)) Then
                        e.CanExecute = False
                        e.Reasons.Add("Element hat aktive Wartungen.")
                    End If
                Next
            Catch ex As Exception : ISH.LogHandler.ShowError(GetType(WIModule), "Fehler beim auswerten der Löschberechtigung.", ex)
            End Try
        ElseIf (e.CommandName Like "WI_Request*") Then
            Try
                ' Starts from False and sets True only on an explicit positive check, so any early
                ' Return, missing row or exception keeps the request disabled.
                e.CanExecute = False
                If (TypeOf (e.Param) Is MTCommandParameter) Then
                    Dim dx = CType(e.Param, MTCommandParameter)
                    Dim oData = DBLayerWI.SelectMaintainList(m_ds, dx.Entry.TypeId, dx.Entry.HID.ToString, False, False, True, True, False)
                    If (oData IsNot Nothing AndAlso oData.Rows.Count > 0) Then
                        Dim varRes = oData.Select("DEF_UID = '" & dx.DefinitionUID.ToString().ToLower() & "'", String.Empty, DataViewRowState.CurrentRows)
                        If (varRes.Length > 0) Then
                            Dim dr = varRes(0)
                            If (e.CommandName = "WI_Request_Start_MT") Then
                                If (dr IsNot Nothing) Then
                                    Dim iCircle As Integer = CInt(dr("INTERVALL"))
                                    Dim iType As MTIntervalTypes = CInt(dr("ITYPE_ID"))
                                    'Call update if no SingleMT type (0) or MT no Circletype (7)
                                    If (iCircle = 0 OrElse iType = MTIntervalTypes.High_Cleaning OrElse iType = MTIntervalTypes.Bedarf) Then Return

                                    ' Start is offered only when no instances exist for this
                                    ' assignment's ASSIGN_UID and PIDX_UID.
                                    If (Not DBLayerWI.HasAssignInstances(m_ds, CType(dr("ASSIGN_UID"), Guid), CType(dr("PIDX_UID"), Guid))) Then
                                        e.CanExecute = True
                                    End If
                                End If
                            ElseIf (e.CommandName = "WI_Request_Close_MT" OrElse
                                e.CommandName = "WI_Request_Abort_MT") Then
                                ' Close and abort need an existing instance that is in state
                                ' Opened.
                                If (dr IsNot Nothing AndAlso Not IsDBNull(dr("INS_ID"))) Then
                                    If dr("INS_STATE") = MTStates.Opened Then e.CanExecute = True
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception : ISH.LogHandler.ShowError(GetType(WIModule), "Fehler beim auswerten der Wartungsberechtigung.", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Skips commands that are not registered or cannot execute in this application space. The
    ''' button is bound to the UICommand, and the module's DelegateCommand is registered into it
    ''' only once, so replaying the toolbar region does not register the handler a second time.
    ''' </summary>
    Private Sub AddButtonToMainToolbar(ByVal region As IRegion, ByVal cmd As UICommand, ByVal command As DelegateCommand(Of Object))
        If (cmd Is Nothing) Then Return
        If (Not m_AppsSpace.CanCommandExecute(cmd.Id, Nothing)) Then Return
        Dim btn As New Button()
        btn.Command = cmd
        btn.Content = cmd.Text

        If Not cmd.RegisteredCommands.Contains(command) Then
            cmd.RegisterCommand(command)
        End If
        region.Add(btn)
    End Sub

    Private Sub AddHelpButton(ByVal region As IRegion, ByVal command As DelegateCommand(Of Object))
        ' Without a help link no button is added; OnShowHelp would pass that link to the help
        ' viewer.
        If (m_AppsSpace.HelpLink = String.Empty) Then Return
        Dim btn As New Button()
        btn.Command = command
        Dim resDic As New ResourceDictionary
        ' The style comes from a resource dictionary in the framework assembly, loaded through a
        ' relative pack URI each time a help button is created.
        resDic.Source = New Uri("/TORRANOR.Framework.Core;component/UI/UIParts/HelpButtonStyle.xaml", UriKind.RelativeOrAbsolute)
        btn.Style = CType(resDic.Item("TorranorHelpButton"), Style)
        region.Add(btn)
    End Sub

    Private Sub AddItemToContextMenu(ByVal region As IRegion, ByVal cmd As UICommand, ByVal command As DelegateCommand(Of Object))
    End Sub

    Private Sub OnResponsibles(ByVal param As Object)
        Try
            ' Shown non-modally, so the caller continues at once.
            Dim d = FDialog.CreateDialog(Of MTResponsibles)("Verantwortliche Personen", m_Container)
            d.Show()
        Catch ex As Exception
            MsgBox("Fehler beim anzeigen der Verantwortlichen." & vbCrLf & ex.Message, MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    Private Sub OnDefinitions(ByVal param As Object)
        Try
            ' Shown modally at a fixed size of 1024 by 600.
            Dim dlg As FDialog = FDialog.CreateDialog(Of MTDefinitionsTree, MTDefinitionsTreeViewModel)("Wartungsdefinitionen", m_Container, True)
            dlg.Height = 600
            dlg.Width = 1024
            dlg.ShowDialog()
        Catch ex As Exception : ISH.LogHandler.ShowError(GetType(WIModule), "Fehler beim Anzeigen der Definitionen." + vbCrLf + ex.Message, ex)
        End Try
    End Sub

    Private Sub OnShowReports(ByVal param As Object)
        Try
            ' CallingModule is set to WI before the dialog is created so that code resolved while
            ' building it can read it; it is reset right after Show because Show returns at once.
            m_Container.RegisterInstance(Of String)("CallingModule", "WI")
            Dim dlg = FDialog.CreateDialog(Of TORRANOR.Framework.Core.Reports)("Berichte Wartung / Instandhaltung", m_Container)
            ' Each cast assumes a specific type: Reports for the UI part, ReportsViewModel for its
            ' DataContext and ucReports for the report content. A mismatch throws and is shown by
            ' the error handler.
            AddHandler CType(CType(CType(dlg.UIPart, TORRANOR.Framework.Core.Reports).DataContext, ReportsViewModel).ReportContent, ISH.BLL.Reporting.ucReports).UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
            dlg.Show()

            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception : ISH.LogHandler.ShowError(GetType(WIModule), "Fehler beim öffnen der Berichte.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a QR image column only for reports whose file name starts with anlagenschild, in any
    ''' case; other reports leave UpdatedData unset. The temp folder is reset for every report
    ''' either way.
    ''' </summary>
    Private Sub UpdateReportDataSet(ByVal sender As Object, ByVal e As ISH.BLL.Reporting.UpdateReportDataSetEventArgs)
        Try
            Dim reportname As String = IO.Path.GetFileNameWithoutExtension(e.ReportName)
            If IO.Directory.Exists(m_TempImageFolder) Then IO.Directory.Delete(m_TempImageFolder, True)
            IO.Directory.CreateDirectory(m_TempImageFolder)

            If reportname.ToLower.StartsWith("anlagenschild") Then

                ' Works on a copy so the caller's original data is not changed.
                e.UpdatedData = e.Data.Copy

                ' Dropping and re-adding the column makes sure it has the Byte() type the report
                ' expects, whatever type an existing column had.
                If (e.UpdatedData.Columns.Contains("InventarnummerQR")) Then e.UpdatedData.Columns.Remove("InventarnummerQR")
                e.UpdatedData.Columns.Add("InventarnummerQR", GetType(Byte()))

                Dim RKVViewQRLink As String = ""
                ' Reports ending in nurhid encode only the HID. Otherwise the web link comes from
                ' the WI setting for this application space, or from the web layer as a fallback;
                ' it gets a trailing slash and the goto fragment, and each HID is appended to it.
                ' If no link is found, a message is shown and the QR codes hold only the HID.
                If Not reportname.ToLower.EndsWith("nurhid") Then
                    RKVViewQRLink = DataSettings.SelectSetting(m_ds, "WI", "REPORT_RKVVIEWWEB_URL", m_AppsSpace.Id)
                    If String.IsNullOrEmpty(RKVViewQRLink) Then RKVViewQRLink = ISH.BLL.FMWebLayer.GetRKVViewWebURL(m_ds)
                    If (RKVViewQRLink = "") Then
                        MsgBox("Der Link für RKV-View Web wurde nicht gefunden.", MsgBoxStyle.Information)
                    ElseIf (Not RKVViewQRLink.Trim.EndsWith("/")) Then
                        RKVViewQRLink = RKVViewQRLink.Trim & "/"
                    End If
                    If RKVViewQRLink <> "" Then RKVViewQRLink = RKVViewQRLink & "#/goto?tga="
                End If

                For Each dr As DataRow In e.UpdatedData.Rows
                    Dim QR As String = dr.Item("HID").ToString
                    If RKVViewQRLink <> "" Then QR = RKVViewQRLink & QR
                    ' The 220-pixel, borderless QR bitmap is cloned to 1 bit per pixel to keep the
                    ' stored BMP small, and the source bitmap is disposed right after.
                    Dim picQR As Bitmap = CType(QRCode.GetQRCode(QR, 220, QRCode.BorderSize.None), Bitmap)
                    Dim picResult = picQR.Clone(New Rectangle(0, 0, picQR.Width, picQR.Height), Imaging.PixelFormat.Format1bppIndexed)
                    picQR.Dispose()
                    Dim myIMS As New IO.MemoryStream

                    picResult.Save(myIMS, Imaging.ImageFormat.Bmp)
                    ' VB array bounds are inclusive, so an upper bound of Length - 1 gives exactly
                    ' Length bytes; the stream is rewound before reading it back.
                    Dim QRB(CInt(myIMS.Length) - 1) As Byte
                    myIMS.Position = 0
                    myIMS.Read(QRB, 0, QRB.Length)
                    myIMS.Dispose()
                    dr.Item("InventarnummerQR") = QRB
                    picResult.Dispose()
                Next
                ' AcceptChanges marks the edited rows as unchanged, so the copy carries no pending
                ' changes.
                e.UpdatedData.AcceptChanges()
            End If
        Catch ex As Exception
            ' The full exception text, including the stack, is shown; the report then runs with
            ' whatever UpdatedData holds.
            MsgBox("Fehler beim ausarbeiten der Berichtsinformationen!" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    Private Sub OnShowQualifications(ByVal param As Object)
        ' Resolves view and view model together and shows them non-modally.
        Dim diag As Window = FDialog.CreateDialog(Of WIQualification, WIQualificationViewModel)("Qualifikationen", m_Container, True)
        diag.Show()
    End Sub

    Private Sub OnShowValSample(ByVal param As Object)
        ' Shown modally, so the command blocks until the dialog closes.
        Dim diag = FDialog.CreateDialog(Of ValidateSample)("Validierungsbeispiel", m_Container)
        diag.ShowDialog()
    End Sub

    Private Sub OnShowHelp(ByVal param As Object)
        Try
            ' The first open Windows Forms form is used as the help owner; with no open form,
            ' Item(0) throws and the error handler reports it.
            PlugInManager.ShowHelp(CType(System.Windows.Forms.Application.OpenForms.Item(0), System.Windows.Forms.Control), m_AppsSpace.HelpLink)
        Catch ex As Exception : ISH.LogHandler.ShowError(GetType(WIModule), "Fehler beim öffnen der Hilfe.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' On any state change of an element, every maintenance row of it that has an INS_ID is
    ''' aborted. The new state is not checked, and exceptions are not caught here.
    ''' </summary>
    Private Sub OnElementStateChanged(ByVal e As ElementStateChangedEventArgs)
        Dim dt = DBLayerWI.SelectMaintainList(m_ds, e.Entry.TypeId, e.Entry.HID.ToString, False, True, True, True, False)
        For Each row As DataRow In dt.Rows
            If row.Item("INS_ID").ToString <> String.Empty Then
                DBLayerWI.AbortMaintainInstance(m_ds, CInt(row.Item("INS_ID")))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Threshold-triggered maintenance. For each assignment of the element, it finds the node whose
    ''' display name matches the field name in any case, plus the stored threshold and cycle value
    ''' for that field. When the node's current value reaches the threshold, the open instance is
    ''' aborted, a new one is inserted with a comment, and the threshold is raised by the cycle
    ''' value.
    ''' </summary>
    Private Sub OnADEFieldValueChanged(ByVal e As ADEFieldValueChangedEventArgs)
        Try

            Dim dt = DBLayerWI.SelectErweiterteZuweisungen(m_ds, e.Hid)
            Dim assignedNodes = ADECommon.DataInterface.GetAssignedNodes(e.Hid)
            Dim infoList As New List(Of ADECommon.Node)
            For Each row As DataRow In assignedNodes.Rows
                Dim i = ADECommon.DataInterface.GetNodeInfo(CInt(row("SourceId")), CInt(row("NodeId")))
                infoList.Add(i)
            Next

            ' Rows are grouped by assign_uid; the Node is chosen by field name alone, so every
            ' group gets the same node. Threshold and CycleValue come from the first row whose key
            ' starts with the matching prefix, or Nothing if there is none.
            Dim res =
From row As DataRow In dt.AsEnumerable()
Where CStr(row.Field(Of String)("key")).StartsWith("ADE_Field_")
Group By assign_uid = CType(row.Field(Of Guid)("assign_uid"), Guid) Into Group
Select New With {
              .assign_uid = assign_uid,
              .Rows = Group,
              .Node = infoList.AsEnumerable.FirstOrDefault(Function(n) n.DisplayName.ToLower = e.FieldName.ToLower),
              .Threshold = Group.
              FirstOrDefault(Function(r As DataRow) r.Field(Of String)("key").StartsWith("ADE_Field_Threshold@TORRANOR_COLUMVALUE_" + e.FieldName))?.Field(Of String)("value"),
              .CycleValue = Group.
              FirstOrDefault(Function(r As DataRow) r.Field(Of String)("key").StartsWith("ADE_Field_CycleValue@TORRANOR_COLUMVALUE_" + e.FieldName))?.Field(Of String)("value")
            }

            If (res.Count > 0) Then
                For Each item In res
                    If item.Node IsNot Nothing Then
                        ' In VB, Nothing compares equal to String.Empty, so a missing threshold or
                        ' cycle value also skips the assignment.
                        If item.Threshold <> String.Empty AndAlso item.CycleValue <> String.Empty Then
                            Dim currentvalue = ADECommon.DataInterface.GetNodeValue(item.Node.SourceId, item.Node.NodeId)
                            ' CDbl parses with the current culture; a non-numeric threshold throws
                            ' and is shown by the error handler.
                            Dim tr As Double = CDbl(item.Threshold)

                            ' The trigger fires at equality too, e.g. value 1000 with threshold
                            ' 1000.
                            If (currentvalue >= tr) Then
                                Dim dt1 = DBLayerWI.SelectMaintainInstances(m_ds, e.Hid, item.assign_uid, MTStates.Opened, False, False, False)
                                If dt1.Rows.Count > 0 Then
                                    Dim id = CInt(dt1.Rows(0).Item("INS_ID"))
                                    DBLayerWI.AbortMaintainInstance(m_ds, id)
                                End If
                                Dim lastD = DateAndTime.Now
                                Dim remind = DateAndTime.Now.AddDays(-14)
                                Dim newid = DBLayerWI.InsertMaintainInstance(m_ds, item.assign_uid, e.Hid, DateAndTime.Now, lastD, remind, String.Empty, String.Empty, String.Empty, 0, "MAN", CStr(0), 0)
                                ' The comment records the node's display name and the value that
                                ' fired the trigger.
                                DBLayerWI.UpdateMaintainInstanceComment(m_ds, newid, String.Format("Auslöser {0} erreicht. Neuer Wert: ", item.Node.DisplayName) & currentvalue)
                                Dim key = "ADE_Field_Threshold@" + item.Node.Name
                                ' The next threshold is the current value plus the cycle, e.g.
                                ' value 1030 with cycle 500 stores 1530 under the key built from
                                ' the node's Name.
                                DBLayerWI.SetErweiterteZuweisung(m_ds, item.assign_uid, e.Hid, key, (currentvalue + CDbl(item.CycleValue)).ToString)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception : ISH.LogHandler.ShowError(GetType(WIModule), "Fehler beim auswerten des ADE-Feldes.", ex)
        End Try

    End Sub

End Class

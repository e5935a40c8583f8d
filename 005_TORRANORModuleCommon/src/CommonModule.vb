' Integrates the shared TORRANOR functions into a Prism application as the non-on-demand module
' "Common". The constructor stores the injected container, application space, event aggregator,
' region services and data source, and starts listening for session value changes. Initialize must
' then run once to set up the shared element handler, build the delegate commands and attach most
' of them to the application space's composite commands. It also wires up regions and event
' aggregator events and registers script icon handlers. After that, document changes, object tree
' selections and session changes to the active highlight list keep the Schilder data, the
' highlight infos and the icon handlers in step.
Imports Auftrag.Core
Imports TORRANOR.Framework.Core
Imports ISH
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIconManager
Imports ISH.ObjectLibrary
Imports ISH.Wpf.Common
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Microsoft.Practices
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Unity
Imports Markup.Core
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Microsoft.Practices.Prism.Commands

<Prism.Modularity.ModuleAttribute(OnDemand:=False, ModuleName:="Common")>
Partial Public Class CommonModule
    Implements Prism.Modularity.IModule


    Private m_Container As IUnityContainer
    Private m_AppSpace As ApplicationSpace
    Private m_Regionmanager As Prism.Regions.IRegionManager
    Private m_Registry As Prism.Regions.IRegionViewRegistry
    Private m_EventAggregator As Prism.Events.IEventAggregator
    Private m_ds As ISHDataSource
    Private m_ElementHandler As ElementHandling
    Private m_SelectedElement As PIDXEntry
    Private m_CopyElementCommand As Prism.Commands.DelegateCommand(Of CopyEntryCommandParameter)
    Private m_ShowIGPReportsCommand As Prism.Commands.DelegateCommand(Of Object)
    Private m_ShowPIDXSortOderDialog As Prism.Commands.DelegateCommand(Of SingleEntryCommandParameter)
    Private m_ShowCAM_Reports As Prism.Commands.DelegateCommand(Of Object)
    Private m_ShowUwmRegItemsSelector As Prism.Commands.DelegateCommand(Of Object)
    Private m_ShowAssignHistory As Prism.Commands.DelegateCommand(Of Object)

    ''' <summary>
    ''' Shared across every instance of the module, so the two selection and extension point
    ''' subscriptions in Initialize happen once per process even if the module is built again, for
    ''' example for a second application space.
    ''' </summary>
    Private Shared m_SharedEventsRegistered As Boolean = False

    Private m_CreateSuccessorElementCommand As Prism.Commands.DelegateCommand(Of List(Of SingleEntryCommandParameter))
    Private m_AssignSuccessorElementCommand As Prism.Commands.DelegateCommand(Of SingleEntryCommandParameter)
    Private m_DeactivateElementCommand As Prism.Commands.DelegateCommand(Of List(Of SingleEntryCommandParameter))
    Private m_EditTemplatesCommand As DelegateCommand(Of Object)
    Private m_ChangeTypeCommand As DelegateCommand(Of SingleEntryCommandParameter)
    Private m_ShowDataHistory As Prism.Commands.DelegateCommand(Of Object)
    Private m_SelectInTree As Prism.Commands.DelegateCommand(Of Object)
    Private m_SchildTypConfig As Prism.Commands.DelegateCommand(Of Object)
    Private m_SchildSyncCommand As Prism.Commands.DelegateCommand(Of Object)
    Private m_BestandnehmerConfigCommand As Prism.Commands.DelegateCommand(Of Object)
    Private m_HinweispfeilerReportCommand As DelegateCommand(Of Object)
    Private m_ShowMatrixAssignCommand As DelegateCommand(Of Object)
    Private m_ShowWasserdatenCommand As DelegateCommand(Of Object)
    Private m_ElementHervorhebenCommand As DelegateCommand(Of Object)
    Private m_ElementHervorhebenCommandVersorgerungsbereich As DelegateCommand(Of Object)
    Private m_ElementHervorhebenListeVerwaltenCommand As DelegateCommand(Of Object)
    Private m_SelectInTreeCommand As UICommand
    Private m_PrintElementInfoSheet As DelegateCommand(Of Object)
    Private m_SyncMusterliegenschaft As DelegateCommand(Of Object)
    Private m_BGH_AcceptElementCommand As DelegateCommand(Of Object)
    Private m_ShowManageTorranorImages As DelegateCommand(Of Object)
    Private m_ShowINV_Reports As DelegateCommand(Of Object)
    Private m_ShowALLG_Reports As DelegateCommand(Of Object)
    Private m_ShowRKVI_Reports As DelegateCommand(Of Object)
    Private m_InventoryQRCodeScanDataImportCommand As DelegateCommand(Of Object)
    ''' <summary>
    ''' Tab and panel fields below are not set in this class part; they stay Nothing until assigned
    ''' elsewhere in the class.
    ''' </summary>
    Private m_ATListTab As ATListTab
    Private m_PMDocTab As PMDocTab

    Private m_SpezEditPanel As SpezEditingPanel
    Private m_ObjectList As ObjectList
    Private m_SchilderListe As ucSchilderListe
    Private m_Verrechnungsliste As ucVerrechnungsliste
    Private m_SuccessorMenuItem As System.Windows.Controls.MenuItem
    Private m_SchilderProvider As SchilderDataProvider
    ''' <summary>
    ''' Mirror of the current object tree selection, replaced as a whole by
    ''' ObjectTreeSelectionChanged rather than appended to.
    ''' </summary>
    Private m_Entries As New List(Of PIDXEntry)
    Private m_CopyForm As FCopyElement = Nothing
    Private m_ElementeHervorhebenListeVerwaltenDialog As FDialog
    Private m_TemplateWindow As System.Windows.Window
    ''' <summary>
    ''' Built once per instance from the plug-in manager's application data path, with a trailing
    ''' separator so file names can be appended directly.
    ''' </summary>
    Private m_TempImageFolder As String = IO.Path.Combine(ISH.PlugInLib.PlugInManager.AppDataPath, "Reports\TempPfeilerImage\")
    Private SyncBackgroundWorker As New BackgroundWorker

    ''' <summary>
    ''' Only stores the dependencies and creates the Schilder provider; no commands or event
    ''' aggregator subscriptions exist until Initialize runs.
    ''' </summary>
    Public Sub New(ByVal container As IUnityContainer, appSpace As ApplicationSpace,
                   ByVal eventaggregator As Prism.Events.IEventAggregator, ByVal regionmanager As Prism.Regions.IRegionManager,
                   ByVal registry As Prism.Regions.IRegionViewRegistry, ByVal ds As ISHDataSource)
        m_Container = container
        m_AppSpace = appSpace
        m_Regionmanager = regionmanager
        m_Registry = registry
        m_EventAggregator = eventaggregator
        m_ds = ds
        ' Created here rather than in Initialize so XMLDocChanged can publish through it as soon
        ' as that subscription is live.
        m_SchilderProvider = New SchilderDataProvider(m_ds, m_AppSpace)

        ' SessionService raises a shared event, so this handler is attached per instance and can
        ' fire even before Initialize has run.
        AddHandler ISH.SessionService.SessionValueChanged, AddressOf OnSessionValueChanged

    End Sub

    Public Sub Initialize() Implements Prism.Modularity.IModule.Initialize
        Try
            ' Registering the type and then the resolved object as an instance makes later
            ' Resolve(Of ElementHandling) calls return this same object instead of a new one each
            ' time.
            m_Container.RegisterType(Of ElementHandling)()
            m_ElementHandler = m_Container.Resolve(Of ElementHandling)
            m_Container.RegisterInstance(Of ElementHandling)(m_ElementHandler)
            ' Runs on the instance that is already registered, so the element services belong to
            ' the shared handler.
            m_ElementHandler.InitElementServices()

            ' Must come before the GetCommand lookups below, which cast each result to
            ' CompositeCommand; a name that returns Nothing or another type throws, and the outer
            ' Catch then skips every later step.
            Commands.RegisterCommands(m_ds, m_AppSpace)

            Dim bootstrapper As AppSpaceBootStrapper = m_Container.Resolve(Of AppSpaceBootStrapper)()
            ' Attached before the replay loop further down, so regions added later reach
            ' OnRegionAdded through the bootstrapper while earlier ones are replayed.
            AddHandler bootstrapper.RegionAdded, AddressOf OnRegionAdded

            '=== Bind the command handler ==============

            'Neues Element anlegen
            m_CopyElementCommand = New DelegateCommand(Of CopyEntryCommandParameter)(AddressOf OnCopyElement)
            CType(m_AppSpace.GetCommand("TORRANOR_ShowCopyElement"), Prism.Commands.CompositeCommand).RegisterCommand(m_CopyElementCommand)

            m_ShowPIDXSortOderDialog = New Prism.Commands.DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnShowPIDXSortOrderDialog)
            CType(m_AppSpace.GetCommand("TORRANOR_ShowPIDXSortOrderDialog"), Prism.Commands.CompositeCommand).RegisterCommand(m_ShowPIDXSortOderDialog)

            ' Several commands from here on are only created and not added to a composite command
            ' in this method, so the application space cannot trigger them through GetCommand.
            m_ShowIGPReportsCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowIGPReports)

            m_ShowUwmRegItemsSelector = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowUwmRegItemsSelector)


            'Schild Config Command
            m_SchildTypConfig = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSchildTypConfig)
            CType(m_AppSpace.GetCommand(Commands.TORRANOR_SchildTypConfig), Prism.Commands.CompositeCommand).RegisterCommand(m_SchildTypConfig)

            'Schild Synchronisation Command
            m_SchildSyncCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSchildSync)

            'Bestandnehmer Config Command
            m_BestandnehmerConfigCommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnBestandnehmerConfig)

            'Hinweispfeiler Liste Report
            m_HinweispfeilerReportCommand = New DelegateCommand(Of Object)(AddressOf OnHinweispfeilerReport)

            'show Cam Reports
            m_ShowCAM_Reports = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowCAMReports)

            'show inventory Reports
            m_ShowINV_Reports = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowINVReports)

            m_ShowALLG_Reports = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowALLGReports)

            m_ShowRKVI_Reports = New DelegateCommand(Of Object)(AddressOf OnShowRKVIReports)

            m_InventoryQRCodeScanDataImportCommand = New DelegateCommand(Of Object)(AddressOf OnImportQRCodeScanData)

            m_SyncMusterliegenschaft = New DelegateCommand(Of Object)(AddressOf OnSyncMusterliegenschaft)

            'Successor operations

            '- create new successor
            m_CreateSuccessorElementCommand = New Prism.Commands.DelegateCommand(Of List(Of SingleEntryCommandParameter))(AddressOf OnCreateSuccessorElement)
            CType(m_AppSpace.GetCommand("TORRANOR_CreateSuccessorElement"), Prism.Commands.CompositeCommand).RegisterCommand(m_CreateSuccessorElementCommand)

            '- assign existing successor
            m_AssignSuccessorElementCommand = New Prism.Commands.DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnAssignSuccessorElement)
            CType(m_AppSpace.GetCommand("TORRANOR_AssignSuccessorElement"), Prism.Commands.CompositeCommand).RegisterCommand(m_AssignSuccessorElementCommand)

            '- deactivate element
            m_DeactivateElementCommand = New Prism.Commands.DelegateCommand(Of List(Of SingleEntryCommandParameter))(AddressOf OnDeactivateElement)
            CType(m_AppSpace.GetCommand("TORRANOR_DeactivateElement"), Prism.Commands.CompositeCommand).RegisterCommand(m_DeactivateElementCommand)

            '- show assign history
            m_ShowAssignHistory = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowAssignHistory)
            CType(m_AppSpace.GetCommand(Commands.TORRANOR_ShowAssignHistory), Prism.Commands.CompositeCommand).RegisterCommand(m_ShowAssignHistory)

            'Edit templates
            m_EditTemplatesCommand = New DelegateCommand(Of Object)(AddressOf OnEditTempaltes)
            CType(m_AppSpace.GetCommand("TORRANOR_EditTemplates"), Prism.Commands.CompositeCommand).RegisterCommand(m_EditTemplatesCommand)

            'BGH accept element
            m_BGH_AcceptElementCommand = New DelegateCommand(Of Object)(AddressOf OnBGHAcceptElement)
            CType(m_AppSpace.GetCommand("BGH_AcceptElement"), Prism.Commands.CompositeCommand).RegisterCommand(m_BGH_AcceptElementCommand)

            'Object Info Show history Data
            m_ShowDataHistory = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowDataHistory)

            'Object Info SelectInTree
            m_SelectInTree = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSelectInTree)
            ' The second delegate is the CanExecute check, so the composite command
            ' TORRANOR_ChangeType is enabled only when OnCanChangeType allows it; the three
            ' commands after it follow the same pattern.
            m_ChangeTypeCommand = New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnChangeType, AddressOf OnCanChangeType)
            CType(m_AppSpace.GetCommand("TORRANOR_ChangeType"), Prism.Commands.CompositeCommand).RegisterCommand(m_ChangeTypeCommand)
            m_ShowMatrixAssignCommand = New DelegateCommand(Of Object)(AddressOf OnShowMatrixAssign, AddressOf OnCanShowMatrixAssign)
            m_ShowWasserdatenCommand = New DelegateCommand(Of Object)(AddressOf OnShowWasserdaten, AddressOf OnCanShowWasserdaten)
            m_ElementHervorhebenCommand = New DelegateCommand(Of Object)(AddressOf OnElementHervorheben, AddressOf OnCanElementHervorheben)
            CType(m_AppSpace.GetCommand(Commands.ElementHervorheben), Prism.Commands.CompositeCommand).RegisterCommand(m_ElementHervorhebenCommand)
            m_ElementHervorhebenListeVerwaltenCommand = New DelegateCommand(Of Object)(AddressOf OnElementHervorhebenListeVerwalten, AddressOf OnCanElementHervorhebenListeVerwalten)
            CType(m_AppSpace.GetCommand(Commands.ElementHervorhebenListeVerwalten), Prism.Commands.CompositeCommand).RegisterCommand(m_ElementHervorhebenListeVerwaltenCommand)
            ' The same delegate command is added to two composite commands, so both "Verwalten"
            ' and "Anzeigen" run OnElementHervorhebenListeVerwalten.
            CType(m_AppSpace.GetCommand(Commands.ElementHervorhebenListeAnzeigen), Prism.Commands.CompositeCommand).RegisterCommand(m_ElementHervorhebenListeVerwaltenCommand)

            m_ElementHervorhebenCommandVersorgerungsbereich = New DelegateCommand(Of Object)(AddressOf OnElementHervorhebenVersorgungsbereich, AddressOf OnCanElementHervorhebenVersorgungsbereich)
            CType(m_AppSpace.GetCommand(Commands.ElementHervorhebenVersorgungsbereich), Prism.Commands.CompositeCommand).RegisterCommand(m_ElementHervorhebenCommandVersorgerungsbereich)


            m_PrintElementInfoSheet = New DelegateCommand(Of Object)(AddressOf OnPrintElementInfoSheet)
            CType(m_AppSpace.GetCommand(Commands.PrintElementInfoSheet), Prism.Commands.CompositeCommand).RegisterCommand(m_PrintElementInfoSheet)

            m_ShowManageTorranorImages = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnShowManageTorranorImages)

            'check for additional regions initialized before initialize event of this module
            For Each region As Prism.Regions.IRegion In m_Regionmanager.Regions
                ' Regions created before this module initialized never raised RegionAdded here, so
                ' each existing region is fed through the same handler by hand.
                OnRegionAdded(Me, New RegionAddedEventArgs(region))
            Next

            'register events only once
            If Not m_SharedEventsRegistered Then

                'Register eventAggregator for globel selected object 
                m_EventAggregator.GetEvent(Of Events.SelectedGraphElementsChangedEvent).Subscribe(AddressOf m_ElementHandler.SelectedGraphElementsChanged, True)

                m_EventAggregator.GetEvent(Of Events.ExtensionPointChangedEvent).Subscribe(AddressOf m_ElementHandler.ExtensionPointChanged, True)

                m_SharedEventsRegistered = True
            End If

            ' XmlDocChangedEvent gets two subscribers, the element handler here and XMLDocChanged
            ' below; unlike the two above, these are added on every Initialize call.
            m_EventAggregator.GetEvent(Of Events.XmlDocChangedEvent).Subscribe(AddressOf m_ElementHandler.XmlDocChanged, True)

            m_EventAggregator.GetEvent(Of Events.CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)

            m_EventAggregator.GetEvent(Of Events.XmlDocChangedEvent).Subscribe(AddressOf XMLDocChanged, True)

            m_EventAggregator.GetEvent(Of Events.ObjectTreeSelectionChangedEvent).Subscribe(AddressOf ObjectTreeSelectionChanged, True)

            'Register event for open alarmpoint in objecttree
            m_EventAggregator.GetEvent(Of Events.AlarmPointOpenEvent).Subscribe(AddressOf OnOpenAlarmPointEvent, True)

            ' The setting is read once with a default of False, so IFC events are only handled if
            ' it was True when the module initialized; changing it later has no effect here.
            If PropertyService.Get(Of Boolean)("RKVView.Core.ShowIFCViewer", False) Then
                m_EventAggregator.GetEvent(Of Events.IfcModelChangingEvent).Subscribe(AddressOf OnIfcModelChanging, True)
                m_EventAggregator.GetEvent(Of Events.IfcModelChangedEvent).Subscribe(AddressOf m_ElementHandler.IfcModelChanged, True)
                m_EventAggregator.GetEvent(Of Events.IfcSelectionChangedEvent).Subscribe(AddressOf m_ElementHandler.IfcSelectionChanged, True)

            End If


            ' Tree and Hinweispfeiler icon handlers are registered only when the security provider
            ' allows their map commands; the generic handler is always registered.
            If m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ShowTreeMap) Then
                RegisterHandler(New BaumScriptIconHandler(m_ds, m_EventAggregator))
            End If
            If m_AppSpace.SecurityProvider.IsCommandAviable(Commands.HW_ShowMap) Then
                RegisterHandler(New HinweispfeilerScriptIconHandler(m_ds, m_EventAggregator))
            End If
            RegisterHandler(New GenericScriptIconHandler(m_ds, m_EventAggregator, m_AppSpace))

            ' Last step, so it only runs if every registration above succeeded.
            LoadDataHighlightInfos()

        Catch ex As Exception
            ' Any exception in the steps above ends initialization at that point and is shown
            ' through LogHandler; nothing already registered is rolled back.
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Laden des Standardmodules für TORRANOR.", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Handles a new XML document in three steps: republishing all Schilder data, republishing the
    ''' highlight infos with True, then passing the document to the icon handlers.
    ''' </summary>
    Private Sub XMLDocChanged(ByVal e As Events.XmlDocChangedEventArgs)
        m_SchilderProvider.PublishAll(e.XmlDoc)

        ElementHighlightDataProvider.PublishInfos(m_AppSpace, m_ds, True)

        For Each item In ISHGScriptIconManager.RegisteredHandler.Values
            ' Only TorranorScriptIconHandler entries get the document. Any other registered handler
            ' is skipped.
            If TypeOf item Is TorranorScriptIconHandler Then
                ' The data source and application space are passed on each call, so the handlers
                ' receive them at document change time.
                CType(item, TorranorScriptIconHandler).OnXmlDocChanged(e.XmlDoc, m_ds, m_AppSpace)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the tree selection into m_Entries. If enumerating PIDXEntries throws, for example
    ''' when it is Nothing, the error is shown and m_Entries is left empty because it was already
    ''' cleared.
    ''' </summary>
    Private Sub ObjectTreeSelectionChanged(ByVal e As MultiEntryCommandParameter)
        Try
            m_Entries.Clear()

            For Each ent In e.PIDXEntries
                m_Entries.Add(ent)
            Next

        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler " & vbNewLine & ex.Message, ex)

        End Try
    End Sub

    Private Sub OnSessionValueChanged(sender As Object, e As ISH.SessionValueChangedEventArgs)

        ' Changes whose Sender is the full name of this module or of ElementHighlightDataProvider
        ' are ignored, so the handler reacts only to session changes announced by other code.
        If e.Sender <> GetType(CommonModule).FullName AndAlso e.Sender <> GetType(ElementHighlightDataProvider).FullName Then


            ' Only the active highlight entries key is handled; every other key falls through
            ' without effect.
            Select Case e.Key

                Case "TORRANOR_DataHighlight_ActiveEntries"
                    Dim items = ISH.SessionService.Get("TORRANOR_DataHighlight_ActiveEntries")

                    ' In Visual Basic a Nothing string equals String.Empty here, so a missing
                    ' value takes the Else branch and disables every info.
                    If items <> String.Empty Then
                        ' Empty segments are dropped, so "a|x;;b|y" yields two items, "a|x" and
                        ' "b|y".
                        Dim splitedItems = items.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        Dim dataHighlightInfos As System.Collections.ObjectModel.ObservableCollection(Of DataHighlightInfo.DataHighlightInfo) = ElementHighlightDataProvider.Infos(m_AppSpace.Id)

                        ' All infos are switched off first, so afterwards only those listed in the
                        ' session value stay enabled.
                        For Each highlightInfo In dataHighlightInfos
                            highlightInfo.IsEnabled = False
                        Next

                        For Each splitted In splitedItems
                            ' Only the part before the first "|" is used; for "a|x" that is "a".
                            Dim id = splitted.Split("|")

                            For Each highlightInfo In dataHighlightInfos
                                ' The text must parse as a Guid; otherwise New Guid throws, and
                                ' with no Try in this method the exception reaches the code that
                                ' raised the session event.
                                If highlightInfo.Id = New Guid(id(0).ToString) Then
                                    highlightInfo.IsEnabled = True
                                    ' Stops at the first info with that Id, so only one info is
                                    ' enabled per listed entry; listed Ids with no matching info
                                    ' are ignored.
                                    Exit For
                                End If
                            Next
                        Next
                    Else
                        Dim dataHighlightInfos As System.Collections.ObjectModel.ObservableCollection(Of DataHighlightInfo.DataHighlightInfo) = ElementHighlightDataProvider.Infos(m_AppSpace.Id)
                        For Each highlightInfo In dataHighlightInfos
                            highlightInfo.IsEnabled = False
                        Next

                    End If
                    ' Runs after both branches, publishing with False where XMLDocChanged passes
                    ' True.
                    ElementHighlightDataProvider.PublishInfos(m_AppSpace, m_ds, False)


            End Select


        End If
    End Sub

End Class

' Builds the IT documentation module for a Prism shell. At construction it creates the data
' provider and all delegate commands. In Initialize it fills named regions with edit views, lists,
' toolbar buttons and context-menu items, both for regions that already exist and for regions
' added later. It also opens report, storage, import and mail windows, imports CSV rows into the
' database, and moves APs and components between rooms by cut and paste. The selected tree
' element, set from CommandExecutedEvent, is the shared state that the cut/paste commands and
' their CanExecute checks read. Cut stores a reference, and the following paste acts on that
' reference.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Drawing
Imports System.Data
Imports Microsoft.Win32
Imports System.Linq

Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.Events

Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports TORRANOR.Framework.Core.WindowInteropExtensions
Imports ISH
Imports ISH.XMLStructure
Imports ISH.RKVView.CommonUIControls
Imports System.IO

Imports GarlaRen
Imports Xceed.Wpf.Toolkit

Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports TORRANOR.Framework.Core.UI
''' <summary>
''' OnDemand:=False lets Prism load and initialize the module at startup instead of waiting for an
''' explicit load request.
''' </summary>
<Microsoft.Practices.Prism.Modularity.Module(ModuleName:="ITDocModule", OnDemand:=False)>
Public Class ITDocModule
    Implements Microsoft.Practices.Prism.Modularity.IModule

#Region "Variablen"

    ''' <summary>
    ''' The services below come from the constructor and are kept for the module's lifetime. They
    ''' are needed later by region handling, dialogs and database calls.
    ''' </summary>
    Private m_AppSpace As ApplicationSpace
    Private m_Container As IUnityContainer
    Private m_Regionmanager As IRegionManager
    Private m_Registry As IRegionViewRegistry
    Private m_EventAggregator As IEventAggregator
    ''' <summary>
    ''' Every database call, transaction and setting lookup in this class goes through this data
    ''' source. The same instance is also handed to the data provider.
    ''' </summary>
    Private m_ds As ISHDataSource

    ' Variablen für die Vorgänge
    Private m_SelectedElement As PIDXEntry

    ' Variablen für die Berichte
    Private m_ShowReportsCommand As DelegateCommand(Of Object)
    ''' <summary>
    ''' Each of the commands below is built once in the constructor. It is then registered into the
    ''' matching UICommand whenever a toolbar button or menu item for it is created.
    ''' </summary>
    Private m_ShowIPCalcCommand As DelegateCommand(Of Object)
    Private m_ShowITDOC_Reports As DelegateCommand(Of Object)
    Private m_ShowITDOC_Nutzungsvereinbarung As DelegateCommand(Of Object)
    Private m_ShowITDOC_Nutzungsvereinbarung_Abteilung As DelegateCommand(Of Object)
    ''' <summary>
    ''' One command instance is shared by every menu item of the report split button. The item's
    ''' CommandParameter carries the report name, and that name decides which report runs.
    ''' </summary>
    Private m_RunITDOC_Report As DelegateCommand(Of Object)
    Private m_ShowITDOC_Lager As DelegateCommand(Of Object)
    Private m_ImportCSVCommand As DelegateCommand(Of Object)

    ' Variablen für die Menüs
    Private m_CutAPCommand As DelegateCommand(Of Object)
    Private m_PasteAPCommand As DelegateCommand(Of Object)
    Private m_CutKomponenteCommand As DelegateCommand(Of Object)
    Private m_PasteKomponenteCommand As DelegateCommand(Of Object)
    Private m_ITDOC_ImportManual As DelegateCommand(Of Object)
    ''' <summary>
    ''' Holds one paste menu item per context-menu region that received it. OnCutAP and
    ''' OnCutKomponente rewrite the header of every entry so each copy of the menu shows the cut
    ''' element's name.
    ''' </summary>
    Private m_PasteAPMenuItem As New List(Of Controls.MenuItem)
    Private m_PasteKomponenteMenuItem As New List(Of Controls.MenuItem)
    Private m_ITDOC_APIImportManual As DelegateCommand(Of Object)
    Private m_ITDOC_APIImportEdit As DelegateCommand(Of Object)
    Private m_ITDOC_SendITDeviceMail As DelegateCommand(Of Object)
    Private m_ITDOC_VELDALIXCreateInventar As DelegateCommand(Of Object)
    Private m_ITDOC_JALVOTIASendInventurMail As DelegateCommand(Of Object)

    ' Merken der zweimal verwendeten Einzweckformen - Im Voraus erstellt
    Private m_Edit_Component As ucComponent
    ''' <summary>
    ''' Cached single instances of the edit views. A later region with the same name gets the same
    ''' object, which is moved over from its previous parent instead of being recreated.
    ''' </summary>
    Private m_Edit_AdditionalField As ucAdditionalField
    Private m_Edit_Article As ucArticle
    Private m_Edit_Assignment As ucAssignment
    Private m_Edit_LookupField As ucLookupField
    ''' <summary>
    ''' Keyed by region id, so regions whose ids differ each get their own lookup field. Regions
    ''' that share an id share one instance, and it moves to whichever region was added last.
    ''' </summary>
    Private m_Edit_LookupFields As New Dictionary(Of String, ucLookupField)
    Private m_Edit_Suppliers As ucSuppliers
    Private m_Inv_Edit_Suppliers As ucInvSuppliers
    ''' <summary>
    ''' Resolved lazily on the first "ITDoc_ObjectList" region. After that the same list is
    ''' re-parented into later regions.
    ''' </summary>
    Private m_ObjectList As ObjectList

    ' Lokale Instanzen verwalten
    Private m_DataProvider As ITDocDataProvider

    ''' <summary>
    ''' Used as the view name when searching for an existing AP under the target room, before a
    ''' paste or a location change.
    ''' </summary>
    Public Const PIDX_View_Objektbaum_Name As String = "PIDX_IT_Verwaltung"
    Public Const PIDX_View_Objektbaum_Name_INV As String = "PIDX_Inventar"

    ''' <summary>
    ''' Kept so AddRunReportButton can remove the previous button from the region before building a
    ''' new one from the current setting.
    ''' </summary>
    Private m_RunReportButton As SplitButton
    ''' <summary>
    ''' Set by OnCutAP, read by OnPasteAP and OnCanPasteAP. OnPasteAP clears it after the system
    ''' dialog is confirmed, unless the user kept the same room and system.
    ''' </summary>
    Private m_AP As PIDXEntry
    ''' <summary>
    ''' Set by OnCutKomponente. Read by OnPasteKomponente and OnCanPasteKomponente to find the
    ''' component's original HID, its AP and its room.
    ''' </summary>
    Private m_Komponente As PIDXViewEntry

#End Region

#Region "Propertys"

    ''' <summary>
    ''' IT-Verwaltungs Datenlayer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataProvider() As ITDocDataProvider
        Get
            Return m_DataProvider
        End Get
    End Property

#End Region

#Region " New per Dependency Injection "

    ''' <summary>
    ''' Konstruktor für die Abhängigkigkeitsinjektion
    ''' </summary>
    ''' <param name="container">Unity Container to use for resolving services</param>
    ''' <param name="appSpace">Anwendungsraum</param>
    ''' <param name="regionmanager">Prism Region manager</param>
    ''' <param name="registry">Prism Region view registry</param>
    ''' <param name="eventaggregator">Prism Event aggregator</param>
    ''' <param name="ds">DataBase Connection</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal regionmanager As IRegionManager, _
                   ByVal registry As IRegionViewRegistry, ByVal eventaggregator As IEventAggregator, ByVal ds As ISHDataSource)

        m_Container = container
        m_AppSpace = appSpace
        m_Regionmanager = regionmanager
        m_Registry = registry
        m_EventAggregator = eventaggregator
        m_ds = ds
        ' The provider is created here, before Initialize, so the instance exists as soon as the
        ' module object does.
        m_DataProvider = New ITDocDataProvider(m_ds, m_AppSpace)

        ' Registering the instance makes every later Resolve(Of ITDocDataProvider) in the
        ' container return this same provider, so views and this module share its state.
        container.RegisterInstance(Of ITDocDataProvider)(m_DataProvider)

        ' The commands must exist before Initialize runs, because OnRegionAdded hands these
        ' objects to toolbar buttons and menu items as soon as regions are processed.
        m_ShowReportsCommand = New DelegateCommand(Of Object)(AddressOf OnShowReports)
        m_ShowIPCalcCommand = New DelegateCommand(Of Object)(AddressOf OnShowIPCalc)
        m_ShowITDOC_Reports = New DelegateCommand(Of Object)(AddressOf OnShowITDOC_Reports)
        m_ShowITDOC_Nutzungsvereinbarung = New DelegateCommand(Of Object)(AddressOf OnShowITDOC__Nutzungsvereinbarung)
        m_ShowITDOC_Nutzungsvereinbarung_Abteilung = New DelegateCommand(Of Object)(AddressOf OnShowITDOC__Nutzungsvereinbarung_Abteilung)
        m_RunITDOC_Report = New DelegateCommand(Of Object)(AddressOf OnRunITDOC_Report)
        m_ShowITDOC_Lager = New DelegateCommand(Of Object)(AddressOf OnShowITDOC_Lager)
        m_ImportCSVCommand = New DelegateCommand(Of Object)(AddressOf OnImportCSV)

        ' These four carry CanExecute delegates that read m_SelectedElement, m_AP and
        ' m_Komponente. They are re-evaluated only when OnCommandExecuted calls
        ' RaiseCanExecuteChanged after a selection change.
        m_CutAPCommand = New DelegateCommand(Of Object)(AddressOf OnCutAP, AddressOf OnCanCutAP)
        m_PasteAPCommand = New DelegateCommand(Of Object)(AddressOf OnPasteAP, AddressOf OnCanPasteAP)
        m_CutKomponenteCommand = New DelegateCommand(Of Object)(AddressOf OnCutKomponente, AddressOf OnCanCutKomponente)
        m_PasteKomponenteCommand = New DelegateCommand(Of Object)(AddressOf OnPasteKomponente, AddressOf OnCanPasteKomponente)

        ' The CanExecute delegates here and below ask the application's security provider whether
        ' the matching command id is available to the current user.
        m_ITDOC_APIImportManual = New DelegateCommand(Of Object)(AddressOf OnAPIImportManual, AddressOf OnCanAPIImportManual)
        m_ITDOC_APIImportEdit = New DelegateCommand(Of Object)(AddressOf OnAPIImportEdit, AddressOf OnCanAPIImportEdit)

        m_ITDOC_SendITDeviceMail = New DelegateCommand(Of Object)(AddressOf OnSendITDeviceMail, AddressOf OnCanSendITDeviceMail)

        m_ITDOC_VELDALIXCreateInventar = New DelegateCommand(Of Object)(AddressOf OnVELDALIXCreateInventar, AddressOf OnCanVELDALIXCreateInventar)

        m_ITDOC_JALVOTIASendInventurMail = New DelegateCommand(Of Object)(AddressOf OnSendITDeviceMail, AddressOf OnCanJALVOTIASendInventurMail)
    End Sub

#End Region

#Region " Initialize "

    ''' <summary>
    ''' Modul initialisieren
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Initialize() Implements Microsoft.Practices.Prism.Modularity.IModule.Initialize

        ' Commands are registered before any region is processed, because OnRegionAdded, called
        ' just below for existing regions, looks them up by id through m_AppSpace.GetCommand.
        Commands.RegisterCommands(m_ds, m_AppSpace)

        ' Regions created after this point reach OnRegionAdded through the bootstrapper's
        ' RegionAdded event.
        AddHandler m_Container.Resolve(Of AppSpaceBootStrapper)().RegionAdded, AddressOf OnRegionAdded

        ' Regions that already existed before the module initialized are replayed through the same
        ' handler, with Nothing as sender, so they get their views too.
        For Each R As IRegion In m_Regionmanager.Regions
            OnRegionAdded(Nothing, New RegionAddedEventArgs(R))
        Next

        ' The True argument is Prism's keepSubscriberReferenceAlive. It holds a strong reference
        ' to the handlers so they are not garbage-collected while the module lives.
        m_EventAggregator.GetEvent(Of CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)
        m_EventAggregator.GetEvent(Of CanCommandExecuteEvent).Subscribe(AddressOf OnCanCommandExecuted, True)

        ' Each new XML document from the application is forwarded to the data provider through
        ' XMLDocChanged.
        m_EventAggregator.GetEvent(Of XmlDocChangedEvent).Subscribe(AddressOf XMLDocChanged, True)
    End Sub

    ''' <summary>
    ''' Handle event of new Region added
    ''' </summary>
    ''' <param name="e">Daten der hinzugefügten Region</param>
    Private Sub OnRegionAdded(ByVal sender As Object, ByVal e As RegionAddedEventArgs)
        Try
            ' The region manager is expected to be a TORRANORRegionManager. Otherwise the cast throws
            ' for every region, the error is shown, and nothing is added.
            Dim ITDocRegionManager As TORRANORRegionManager = CType(e.Region.RegionManager, TORRANORRegionManager)

            ' The region name selects which view or buttons to add, and names not listed here are
            ' ignored. The region id is used separately where several regions share one name, as
            ' for lookup fields and default component trees.
            Select Case e.RegionName
                Case "ITDoc_Edit_Component"
                    ' The typed field is passed to a ByRef Object parameter. Visual Basic copies
                    ' the resolved instance back into the field after the call, which is how the
                    ' cache gets filled on first use.
                    AddEditControl(e, GetType(ucComponent), m_Edit_Component)
                Case "ITDoc_Edit_AdditionalField"
                    AddEditControl(e, GetType(ucAdditionalField), m_Edit_AdditionalField)
                Case "ITDoc_Edit_Article"
                    AddEditControl(e, GetType(ucArticle), m_Edit_Article)
                Case "ITDoc_Edit_Assignment"
                    AddEditControl(e, GetType(ucAssignment), m_Edit_Assignment)
                Case "ITDoc_Edit_LookupField"
                    AddLookupField(e)
                Case "ITDoc_Edit_Suppliers"
                    AddEditControl(e, GetType(ucSuppliers), m_Edit_Suppliers)
                Case "ITDoc_IPCalculator"
                    ITDocRegionManager.AddControlToRegionStatic(Of IPCalcButton, IPCalcButtonViewModel)(e, m_AppSpace)
                Case "ITDoc_DefaultComponents"
                    ' The region id becomes the tree's ViewName, so each DefaultComponentsTree
                    ' knows which view it belongs to.
                    Dim View As DefaultComponentsTree = ITDocRegionManager.AddControlToRegionStatic(Of DefaultComponentsTree, DefaultComponentsTreeViewModel)(e, m_AppSpace)
                    View.ViewModel.ViewName = e.RegionId
                ' Each time this region is processed, new buttons are added. OnCommandExecuted
                ' therefore excludes the toolbar from its replay so buttons are not duplicated on
                ' every selection.
                Case Regions.MainToolBar
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_Reports), m_ShowITDOC_Reports)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_Reports_Nutzungsvereinbarung), m_ShowITDOC_Nutzungsvereinbarung)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_Reports_Nutzungsvereinbarung_Abteilung), m_ShowITDOC_Nutzungsvereinbarung_Abteilung)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_Lager), m_ShowITDOC_Lager)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_APIImportManual), m_ITDOC_APIImportManual)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_APIImportEdit), m_ITDOC_APIImportEdit)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_SendITDeviceMail), m_ITDOC_SendITDeviceMail)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_VELDALIXCreateInventar), m_ITDOC_VELDALIXCreateInventar)
                    AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.ITDOC_JALVOTIASendInventurMail), m_ITDOC_JALVOTIASendInventurMail)
                Case Regions.ObjectTreeContextMenu
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.ITDoc_CutAP), m_CutAPCommand)
                    ' AddButtonToObjectTree returns Nothing when the command is missing, not
                    ' permitted or fails to add. Only real menu items are collected for later
                    ' relabeling.
                    Dim PasteAP As Controls.MenuItem = AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.ITDoc_PasteAP), m_PasteAPCommand)
                    If PasteAP IsNot Nothing Then
                        m_PasteAPMenuItem.Add(PasteAP)
                    End If
                    AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.ITDoc_CutKomponente), m_CutKomponenteCommand)
                    Dim PasteKomponente As Controls.MenuItem = AddButtonToObjectTree(e.Region, m_AppSpace.GetCommand(Commands.ITDoc_PasteKomponente), m_PasteKomponenteCommand)
                    If PasteKomponente IsNot Nothing Then
                        m_PasteKomponenteMenuItem.Add(PasteKomponente)
                    End If

                Case "ITDoc_ObjectList"
                    AddObjectList(e)
                Case "ITDoc_ChangeComponent"
                    ITDocRegionManager.AddControlToRegionStatic(Of ucChangeComponent, ChangeComponentViewModel)(e, m_AppSpace)
                Case "ITDoc_MultiChangeComponent"
                    ITDocRegionManager.AddControlToRegionStatic(Of ucMultiChangeComponent, ChangeComponentViewModel)(e, m_AppSpace)
                Case "ITDoc_ImportExport"
                    Dim View As ucImportExport = ITDocRegionManager.AddControlToRegionStatic(Of ucImportExport, ImportExportViewModel)(e, m_AppSpace)
                    ' Both import regions use the same view type. Only Art differs, and it tells
                    ' the view which import type it handles.
                    View.Art = DBLayerITDoc.ImportType.IT
                Case "Inventar_ImportExport"
                    Dim View As ucImportExport = ITDocRegionManager.AddControlToRegionStatic(Of ucImportExport, ImportExportViewModel)(e, m_AppSpace)
                    View.Art = DBLayerITDoc.ImportType.Inventar
                Case "ITDoc_PersonenListe"
                    ITDocRegionManager.AddControlToRegionStatic(Of ucPersonenListe, PersonenListeViewModel)(e, m_AppSpace)
                Case "ITInf_IPVerwaltung"
                    ITDocRegionManager.AddControlToRegionStatic(Of ucIPVerwaltung, IPVerwaltungViewModel)(e, m_AppSpace)
                Case "ITDoc_Summary"
                    ITDocRegionManager.AddControlToRegionStatic(Of ucSummary, SummaryViewModel)(e, m_AppSpace)
                Case "ITDoc_RunReport"
                    AddRunReportButton(e.Region)
                Case "Inventar_Edit_Suppliers"
                    AddEditControl(e, GetType(ucInvSuppliers), m_Inv_Edit_Suppliers)
                Case "Inventar_MainList"
                    ITDocRegionManager.AddControlToRegionStatic(Of InventarMainList, InventarMainListViewModel)(e, m_AppSpace)
            End Select
        Catch ex As Exception
            ' Any failure while resolving or placing a view ends up here and is shown with its
            ' message. The remaining regions in a replay loop are still processed because the
            ' exception does not leave this handler.
            MsgBox("Fehler beim Auflösen einer Region." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    ''' <summary>
    ''' Fügt die Hauptliste der Suchergebnisse in die Region ein
    ''' </summary>
    ''' <param name="e">Daten der Region</param>
    ''' <remarks></remarks>
    Private Sub AddObjectList(ByVal e As RegionAddedEventArgs)
        ' The view model is resolved separately and assigned, so the list and its view model both
        ' come from the container.
        If m_ObjectList Is Nothing Then
            m_ObjectList = m_Container.Resolve(Of ObjectList)()
            m_ObjectList.ViewModel = m_Container.Resolve(Of ObjectListViewModel)()
        End If
        ' A WPF element can have only one logical parent. The current parent is read before
        ' removal so the list can be detached from a TabItem that still holds it.
        Dim Parent As DependencyObject = LogicalTreeHelper.GetParent(m_ObjectList)
        ' Removing it from the same region first means a repeated call for that region does not
        ' add the list twice.
        If e.Region.Views.Contains(m_ObjectList) Then
            e.Region.Remove(m_ObjectList)
        End If
        If Parent Is Nothing Then
            e.Region.Add(m_ObjectList)
        Else
            ' If the parent is a TabItem, clearing its Content releases the list. Any other parent
            ' type throws, and OnRegionAdded shows that exception as an error message.
            If TypeOf (Parent) Is TabItem Then
                CType(Parent, TabItem).Content = Nothing
                e.Region.Add(m_ObjectList)
            Else
                ' The message includes the parent's full type name, so the unexpected container
                ' can be identified from the error dialog.
                Throw New Exception("Parent type unknown - " & Parent.GetType.FullName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Einfügen der Edit Steuerelemente in die dafür vorgesehenen Regions
    ''' </summary>
    ''' <param name="e">Region in die es eingefügt werden soll</param>
    ''' <param name="viewType">Type der View die eingefügt werden soll</param>
    ''' <param name="storeVariable">Variable zum zwischen Speichern der VIEW Instanz</param>
    ''' <remarks></remarks>
    Private Sub AddEditControl(ByVal e As RegionAddedEventArgs, ByVal viewType As Type, ByRef storeVariable As Object)
        ' Unity's non-generic Resolve(Type) creates the view on the first call only. Later calls
        ' reuse the instance copied back through the ByRef parameter.
        If storeVariable Is Nothing Then
            storeVariable = m_Container.Resolve(viewType)
        End If
        ' Same detach pattern as AddObjectList, except that any ContentControl parent is accepted
        ' and cleared.
        Dim Parent As DependencyObject = LogicalTreeHelper.GetParent(storeVariable)
        If e.Region.Views.Contains(storeVariable) Then
            e.Region.Remove(storeVariable)
        End If
        If Parent Is Nothing Then
            e.Region.Add(storeVariable)
        Else
            If TypeOf (Parent) Is ContentControl Then
                CType(Parent, ContentControl).Content = Nothing
                e.Region.Add(storeVariable)
            Else
                Throw New Exception("Parent type unknown - " & Parent.GetType.FullName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each distinct region id gets its own ucLookupField, created once and kept in
    ''' m_Edit_LookupFields.
    ''' </summary>
    Private Sub AddLookupField(ByVal e As RegionAddedEventArgs)
        If Not m_Edit_LookupFields.ContainsKey(e.RegionId) Then
            m_Edit_LookupFields.Add(e.RegionId, m_Container.Resolve(Of ucLookupField))
            ' The region's id ("kom_hersteller" in "ITDoc_Edit_LookupField__kom_hersteller") names the field: its column and its lookup list.
            If e.RegionId <> String.Empty Then m_Edit_LookupFields(e.RegionId).ValueBinding = New System.Windows.Data.Binding(e.RegionId)
        End If

        ' The instance stored for this id is detached from its old ContentControl parent, or
        ' removed from this region, before being added again, so it ends up in exactly one place.
        Dim Parent As DependencyObject = LogicalTreeHelper.GetParent(m_Edit_LookupFields(e.RegionId))
        If e.Region.Views.Contains(m_Edit_LookupFields(e.RegionId)) Then
            e.Region.Remove(m_Edit_LookupFields(e.RegionId))
        End If
        If Parent Is Nothing Then
            e.Region.Add(m_Edit_LookupFields(e.RegionId))
        Else
            If TypeOf (Parent) Is ContentControl Then
                CType(Parent, ContentControl).Content = Nothing
                e.Region.Add(m_Edit_LookupFields(e.RegionId))
            Else
                Throw New Exception("Parent type unknown - " & Parent.GetType.FullName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Einfügen eines Buttons in der Regions Toolbar
    ''' </summary>
    ''' <param name="region">Region in die es eingefügt werden soll</param>
    ''' <param name="cmd">Command Objekt</param>
    ''' <remarks></remarks>
    Private Sub AddButtonToMainToolbar(ByVal region As IRegion, ByVal cmd As UICommand, ByVal command As DelegateCommand(Of Object))
        ' A button is created only if the command exists and CanCommandExecute allows it with no
        ' parameter. The permission is checked once, when the region is processed.
        If cmd IsNot Nothing AndAlso m_AppSpace.CanCommandExecute(cmd.Id, Nothing) Then
            Dim b As New Button

            ' The button binds to the shared UICommand, not to the DelegateCommand. The
            ' DelegateCommand is registered into the UICommand so it runs when the button is
            ' pressed.
            b.Command = cmd
            b.Content = cmd.Text
            ' The Contains check keeps one registration per DelegateCommand. For example, when the
            ' toolbar region is processed twice, the second pass adds another button but does not
            ' register the command a second time.
            If cmd.RegisteredCommands.Contains(command) = False Then
                cmd.RegisterCommand(command)
            End If

            region.Add(b)
        End If
    End Sub

    ''' <summary>
    ''' Einfügen eines Verlinkungs - Commands in das Kontextmenü.
    ''' </summary>
    ''' <param name="region">Region in die es eingefügt werden soll</param>
    ''' <param name="cmd">Command Objekt</param>
    ''' <remarks></remarks>
    Private Function AddButtonToObjectTree(ByVal region As IRegion, ByVal cmd As UICommand, ByVal command As DelegateCommand(Of Object)) As Controls.MenuItem
        ' Failures here are only logged, and the function returns Nothing, so one broken menu item
        ' does not stop the other items of the context menu from being added.
        Try
            If cmd IsNot Nothing AndAlso m_AppSpace.CanCommandExecute(cmd.Id, Nothing) Then
                Dim mi As New Controls.MenuItem

                mi.Command = cmd
                mi.Header = cmd.Text
                If cmd.RegisteredCommands.Contains(command) = False Then
                    cmd.RegisterCommand(command)
                End If
                region.Add(mi)

                ' Returning the item lets OnRegionAdded keep paste items so their headers can show
                ' the cut element's name.
                Return mi
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(ITDocModule), ex.ToString, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Vorbereiten des BerichtsButtons
    ''' </summary>
    ''' <param name="region">Region in dem der Button eingfügt werden soll</param>
    ''' <remarks></remarks>
    Private Sub AddRunReportButton(ByVal region As IRegion)
        ' The whole button depends on the ITDOC_Reports permission. Without it, an old button
        ' stays as it was and no new one is made.
        If m_AppSpace.CanCommandExecute(Commands.ITDOC_Reports, Nothing) Then
            ' The previous split button is removed before the setting is read again, so the region
            ' never shows two report buttons.
            If m_RunReportButton IsNot Nothing AndAlso region.Views.Contains(m_RunReportButton) Then
                region.Remove(m_RunReportButton)
            End If

            ' The setting holds a semicolon-separated list of report names for the drop-down, read
            ' per application space.
            Dim strReports As String = DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_SHORTCUT_REPORTS", m_AppSpace.Id)

            ' An empty setting leaves the region without a report button, since the old one was
            ' already removed above.
            If strReports <> String.Empty Then
                m_RunReportButton = New SplitButton

                Dim ButtonContent As New StackPanel
                ButtonContent.Orientation = Orientation.Horizontal
                ' A relative pack URI that loads the icon from the TORRANOR.Framework.Core
                ' assembly's resources.
                Dim ButtonIcon As New BitmapImage(New System.Uri("/TORRANOR.Framework.Core;component/UI/Images/Report.ico", System.UriKind.Relative))
                ButtonContent.Children.Add(New Controls.Image() With {.Source = ButtonIcon, .Height = 18, .VerticalAlignment = Windows.VerticalAlignment.Center})
                ButtonContent.Children.Add(New TextBlock() With {.Text = "Berichte", .VerticalAlignment = Windows.VerticalAlignment.Center, .Margin = New Thickness(3)})

                m_RunReportButton.Content = ButtonContent

                Dim subMenu As New StackPanel
                ' Empty entries are dropped. For example, "A;B;;" gives two menu items, "A" and
                ' "B".
                For Each Report In strReports.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    Dim mi As New MenuItem
                    mi.Header = Report
                    ' The report name travels as CommandParameter. The command calls
                    ' OnRunITDOC_Report, whose String parameter receives it through delegate
                    ' conversion from Object.
                    mi.Command = m_RunITDOC_Report
                    mi.CommandParameter = Report
                    subMenu.Children.Add(mi)

                Next
                m_RunReportButton.DropDownContent = subMenu

                region.Add(m_RunReportButton)
            End If
        End If
    End Sub
#End Region

#Region " XML Neue Daten verfügbar "

    ''' <summary>
    ''' Aktualisieren der XML Daten beim Einsprung in die Anwendung
    ''' </summary>
    ''' <param name="e">Neue XML Daten</param>
    ''' <remarks></remarks>
    Private Sub XMLDocChanged(ByVal e As XmlDocChangedEventArgs)
        m_DataProvider.PublishAll(e.XmlDoc)
    End Sub

#End Region

#Region "Receipts"

    ''' <param name="param">Parameter für Prism erforderlich</param>
    Private Sub OnShowReports(ByVal param As Object)
    End Sub

    ''' <summary>
    ''' The IP calculator opens as a modeless dialog, created from the container.
    ''' </summary>
    Private Sub OnShowIPCalc(ByVal param As Object)
        FDialog.CreateDialog(Of IPCalculator)("IP Calculator", m_Container).Show()
    End Sub

#End Region

#Region "IT DOKUMENTATION BERICHTE"

    Private Sub OnShowITDOC_Reports(ByVal param As Object)
        Try
            ' The dialog's view model is resolved from the container, so this named string must be
            ' registered before CreateDialog to tell it which module is calling. It is reset to
            ' empty once the window is shown.
            m_Container.RegisterInstance(Of String)("CallingModule", "ITDOC")
            Dim ITDOC_Report_Window As FDialog = FDialog.CreateDialog(Of Reports)("Berichte IT-Dokumentation", m_Container)

            ' This walks from the dialog's UI part to its Reports view, the view's
            ' ReportsViewModel and its ReportContent. A different type anywhere on that chain
            ' throws InvalidCastException, which the Catch reports.
            Dim ReportWin As ISH.BLL.Reporting.ucReports = CType(CType(CType(ITDOC_Report_Window.UIPart, Reports).DataContext, ReportsViewModel).ReportContent, ISH.BLL.Reporting.ucReports)
            ' Every new report control gets UpdateReportDataSet, which builds Word and Excel
            ' output and adds QR code images to label data.
            AddHandler ReportWin.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet

            ' Preselects "Label", a name that UpdateReportDataSet's label branch recognises by
            ' prefix. The report is not run here, so the user starts it from the window.
            ReportWin.SelectedReport = "Label"
            ITDOC_Report_Window.Show()
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            LogHandler.ShowError(GetType(ITDocModule), "Fehler beim öffnen der Berichte.", ex)
        End Try
    End Sub

    Private Sub OnShowITDOC__Nutzungsvereinbarung(ByVal param As Object)
        Try
            Dim person As New ISH.BLL.Persons.PersonSelector(String.Empty, 1, m_ds, ISH.BLL.Persons.PersonSelector.FormContent.EigenerListenContent, ISH.BLL.Persons.PersonSelector.FormInitialState.None, ISH.BLL.Persons.PersonSelector.ExternalActions.Close, Nothing)
            ' Only an OK result continues. Cancel closes the selector and opens no report.
            Dim DialogResult As System.Windows.Forms.DialogResult = person.ShowSelector(Nothing)
            If DialogResult = Forms.DialogResult.OK Then

                m_Container.RegisterInstance(Of String)("CallingModule", "ITDOCAN")
                Dim ITDOC_Report_Window As FDialog = FDialog.CreateDialog(Of Reports)("Nutzungsvereinbarung", m_Container)
                Dim ReportWin As ISH.BLL.Reporting.ucReports = CType(CType(CType(ITDOC_Report_Window.UIPart, Reports).DataContext, ReportsViewModel).ReportContent, ISH.BLL.Reporting.ucReports)
                AddHandler ReportWin.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
                ' The assign type id for "HID2ROOM" is passed to the report as a string parameter
                ' named @TypeUID.
                Dim assignTypeid = m_AppSpace.GetAssignTypeId("HID2ROOM")

                ReportWin.SelectedReport = "Nutzungsvereinbarung RALVOLOR"
                ' Trailing semicolons are stripped from the selector's PNR string. For example,
                ' "P1;" becomes "P1".
                ReportWin.SQLParameters.Add("@PNR", person.PNRs.TrimEnd(";"c))
                ReportWin.SQLParameters.Add("@TypeUID", assignTypeid.ToString())
                ' The window is shown before RunReport, so the report renders into a visible
                ' viewer.
                ITDOC_Report_Window.Show()
                ReportWin.RunReport()
                m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ITDocModule), "Fehler beim öffnen des Berichts.", ex)
        End Try
    End Sub

    Private Sub OnShowITDOC__Nutzungsvereinbarung_Abteilung(ByVal param As Object)
        Try
            Dim person As New ISH.BLL.Persons.PersonSelector(String.Empty, 1, m_ds, ISH.BLL.Persons.PersonSelector.FormContent.EigenerListenContent, ISH.BLL.Persons.PersonSelector.FormInitialState.None, ISH.BLL.Persons.PersonSelector.ExternalActions.Close, Nothing)
            Dim DialogResult As System.Windows.Forms.DialogResult = person.ShowSelector(Nothing)
            If DialogResult = Forms.DialogResult.OK Then
                ' A second dialog picks the folder for the PDF files. Cancelling it ends the
                ' action before any query runs.
                Dim folderDialog As New Forms.FolderBrowserDialog
                If folderDialog.ShowDialog() = Forms.DialogResult.OK Then

                    ' Selects people in the same ORGBEZ as the chosen person who appear, by the
                    ' first seven characters of anwender_PNR, on at least one row of
                    ' OT_IT_KOMPONENTE.
                    Dim sSql As String = "SELECT PNR, FNAM, VNAM FROM T_FMS_PERSON WHERE ORGBEZ in (SELECT ORGBEZ FROM T_FMS_PERSON WHERE PNR = @pnr) and PNR in (select LEFT(anwender_PNR,7) from ISH_TORRANOR.OT_IT_KOMPONENTE where isnull(anwender_PNR,'')<>'')"
                    ' The chosen person's PNR, stripped of trailing semicolons, is bound to @pnr
                    ' for the ORGBEZ subquery.
                    Dim Personen_Abt = m_ds.RunQuery(sSql, m_ds.GetNewParameter("@pnr", person.PNRs.TrimEnd(";"c)))

                    m_Container.RegisterInstance(Of String)("CallingModule", "ITDOCAN")
                    Dim ITDOC_Report_Window As FDialog = FDialog.CreateDialog(Of Reports)("Nutzungsvereinbarung Abteilung", m_Container)
                    Dim ReportWin As ISH.BLL.Reporting.ucReports = CType(CType(CType(ITDOC_Report_Window.UIPart, Reports).DataContext, ReportsViewModel).ReportContent, ISH.BLL.Reporting.ucReports)
                    AddHandler ReportWin.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet

                    ReportWin.SelectedReport = "Nutzungsvereinbarung RALVOLOR"
                    Dim assignTypeid = m_AppSpace.GetAssignTypeId("HID2ROOM")

                    ' One report is run and saved per person. The parameters from the previous
                    ' person are removed first so each run uses only the current PNR.
                    For Each dr As DataRow In Personen_Abt.Rows
                        If ReportWin.SQLParameters.AllKeys.Contains("@PNR") Then ReportWin.SQLParameters.Remove("@PNR")
                        If ReportWin.SQLParameters.AllKeys.Contains("@TypeUID") Then ReportWin.SQLParameters.Remove("@TypeUID")
                        ReportWin.SQLParameters.Add("@PNR", dr("PNR"))
                        ReportWin.SQLParameters.Add("@TypeUID", assignTypeid.ToString())
                        ReportWin.RunReport()
                        ' LocalReport.Render("PDF") returns the rendered document as a byte array,
                        ' which is written unchanged to the file.
                        Dim bytes() As Byte = ReportWin.ReportViewer.LocalReport.Render("PDF")
                        ' Files are named from FNAM, VNAM and the current day, as
                        ' FNAM_VNAM_yyyy_MM_dd.pdf. A second run on the same day overwrites the
                        ' file because FileMode.Create truncates it.
                        Dim filename As String = Path.Combine(folderDialog.SelectedPath, dr.Item("FNAM").ToString() + "_" + dr.Item("VNAM").ToString() + "_" + Now.ToString("yyyy_MM_dd") + ".pdf")
                        Using fs As New FileStream(filename, FileMode.Create)
                            fs.Write(bytes, 0, bytes.Length)
                        End Using
                    Next

                    m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
                    ' The success message is shown once, after every person in the query result
                    ' has been written.
                    ISH.LogHandler.ShowInfo(GetType(ITDocModule), "Berichte erfolgreich erstellt.")
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ITDocModule), "Fehler beim öffnen des Berichts.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The report name comes from the split button's menu item. Unlike OnShowITDOC_Reports, the
    ''' report is run right after the window opens.
    ''' </summary>
    Private Sub OnRunITDOC_Report(ByVal param As String)
        Try
            m_Container.RegisterInstance(Of String)("CallingModule", "ITDOC")
            Dim ITDOC_Report_Window As FDialog = FDialog.CreateDialog(Of Reports)("Berichte IT-Dokumentation", m_Container)

            Dim ReportWin As ISH.BLL.Reporting.ucReports = CType(CType(CType(ITDOC_Report_Window.UIPart, Reports).DataContext, ReportsViewModel).ReportContent, ISH.BLL.Reporting.ucReports)
            AddHandler ReportWin.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet

            ReportWin.SelectedReport = param
            ITDOC_Report_Window.Show()
            ReportWin.RunReport()
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            LogHandler.ShowError(GetType(ITDocModule), "Fehler beim öffnen der Berichte.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the report control before it produces output. Word and Excel reports are built
    ''' here from the whole ITDoc universe, and other report types can get extra QR code data in
    ''' e.UpdatedData.
    ''' </summary>
    Private Sub UpdateReportDataSet(ByVal sender As Object, ByVal e As ISH.BLL.Reporting.UpdateReportDataSetEventArgs)
        Try
            If e.ReportType = ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.Word Then

                ' Both JALVOTIA flags are False for Word, and only the "Komponenten" table is passed to
                ' the template. Without that table no document is created.
                Using ds = TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.GetItDocUniverse(m_ds, False, False)
                    ' A missing or empty data set, or one without the Komponenten table, leaves
                    ' the Word branch without doing anything.
                    If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables.Contains(DBLayerITDoc.ItDocUniTableNames.Komponenten) Then
                        ' The file goes into My Documents, named with the report name and a
                        ' timestamp such as Name_yyyyMMddHHmmss.docx.
                        Dim strOutput As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), e.ReportName & "_" & DateAndTime.Now.ToString("yyyyMMddHHmmss") & ".docx")

                        ISH.BLL.Report.Word.NewWordFromTemplate(m_ds, e.ReportPath, strOutput, ds.Tables(DBLayerITDoc.ItDocUniTableNames.Komponenten))
                        ' The offer to open the document appears only when the output file
                        ' actually exists after generation.
                        If IO.File.Exists(strOutput) Then
                            If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Bericht...") = MsgBoxResult.Yes Then
                                ' Process.Start with a document path opens it in the application
                                ' associated with its extension.
                                Process.Start(strOutput)
                            End If
                        End If
                    End If
                End Using

            ElseIf e.ReportType = ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.Excel Then
                ' The JALVOTIA tables are loaded only when the template has the matching output
                ' worksheet. The names are compared in lower case.
                Dim bLoadJALVOTIA_HVB, bLoadJALVOTIA_OEGK As Boolean
                bLoadJALVOTIA_HVB = False
                bLoadJALVOTIA_OEGK = False

                ' The worksheet names of the template decide which optional tables are loaded
                ' below.
                Dim ExcelWorksheets = ISH.BLL.Report.Excel.GetWorksheetNames(e.ReportPath)
                ' If GetWorksheetNames returns Nothing, the comparison yields Nothing, which If
                ' treats as False, and both JALVOTIA flags stay False.
                If ExcelWorksheets?.Count > 0 Then
                    For Each Worksheet In ExcelWorksheets
                        ' Both sides are lowercased, so a sheet named "jalvotia_hvb_ausgabe" or
                        ' "JALVOTIA_HVB_AUSGABE" matches.
                        Select Case Worksheet.ToLower
                            Case "JALVOTIA_HVB_Ausgabe".ToLower
                                bLoadJALVOTIA_HVB = True
                            Case "JALVOTIA_OEGK_Ausgabe".ToLower
                                bLoadJALVOTIA_OEGK = True
                        End Select
                    Next
                End If

                ' The two flags from the worksheet check decide which extra tables
                ' GetItDocUniverse adds to the data set.
                Using ds = TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.GetItDocUniverse(m_ds, bLoadJALVOTIA_HVB, bLoadJALVOTIA_OEGK)
                    If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                        Dim xlConfig As New ISH.BLL.Report.ExcelReportConfig(e.ReportName, e.ReportPath)

                        ' Display names are fetched for the data set's name. They replace column
                        ' captions below and leave the column names unchanged.
                        Dim columnDisplayNames = ISH.BLL.Report.Word.GetColumnDisplayNames(m_ds, 0, ds.DataSetName)

                        ISH.BLL.UniversHelper.RemoveTabColumnsFromTable(ds, Nothing, Nothing)

                        ' Captions change only for columns whose exact name is a key in the
                        ' dictionary. All other columns keep their default caption.
                        If columnDisplayNames IsNot Nothing AndAlso columnDisplayNames.Count > 0 Then
                            For Each table As DataTable In ds.Tables
                                For Each column As DataColumn In table.Columns
                                    If columnDisplayNames.ContainsKey(column.ColumnName) Then
                                        column.Caption = columnDisplayNames(column.ColumnName)
                                    End If
                                Next
                                ' AcceptChanges per table resets row states after the caption
                                ' pass, so the data reaches WriteExcel as unchanged rows.
                                table.AcceptChanges()
                            Next
                        End If

                        ISH.BLL.Report.Excel.WriteExcel(m_ds, ds, xlConfig, True)

                        ' OutPutPath comes from the report config. The open question appears only
                        ' when that file exists after WriteExcel.
                        If IO.File.Exists(xlConfig.OutPutPath) Then
                            If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Bericht...") = MsgBoxResult.Yes Then
                                Process.Start(xlConfig.OutPutPath)
                            End If
                        End If
                    End If
                End Using

            Else
                ' Runs for report types other than Word and Excel. Only reports whose file name
                ' starts with "label" in any case get QR codes; for example, "Label_A4.rdlc" gives
                ' "label_a4", which matches.
                If IO.Path.GetFileNameWithoutExtension(e.ReportName).ToLower.StartsWith("Label".ToLower) Then
                    ' Bilder in die QRCodes einfügen
                    e.UpdatedData = e.Data.Copy

                    ' An existing QRCode column is dropped and re-added, so the column always has
                    ' type Byte() no matter what the source held.
                    If e.UpdatedData.Columns.Contains("QRCode") Then e.UpdatedData.Columns.Remove("QRCode")
                    e.UpdatedData.Columns.Add("QRCode", GetType(Byte()))

                    For Each row As DataRow In e.UpdatedData.Rows
                        ' The QR text joins six fields with line breaks: NAME, kom_komponente,
                        ' SERIALNR2, kom_hersteller, Model and kom_lieferant. A missing column
                        ' throws, and the Catch at the end reports it.
                        Dim tmpBitmap As Bitmap = CType(ISH.QRCode.QRCode.GetQRCode(("" & row.Item("NAME").ToString & vbNewLine & row.Item("kom_komponente").ToString & vbNewLine & row.Item("SERIALNR2").ToString & vbNewLine & row.Item("kom_hersteller").ToString & vbNewLine & row.Item("Model").ToString & vbNewLine & row.Item("kom_lieferant").ToString), 220, ISH.QRCode.QRCode.BorderSize.none), System.Drawing.Bitmap)

                        ' Cloning into Format1bppIndexed produces a one-bit copy. That copy does
                        ' not depend on the original, so the original bitmap is disposed right
                        ' away.
                        Using newBitmap As Bitmap = tmpBitmap.Clone(New Rectangle(0, 0, tmpBitmap.Width, tmpBitmap.Height), System.Drawing.Imaging.PixelFormat.Format1bppIndexed)
                            tmpBitmap.Dispose()
                            Using ms As New System.IO.MemoryStream
                                ' Save leaves the stream at its end, so the position is reset
                                ' before reading. The array is sized from the length; for example,
                                ' a 1000-byte stream gives indices 0 to 999.
                                newBitmap.Save(ms, Imaging.ImageFormat.Bmp)
                                Dim imageByte(CInt(ms.Length) - 1) As Byte

                                ms.Position = 0
                                ms.Read(imageByte, 0, imageByte.Length)
                                row.Item("QRCode") = imageByte
                            End Using
                        End Using
                    Next
                    ' AcceptChanges marks the updated rows unchanged before the report control
                    ' uses e.UpdatedData.
                    e.UpdatedData.AcceptChanges()
                End If
            End If
        Catch ex As Exception
            ' ex.ToString includes the stack trace in the message box, not only the message.
            MsgBox("Fehler beim ausarbeiten der Berichtsinformationen!" & vbNewLine & ex.ToString, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

#End Region

#Region "LAGER"

    Private Sub OnShowITDOC_Lager(ByVal param As Object)
        Try
            ' The storage window is created with both its view and its view model resolved from
            ' the container.
            Dim LagerWindow As FDialog = FDialog.CreateDialog(Of Lagerverwaltung, LagerverwaltungViewModel)("Lager", m_Container, True)
            ' EnableModelessKeyboardInterop lets a modeless WPF window opened from a Windows Forms
            ' host receive keyboard input such as typed text.
            System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(LagerWindow)
            ' The first open Windows Forms form becomes the owner. With no open form the index
            ' throws, and the Catch reports the error.
            LagerWindow.SetOwnerWindowAndFocus(System.Windows.Forms.Application.OpenForms(0).Handle)
            LagerWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            LagerWindow.Width = 800
            LagerWindow.Height = 600
            LagerWindow.Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ITDocModule), "Fehler beim öffnen der Lager.", ex)
        End Try
    End Sub

#End Region

#Region "IMPORT"

    Private Sub OnImportCSV(ByVal param As Object)
        Try

            ' The WPF OpenFileDialog from Microsoft.Win32 returns a nullable Boolean. Cancel or
            ' Nothing counts as False, and then nothing is read.
            Dim fileDialog As New OpenFileDialog()
            fileDialog.Filter = "CSV-Datei (*.csv)|*.csv"

            If fileDialog.ShowDialog() Then
                ' ReadCSV turns the file's header line into column names, so the checks below test
                ' those header texts.
                Dim tblIITDOC As DataTable = ReadCSV(fileDialog.FileName)

                ' One transaction covers the log header, every imported row and every log entry.
                ' Any exception rolls all of them back.
                m_ds.BeginTransaction()

                ' The log header is written before the rows. Its ImportID links every per-row log
                ' entry of this run.
                Dim ImportID As Guid = DBLayerITDoc.InsertImportLogHeader(m_ds, fileDialog.FileName, DRARALIOSecurityProvider.CurrentUser.ID, DBLayerITDoc.ImportType.None)

                ' Fehler sammlung
                Dim dicErrors As New Dictionary(Of Integer, DataRow)

                ' Gemeinsame Spalten hinzufügen
                tblIITDOC.Columns.Add("ImportType")
                ' These working columns hold each row's decision, error text, type id and parent
                ' before it is written.
                tblIITDOC.Columns.Add("Error")
                tblIITDOC.Columns.Add("TYPE_UID")
                tblIITDOC.Columns.Add("ParentHID")

                Dim ArtNamenCache As New Dictionary(Of String, ObjectType)

                ' Rows are processed only when the file has both "Bezeichnung" and "Art" headers.
                ' Otherwise no row is imported.
                If tblIITDOC.Columns.Contains("Bezeichnung") AndAlso tblIITDOC.Columns.Contains("Art") Then
                    ' Nummer und UID Spalte hinzufügen
                    If Not tblIITDOC.Columns.Contains("Nummer") Then tblIITDOC.Columns.Add("Nummer")
                    ' Adding Nummer and UID when missing means the code below can read both
                    ' columns on every row without a missing-column error.
                    If Not tblIITDOC.Columns.Contains("UID") Then tblIITDOC.Columns.Add("UID")

                    Dim iExcelZeile As Integer = 2
                    For Each bp As DataRow In tblIITDOC.Rows

                        ' A non-empty HID means the row updates an existing element. Otherwise the
                        ' decision depends on Nummer.
                        If tblIITDOC.Columns.Contains("HID") AndAlso bp.Item("HID").ToString <> String.Empty Then
                            bp("ImportType") = "UPDATE"
                        Else
                            ' A Nummer that IsKomponentennummerUnique reports as unused gives
                            ' INSERT, and one already in use gives UPDATE. An empty Nummer always
                            ' gives INSERT, and a number is generated further below.
                            If Not IsDBNull(bp.Item("Nummer")) AndAlso bp.Item("Nummer").ToString() <> String.Empty Then
                                If DBLayerITDoc.IsKomponentennummerUnique(m_ds, Nothing, bp.Item("Nummer")) Then
                                    bp("ImportType") = "INSERT"
                                Else
                                    bp("ImportType") = "UPDATE"
                                End If
                            Else
                                bp("ImportType") = "INSERT"
                            End If

                        End If

                        If IsDBNull(bp.Item("Error")) Then
                            If Not IsDBNull(bp.Item("Art")) Then
                                ' IDTypeUID suchen
                                If ArtNamenCache.ContainsKey(bp.Item("Art")) Then
                                    bp("TYPE_UID") = ArtNamenCache(bp.Item("Art")).TypeId
                                Else
                                    ' The first object type whose Name equals the Art text is
                                    ' taken. An Art with no match becomes an error row.
                                    Dim OT As ObjectType = m_AppSpace.ObjectTypes.Values.Where(Function(OT2) OT2.Name = bp.Item("Art")).FirstOrDefault
                                    If OT IsNot Nothing Then
                                        ' The cache key is the matched type's Name, which equals
                                        ' the Art text of this row, so later rows with the same
                                        ' Art find it.
                                        ArtNamenCache.Add(OT.Name, OT)
                                        bp("TYPE_UID") = OT.TypeId
                                    Else
                                        bp("Error") = "Komponentenart nicht vorhanden"
                                        ' The row number is the key, so the error report can show
                                        ' which line of the file failed.
                                        dicErrors.Add(iExcelZeile, bp)
                                    End If
                                End If

                                ' A number is generated and a parent looked up only when a type
                                ' was found.
                                If Not IsDBNull(bp.Item("TYPE_UID")) Then
                                    ' fehlende Nummer generieren
                                    If IsDBNull(bp.Item("Nummer")) OrElse bp.Item("Nummer").ToString = String.Empty Then
                                        ' The next number is generated per component type, using
                                        ' the ITDOC_NUMMER_PREFIX setting of this application
                                        ' space.
                                        bp("Nummer") = DBLayerITDoc.GetNextKomponentNumber(m_ds, New Guid(bp.Item("TYPE_UID").ToString), DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_NUMMER_PREFIX", m_AppSpace.Id))
                                    End If

                                    ' ParentHID suchen
                                    bp("ParentHID") = DBLayerITDoc.GetKomponentGroupHID(m_ds, bp.Item("TYPE_UID"))



                                End If
                            Else
                                bp("Error") = "Keine Komponentenart angegeben"
                                dicErrors.Add(iExcelZeile, bp)
                            End If

                        End If

                        ' Rows with an error are skipped. The remaining rows are still written,
                        ' and they commit with the transaction.
                        If IsDBNull(bp.Item("Error")) Then
                            ' Eintragen
                            DBLayerITDoc.Import(m_ds, bp, DRARALIOSecurityProvider.CurrentUser.ID, m_AppSpace)

                            ' Import loggen
                            DBLayerITDoc.InsertImportLog(m_ds, ImportID, bp.Item("UID"), bp.Item("ImportType"))

                        End If

                        ' The counter advances for every row, including error rows, so line
                        ' numbers stay in step with the file.
                        iExcelZeile += 1
                    Next
                End If
                ' When any row failed, the error rows open in a modeless report window. Otherwise
                ' a success message appears.
                If dicErrors.Count > 0 Then
                    Dim wImportReport As New wImportReport(dicErrors) With {.Height = 600, .Width = 800}
                    wImportReport.Show()
                Else
                    LogHandler.ShowInfo(GetType(ITDocModule), "Erfolgreich importiert.", "Import")
                End If
            End If
            m_ds.CommitTransaction()
        Catch ex As Exception
            m_ds.RollbackTransaction()
            LogHandler.ShowError(GetType(ITDocModule), "Fehler beim Importieren.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fields are split on semicolons, quoted fields are allowed, and Encoding.Default reads the
    ''' file in the system's ANSI code page.
    ''' </summary>
    Public Shared Function ReadCSV(ByVal File As String) As DataTable

        Dim dt As New DataTable
        Using tfp = New FileIO.TextFieldParser(File, System.Text.Encoding.Default)
            tfp.SetDelimiters(";")
            tfp.HasFieldsEnclosedInQuotes = True

            While Not tfp.EndOfData
                ' LineNumber is the number of the next line to read, so it is 1 only before the
                ' first read. That makes the first line the header.
                If tfp.LineNumber = 1 Then
                    ' Header-Zeilen als Spaltenüberschriften
                    For Each Col As String In tfp.ReadFields()
                        ' Each header text becomes a column. A repeated header name makes
                        ' Columns.Add throw a duplicate-name exception.
                        dt.Columns.Add(Col)
                    Next
                Else
                    ' Datensätze eintragen
                    Dim Row As DataRow = dt.NewRow
                    ' Setting ItemArray with fewer fields than columns leaves the rest as DBNull.
                    ' More fields than columns throws an ArgumentException.
                    Row.ItemArray = tfp.ReadFields()
                    dt.Rows.Add(Row)
                End If

            End While
            tfp.Close()
        End Using
        ' AcceptChanges marks all rows as unchanged, so later code starts from a clean row state.
        dt.AcceptChanges()
        Return dt
    End Function

#End Region

#Region " Systemwechsel (Cut/Paste) "

    ''' <summary>
    ''' Mark AP as selected
    ''' </summary>
    ''' <param name="param">Parameter for command execution</param>
    ''' <remarks></remarks>
    Private Sub OnCutAP(ByVal param As Object)
        ' Only a reference to the selected AP is stored here, and nothing in the database changes
        ' until paste.
        m_AP = m_SelectedElement
        For Each MenuItem As Controls.MenuItem In m_PasteAPMenuItem
            ' Every collected paste item gets the cut AP's name in its header, for example "AP
            ' einfügen (<name>)".
            MenuItem.Header = "AP einfügen (" & m_AP.Name & ")"
        Next
    End Sub

    ''' <summary>
    ''' Check if an AP is selected before CUT
    ''' </summary>
    ''' <param name="param">Parameter for command execution</param>
    ''' <remarks></remarks>
    Private Function OnCanCutAP(ByVal param As Object) As Boolean
        ' Cut is enabled only when the current selection is an AP.
        If m_SelectedElement IsNot Nothing AndAlso m_SelectedElement.HIDTypeId = CInt(FixedObjectTypeIDs.AP) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Paste the previously cutted AP including its components
    ''' </summary>
    ''' <param name="param">Parameter for command execution</param>
    ''' <remarks></remarks>
    Private Sub OnPasteAP(ByVal param As Object)
        ' The lookup dialog asks for the target system number. It is prefilled from
        ' ITDOC_DEFAULT_SYSTEM, or with "AP-1" when that setting is empty.
        Dim dlg As New LookupWindow(m_AppSpace, m_ds)

        dlg.LookupName = "kom_konfiguration"
        dlg.Title = "Neues System"
        dlg.Width = 250
        dlg.Height = 130
        dlg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        Dim DefaultSystem As String = DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_DEFAULT_SYSTEM", m_AppSpace.Id)
        dlg.m_LookupField.txtValue.Text = If(DefaultSystem <> String.Empty, DefaultSystem, "AP-1")

        If dlg.ShowDialog Then
            Dim TargetSystemNr As String = dlg.m_LookupField.txtValue.Text

            Dim ObjectExists As Boolean = True

            ' The HID segment at the AP's own level is its current system. It is compared below
            ' with the typed number.
            Dim TargetSystem As String = HID.GetHIDPart(m_AP.HID, m_AP.HID.Level)

            ' The target room is identified by its RkvId when it has one, otherwise by its HID
            ' string.
            Dim TargetRoomeRkvId As String = If(m_SelectedElement.RkvId <> String.Empty, m_SelectedElement.RkvId, m_SelectedElement.HID.ToString)
            Dim SourceRoomeRkvId As String = m_AP.HID.Parent

            ' Dashes are removed and the case is ignored. For example, typing "AP-1" for an AP
            ' whose segment is "AP1", in the same room, changes nothing. This early return keeps
            ' m_AP, so paste stays available.
            If TargetSystemNr.Replace("-", "").ToLower = TargetSystem.ToLower AndAlso TargetRoomeRkvId = SourceRoomeRkvId Then
                ' Nichts zu tun
                MsgBox("Sie haben den Raum und das System nicht geändert." & vbNewLine & _
                    "Es werden keine Änderungen durchgeführt.", MsgBoxStyle.Information, "AP verschieben...")
                Return
            End If

            ' Verify a duplicate AP on View
            Dim DuplicateElement = DataElements.SelectElement(m_ds, HID.Combine(m_SelectedElement.HID.ToString, TargetSystemNr.Replace("-", "")), PIDX_View_Objektbaum_Name)
            If DuplicateElement IsNot Nothing Then
                ' ggf. Behandeln
                If MsgBox("Im Zielraum ist bereits ein AP mit dieser Nummer vorhanden." & vbNewLine & _
                          "Möchten Sie die Geräte mit diesem AP zusammenführen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "IT - Verwaltung...") = MsgBoxResult.No Then
                    ' Declining the merge skips the whole move below, but m_AP is still cleared
                    ' afterwards.
                    ObjectExists = False
                End If
            End If

            If ObjectExists Then
                Dim SystemeHID As String
                Dim ZielRoomeHID As String

                ' Alle Komponenten des kopierten Systems umhängen
                If m_AP.Children.Count = 0 Then m_AP.LoadChildren(m_ds, m_AppSpace, True)

                Dim tblLager As DataRow = Nothing

                If DBLayerITDoc.IsLager(m_ds, TargetRoomeRkvId) Then
                    Dim defaultLager = DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_SET_LAGER_AUTOMATIC", m_AppSpace.Id)
                    ' The null-conditional returns Nothing for a missing setting, and then the
                    ' question is shown. A value of "true" in any case skips the question, because
                    ' OrElse never evaluates the MsgBox.
                    If defaultLager?.ToLower = "true" OrElse MsgBox("Der Zielraum ist ein Lager." & vbNewLine & _
                                                                    "Möchten Sie das Gerät dem Lager zuweisen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Lager zuweisen...") = MsgBoxResult.Yes Then

                        tblLager = DBLayerITDoc.SelectLagerByRKVID(m_ds, TargetRoomeRkvId)
                    End If
                End If

                Dim VerscheibeKomponentenHIDs As New List(Of String)
                For Each Komponente As PIDXViewEntry In m_AP.Children.Values
                    ' A component held in a non-virtual storage is unstored first. One in a
                    ' virtual storage keeps that entry.
                    Dim VorherigerLagerHID As String = DBLayerITDoc.IsComponentInLagerByHID(m_ds, Komponente.OriginalHID)

                    ' Komponente aus dem vorherigen Lager entfernen, wenn es nicht das virtuelle Lager ist
                    If VorherigerLagerHID <> String.Empty AndAlso Not DBLayerITDoc.IsLagerVirtual(m_ds, VorherigerLagerHID) Then
                        DBLayerITDoc.UnStoreByHID(m_ds, Komponente.OriginalHID, m_AppSpace)
                    End If

                    ' Komponente in Lager verschieben
                    If tblLager IsNot Nothing Then
                        DBLayerITDoc.StoreNewComponent(m_ds, Komponente.OriginalHID.ToString, tblLager.Item("NAME").ToString, tblLager.Item("ID"), DRARALIOSecurityProvider.CurrentUser.ID, m_AppSpace)

                    End If

                    ' Neuen Raum zuweisen
                    DataElements.DeleteAssignByHID(m_ds, FixedGUIDs.QuadrigaStandortAssignType, Komponente.OriginalHID, m_AppSpace)
                    DataElements.InsertAssign(m_AppSpace.SecurityProvider.UID, m_ds, FixedGUIDs.QuadrigaStandortAssignType, Komponente.OriginalHID, If(m_SelectedElement.RkvId <> String.Empty, m_SelectedElement.RkvId, m_SelectedElement.HID.ToString.Replace("_", "-")), Nothing, Nothing)
                    VerscheibeKomponentenHIDs.Add(Komponente.OriginalHID)

                Next
                ' The collected HIDs become a quoted, comma-separated list. For example, A and B
                ' give "'A','B'", and an AP with no children gives "''".
                Dim FullKomponentenList As String = "'" & Join(VerscheibeKomponentenHIDs.ToArray, "','") & "'"
                ' One call sets the new system number on all moved components at once.
                DBLayerITDoc.QuadrigaMultiElementsSetKonfiguration(m_ds, FullKomponentenList, TargetSystemNr)

                ' Update the treeview of the old configuration's room and the new configuration
                SystemeHID = GetRoomHID(m_AP)

                ' get Room HID or RKV ID
                ZielRoomeHID = If(m_SelectedElement.RkvId <> String.Empty, m_SelectedElement.RkvId, m_SelectedElement.HID.ToString)

                ' In every object tree of this application space, top-level nodes for the source
                ' or target room are collapsed, reloaded and expanded again, so the moved
                ' components show under their new room.
                For Each TreeView In ObjectTree.Instances(m_AppSpace).Values
                    For Each Node As PIDXNode In TreeView.ViewModel.TreeData.Items.Select(Function(N) CType(N, PIDXNode)).Select(Function(N) N).Where(Function(N) N.HID = SystemeHID OrElse N.HID = ZielRoomeHID).ToList
                        Node.IsExpanded = False
                        Node.UpdateChildren()
                        Node.UpdateElement(Node.PIDXElement)
                        Node.IsExpanded = True
                    Next
                Next

            End If

            ' Clearing the reference disables paste through OnCanPasteAP once CanExecute is raised
            ' again on the next selection.
            m_AP = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Check if an AP and a room are selected before PASTE
    ''' </summary>
    ''' <param name="param">Parameter for command execution</param>
    ''' <remarks></remarks>
    Private Function OnCanPasteAP(ByVal param As Object) As Boolean
        ' Paste needs a cut AP and a selected room whose HID string is longer than 18 characters.
        If m_AP IsNot Nothing AndAlso m_SelectedElement IsNot Nothing AndAlso m_SelectedElement.HID.ToString.Length > 18 AndAlso m_SelectedElement.HIDTypeId = CInt(FixedObjectTypeIDs.Room) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Ermittelt den ersten gefundenen Eltern AP
    ''' </summary>
    ''' <param name="entry">PIDX - Entry von dem aus gesucht werden soll</param>
    ''' <returns>HID des Übergeordneten AP</returns>
    ''' <remarks></remarks>
    Private Function GetAPHID(ByVal entry As PIDXEntry) As String
        ' Walks up through Parent until an AP is found. It returns "" when no ancestor is an AP.
        While Not entry Is Nothing
            If entry.HIDTypeId = CInt(FixedObjectTypeIDs.AP) Then
                Return entry.HID.ToString
            End If
            entry = entry.Parent
        End While
        Return ""
    End Function

    ''' <summary>
    ''' Ermiteltl die HID oder den Temp. Raum des Raum des angegebenen PIDX Eintrags.
    ''' </summary>
    ''' <param name="Entry">Eintrag welcher nach oben durchlaufen werden soll</param>
    ''' <returns>HID oder RKV ID des ersten PIDX Eintrags vom Typ ROOM</returns>
    ''' <remarks></remarks>
    Private Function GetRoomHID(ByVal Entry As PIDXEntry) As String
        ' Walks up to the first room and returns its RkvId when set, otherwise its HID. It returns
        ' "" when no ancestor is a room.
        While Not Entry Is Nothing
            If Entry.HIDTypeId = CInt(FixedObjectTypeIDs.Room) Then
                Return If(Entry.RkvId <> String.Empty, Entry.RkvId, Entry.HID.ToString)
            End If
            Entry = Entry.Parent
        End While
        Return ""
    End Function


    ''' <summary>
    ''' Mark Component as selected
    ''' </summary>
    ''' <param name="param">Parameter for command execution</param>
    ''' <remarks></remarks>
    Private Sub OnCutKomponente(ByVal param As Object)
        ' The cast holds because OnCanCutKomponente enables cut only for a PIDXViewEntry.
        m_Komponente = CType(m_SelectedElement, PIDXViewEntry)
        For Each MenuItem As Controls.MenuItem In m_PasteKomponenteMenuItem
            MenuItem.Header = "Komponente einfügen (" & m_Komponente.Name & ")"
        Next
    End Sub

    ''' <summary>
    ''' Check if a Component is selected before CUT
    ''' </summary>
    ''' <param name="param">Parameter for command execution</param>
    ''' <remarks></remarks>
    Private Function OnCanCutKomponente(ByVal param As Object) As Boolean
        ' Cut needs a component entry that is a PIDXViewEntry whose OriginalHID is non-empty and
        ' differs from the entry's own HID.
        If m_SelectedElement IsNot Nothing AndAlso m_SelectedElement.HIDTypeId = CInt(FixedObjectTypeIDs.GerätKomponente) AndAlso TypeOf (m_SelectedElement) Is PIDXViewEntry AndAlso CType(m_SelectedElement, PIDXViewEntry).OriginalHID <> String.Empty AndAlso CType(m_SelectedElement, PIDXViewEntry).OriginalHID <> CType(m_SelectedElement, PIDXViewEntry).HID.ToString Then
            Return True
        End If
        Return False
    End Function

    Private Sub OnAPIImportManual(ByVal param As Object)
        ' The import is requested through PMClient with group "API" and name "IT_ImportDevices".
        ' The message that follows confirms only the request, not that the import has run.
        ISH.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(m_ds, "API", "IT_ImportDevices", "1", Nothing, 0)
        System.Windows.MessageBox.Show("Der Import wurde veranlasst.")
    End Sub

    ''' <summary>
    ''' Paste the previously cutted Component
    ''' </summary>
    ''' <param name="param">Parameter for command execution</param>
    ''' <remarks></remarks>
    Private Sub OnPasteKomponente(ByVal param As Object)
        Dim dlg As New LookupWindow(m_AppSpace, m_ds)

        dlg.LookupName = "kom_konfiguration"
        dlg.Title = "Neues System"
        dlg.Width = 250
        dlg.Height = 130
        dlg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        Dim DefaultSystem As String = DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_DEFAULT_SYSTEM", m_AppSpace.Id)
        dlg.m_LookupField.txtValue.Text = If(DefaultSystem <> String.Empty, DefaultSystem, "AP-1")

        If dlg.ShowDialog Then
            Dim TargetSystemNr As String = dlg.m_LookupField.txtValue.Text

            Dim ObjectExists As Boolean = True

            ' The component's parent is its AP, so the system is the parent's segment. The
            ' grandparent is its source room.
            Dim TargetSystem As String = HID.GetHIDPart(m_Komponente.HID.Parent, m_Komponente.HID.Parent.Level)

            Dim TargetRoomeRkvId As String = If(m_SelectedElement.RkvId <> String.Empty, m_SelectedElement.RkvId, m_SelectedElement.HID.ToString)
            Dim SourceRoomeRkvId As String = m_Komponente.HID.Parent.Parent

            ' As with APs, the same system number, compared without dashes and case, in the same
            ' room ends the paste with no change.
            If TargetSystemNr.Replace("-", "").ToLower = TargetSystem.ToLower AndAlso TargetRoomeRkvId = SourceRoomeRkvId Then
                ' Nichts zu tun
                MsgBox("Sie haben den Raum und das System nicht geändert." & vbNewLine & _
                    "Es werden keine Änderungen durchgeführt.", MsgBoxStyle.Information, "Komponente verschieben...")
                Return
            End If

            ' Verify a duplicate AP on View
            Dim DuplicateElement = DataElements.SelectElement(m_ds, HID.Combine(m_SelectedElement.HID.ToString, TargetSystemNr.Replace("-", "")), PIDX_View_Objektbaum_Name)
            If DuplicateElement IsNot Nothing Then
                ' ggf. Behandeln
                If MsgBox("Im Zielraum ist bereits ein AP mit dieser Nummer vorhanden." & vbNewLine & _
                          "Möchten Sie das Geräte in diesen AP einfügen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "IT - Verwaltung...") = MsgBoxResult.No Then
                    ObjectExists = False
                End If
            End If

            If ObjectExists Then
                Dim SystemeHID As String
                Dim ZielRoomeHID As String
                Dim ApHID As String
                Dim zielApHID As String

                ' Die Komponente verschieben, ins Lager des Zielraums, wenn er eines ist und es gewollt ist
                Dim tblLager As DataRow = Nothing
                If DBLayerITDoc.IsLager(m_ds, TargetRoomeRkvId) Then
                    Dim defaultLager = DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_SET_LAGER_AUTOMATIC", m_AppSpace.Id)
                    If defaultLager?.ToLower = "true" OrElse MsgBox("Der Zielraum ist ein Lager." & vbNewLine & _
                                                                    "Möchten Sie das Gerät dem Lager zuweisen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Lager zuweisen...") = MsgBoxResult.Yes Then

                        tblLager = DBLayerITDoc.SelectLagerByRKVID(m_ds, TargetRoomeRkvId)

                    End If
                End If

                ' A single PasteComponent call moves the component: it gets the target room id,
                ' the system number, the storage row or Nothing, and the current user.
                DBLayerITDoc.PasteComponent(m_ds, m_AppSpace, m_Komponente.OriginalHID, If(m_SelectedElement.RkvId <> String.Empty, m_SelectedElement.RkvId, m_SelectedElement.HID.ToString.Replace("_", "-")), TargetSystemNr, tblLager, DRARALIOSecurityProvider.CurrentUser.ID)

                SystemeHID = GetRoomHID(m_Komponente)

                ' get Room HID or RKV ID
                ZielRoomeHID = If(m_SelectedElement.RkvId <> String.Empty, m_SelectedElement.RkvId, m_SelectedElement.HID.ToString)
                ' The source AP and the new AP are found so their nodes can be expanded after the
                ' move. The new AP's HID is formed as the room id, "-", and the number without
                ' dashes; for example, room R1 with "AP-2" gives "R1-AP2".
                ApHID = GetAPHID(m_Komponente)
                zielApHID = ZielRoomeHID & "-" & TargetSystemNr.Replace("-", "")

                For Each TreeView In ObjectTree.Instances(m_AppSpace).Values
                    ' Source and target room nodes among each tree's top-level items are
                    ' collapsed, reloaded and expanded again.
                    For Each Node As PIDXNode In TreeView.ViewModel.TreeData.Items.Select(Function(N) CType(N, PIDXNode)).Select(Function(N) N).Where(Function(N) N.HID = SystemeHID OrElse N.HID = ZielRoomeHID).ToList
                        Node.IsExpanded = False
                        Node.UpdateChildren()
                        Node.UpdateElement(Node.PIDXElement)
                        Node.IsExpanded = True
                    Next
                    ' The source and target AP nodes, if they are top-level items, are only
                    ' expanded.
                    For Each Node As PIDXNode In TreeView.ViewModel.TreeData.Items.Select(Function(N) CType(N, PIDXNode)).Select(Function(N) N).Where(Function(N) N.HID = ApHID OrElse N.HID = zielApHID).ToList
                        Node.IsExpanded = True
                    Next
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Check if a Component and a AP is selected before PASTE
    ''' </summary>
    ''' <param name="param">Parameter for command execution</param>
    ''' <remarks></remarks>
    Private Function OnCanPasteKomponente(ByVal param As Object) As Boolean
        ' Component paste has the same target rules as AP paste: a selected room whose HID string
        ' is longer than 18 characters.
        If m_Komponente IsNot Nothing AndAlso m_SelectedElement IsNot Nothing AndAlso m_SelectedElement.HID.ToString.Length > 18 AndAlso m_SelectedElement.HIDTypeId = CInt(FixedObjectTypeIDs.Room) Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region " ITDeviceMail "

    Private Function OnCanAPIImportManual(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_APIImportManual) OrElse m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_APIImportManual)
    End Function

    Private Function OnCanAPIImportEdit(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_APIImportEdit) OrElse m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_APIImportEdit)
    End Function

    Private Function OnCanSendITDeviceMail(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_SendITDeviceMail) OrElse m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_SendITDeviceMail)
    End Function

    Private Function OnCanVELDALIXCreateInventar(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_VELDALIXCreateInventar) OrElse m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_VELDALIXCreateInventar)
    End Function

    Private Function OnCanJALVOTIASendInventurMail(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_JALVOTIASendInventurMail) OrElse m_AppSpace.SecurityProvider.IsCommandAviable(Commands.ITDOC_JALVOTIASendInventurMail)
    End Function

    ''' <summary>
    ''' The Boolean result is dropped when this runs as a DelegateCommand action. The mail window
    ''' opens modeless with keyboard interop enabled.
    ''' </summary>
    Private Function OnSendITDeviceMail(ByVal param As Object) As Boolean
        Dim m = New SendITDeviceMail(m_ds)
        Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(m)
        m.Show()
        Return True
    End Function

    ''' <summary>
    ''' Opens an editable grid over di.API_JALVOTIA_ITDoc, keyed by API_Row_ID and limited to the
    ''' listed columns, with extra menu actions for templates, history and the ignore flag.
    ''' </summary>
    Private Function OnAPIImportEdit(ByVal param As Object) As Boolean

        ' Vorschau/Übersicht für SAP Inventurexport
        ' Verfügbar unter ebene mandantenverwaltung
        Dim ce As GenericDataGridView

        ' Löschbefehle
        Dim DeleteHistoryAction = Function(ds As ISHDataSource, dt As DataTable)
                                      For Each item As DataRow In dt.Rows
                                          If item.RowState = DataRowState.Deleted Then
                                              ds.ExcecuteNonQuery("insert into di.API_JALVOTIA_ITDoc_history
																Select *, @user chuid, getdate() chdat, 1 got_deleted from di.API_JALVOTIA_ITDoc where API_Row_ID = @uid",
                                                                  ds.GetNewParameter("user", DRARALIOSecurityProvider.CurrentUser.ID),
                                                                  ds.GetNewParameter("uid", item.Item("API_Row_ID", DataRowVersion.Original)))
                                          End If
                                      Next
                                      Return True
                                  End Function

        ' Spaltenauswahl beim Anlegen
        ce = New GenericDataGridView(m_ds, "di.API_JALVOTIA_ITDoc", False, New String() {"API_Row_ID"}, "API_Row_ID,MBLNR,MJAHR,ZEILE,SERNR,STORNO,MODUS,BUDAT_MKPF,CPUDT_MKPF,LIFNR,NAME1,WERKS,LGORT,MATNR,MAKTX,SGTXT,WEMPF,KOSTL,ABLAD,EBELN,EBELP,NETPR,WAERS,API_log_date_received,API_log_request_id,API_ignore_import") With {.Text = "IT-Verwaltung - Importdatenbearbeitung", .PreSaveAction = DeleteHistoryAction}

        ' This menu action opens the template assignment window.
        ce.AddActionToMenuStrip("Vorlagen zuweisen", Sub(s, e)
                                                         Dim d As New ImportDataTemplateEdit(m_ds)
                                                         d.Show()
                                                     End Sub)
        ' This menu action opens a read-only grid of the history query, which shows rows saved by
        ' DeleteHistoryAction.
        ce.AddActionToMenuStrip("Historische Daten", Sub(s, e)
                                                         Dim t As New GenericDataGridView(m_ds, "di.qrr_api_jalvotia_itdoc_history") With {.Text = "IT-Verwaltung - Importdatenbearbeitung - Historische Daten"}
                                                         t.Show()
                                                     End Sub)

        ce.AddActionToContextMenu("'Ignorieren'-Status bei Ausgewählten umschalten", Sub(s, e)
                                                                                         ' Flips api_ignore_import in each selected row. The
                                                                                         ' change reaches the database only when the grid is
                                                                                         ' saved.
                                                                                         For Each row As Forms.DataGridViewRow In ce.Datagrid.SelectedRows
                                                                                             row.Cells("api_ignore_import").Value = Not row.Cells("api_ignore_import").Value
                                                                                         Next
                                                                                     End Sub)
        ce.Show()

        Return True
    End Function


    Private Function OnVELDALIXCreateInventar(ByVal param As Object) As Boolean
        Try
            Dim wInventarCreate = FDialog.CreateDialog(Of VELDALIXCreateInventar, VELDALIXCreateInventarViewModel)("Inventar anlegen", m_Container, True)
            ' The handler runs each tree's CommandReloadElements with a Nothing parameter after
            ' the dialog closes.
            AddHandler wInventarCreate.Closed, Sub(s, e)
                                                   For Each TV In ObjectTree.Instances(m_AppSpace).Values
                                                       ' Wegen der automatischen Sortierung muss neu geladen werden.
                                                       CType(TV.ViewModel.CommandReloadElements, Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)).Execute(Nothing)
                                                   Next
                                               End Sub
            wInventarCreate.Show()
        Catch ex As Exception

        End Try

        Return True
    End Function

#End Region

#Region " Change Component Location "

    ''' <summary>
    ''' Change the Location of a Component
    ''' </summary>
    ''' <param name="hid">Old HID of the Component</param>
    ''' <param name="rkvId">RKV ID (room) on which the Componente should be located</param>
    ''' <param name="oldRkvId">RKV ID (room) on which the Componente old located</param>
    ''' <param name="oldSystem">for the lookup field</param>
    ''' <returns>True if the process succeeded</returns>
    ''' <remarks></remarks>
    Public Function ChangeComponentLocation(ByVal hid As String, ByVal rkvId As String, ByVal oldRkvId As String, ByVal oldSystem As String) As Boolean

        ' The storage question comes first, and its answer is applied only after the system dialog
        ' is confirmed.
        Dim ComponentExists As Boolean = True
        Dim ToLager As Boolean = False

        If DBLayerITDoc.IsLager(m_ds, rkvId) AndAlso _
           MsgBox("Der Zielraum ist ein Lager." & vbNewLine & _
                  "Möchten Sie das Gerät dem Lager zuweisen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Lager zuweisen...") = MsgBoxResult.Yes Then

            ToLager = True
        End If

        ' Eingabe der "Neuen Systemnummer" wenn Komponente über rechten Mausklick verschoben werden soll
        Dim dlg As New LookupWindow(m_AppSpace, m_ds)

        dlg.LookupName = "kom_konfiguration"
        dlg.Title = "Neues System"
        dlg.Width = 250
        dlg.Height = 130
        dlg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        ' The dialog is prefilled with the component's current system, so pressing OK without
        ' editing keeps it.
        dlg.m_LookupField.txtValue.Text = oldSystem

        If dlg.ShowDialog Then

            ' Umhängen
            ' Data: 28.07.2016
            ' Systemnummer aus dem Formular holen
            Dim systemNummer As String = dlg.m_LookupField.txtValue.Text

            ' *** New: 28.07.2016
            Dim tbl = DataElements.SelectAssignTypes(m_ds, m_AppSpace.Id)
            Dim assignTypes As New List(Of Guid)

            ' Überprüfung, ob es schon ein Objekt gibt in View (hier: Objektbaum)
            Dim duplicateElement = DataElements.SelectElement(m_ds, TORRANOR.Framework.Core.HID.Combine(rkvId, systemNummer.Replace("-", "")), PIDX_View_Objektbaum_Name)

            ' Da es schon ein Objekt gibt, soll kein neues angefügt werden
            If duplicateElement IsNot Nothing Then
                ' ggf. Behandeln
                If MsgBox("Im Zielraum ist bereits ein AP mit dieser Nummer vorhanden." & vbNewLine & _
                          "Möchten Sie das Gerät diesem AP zuweisen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "IT - Verwaltung...") = MsgBoxResult.No Then
                    ComponentExists = False
                End If
            End If


            If ComponentExists Then
                ' Lager umhängen
                Dim VorherigerLagerHID As String = DBLayerITDoc.IsComponentInLagerByHID(m_ds, hid)

                ' Komponente aus dem vorherigen Lager entfernen, wenn es nicht das virtuelle Lager ist
                If VorherigerLagerHID <> String.Empty AndAlso Not DBLayerITDoc.IsLagerVirtual(m_ds, VorherigerLagerHID) Then
                    DBLayerITDoc.UnStoreByHID(m_ds, hid, m_AppSpace)
                End If

                ' Komponente in Lager verschieben
                If ToLager Then
                    Dim tblLager = DBLayerITDoc.SelectLagerByRKVID(m_ds, rkvId)
                    DBLayerITDoc.StoreNewComponent(m_ds, hid, tblLager.Item("NAME").ToString, tblLager.Item("ID"), DRARALIOSecurityProvider.CurrentUser.ID, m_AppSpace)
                End If

                ' *** New: 28.07.2016
                ' Aus der Tabelle "DI.PIDX_ObjectDefinitions" kommen die ID's der Tabelle
                ' Es wird sich nur die ID und der keyname (HID) aus dem Rechten Key RKV genommen
                For Each r As DataRow In tbl.Rows
                    If (r.Item("LEFT_KEY") = "HID") AndAlso (r.Item("RIGHT_KEY") = "RKV") Then
                        assignTypes.Add(r.Item("ID"))
                    End If
                Next

                ' Konfiguration auf neue Systemnummer setzen
                DBLayerITDoc.QuadrigaElementSetKonfiguration(m_ds, hid, systemNummer)

                ' True only when the system dialog was confirmed and an existing AP was not
                ' declined. Every other path returns False without changes.
                Return True
            End If
        End If

        Return False

    End Function

#End Region

#Region " Commands "

    ''' <summary>
    ''' Handle CommandExecutedEvent and filter for related command
    ''' </summary>
    ''' <param name="e">EventArgs for event</param>
    ''' <remarks></remarks>
    Private Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                    ' DirectCast needs a SingleEntryCommandParameter, and any other parameter
                    ' throws into the Catch below. The entry becomes the selection that all
                    ' cut/paste checks read.
                    m_SelectedElement = DirectCast(e.Param, SingleEntryCommandParameter).PIDXEntry
                    ' Re-raising CanExecuteChanged makes the cut and paste items enable or disable
                    ' according to the new selection.
                    m_CutAPCommand.RaiseCanExecuteChanged()
                    m_PasteAPCommand.RaiseCanExecuteChanged()
                    m_CutKomponenteCommand.RaiseCanExecuteChanged()
                    m_PasteKomponenteCommand.RaiseCanExecuteChanged()

                    For Each R As IRegion In m_Regionmanager.Regions
                        ' Every region except object lists, the toolbar and the tree context menu
                        ' is processed again, so edit views move into the current regions without
                        ' duplicating buttons or menu items. Like with "ITDoc_ObjectList*" matches
                        ' any name starting with that text.
                        If Not R.Name Like "ITDoc_ObjectList*" AndAlso Not R.Name Like Regions.MainToolBar AndAlso Not R.Name Like Regions.ObjectTreeContextMenu Then
                            OnRegionAdded(Nothing, New RegionAddedEventArgs(R))
                        End If
                    Next
                Case "TORRANOR_Save"
                    ' After a save that has no validation error text, the saved entry is recorded
                    ' through InsertMaintainInstanceForUserConfirm_IT.
                    If TypeOf e.Param Is SingleEntryCommandParameter Then
                        With CType(e.Param, SingleEntryCommandParameter)
                            If .ValidationErrorText = String.Empty Then
                                Dim PIDXEntry As PIDXEntry = .PIDXEntry
                                DBLayerWI.InsertMaintainInstanceForUserConfirm_IT(m_ds, PIDXEntry)
                            End If
                        End With
                    End If
            End Select


        Catch ex As Exception
            LogHandler.ShowError(GetType(ITDocModule), "Fehler beim auswerten eines Vorganges im IT-Dokumentations Modul." & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handle CommandExecutedEvent so we can enable or disable commands
    ''' </summary>
    ''' <param name="e">EventArgs for event</param>
    ''' <remarks></remarks>
    Private Sub OnCanCommandExecuted(ByVal e As CanCommandExecuteEventsArgs)

    End Sub

#End Region


End Class

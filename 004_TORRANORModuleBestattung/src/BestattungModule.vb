' Adds the burial (Bestattung) features to the host application. It registers the data and search
' providers, the main view, the toolbar buttons and the viewer context-menu entries. When a
' document changes, it republishes provider data and hooks an overlay painter that colours grave
' polygons by their assignments. Selection events enable or disable the two shared context-menu
' buttons, which turn a selected graphic into a grave or delete one. The shared data source and
' plug-in manager set up by the constructor are used by the shared click handlers, so those
' handlers depend on a module instance having been created.
Imports System.Drawing
Imports System.Windows
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHDocuments.ISHGDocument
Imports ISH.XMLStructure.XMLDocument
Imports ISH.XMLStructure

Imports ISH.PlugInLib
Imports ISH.ISH2DEngine.ISHDocuments
Imports System.Drawing.Drawing2D
Imports ISH.ISH2DEngine.ISHGraphObjectsTools
Imports System.Security.Cryptography
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure.XMLDocument.XMLDoc
Imports Microsoft.Practices.Prism.Modularity
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Reflection
Imports ISH.BLL.Reporting
Imports ISH.Iori
Imports <xmlns:ns="TORRANOR">


''' <summary>
''' Loaded at startup (OnDemand False), so Prism calls Initialize automatically after constructing
''' the module through the container.
''' </summary>
<ModuleAttribute(ModuleName:="BestattungModule", OnDemand:=False)> _
Public Class BestattungModule
 Implements IModule

 'Bestattung
 Public Shared ProvidedName As String = "Bestattung"
 Private m_AppSpace As ApplicationSpace
 Private m_Container As IUnityContainer
 Private m_Regionmanager As IRegionManager
 Private m_Registry As IRegionViewRegistry
 Private m_EventAggregator As IEventAggregator
 ''' <summary>
 ''' Shared so the shared context-menu click handlers can reach the provider, data source and
 ''' plug-in manager; each constructed instance overwrites them.
 ''' </summary>
 Public Shared m_DataProvider As BestDataProvider
 Public Shared m_ds As ISHDataSource
 Public Shared m_PManager As PlugInManager

 Private m_ShowReportsCommand As DelegateCommand(Of Object)
 Private m_ApplyRuntimesCommand As DelegateCommand(Of Object)

 ''' <summary>
 ''' Shared menu items are created once; ExtensionPointChanged inserts these same instances, so one
 ''' Enabled change affects every menu holding them.
 ''' </summary>
 Private Shared m_tsSeparator As New System.Windows.Forms.ToolStripSeparator
 Private Shared m_tsbConvertToGrab As New System.Windows.Forms.ToolStripButton("In Grab wandeln", Nothing, New EventHandler(AddressOf tsbConvertToGrab_Click))
 Private Shared m_tsbDeleteGrab As New System.Windows.Forms.ToolStripButton("Grab löschen", Nothing, New EventHandler(AddressOf tsbDeleteGrab_Click))

 Private m_Main As BestMain

 Public Sub New(ByVal container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal regionmanager As IRegionManager _
               , ByVal registry As IRegionViewRegistry, ByVal eventaggregator As IEventAggregator, ByVal ds As ISHDataSource)
   m_Container = container
   m_AppSpace = appSpace
   m_Regionmanager = regionmanager
   m_Registry = registry
   m_EventAggregator = eventaggregator
   m_ds = ds
   ' The data provider is stored under its Name key, replacing any earlier entry with that name.
   m_PManager = m_Container.Resolve(Of PlugInManager)()
   m_DataProvider = New BestDataProvider(m_PManager, m_ds)
   m_PManager.ElementsDataProviders(m_DataProvider.Name) = m_DataProvider
   ' Instance is checked before creating and adding the search provider, so it is registered only
   ' once.
   If BestSearchProvider.Instance Is Nothing Then
     BestSearchProvider.Instance = New BestSearchProvider(m_ds)
     m_PManager.SearchProviders.Add(BestSearchProvider.Instance.Id, BestSearchProvider.Instance)
   End If

   m_ShowReportsCommand = New DelegateCommand(Of Object)(AddressOf OnShowReports)
   m_ApplyRuntimesCommand = New DelegateCommand(Of Object)(AddressOf OnApplyRuntimes)

   AddHandler m_PManager.ExtensionPointChangedEvent, New PlugInManager.ExtensionPointChangedEventEventHandler(AddressOf ExtensionPointChanged)
 End Sub


 ''' <summary>
 ''' Initialize the module so It can be run on Demand or Startup
 ''' </summary>
 ''' <remarks>For Normal Startup modules, this is called automatically. For modules which are loaded on demand,
 ''' this needs to be called explicitely, after loading the module!</remarks>
 Public Sub Initialize() Implements IModule.Initialize
   ' Regions that already exist are replayed through OnRegionAdded so they receive views just like
   ' regions added later through the bootstrapper event.
   Commands.RegisterCommands(m_ds, m_AppSpace)

   Dim bootStrapper As AppSpaceBootStrapper = m_Container.Resolve(Of AppSpaceBootStrapper)()
   AddHandler bootStrapper.RegionAdded, AddressOf OnRegionAdded

   For Each region As IRegion In m_Regionmanager.Regions
     OnRegionAdded(Nothing, New RegionAddedEventArgs(region))
   Next

   ' Passing True keeps strong references to the handlers, so Prism does not drop these
   ' subscriptions when no other reference to the module remains.
   m_EventAggregator.GetEvent(Of SelectedGraphElementsChangedEvent)().Subscribe(AddressOf OnSelectedGraphElementsChanged, True)
   m_EventAggregator.GetEvent(Of XmlDocChangedEvent)().Subscribe(AddressOf OnXmlDocChanged, True)
 End Sub


 Private Sub OnRegionAdded(ByVal sender As Object, ByVal e As RegionAddedEventArgs)
   Try
     Select Case e.RegionName
       Case Regions.Bestattung_BestMain
         AddMain(e)

       Case Framework.Core.Regions.MainToolBar

         ' When the reports command is permitted, every existing view is removed from the main
         ' toolbar region before the buttons are added, leaving only this module's buttons.
         If m_AppSpace.CanCommandExecute(m_AppSpace.GetCommand(Commands.Bestattung_Reports).Id, Nothing) Then
           Do Until e.Region.Views.Count = 0
             e.Region.Remove(e.Region.Views(0))
           Loop
         End If
         AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.Bestattung_Reports), m_ShowReportsCommand)
         AddButtonToMainToolbar(e.Region, m_AppSpace.GetCommand(Commands.Bestattung_ApplyRuntimes), m_ApplyRuntimesCommand)
     End Select
   Catch ex As Exception
     ' Any failure, including the unknown-parent exception from AddMain, is shown here instead of
     ' being passed to the region bootstrapper.
     MsgBox("Fehler beim Auflösen einer Region." & vbCrLf & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Fehler...")
   End Try
 End Sub

 ''' <summary>
 ''' Reuses a single BestMain. A WPF element can have only one logical parent, so it is first taken
 ''' out of its current region or ContentControl before being added to the new region.
 ''' </summary>
 Private Sub AddMain(ByVal e As RegionAddedEventArgs)
   If m_Main Is Nothing Then
     m_Main = m_Container.Resolve(Of BestMain)()
   End If
   Dim oldParent As DependencyObject = LogicalTreeHelper.GetParent(m_Main)
   If e.Region.Views.Contains(m_Main) Then
     e.Region.Remove(m_Main)
   End If
   If oldParent Is Nothing Then
     e.Region.Add(m_Main)
   Else
     If TypeOf oldParent Is Controls.ContentControl Then
       CType(oldParent, Controls.ContentControl).Content = Nothing
       e.Region.Add(m_Main)
     Else
       Throw New Exception("Parent type unknown - " & oldParent.GetType().FullName)
     End If
   End If
 End Sub


 ''' <summary>
 ''' Adds nothing when the command is missing or not permitted. The delegate is registered only
 ''' once, so re-creating the toolbar does not make the command fire twice.
 ''' </summary>
 Private Sub AddButtonToMainToolbar(ByVal region As IRegion, ByVal cmd As UICommand, ByVal command As DelegateCommand(Of Object))
   If cmd Is Nothing Then
     Return
   End If
   If Not m_AppSpace.CanCommandExecute(cmd.Id, Nothing) Then
     Return
   End If
   Dim btn As New Controls.Button
   btn.Command = cmd
   btn.Content = cmd.Text
   If Not cmd.RegisteredCommands.Contains(command) Then
     cmd.RegisterCommand(command)
   End If
   region.Add(btn)
 End Sub


 Private Sub OnSelectedGraphElementsChanged(ByVal e As SelectedGraphElementsChangedEventArgs)
   If m_Main IsNot Nothing AndAlso m_Main.DataContext IsNot Nothing Then
     CType(m_Main.DataContext, BestMainViewModel).CommandEditTree.RaiseCanExecuteChanged()
   End If

   ' Convert is enabled only for a single selection whose GewerkID is not 500, or whose RKVId is
   ' blank. Delete needs GewerkID 500 and no grave assignments for that RKVId. Any multi-selection
   ' or empty selection disables both.
   If e.Elements.Count = 1 AndAlso (CType(e.Elements(0), ISHGBase).GewerkID <> 500 OrElse CType(e.Elements(0), ISHGBase).RKVId.Trim() = String.Empty) Then
     m_tsbConvertToGrab.Enabled = True
   Else
     m_tsbConvertToGrab.Enabled = False
   End If
   If e.Elements.Count = 1 AndAlso CType(e.Elements(0), ISHGBase).GewerkID = 500 AndAlso Not DBLayer.HasGrabZuweisungen(m_ds, CType(e.Elements(0), ISHGBase).RKVId) Then
     m_tsbDeleteGrab.Enabled = True
   Else
     m_tsbDeleteGrab.Enabled = False
   End If

 End Sub

 Private Sub OnXmlDocChanged(ByVal e As XmlDocChangedEventArgs)

   ' Republishes all provider data for the current document, then registers ExternalDraw under the
   ' key "BestattungModule" with the value 999 on the new graph document.
   m_DataProvider.PublishAll(CurrentXMLDoc)
   If e.XmlDoc IsNot Nothing AndAlso e.XmlDoc.GraphDoc IsNot Nothing Then
     e.XmlDoc.GraphDoc.SetExternalDrawObjectsDelegate("BestattungModule", AddressOf ExternalDraw, 999)
   End If


 End Sub

 ''' <summary>
 ''' Returns the current document's graph objects whose RKVId is in the set, in document order; an
 ''' empty set gives an empty list.
 ''' </summary>
 Friend Shared Function GetCurrentXMLDocISHGBaseListFromRKVIdHashSet(ByVal Hashset As HashSet(Of String)) As List(Of ISHGBase)

    Return (From Grave As ISHGBase In CurrentXMLDoc.GraphDoc.GraphObjects _
                   Select Grave _
                   Where Hashset.Contains(Grave.RKVId)).ToList()

 End Function

 Private Sub ExternalDraw(ByVal sender As Object, ByVal e As ExternalDrawObjectsEventArgs)
   ' Paints only in Normal overlay mode. A CBool of a missing session value gives False, which
   ' turns off the black fill for the selected shown grave.
   If e.OverlayDrawMode = ISHGDocument.OverlayDrawModeEnum.Normal Then
     Dim printMode As Boolean = CBool(ISH.SessionService.Get("RKVView_Print_WindowOpen"))
     If Zuweisungen.ShowGrave IsNot Nothing AndAlso Zuweisungen.ShowGrave.Selected Then
       If printMode Then
         Dim gp As ISHGPolyLine = Zuweisungen.ShowGrave
         Dim points() As PointF = gp.Document.TransformPoints(gp.Points)
         e.Graphics.FillPolygon(Brushes.Black, points)
       End If

     End If
     If CurrentXMLDoc IsNot Nothing AndAlso CurrentXMLDoc.GraphDoc IsNot Nothing AndAlso BestMainViewModel.PaintGraves Then
       Dim oDoc As ISHGDocument = CurrentXMLDoc.GraphDoc
       Dim AssignedGraves As New List(Of String)
       ' The assigned-graves table is read from the database on each draw call.
       For Each zw As Object In DBLayer.SelectAssignedGravesTable(m_ds).Rows

         AssignedGraves.Add(zw("AssignKey").ToString())
       Next
       For Each go As ISHGBase In CurrentXMLDoc.GraphDoc.GraphObjects
         If TypeOf (go) Is ISHGPolyLine AndAlso go.RKVId <> "300001-000-000-001-000" Then
           Dim gp As ISHGPolyLine = go
           Dim points() As PointF = oDoc.TransformPoints(gp.Points)
           'prüfen ob ein Toter zugewiesen ist
           Dim found = AssignedGraves.FindAll(Function(assign As String) (assign.Substring(Guid.Empty.ToString().Length + 1, 22) = go.RKVId.ToLower()))

           ' The first match wins: a flag-1 Bestatteter key fills semi-transparent red (alpha
           ' 150), a flag-0 Bestatteter key fuchsia, a Kunde key green and an Interessent key
           ' blue. Polygons with none of these are left unpainted.
           If found.Contains(String.Format("{0}_{1}_1", AssignTypes.Bestatteter, go.RKVId.ToLower())) Then

             Using br As New SolidBrush(Color.FromArgb(150, Color.Red))
               e.Graphics.FillPolygon(br, points)
             End Using
           ElseIf found.Contains(String.Format("{0}_{1}_0", AssignTypes.Bestatteter, go.RKVId.ToLower())) Then
             Using br As New SolidBrush(Color.FromArgb(150, Color.Fuchsia))
               e.Graphics.FillPolygon(br, points)
             End Using
           ElseIf found.Contains(String.Format("{0}_{1}_0", AssignTypes.Kunde, go.RKVId.ToLower())) Then
             e.Graphics.FillPolygon(Brushes.Green, points)
           ElseIf found.Contains(String.Format("{0}_{1}_0", AssignTypes.Interessent, go.RKVId.ToLower())) Then
             e.Graphics.FillPolygon(Brushes.Blue, points)
           End If
         End If
       Next


     End If
   End If

 End Sub


 Private Sub OnShowReports(ByVal param As Object)
   Try
     ' The container entry "CallingModule" is set to "BEST" only while the dialog is created and
     ' set up, and is reset to empty afterwards.
     m_Container.RegisterInstance(Of String)("CallingModule", "BEST")
     Dim f As FDialog = FDialog.CreateDialog(Of Reports)("Berichte Bestattung", m_Container)
     f.Show()
     If TypeOf (f.UIPart.ViewModel) Is ReportsViewModel Then
       Dim vm As ReportsViewModel = f.UIPart.ViewModel
       If TypeOf (vm.ReportContent) Is ucReports Then
         CType(vm.ReportContent, ucReports).ShowDateControls()
       End If
       ' An empty selection row is added, the selection list is collapsed and the SQL parameters
       ' are refreshed, so the report opens with date controls and no entry selected.
       vm.SelectedEntries.Table.Rows.Add(String.Empty, String.Empty, Nothing)
       vm.SelectionListExpanded = False
       vm.UpdateReportControlSQLParameter()
     End If
     m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
   Catch ex As Exception
     ISH.LogHandler.ShowError(GetType(BestattungModule), "Fehler beim Öffnen der Berichte.", ex)
   End Try
 End Sub

 Private Sub OnApplyRuntimes(ByVal param As Object)
   Try

     ' All updates run in one transaction; any exception rolls back every change made so far.
     m_ds.BeginTransaction()
     Dim sql As String = "SELECT * FROM ISH_TORRANOR.OT_BEST_PERSONS WHERE ISNULL(Bestattungsdatum,'')<>''"
     Dim dat As System.Data.DataTable = m_ds.RunQuery(sql)
     dat.Columns.Add("BESTDATE", GetType(DateTime))

     For Each dr As System.Data.DataRow In dat.Rows
       dr.Item("BESTDATE") = DatumValidation.GetDateFromString(CStr(dr.Item("Bestattungsdatum")))
     Next
     dat.AcceptChanges()
     ' A view sorted by the parsed BESTDATE, so persons are processed in ascending burial date
     ' rather than the raw string order.
     Dim dv As New System.Data.DataView(dat, "", "BESTDATE", System.Data.DataViewRowState.CurrentRows)


     Dim dt_ass As System.Data.DataTable = DBLayer.SelectAllZuweisungen(m_ds, AssignTypes.Bestatteter)

     For Each drv As System.Data.DataRowView In dv
       ' Finds each Bestatteter assignment whose ID1 equals the person's HID, doubling quotes to
       ' escape them in the filter expression.
       For Each dr As System.Data.DataRow In dt_ass.Select("ID1='" & drv("HID").ToString.Replace("'", "''") & "'")
         Dim DATE_FROM As String = ISH.BLL.FMCommon.ToX14Date(CDate(drv("BESTDATE")))
         Dim DATE_TO As String = ""

         Dim strId As String = dr("ID2").ToString
         Dim dtGraves As System.Data.DataTable = TORRANOR.Framework.Core.ModuleLayers.Best.DBlayerBest.SelectPersonForGrab(m_ds, "'" & strId & "'", AssignTypes.Bestatteter)
         ' Takes DATE_TO values from every assignment whose ID2 shares the first 22 characters and
         ' whose STATE is not 30. Rows updated earlier in this same loop can match this query too.
         dtGraves = m_ds.RunQuery("SELECT distinct DATE_TO FROM ISH_TORRANOR.PIDX_ASSIGNS WHERE ID2 like '" & Left(strId, 22).Replace("'", "''") & "%' AND (STATE<>30 OR STATE IS NULL) AND DATE_TO IS NOT NULL")
         For Each drGrave As System.Data.DataRow In dtGraves.Rows
           If Not IsDBNull(drGrave("DATE_TO")) AndAlso DATE_TO < drGrave("DATE_TO") Then DATE_TO = drGrave("DATE_TO")
         Next
         ' If no DATE_TO exists yet, one is derived from DATE_FROM by numeric addition. For a
         ' DATE_FROM of "20000101000000", the Reihengräber or Urnengrab case gives 20000101000000
         ' + 250000000000 = 20250101000000.
         If DATE_TO = String.Empty Then
           Dim strGrabArt As String = DBLayer.SelectGrabArt(m_ds, strId)
           If strGrabArt.ToLower = "reihengräber" OrElse strGrabArt.ToLower = "urnengrab" Then
             DATE_TO = DATE_FROM + 2.5 * 100000000000.0
           Else
             DATE_TO = DATE_FROM + 5 * 100000000000.0
           End If
         End If
         ' Writes both dates onto this assignment row only, identified by its ID.
         m_ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.PIDX_ASSIGNS SET DATE_TO = '" & DATE_TO.Replace("'", "''") & "', DATE_FROM = '" & DATE_FROM & "' WHERE ID = " & dr("ID"))
       Next
     Next
     m_ds.CommitTransaction()
     MsgBox("Fertig!")
   Catch ex As Exception
     m_ds.RollbackTransaction()
     ISH.LogHandler.ShowError(GetType(BestattungModule), ex.ToString(), ex)
   End Try
 End Sub

 Private Sub ExtensionPointChanged(ByVal sender As Object, ByVal e As ExtensionPointChangedEventArgs)
   ' Runs only for the viewer context menu when the command is permitted. Each shared item is
   ' added only if the menu does not already contain it, so repeated events add no duplicates.
   If e.Name = "RKVView.ViewerContextMenu" AndAlso m_AppSpace.CanCommandExecute(Commands.Bestattung_ViewerContext, Nothing) Then
     If Not DirectCast(e.ExtensionPoint, System.Windows.Forms.ContextMenuStrip).Items.Contains(m_tsSeparator) Then
       DirectCast(e.ExtensionPoint, System.Windows.Forms.ContextMenuStrip).Items.Add(m_tsSeparator)
     End If
     If Not DirectCast(e.ExtensionPoint, System.Windows.Forms.ContextMenuStrip).Items.Contains(m_tsbConvertToGrab) Then
       DirectCast(e.ExtensionPoint, System.Windows.Forms.ContextMenuStrip).Items.Add(m_tsbConvertToGrab)
     End If
     If Not DirectCast(e.ExtensionPoint, System.Windows.Forms.ContextMenuStrip).Items.Contains(m_tsbDeleteGrab) Then
       DirectCast(e.ExtensionPoint, System.Windows.Forms.ContextMenuStrip).Items.Add(m_tsbDeleteGrab)
     End If
   End If
 End Sub

 Private Shared Sub tsbConvertToGrab_Click(ByVal sender As Object, ByVal e As EventArgs)
   ' The GRAEBER layer is checked first; the GRAB and GRABBEREICH layers pass its name as their
   ' second argument. Each layer is created only when missing.
   If Not CurrentXMLDoc.GraphDoc.LayerManager.AllLayers.ContainsKey("GRAEBER") Then
     CurrentXMLDoc.GraphDoc.LayerManager.AddLayer("GRAEBER", "ISH").Color = Color.FromArgb(128, 248, 80, 58)
   End If
   If Not CurrentXMLDoc.GraphDoc.LayerManager.AllLayers.ContainsKey("GRAB") Then
     CurrentXMLDoc.GraphDoc.LayerManager.AddLayer("GRAB", "GRAEBER").Color = Color.FromArgb(58, 0, 192, 0)
   End If
   If Not CurrentXMLDoc.GraphDoc.LayerManager.AllLayers.ContainsKey("GRABBEREICH") Then
     CurrentXMLDoc.GraphDoc.LayerManager.AddLayer("GRABBEREICH", "GRAEBER").Color = Color.FromArgb(128, 63, 176, 48)
   End If

   Dim dlg As New RKVIDSelect(m_ds)
   If dlg.ShowDialog().GetValueOrDefault() Then
     ' Uses the first selected object; the convert button is only enabled when exactly one object
     ' is selected.
     Dim ob As ISHGBase = CurrentXMLDoc.GraphDoc.SelectedObjects(0)
     ob.GewerkID = 500
     ' The object gets a fresh GUID-based handle, the GRAB layer and theme, and read-only status.
     ' Its ID row is then inserted and the document saved before the data is published.
     ob.AcadHandle = "MAN_" & Guid.NewGuid().ToString()
     ob.LayerName = "GRAB"
     ob.IsReadonly = True
     CType(ob.AttachedObjects, ISHGraphNode).ThemeStr = "GRAB"
     ob.RKVId = dlg.RKVID
     DBLayer.InsertIntoT_ITEMS_AREA(m_ds, ob)
     CurrentXMLDoc.Save(False)

     MsgBox("Das Grab wurde erfolgreich erstellt.", MsgBoxStyle.OkOnly, "Grab erstellen...")

     Dim lstOb As New List(Of ISHGBase)
     lstOb.Add(ob)
     m_DataProvider.PublishAllInternal(lstOb, False)
   End If
 End Sub

 Private Shared Sub tsbDeleteGrab_Click(ByVal sender As Object, ByVal e As EventArgs)
   If MsgBox("Soll das ausgewählte Grab wirklich gelöscht werden?", MsgBoxStyle.YesNo, "Grab löschen...") = MsgBoxResult.Yes Then
     Dim ob As ISHGBase = CurrentXMLDoc.GraphDoc.SelectedObjects(0)
     ' The selection is cleared inside a select transaction before the object's database row and
     ' graph object are removed and the document is saved.
     CurrentXMLDoc.GraphDoc.BeginSelectTransaction()
     CurrentXMLDoc.GraphDoc.DeselectObjects()
     CurrentXMLDoc.GraphDoc.EndSelectTransaction()

     DBLayer.DeleteFromT_ITEMS_AREA(m_ds, ob)
     CurrentXMLDoc.GraphDoc.RemoveGraphObject(ob)
     CurrentXMLDoc.Save(False)
   End If
 End Sub

End Class

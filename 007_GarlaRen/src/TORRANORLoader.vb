' Connects the application spaces held in Infrastructure to the host plug-in manager. It opens a
' data source, builds a global data provider holding one TORRANORDataProvider per application
' space, and registers that provider with the manager. The constructor must run before the
' PlugInManager setter, because the setter's RegisterProvider hands the constructor-built global
' provider to Infrastructure and to the manager. Host callbacks for document, selection, IFC model
' and extension point changes are forwarded to every application space as Prism events, through
' the event aggregator resolved from that space's Unity container. Dock windows for application
' spaces are rebuilt from persist strings and removed when their form closes, and a cached, sorted
' element table lets the user step the selection forward or backward.
Imports ISH.PlugInLib
Imports WeifenLuo.WinFormsUI.Docking
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity

''' <summary>
''' The attribute tells the plug-in manager not to start a separate thread for this plug-in and to
''' offer it only to administrators.
''' </summary>
<PlugInInfo("Dynamic Data Object Extension Service Loader", StartThread:=False, Version:="xxxxxxxxxxxx", OnlyForAdministrators:=True)>
Public Class TORRANORLoader
    Implements IPlugIn

    ''' <summary>
    ''' Stays Nothing until the host assigns the PlugInManager property. The event handlers below
    ''' check it before using it.
    ''' </summary>
    Private m_PluginManager As PlugInManager
    ''' <summary>
    ''' Zugreifende Datenquelle
    ''' </summary>
    Private m_ds As ISH.XMLStructure.ISHDataSource

    ''' <summary>
    ''' Created once in the constructor. It holds one TORRANORDataProvider per application space, is
    ''' shared through Infrastructure, and publishes data whenever the drawing or the XML document
    ''' changes.
    ''' </summary>
    Private m_GlobalDataProvider As TORRANORGlobalDataProvider

    Public Event PlugInClosed As ISH.PlugInLib.PlugInClosedHandler Implements ISH.PlugInLib.IPlugIn.PlugInClosed
    Public Event PlugInError As ISH.PlugInLib.PlugInErrorHandler Implements ISH.PlugInLib.IPlugIn.PlugInError


    ''' <summary>
    ''' Lazily built sorted view of the graph elements, used for next/previous selection. It is
    ''' built from the first request's fields and GewerkId and reused for later requests until
    ''' XMLDocChanged disposes it and resets it to Nothing.
    ''' </summary>
    Private m_ElementsView As DataView = Nothing

#Region "PlugIn Logik"

    ''' <summary>
    ''' The host assigns this after construction. The setter initialises the infrastructure,
    ''' subscribes to manager events and registers the providers.
    ''' </summary>
    Public Property PlugInManager() As ISH.PlugInLib.PlugInManager Implements ISH.PlugInLib.IPlugIn.PlugInManager
        Get
            Return m_PluginManager
        End Get
        Set(ByVal value As ISH.PlugInLib.PlugInManager)
            ' Must be assigned before RegisterProvider, because RegisterProvider reads the
            ' PlugInManager property, which returns this field.
            m_PluginManager = value
            ' Dynamische Daten Berechnung initialisieren
            Infrastructure.Initialize(m_ds, m_PluginManager)
            AddHandler m_PluginManager.GetDockContentFromPersistString, AddressOf GetDockContent
            AddHandler m_PluginManager.ExtensionPointChangedEvent, AddressOf ExtensionPointChanged
            ' Runs last, so the data providers are built over the application spaces present in
            ' Infrastructure after Initialize.
            RegisterProvider()
        End Set
    End Property

    ''' <summary>
    ''' Exceptions are caught and shown in a message box. Any handler after the failing step is then
    ''' never attached, while the plug-in object is still created.
    ''' </summary>
    Sub New()
        Try
            ' If no data source is found, only a message is shown. The global provider below is
            ' then created with m_ds still Nothing.
            OpenDataSource()

            m_GlobalDataProvider = New TORRANORGlobalDataProvider(m_ds)
            ' Loader Interessiert sich für Ereignisse der Anwendungs- und Layoutoberfläche
            AddHandler ApplicationSpace.UpdateDrawingData, AddressOf OnUpdateDrawingData
            ' These events can fire before the PlugInManager setter runs. OnOpenDrawing therefore
            ' checks m_PluginManager for Nothing.
            AddHandler ApplicationSpace.SelectNextPrevGraphicElement, AddressOf OnSelectNextPrevGraphicElement
            AddHandler ApplicationSpace.OpenDrawing, AddressOf OnOpenDrawing

        Catch ex As Exception
            MsgBox("Fehler deim Initialisieren der Dynamischen Datenobjekte!" & ex.ToString, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the manager when restoring a docking layout. DockContent stays unchanged unless
    ''' the persist string names an application space that either already has a dock or has both
    ''' data and a control in Infrastructure.
    ''' </summary>
    Private Sub GetDockContent(ByVal persistString As String, ByRef DockContent As IDockContent)
        Try
            ' The match runs on the lowered string, so any casing of the prefix is accepted.
            ' Segment 3 of "GarlaRen.TORRANOR.AppSpaces.<id>" is the id. Numeric ids are ignored, and
            ' any other id must parse as a Guid or the FormatException is logged below.
            If persistString.ToLower() Like "garlaren.torranor.appspaces.*" Then
                ' A string with fewer than four dot-separated segments throws
                ' IndexOutOfRangeException here, which the Catch below logs.
                Dim tID = persistString.Split("."c)(3)
                Dim tIntValue As Integer = 0

                If Integer.TryParse(tID, tIntValue) = False Then
                    ' hier geht es weiter...
                    Dim guid = New Guid(tID.ToString())

                    ' An existing dock is returned as it is, so restoring the same id twice does
                    ' not create a second window.
                    If RBMain.AppSpaceDocks.ContainsKey(guid) Then
                        ' Dock bereits hergestellt
                        DockContent = RBMain.AppSpaceDocks(guid)
                    ElseIf TORRANOR.Framework.Core.Infrastructure.AppSpaces.ContainsKey(guid) Then
                        ' Anwendungsdaten existieren
                        Dim AppSpace = TORRANOR.Framework.Core.Infrastructure.AppSpaces(guid)
                        ' Steuerelement selbst existiert
                        If Infrastructure.AppSpaceControls.ContainsKey(AppSpace.Id) Then
                            Dim ctrl = Infrastructure.AppSpaceControls(AppSpace.Id)

                            ' Dock erzeugen
                            Dim dcTemp As New DockContentTemplate(AppSpace)
                            ' Einen ElementHost erzeugen und Steuerlement einhängen
                            Dim ehWFElementhost = New System.Windows.Forms.Integration.ElementHost()

                            ' A WPF element can have only one logical parent, so the control is
                            ' removed from its previous Panel before it becomes the ElementHost
                            ' child. Clear removes every child of that panel, not only this
                            ' control.
                            Dim tParentPanel = TryCast(ctrl.Parent, Controls.Panel)
                            If tParentPanel IsNot Nothing Then
                                tParentPanel.Children.Clear()
                            End If

                            ehWFElementhost.Child = ctrl
                            ehWFElementhost.Dock = System.Windows.Forms.DockStyle.Fill

                            dcTemp.Controls.Add(ehWFElementhost)
                            dcTemp.TabText = AppSpace.TabName
                            dcTemp.ToolTipText = AppSpace.TabName
                            ' CloseAppSpace later reads the application space back from this Tag.
                            dcTemp.Tag = AppSpace
                            If AppSpace.Image IsNot Nothing Then
                                dcTemp.Icon = TORRANOR.Framework.Core.DataImages.GetIcon(AppSpace.Image.Image.Image)
                            End If

                            ' Registered under AppSpace.Id, the same Guid used for the ContainsKey
                            ' lookup above, so the next restore of this id takes the early branch.
                            RBMain.AppSpaceDocks.Add(AppSpace.Id, dcTemp)
                            AddHandler dcTemp.FormClosed, AddressOf CloseAppSpace

                            ' The flag and the AppSpaceDocks entry are reset together in
                            ' CloseAppSpace.
                            AppSpace.IsLoaded = True

                            ' Dock zurückgeben
                            DockContent = dcTemp
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as a non-Guid id or a missing segment, is logged with the persist
            ' string, and DockContent is left as it was.
            ISH.LogHandler.ShowError(GetType(TORRANORLoader), "Fehler beim Laden einer Dynamischen Applikation (" + persistString + ").", ex)
        End Try
    End Sub

    ''' <summary>
    ''' FormClosed handler for docks created in GetDockContent. It undoes their registration so the
    ''' next GetDockContent call for the same id builds a fresh dock.
    ''' </summary>
    Private Sub CloseAppSpace(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        ' The Tag holds the application space assigned when the dock was built. Any other
        ' non-Nothing Tag makes this conversion throw.
        Dim AppSpace = CType(CType(sender, System.Windows.Forms.Form).Tag, ApplicationSpace)
        If AppSpace IsNot Nothing Then
            If Infrastructure.AppSpaceControls.ContainsKey(AppSpace.Id) Then
                ' entfernen
                Dim ctrl = Infrastructure.AppSpaceControls(AppSpace.Id)
                ' The logical parent is converted to a Panel. The dock entry and IsLoaded are
                ' reset only when this parent is a non-Nothing Panel, so otherwise the space stays
                ' marked as loaded.
                Dim ptemp As Controls.Panel = LogicalTreeHelper.GetParent(ctrl)
                If ptemp IsNot Nothing Then
                    ptemp.Children.Remove(ctrl)
                    AppSpace.IsLoaded = False
                    RBMain.AppSpaceDocks.Remove(AppSpace.Id)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False and ignores both documents. This loader does its setup in the constructor and
    ''' in the PlugInManager setter.
    ''' </summary>
    Public Function InitializePlugIn(ByVal GraphDoc As ISH.ISH2DEngine.ISHDocuments.ISHGDocument, ByVal CurrXMLDoc As ISH.XMLStructure.XMLDocument.XMLDoc) As Boolean Implements ISH.PlugInLib.IPlugIn.InitializePlugIn
        Return False
    End Function

#End Region

#Region "Zugriff auf Funnktionalität der Elemente der RKVView"

    ''' <summary>
    ''' Öffnet die Datenquelle für den Dienst
    ''' </summary>
    Private Sub OpenDataSource()
        ' A data source is requested only when an active project exists and has at least one data
        ' source. The name passed comes from the DataSource application setting.
        If ISH.XMLStructure.XMLProject.ActiveProject IsNot Nothing AndAlso
           ISH.XMLStructure.XMLProject.ActiveProject.DataSources.Count > 0 Then
            m_ds = ISH.XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)
        End If

        ' Loading is not stopped here, despite the message. The caller continues with m_ds as
        ' Nothing.
        If m_ds Is Nothing Then
            MsgBox("Datenquelle konnte nicht ermittelt werden - laden wird abgebrochen!", MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Baut alle Datenquellen zusammen
    ''' </summary>
    Private Sub RegisterProvider()
        ' GlobalDataProvider dem plugInManager zur Verfügung stellen
        Infrastructure.TORRANORGlobalDataProvider = m_GlobalDataProvider

        ' Datenquellen erzeugen
        For Each AppSpace In TORRANOR.Framework.Core.Infrastructure.AppSpaces.Values
            ' Each provider is given the manager, the shared data source and its application
            ' space, and it is also stored on that space.
            Dim TORRANORDataProvider = New TORRANORDataProvider(PlugInManager, m_ds, AppSpace)
            m_GlobalDataProvider.TORRANORDataProviders.Add(TORRANORDataProvider)
            AppSpace.DataProvider = TORRANORDataProvider
        Next

        ' Gesamtprovider in die plugInManager eintragen
        If PlugInManager.ElementsDataProviders.ContainsKey(m_GlobalDataProvider.Name) Then
            PlugInManager.ElementsDataProviders(m_GlobalDataProvider.Name) = m_GlobalDataProvider
        Else
            PlugInManager.ElementsDataProviders.Add(m_GlobalDataProvider.Name, m_GlobalDataProvider)
        End If
    End Sub

    ''' <summary>
    ''' Handler für Ereignis 'Zeichnungsdaten sind aktualisiert worden'
    ''' </summary>
    Private Sub OnUpdateDrawingData(ByVal sender As Object, ByVal e As EventArgs)
        ' Begin der Berechnung der Methoden zur Aktualisierung der Zeichnungsdaten
        ' Die Datenprovider zur Weiterverwendung der Daten bereitstellen
        m_GlobalDataProvider.PublishAll(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc)
    End Sub

    ''' <summary>
    ''' Passes the drawing path named by an application space to the plug-in manager. The request is
    ''' dropped if the manager has not yet been assigned.
    ''' </summary>
    Private Sub OnOpenDrawing(ByVal sender As Object, ByVal e As TORRANOR.Framework.Core.OpenDrawingEventArgs)
        If Not m_PluginManager Is Nothing Then
            m_PluginManager.OpenDrawing(e.DrawingPath)
        End If
    End Sub

    ''' <summary>
    ''' Moves the selection to the neighbour of the first selected graph object in the sorted
    ''' element view. For example, with names sorted as A, B, C and B selected, Direction 1 selects
    ''' C. Forward from C wraps to A, and backward from A wraps to C.
    ''' </summary>
    Private Sub OnSelectNextPrevGraphicElement(ByVal sender As Object, ByVal e As SelectNextPrevGraphicElementEventArgs)
        Dim CurrXMLDoc = ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc
        If Not CurrXMLDoc Is Nothing Then
            Dim ElementsView As DataView
            If m_ElementsView Is Nothing Then
                ' Datenquelle aufbauen
                Dim dtElements = New DataTable
                ' These arrays are passed ByRef and are split again inside BuildDataTable, with
                ' the same result.
                Dim tFields() As String = e.Fields.Split(";"c)
                Dim tProperties() As String = e.Properties.Split(";"c)

                BuildDataTable(e, dtElements, tFields, tProperties)
                FillElementsTable(e, dtElements, tFields, tProperties)

                ' The sort string joins fields, then properties, with commas. For example, Fields
                ' "A;B" and Properties "RKVId" sort by "A,B,RKVId", and empty Properties give
                ' "A,B".
                ElementsView = New DataView(dtElements, "", e.Fields.Replace(";", ",") &
                    If(e.Properties = String.Empty, "", "," & e.Properties.Replace(";", ",")), DataViewRowState.CurrentRows)
                m_ElementsView = ElementsView
            Else
                ElementsView = m_ElementsView
            End If

            Dim ResultElement As String = ""
            Dim LastGraphElement As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase = Nothing

            ' letztes selektiertes grafisches Element bestimmen
            If Not (CurrXMLDoc.GraphDoc.SelectedObjects Is Nothing) AndAlso
               CurrXMLDoc.GraphDoc.SelectedObjects.Count > 0 Then
                ' Only the first entry of the selection is used as the reference element, even
                ' when several objects are selected.
                LastGraphElement = CType(CurrXMLDoc.GraphDoc.SelectedObjects.Item(0), ISH.ISH2DEngine.ISHGraphObjects.ISHGBase)
            End If
            ' With no selection, stepping starts at the first row of the sorted view. An empty
            ' view selects nothing.
            If LastGraphElement Is Nothing Then
                ' Element selektieren
                If ElementsView.Count > 0 Then ResultElement = ElementsView.Item(0)("NAME")
            Else
                ' The loop stops at the first row whose name matches. If the selected object is
                ' not in the view, for example because of another GewerkId, ResultElement stays
                ' empty and nothing is selected.
                For rowIndex As Integer = 0 To ElementsView.Count - 1
                    If ElementsView.Item(rowIndex)("NAME").ToString() = LastGraphElement.Name Then
                        If e.Direction > 0 Then
                            ' vorwärts...
                            If rowIndex + 1 > ElementsView.Count - 1 Then
                                ResultElement = ElementsView.Item(0)("NAME")
                            Else
                                ResultElement = ElementsView.Item(rowIndex + 1)("NAME")
                            End If
                        Else
                            ' rückwärts...
                            If rowIndex - 1 < 0 Then
                                ResultElement = ElementsView.Item(ElementsView.Count - 1)("NAME")
                            Else
                                ResultElement = ElementsView.Item(rowIndex - 1)("NAME")
                            End If
                        End If
                    End If
                    If ResultElement <> String.Empty Then
                        Exit For
                    End If
                Next
            End If

            If ResultElement <> String.Empty Then
                ' The result is matched against graph objects by name, and the first object with
                ' that name is selected after the current selection is cleared.
                For Each xmlGraph As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase In ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                    If xmlGraph.Name = ResultElement Then
                        ' Element gefunden...
                        ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
                        xmlGraph.SelectMe(False)
                        ' DoEvents lets pending window messages, such as repaints from the
                        ' selection change, be processed before returning.
                        System.Windows.Forms.Application.DoEvents()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a Name column, then one string column per field and per property, in that order. An
    ''' empty Properties string still yields one empty name after Split.
    ''' </summary>
    Private Shared Sub BuildDataTable(ByVal e As SelectNextPrevGraphicElementEventArgs,
                                      ByVal dtElements As DataTable,
                                      ByRef tFields() As String,
                                      ByRef tProperties() As String)
        ' The fill code writes this column as "NAME". DataTable column lookup by name ignores
        ' case, so both refer to the same column.
        dtElements.Columns.Add("Name", GetType(String))

        tFields = e.Fields.Split(";"c)
        For Each tString In tFields
            dtElements.Columns.Add(tString, GetType(String))
        Next

        tProperties = e.Properties.Split(";"c)
        For Each tString In tProperties
            dtElements.Columns.Add(tString, GetType(String))
        Next
    End Sub

    ''' <summary>
    ''' Adds one row per graph object whose GewerkID equals the request's GewerkId. Columns without
    ''' a value stay DBNull.
    ''' </summary>
    Private Shared Sub FillElementsTable(ByVal e As SelectNextPrevGraphicElementEventArgs,
                                         ByVal dtElements As DataTable,
                                         ByVal tFields() As String,
                                         ByVal tProperties() As String)
        For Each xmlGraph As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase In ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects

            If xmlGraph.GewerkID = e.GewerkId Then
                Dim RowToAdd As DataRow = dtElements.NewRow()
                Dim xmlNode As ISH.XMLStructure.ISHGraphNode = xmlGraph.AttachedObjects
                RowToAdd("NAME") = xmlGraph.Name

                If xmlNode IsNot Nothing Then
                    For Each strFieldName In tFields
                        ' Theme field values are copied only when the graph object has an attached
                        ' node and that field's value is not Nothing.
                        If xmlNode.ThemeFieldValColl(strFieldName) IsNot Nothing Then
                            RowToAdd(strFieldName) = xmlNode.ThemeFieldValColl(strFieldName)
                        End If
                    Next
                End If
                For Each strProperty In tProperties
                    ' Only the property rkvid, in any letter case, is filled. Other property
                    ' columns exist for sorting but stay empty.
                    Select Case strProperty.ToLower
                        Case "rkvid"
                            RowToAdd(strProperty) = xmlGraph.RKVId
                    End Select
                Next
                dtElements.Rows.Add(RowToAdd)
            End If
        Next
        ' AcceptChanges marks all added rows as Unchanged. They remain visible to the DataView,
        ' which uses CurrentRows.
        dtElements.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Updates the selection panel, then notifies all application spaces. Every space receives the
    ''' graph selection event before any space receives the IFC selection event.
    ''' </summary>
    Public Sub SelectedGraphElementsChanged(ByVal Elements As ISH.ISHCollections.ISHHashArrayList) Implements ISH.PlugInLib.IPlugIn.SelectedGraphElementsChanged
        Dim selectedObjects As List(Of ISH.ISH2DEngine.ISHIfc.ISHIfcElement) = Nothing
        ' Without an IFC viewer, selectedObjects stays Nothing and is passed to the selection
        ' panel as Nothing.
        If ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.IfcViewer IsNot Nothing Then
            selectedObjects = ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.IfcViewer.SelectedElements
        End If
        TORRANOR.Framework.Core.UI.SelectionPanel.SelectedElementsChanged(Elements, selectedObjects)
        Dim ev As New Events.SelectedGraphElementsChangedEventArgs(Elements)


        For Each AppSpace In Infrastructure.AppSpaces.Values
            AppSpace.UnityContainer.Resolve(Of Microsoft.Practices.Prism.Events.IEventAggregator)().GetEvent(Of Events.SelectedGraphElementsChangedEvent).Publish(ev)
        Next


        ' The IFC event carries the whole current XML document, not the selected elements.
        Dim ev_ifc = New Events.IfcSelectionChangedEventArgs(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc)

        For Each AppSpace In Infrastructure.AppSpaces.Values
            AppSpace.UnityContainer.Resolve(Of Microsoft.Practices.Prism.Events.IEventAggregator)().GetEvent(Of Events.IfcSelectionChangedEvent).Publish(ev_ifc)
        Next
    End Sub

    ''' <summary>
    ''' Each space receives the Changing event and then the Changed event, both with the same
    ''' arguments, which include the infrastructure container.
    ''' </summary>
    Public Sub IfcModelLoaded() Implements ISH.PlugInLib.IPlugIn.IfcModelLoaded
        Dim ev As New Events.IfcModelChangedEventArgs(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc,
                                                      Infrastructure.InfrastructureContainer)
        For Each AppSpace In Infrastructure.AppSpaces.Values
            Dim eventAggregator As Microsoft.Practices.Prism.Events.IEventAggregator =
                AppSpace.UnityContainer.Resolve(Of Microsoft.Practices.Prism.Events.IEventAggregator)()
            eventAggregator.GetEvent(Of Events.IfcModelChangingEvent).Publish(ev)
            eventAggregator.GetEvent(Of Events.IfcModelChangedEvent).Publish(ev)
        Next
    End Sub

    ''' <summary>
    ''' Runs in this order: the global providers publish, the cached element view is dropped, the
    ''' application spaces are notified, the BaseObjectData provider publishes, the layer settings
    ''' are reapplied, and finally IFC viewer handlers are attached.
    ''' </summary>
    Public Sub XMLDocChanged(ByVal CurrXMLDoc As ISH.XMLStructure.XMLDocument.XMLDoc) Implements ISH.PlugInLib.IPlugIn.XMLDocChanged
        ' zugehörige Datenprovider zur Nutzung der Daten bereitstellen
        m_GlobalDataProvider.PublishAll(CurrXMLDoc)

        ' Elementorientierter Elementabfrageprovider
        If Not m_ElementsView Is Nothing Then
            ' The view was built from the previous document's graph objects, so the next
            ' navigation request rebuilds it.
            m_ElementsView.Dispose()
            m_ElementsView = Nothing
        End If


        ' The event arguments are built from CurrentXMLDoc, not from the CurrXMLDoc parameter
        ' passed to the providers above.
        Dim ev_2 As New Events.XmlDocChangedEventArgs(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc)


        For Each AppSpace In Infrastructure.AppSpaces.Values
            AppSpace.UnityContainer.Resolve(Of Microsoft.Practices.Prism.Events.IEventAggregator)().GetEvent(Of Events.XmlDocChangedEvent).Publish(ev_2)
        Next

        ' The BaseObjectData provider publishes only if another plug-in registered it under that
        ' exact key.
        If ISH.PlugInLib.PlugInManager.Instance.ElementsDataProviders.ContainsKey("BaseObjectData") Then
            ISH.PlugInLib.PlugInManager.Instance.ElementsDataProviders("BaseObjectData").PublishAll(CurrXMLDoc)
        End If

        ISH.XMLStructure.LayerSettingsManager.ApplyLayerSettings(False)
        ISH.XMLStructure.LayerSettingsManager.RefreshToolBar()


        If ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.IfcViewer IsNot Nothing Then

            ' The lambdas read CurrentXMLDoc when the event fires, not when the handler is
            ' attached. Handlers are added on each call without removing earlier ones.
            AddHandler ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.IfcViewer.SelectionChanged,
               Sub(e, s) SelectedGraphElementsChanged(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects)

            AddHandler ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.IfcViewer.ModelLoaded,
               Sub(e, s) IfcModelLoaded()

        End If
    End Sub

    ''' <summary>
    ''' Ignores its event arguments and rescans every extension point the manager holds. Only the
    ''' two keys below are copied into RKVViewExtensionPoints.
    ''' </summary>
    Public Sub ExtensionPointChanged(ByVal sender As Object, ByVal e As ISH.PlugInLib.ExtensionPointChangedEventArgs)
        If m_PluginManager IsNot Nothing AndAlso m_PluginManager.ExtensionPoints IsNot Nothing Then
            For Each tKey In m_PluginManager.ExtensionPoints.Keys
                Select Case tKey
                    Case "RKVView.MainMenu"
                        ' CType throws InvalidCastException if the object registered under this
                        ' key is not a MenuStrip. The same applies to the context menu key below.
                        RKVViewExtensionPoints.MainMenu = CType(m_PluginManager.ExtensionPoints(tKey), System.Windows.Forms.MenuStrip)
                    Case "RKVView.ViewerContextMenu"
                        RKVViewExtensionPoints.ViewerDocContextMenu = CType(m_PluginManager.ExtensionPoints(tKey), System.Windows.Forms.ContextMenuStrip)
                End Select
            Next

            For Each AppSpace In Infrastructure.AppSpaces.Values
                ' Every application space is told with an empty string payload, so subscribers
                ' must reread RKVViewExtensionPoints themselves.
                AppSpace.UnityContainer.Resolve(Of Microsoft.Practices.Prism.Events.IEventAggregator)().GetEvent(Of Events.ExtensionPointChangedEvent).Publish(String.Empty)
            Next

        End If
    End Sub


    ''' <summary>
    ''' Answers two key forms, matched case-insensitively, and returns Nothing for any other key.
    ''' Queried and sender are not used.
    ''' </summary>
    Public Function QueryInformation(Key As String, Queried As String, sender As String) As Object Implements ISH.PlugInLib.IPlugIn.QueryInformation
        If Key.ToLower() Like "dwffromhid:*" Then
            ' The id is cut from the original key, so its case is kept. For example,
            ' "DWFfromHID:Ab12" yields "Ab12", because the prefix is 11 characters long.
            Dim tHId As String = Key.Substring("dwffromhid:".Length)
            Dim dtDWF = DataElements.GetAssociatedPlans2HID(m_ds, tHId)
            If dtDWF IsNot Nothing AndAlso dtDWF.Rows.Count > 0 Then
                ' Only the DWF_NAME of the first associated plan is returned. No match, or a
                ' Nothing table, falls through to Nothing.
                Return dtDWF.Rows(0).Item("DWF_NAME").ToString()
            End If
        ElseIf Key.ToLower() = "apprepresentationnames" Then
            ' Maps each application space (Guid, Name) to its (RepresentationId, representation
            ' name). The map is returned empty when there are no application spaces.
            Dim retVal As New Dictionary(Of Tuple(Of Guid, String), Tuple(Of Guid, String))
            ' If AppSpaces is Nothing, the null-conditional comparison is not True, so the If
            ' block is skipped.
            If Infrastructure.AppSpaces?.Count > 0 Then
                Dim RepresentationNames As Dictionary(Of Guid, String) = DataSec.GetSymbRepresentations(m_ds)

                Dim tRepresentationName As String = "Unbekannte Symboldarstellung"

                For Each AppSpace In Infrastructure.AppSpaces
                    ' Any representation id missing from the data source gets the fallback name
                    ' instead of throwing.
                    If RepresentationNames.ContainsKey(AppSpace.Value.RepresentationId) Then
                        tRepresentationName = RepresentationNames(AppSpace.Value.RepresentationId)
                    Else
                        tRepresentationName = "Unbekannte Symboldarstellung"
                    End If
                    retVal.Add(New Tuple(Of Guid, String)(AppSpace.Key, AppSpace.Value.Name),
                               New Tuple(Of Guid, String)(AppSpace.Value.RepresentationId, tRepresentationName))
                Next
            End If
            Return retVal
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' This and the following IPlugIn members are empty. The properties return Nothing and their
    ''' setters discard the value.
    ''' </summary>
    Public Sub CollectedDataChanged(ByVal sender As Object) Implements ISH.PlugInLib.IPlugIn.CollectedDataChanged

    End Sub
    Public Property ContainerForm As System.Windows.Forms.Form Implements ISH.PlugInLib.IPlugIn.ContainerForm
        Get
            Return Nothing
        End Get
        Set(value As System.Windows.Forms.Form)
        End Set
    End Property
    Public Property ContainerFormMenu As System.Windows.Forms.MenuStrip Implements ISH.PlugInLib.IPlugIn.ContainerFormMenu
        Get
            Return Nothing
        End Get
        Set(value As System.Windows.Forms.MenuStrip)
        End Set
    End Property

    Public Property DockingForm As WeifenLuo.WinFormsUI.Docking.IDockContent Implements ISH.PlugInLib.IPlugIn.DockingForm
        Get
            Return Nothing
        End Get
        Set(value As WeifenLuo.WinFormsUI.Docking.IDockContent)
        End Set
    End Property
    Public Sub GraphDocChanged(ByVal GraphDoc As ISH.ISH2DEngine.ISHDocuments.ISHGDocument) Implements ISH.PlugInLib.IPlugIn.GraphDocChanged
    End Sub
    Public Sub InitializeContainerForm() Implements ISH.PlugInLib.IPlugIn.InitializeContainerForm
    End Sub

    Public Sub PublishInformation(ByVal Receiver As String, ByVal Sender As String, ByVal Key As String, ByVal Data As Object) Implements ISH.PlugInLib.IPlugIn.PublishInformation

    End Sub


    ''' <summary>
    ''' Always reports that shutdown succeeded, without releasing handlers or providers.
    ''' </summary>
    Public Function ShutDownPlugIn() As Boolean Implements ISH.PlugInLib.IPlugIn.ShutDownPlugIn
        Return True
    End Function

    Public Sub UpgradeElementProperties(ByVal BaseElement As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase, ByVal Values As ISH.XMLStructure.ISHTypeDescriptor) Implements ISH.PlugInLib.IPlugIn.UpgradeElementProperties
    End Sub

    Public Sub UpgradeTypeDescriptorBeforSelect(ByVal SelectedObject As ISH.XMLStructure.ISHTypeDescriptor) Implements ISH.PlugInLib.IPlugIn.UpgradeTypeDescriptorBeforSelect
    End Sub
#End Region


End Class

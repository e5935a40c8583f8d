' Lets the user store, move and delete a position for the currently selected data element on the
' current plan, and adjusts its room assignment to match. Each element type uses one of two
' methods. With an assigned script handler, a point is picked with the graph document's point
' command, saved as a position row, and the handler redraws its script icons. With only an
' assigned markup symbol, the symbol is drawn from a markup palette into the module's default
' markup header, which is closed and set to FIXED on save or abort. Selection, document and
' object-command events reload m_CurrentPosRow, and the X, Y and ZRel properties read and write
' through it. The m_AddingNew and m_Editing flags link the commands and are cleared when a
' placement finishes or is aborted.
Imports TORRANOR.Framework.Core.Events
Imports Infrastructure
Imports ISH
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.Math
Imports ISH.ISHGeometrics
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports ISH.LogHandler
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure.XMLDocument
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity

Public Class ElementPositioningBoxViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Description of the module's own markup header, "TORRANOR_" plus the application space name,
    ''' set in the constructor. It decides which selected markup elements qualify and which header
    ''' is reused or created.
    ''' </summary>
    Private Markup_DefaultName As String

    ''' <summary>
    ''' True from starting a new placement until it is committed, saved or aborted. OnCanNew stays
    ''' false while it is set.
    ''' </summary>
    Private m_AddingNew As Boolean
    ''' <summary>
    ''' True while a handler-based position is being re-picked. The next committed point then
    ''' updates the existing row instead of inserting one.
    ''' </summary>
    Private m_Editing As Boolean
    ''' <summary>
    ''' Symbol drawn from the palette in the markup path, set by OnSymbolAdded. An abort deletes it
    ''' from the graph document if it is still set.
    ''' </summary>
    Private m_AddedSymbol As ISHGBase
    ''' <summary>
    ''' The selected graph element, kept only if it belongs to this module. This is either a symbol
    ''' in the default markup or a script icon of the assigned handler. Otherwise it is Nothing.
    ''' </summary>
    Private m_SelectedGraphElement As ISHGBase

    ''' <summary>
    ''' Fixed per instance, so RegisterDrawindCommandHandler can tell that this view model has
    ''' already hooked the document and attaches its commit handler only once.
    ''' </summary>
    Private m_CommandCommitHandlerKey As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' First row of the stored position for the selected element on the current document, or
    ''' Nothing when none exists. OnCanNew, OnCanEdit, OnCanAbortDelete and IsZRelEnabled depend on
    ''' it.
    ''' </summary>
    Private m_CurrentPosRow As DataRow = Nothing

#Region "Public Properties"

    ''' <summary>
    ''' Reads 0 when there is no row or the column is DBNull. A set writes the row and then saves X,
    ''' Y and Z_REL together. Without a row, a set only raises the change notification.
    ''' </summary>
    Public Property X() As Double
        Get
            If m_CurrentPosRow IsNot Nothing AndAlso Not IsDBNull(m_CurrentPosRow("X")) Then
                Return m_CurrentPosRow("X")
            End If
            Return 0
        End Get
        Set(value As Double)
            If m_CurrentPosRow IsNot Nothing Then
                m_CurrentPosRow("X") = value
                DataElementPosition.UpdatePosition(m_ds, m_CurrentPosRow("POS_UID"), m_CurrentPosRow("X"), m_CurrentPosRow("Y"), m_CurrentPosRow("Z_REL"), "GG")
            End If
            OnPropertyChanged("X")
        End Set
    End Property

    ''' <summary>
    ''' Same read and write pattern as X, applied to the Y column. All three coordinates are always
    ''' saved together.
    ''' </summary>
    Public Property Y() As Double
        Get
            If m_CurrentPosRow IsNot Nothing AndAlso Not IsDBNull(m_CurrentPosRow("Y")) Then
                Return m_CurrentPosRow("Y")
            End If
            Return 0
        End Get
        Set(value As Double)
            If m_CurrentPosRow IsNot Nothing Then
                m_CurrentPosRow("Y") = value
                DataElementPosition.UpdatePosition(m_ds, m_CurrentPosRow("POS_UID"), m_CurrentPosRow("X"), m_CurrentPosRow("Y"), m_CurrentPosRow("Z_REL"), "GG")
            End If
            OnPropertyChanged("Y")
        End Set
    End Property

    ''' <summary>
    ''' Besides saving, the new Z is copied onto the drawn point found through the row's PIDX_UID.
    ''' The ElementUpdated session value carries that element's HID so listeners can refresh it.
    ''' </summary>
    Public Property ZRel() As Double
        Get
            If m_CurrentPosRow IsNot Nothing AndAlso Not IsDBNull(m_CurrentPosRow("Z_REL")) Then
                Return m_CurrentPosRow("Z_REL")
            End If
            Return 0
        End Get
        Set(value As Double)
            If m_CurrentPosRow IsNot Nothing Then
                m_CurrentPosRow("Z_REL") = value
                DataElementPosition.UpdatePosition(m_ds, m_CurrentPosRow("POS_UID"), m_CurrentPosRow("X"), m_CurrentPosRow("Y"), m_CurrentPosRow("Z_REL"), "GG")

                Dim positionedElement As ISHGBase = GetElementFromPIDXUID(m_CurrentPosRow("PIDX_UID").ToString())
                If (positionedElement IsNot Nothing) Then
                    DirectCast(positionedElement, ISHPoint).Z = value
                    SessionService.Set("ElementPositioningBox", "TORRANOR_ElementPositioning_ElementUpdated", positionedElement.HID)
                End If
            End If
            OnPropertyChanged("ZRel")
        End Set
    End Property

    ''' <summary>
    ''' Z can only be edited when a stored position exists. QueryCurrentElementPosition raises this
    ''' notification each time the row is reloaded.
    ''' </summary>
    Public ReadOnly Property IsZRelEnabled() As Boolean
        Get
            Return m_CurrentPosRow IsNot Nothing
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Events and commands are wired once here. The selection and document-change events keep
    ''' m_SelectedGraphElement and m_CurrentPosRow current. The session handler receives points
    ''' placed from outside the graph document's own command.
    ''' </summary>
    Public Sub New(ev As EventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ds As ISHDataSource)
        MyBase.New(ev, appSpace, container, ds)

        Markup_DefaultName = "TORRANOR_" + m_AppSpace.Name
        ev.GetEvent(Of SelectedGraphElementsChangedEvent)().Subscribe(AddressOf OnSelectedGraphElementsChanged)
        ev.GetEvent(Of XmlDocChangedEvent)().Subscribe(AddressOf OnXMLDocChanged)

        RegisterCommand(Of Object)("CommandNew", AddressOf OnNew, AddressOf OnCanNew)
        RegisterCommand(Of Object)("CommandEdit", AddressOf OnEdit, AddressOf OnCanEdit)

        RegisterCommand(Of Object)("CommandSave", AddressOf OnSave, AddressOf OnCanSave)
        RegisterCommand(Of Object)("CommandAbortDelete", AddressOf OnAbortDelete, AddressOf OnCanAbortDelete)

        AddHandler SessionService.SessionValueChanged, AddressOf OnSessionValueChanged
    End Sub

#Region "CommandExecuted"
    ''' <summary>
    ''' Switching to view or edit of another object drops any placement in progress before the
    ''' position is reloaded for the new selection.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        If (e.Command.Name = "TORRANOR_Object_Edit" OrElse e.Command.Name = "TORRANOR_Object_View") Then
            If (m_AddingNew OrElse m_Editing) Then
                OnAbortDelete(Nothing)
            End If

            QueryCurrentElementPosition()
            RaiseCanExecuteChanged()
        End If
    End Sub
#End Region

#Region "Ereignishandler"

    ''' <summary>
    ''' Qualifies only when exactly one element is selected, so selecting two elements clears the
    ''' field. A markup element is traced from its layer UID to its header. A script icon is
    ''' compared by handler name.
    ''' </summary>
    Private Sub OnSelectedGraphElementsChanged(ByVal e As SelectedGraphElementsChangedEventArgs)
        Try
            m_SelectedGraphElement = Nothing

            If (e.Elements IsNot Nothing AndAlso e.Elements.Count = 1) Then
                Dim selElement As ISHGBase = e.Elements.Item(0)

                If (selElement.MarkupElementId <> String.Empty) Then

                    Dim headerUID = Markup.Core.DBLayer.SelectHeaderUidByLayerUid(m_ds, New Guid(selElement.MarkupElementId))
                    If (headerUID <> String.Empty) Then
                        Dim dt = Markup.Core.DBLayer.SelectHeader(m_ds, New Guid(headerUID))
                        If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
                            ' A markup element only qualifies if its header is the module's
                            ' default markup ("TORRANOR_" plus the application space name). A script
                            ' icon only qualifies if it belongs to the assigned handler.
                            If (dt.Rows.Item(0)("DESCRIPTION").ToString() = Markup_DefaultName) Then
                                m_SelectedGraphElement = selElement
                            End If
                        End If
                    End If
                ElseIf (TypeOf selElement Is ISHGScriptIcon AndAlso CType(selElement, ISHGScriptIcon).ScriptHandler.Name = HandlerName) Then
                    m_SelectedGraphElement = selElement
                End If
            End If

            ' Runs even when nothing qualifies, so the command buttons follow every selection
            ' change.
            MyBase.RaiseCanExecuteChanged()
        Catch ex As Exception
            ShowError(GetType(ElementPositioningBoxViewModel), "Fehler beim verarbeiten der Selektionsinformation." & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A plan change invalidates both a placement in progress and the loaded row, so the placement
    ''' is aborted first and then the row is re-read for the new document.
    ''' </summary>
    Private Sub OnXMLDocChanged(ByVal e As XmlDocChangedEventArgs)
        Try
            If (m_AddingNew OrElse m_Editing) Then
                OnAbortDelete(Nothing)
            End If

            QueryCurrentElementPosition()

            MyBase.RaiseCanExecuteChanged()
        Catch ex As Exception
            ShowError(GetType(ElementPositioningBoxViewModel), "Fehler beim laden der Daten für den Planwechsel." & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs both a current document and a selected element; otherwise the row stays Nothing. Only
    ''' ZRel and IsZRelEnabled are notified, so bindings to X and Y are not refreshed here.
    ''' </summary>
    Private Sub QueryCurrentElementPosition()
        ' Alte Daten verwerfen
        m_CurrentPosRow = Nothing

        ' Position des aktuellen dokuments lesen
        If (XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso m_SelectedElement IsNot Nothing) Then
            Dim dtPos = DataElementPosition.SelectPosition(m_ds, XMLDoc.CurrentXMLDoc.XMLPath, New Guid(m_SelectedElement.GUID), AppSpace.RepresentationId)

            ' The null-conditional makes the comparison Nothing when the query returns no table,
            ' and If treats that as false.
            If (dtPos?.Rows.Count > 0) Then
                m_CurrentPosRow = dtPos.Rows.Item(0)
            End If
        End If

        OnPropertyChanged("ZRel")
        OnPropertyChanged("IsZRelEnabled")
    End Sub

#End Region

#Region "Drawing Events"

    ''' <summary>
    ''' Fires only while adding in handler mode. The pending draw command is aborted, a script icon
    ''' with a new GUID is placed at the given point, and the point then goes through the same
    ''' handling as a committed pick.
    ''' </summary>
    Private Sub OnSessionValueChanged(ByVal sender As Object, ByVal e As SessionValueChangedEventArgs)
        ' Drawing Event wurde getriggert -> Element mit SI hinzufügen (Neues Symbol)
        If (e.Key = "TORRANOR_ElementPositioning_ElementPositioned" AndAlso m_AddingNew AndAlso HandlerName <> String.Empty) Then
            With XMLDoc.CurrentXMLDoc.GraphDoc
                Dim scriptIconPoint As ISHPoint = CType(e.NewValue, ISHPoint)

                .ExcecuteCmd(ISHGDocument.DrawCommands.Abort)

                Dim scInst = .AddScriptIcon(Guid.NewGuid.ToString, scriptIconPoint, HandlerName)

                HandlePointCommand(scInst, XMLDoc.CurrentXMLDoc)
            End With
        End If
    End Sub

#End Region

#Region "CRUD Methods"

    ''' <summary>
    ''' Re-queried on every access from the selected element's type and the representation. It is
    ''' empty when the type has no markup symbol assigned.
    ''' </summary>
    Private ReadOnly Property SymbolName() As String
        Get
            Return DataElementPosition.SelectAssignedMarkupSymbolName(m_ds, m_SelectedElement.TypeId, AppSpace.RepresentationId)
        End Get
    End Property

    ''' <summary>
    ''' Re-queried on every access. A non-empty value selects the handler-based method throughout
    ''' the class and takes precedence over SymbolName.
    ''' </summary>
    Private ReadOnly Property HandlerName() As String
        Get
            Return DataElementPosition.SelectAssignedScriptHandler(m_ds, m_SelectedElement.TypeId, AppSpace.RepresentationId)
        End Get
    End Property

    ''' <summary>
    ''' Returns False when no graph document is loaded, and callers then leave the flags unset.
    ''' Calling it again adds no second handler because of the key check.
    ''' </summary>
    Private Function RegisterDrawindCommandHandler() As Boolean
        If (XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing) Then
            With XMLDoc.CurrentXMLDoc.GraphDoc
                If Not .ExistEventHandler(m_CommandCommitHandlerKey) Then
                    Dim eh As New ISHGDocument.CommandCommitAbort(AddressOf OnCommandCommitAbort)
                    .AddEventHandler(m_CommandCommitHandlerKey, eh)
                End If
            End With

            Return True
        End If

        Return False
    End Function

#Region "New-Command"

    ''' <summary>
    ''' Branch order matters. An open markup blocks everything. The symbol path is taken only when
    ''' no handler is assigned. The handler path starts the point command. With neither method
    ''' assigned, the user is told to set one.
    ''' </summary>
    Public Sub OnNew(ByVal param As Object)
        If (Markup.Core.Markup.Instance.MarkupActive) Then
            MsgBox("Es ist noch ein Markupvorgang aktiv. Bitte schliessen Sie diesen zuerst.", MsgBoxStyle.Information)
        ElseIf (HandlerName = String.Empty AndAlso SymbolName <> String.Empty) Then
            Dim items = From list In Markup.Core.Markup.Instance.Paletts.PalettsItems.Values
                        From item In list
                        Where item.Item.BlockName = SymbolName Select item

            ' Evaluating the query searches every palette list for a block named like the assigned
            ' symbol. Only the first match is drawn.
            If (items.Count = 0) Then
                MsgBox("Das Symbol konnte leider nicht in den vorhandenen Paletten gefunden werden.", MsgBoxStyle.Exclamation)
            Else
                m_AddingNew = True

                ' Reuses the existing default header for this drawing if there is one, so repeated
                ' placements collect in one markup instead of creating new headers.
                Dim markupId = SelectDefaultMarkupHeaderUID()
                If (markupId IsNot Nothing) Then
                    Markup.Core.Markup.Instance.ReOpenMarkup(CType(markupId, Guid), Nothing)
                Else
                    Markup.Core.Markup.Instance.CreateMarkup(XMLDoc.CurrentXMLDoc, Markup_DefaultName, Nothing)
                End If

                ' OnSymbolAdded runs once the user has drawn the symbol. The markup stays open
                ' until Save or AbortDelete closes it.
                Markup.Core.Markup.Instance.Paletts.DrawItem(items(0), AddressOf OnSymbolAdded)
            End If
        ElseIf (HandlerName <> String.Empty) Then
            ' The IsPositioning session flag tells other listeners that a point pick is in
            ' progress. HandlePointCommand and the abort path reset it.
            If RegisterDrawindCommandHandler() = True Then
                m_AddingNew = True
                XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.PointId)
                SessionService.Set("ElementPositioningBox", "TORRANOR_ElementPositioning_IsPositioning", True)
            End If
        Else
            MsgBox("Bitte legen Sie zuerst die Positionsmethode in den Elementvorlagen fest.", MsgBoxStyle.Information, "Element Positionieren...")
        End If

        RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Uses non-short-circuit And, so all three terms are evaluated. New is offered only when no
    ''' markup is open, nothing is being added, and no position is stored yet.
    ''' </summary>
    Public Function OnCanNew(ByVal param As Object) As Boolean
        Return Not Markup.Core.Markup.Instance.MarkupActive And Not m_AddingNew And m_CurrentPosRow Is Nothing
    End Function
#End Region

#Region "Edit-Command"
    ''' <summary>
    ''' Only the handler method can be edited. Objects are deselected before the point command
    ''' starts. With a symbol but no handler, nothing happens. With neither assigned, the message is
    ''' shown.
    ''' </summary>
    Public Sub OnEdit(param As Object)
        If (HandlerName <> String.Empty OrElse SymbolName = String.Empty) Then
            If (HandlerName <> String.Empty) Then
                If RegisterDrawindCommandHandler() = True Then
                    m_Editing = True

                    With XMLDoc.CurrentXMLDoc.GraphDoc
                        .DeselectObjects()
                        .ExcecuteCmd(ISHGDocument.DrawCommands.PointId)
                    End With
                End If

                RaiseCanExecuteChanged()

                Return
            End If

            MsgBox("Bitte legen Sie zuerst die Positionsmehtode in den Elementvorlagen fest.", MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' The OrElse makes Edit available whenever a position row exists, even during an edit or while
    ''' a markup is open.
    ''' </summary>
    Public Function OnCanEdit(param As Object) As Boolean
        Return (Not m_Editing AndAlso Not Markup.Core.Markup.Instance.MarkupActive AndAlso m_SelectedGraphElement IsNot Nothing) OrElse m_CurrentPosRow IsNot Nothing
    End Function
#End Region

#Region "Save-Command"
    ''' <summary>
    ''' Acts only in the markup path with its markup open. The header is closed and marked FIXED for
    ''' the current user. Handler placements finish through the committed point instead.
    ''' </summary>
    Private Sub OnSave(param As Object)
        If (HandlerName = String.Empty AndAlso SymbolName <> String.Empty AndAlso Markup.Core.Markup.Instance.MarkupActive) Then
            Dim headerUID = Markup.Core.Markup.Instance.MarkupGUID

            Markup.Core.Markup.Instance.CloseMarkup()
            Markup.Core.DBLayer.UpdateHeaderState(m_ds, headerUID, "FIXED", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

            m_AddingNew = False
            m_Editing = False
            m_AddedSymbol = Nothing
            XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()

            RaiseCanExecuteChanged()
        End If
    End Sub

    ''' <summary>
    ''' In handler mode an edit can also be saved, but OnSave itself does nothing for that mode.
    ''' </summary>
    Private Function OnCanSave(param As Object) As Boolean
        Return m_AddingNew OrElse
               (m_Editing AndAlso HandlerName <> String.Empty)
    End Function
#End Region

#Region "Delete-Command"

    ''' <summary>
    ''' Serves three roles. In handler mode it either cancels the pick or, when idle, deletes the
    ''' stored position after confirmation. In markup mode it discards the unsaved symbol. Otherwise
    ''' it deletes the selected markup symbol.
    ''' </summary>
    Public Sub OnAbortDelete(ByVal param As Object)
        Try
            Dim Text = "Wollen Sie diese Positionierung wirklich löschen?"
            Dim Title = "Positionierung löschen..."

            ' The draw command is aborted and IsPositioning is cleared so listeners stop expecting
            ' a point.
            If (HandlerName <> String.Empty) Then
                With XMLDoc.CurrentXMLDoc.GraphDoc
                    ' Outside of adding or editing, this branch is the delete path: it asks for
                    ' confirmation and removes the stored position.
                    If m_AddingNew OrElse m_Editing Then
                        .ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
                        SessionService.Set("ElementPositioningBox", "TORRANOR_ElementPositioning_IsPositioning", False)
                    Else
                        If MsgBox(Text, MsgBoxStyle.YesNo + MsgBoxStyle.Question, Title) = MsgBoxResult.Yes Then
                            ' Delete Pos
                            DataElementPosition.DeletePosition(m_ds, m_CurrentPosRow("POS_UID"))
                            ' The assignment type looked up by the name HID2ROOM. Removing the
                            ' assignments is offered separately after the position row has been
                            ' deleted.
                            Dim posElementTypeUid = AppSpace.GetAssignTypeId("HID2ROOM")

                            ' Ask to Delete ElementAssign
                            If (DataElements.HasAssigns(m_ds, posElementTypeUid, m_SelectedElement.HID.ToString(), AppSpace) > 0 AndAlso
                               MsgBox("Möchten Sie die bestehende Raumzuweisung löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Raumzuweisunge...") = MsgBoxResult.Yes) Then
                                'Raumzuweisung löschen
                                DataElements.DeleteAssigns(m_ds, posElementTypeUid, m_SelectedElement.HID.ToString(), DataElements.Side.Left, AppSpace.SecurityProvider.UID)
                            End If

                            ' Read before m_CurrentPosRow is cleared below, because the graph
                            ' element is found through the row's PIDX_UID.
                            Dim positionedElement As ISHGBase = GetElementFromPIDXUID(m_CurrentPosRow("PIDX_UID").ToString())
                            Dim removedElementHID As String = String.Empty
                            If (positionedElement IsNot Nothing) Then
                                removedElementHID = positionedElement.HID
                            End If

                            ' Reset Interface
                            XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()

                            m_CurrentPosRow = Nothing
                            OnPropertyChanged("ZRel")

                            ' Reset Elements
                            Dim sih As ISHGScriptIconHandlerBase = ISHGScriptIconManager.GetHandler(HandlerName)
                            If (sih IsNot Nothing AndAlso TypeOf sih Is TorranorScriptIconHandler) Then
                                CType(sih, TorranorScriptIconHandler).OnXmlDocChanged(XMLDoc.CurrentXMLDoc, m_ds, m_AppSpace)
                            End If

                            If (removedElementHID <> String.Empty) Then
                                ' Signal Removal
                                SessionService.Set("ElementPositioningBox", "TORRANOR_ElementPositioning_ElementRemoved", removedElementHID)
                            End If
                        End If
                    End If

                    ' Cleared whether or not the user confirmed, so the handler branch always ends
                    ' idle.
                    m_AddingNew = False
                    m_Editing = False
                End With
            ElseIf (m_AddingNew OrElse m_Editing) Then ' Handler Markup

                ' Symbol löschen falls noch hinzugefügt
                If (m_AddedSymbol IsNot Nothing) Then
                    XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
                    m_AddedSymbol.SelectMe(False)
                    XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Delete)
                    XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
                End If

                ' Cancel Markup und Fixieren der Header
                Dim headerUID = Markup.Core.Markup.Instance.MarkupGUID

                Markup.Core.Markup.Instance.CloseMarkup()
                Markup.Core.DBLayer.UpdateHeaderState(m_ds, headerUID, "FIXED", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

                m_AddingNew = False
                m_Editing = False
                m_AddedSymbol = Nothing
            ElseIf (m_SelectedGraphElement IsNot Nothing) Then
                If (MsgBox(Text, MsgBoxStyle.YesNo + MsgBoxStyle.Question, Title) = MsgBoxResult.Yes) Then
                    Dim headerUID = SelectDefaultMarkupHeaderUID()

                    Markup.Core.Markup.Instance.ReOpenMarkup(headerUID, Nothing)

                    m_SelectedGraphElement.SelectMe(False)
                    XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Delete)
                    XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)

                    ' Cancel Markup und Fixieren der Header
                    Markup.Core.Markup.Instance.CloseMarkup()
                    Markup.Core.DBLayer.UpdateHeaderState(m_ds, headerUID, "FIXED", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

                    m_SelectedGraphElement = Nothing
                End If
            End If

            RaiseCanExecuteChanged()
        Catch ex As Exception
            LogError(GetType(ElementPositioningBoxViewModel), "Fehler beim Löschen der Positionierung!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' True in any state where there is something to cancel or delete: a placement in progress, a
    ''' qualifying selected element, or a stored position.
    ''' </summary>
    Public Function OnCanAbortDelete(ByVal param As Object) As Boolean
        Return m_AddingNew OrElse m_Editing OrElse
            m_SelectedGraphElement IsNot Nothing OrElse
            m_CurrentPosRow IsNot Nothing
    End Function

#Region "Methods (Handler Markup)"
    ''' <summary>
    ''' Palette callback after drawing. Stamping the symbol with the selected element's HID links
    ''' the drawing to the data element before the global data is published again for the document.
    ''' </summary>
    Private Sub OnSymbolAdded(ByVal base As ISHGBase)
        Try
            m_AddedSymbol = base
            m_AddedSymbol.HID = m_SelectedElement.HID.ToString()
            Infrastructure.TORRANORGlobalDataProvider.PublishAll(XMLDoc.CurrentXMLDoc)
        Catch ex As Exception
            LogError(GetType(ElementPositioningBoxViewModel), "Error in OnSymbolAdded.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the header by the drawing's DWF file name, a "%" pattern and the default description.
    ''' It returns the first row's UID, or Nothing so the caller creates a new markup.
    ''' </summary>
    Private Function SelectDefaultMarkupHeaderUID() As Guid?
        Dim dt = Markup.Core.DBLayer.SelectHeader(m_ds, Markup.Core.Markup.DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath), "%", Markup_DefaultName)
        If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
            Return DirectCast(dt.Rows(0)("UID"), Guid?)
        End If
        Return Nothing
    End Function

#End Region

#End Region

#End Region

#Region "Methods (Handler Drawing)"
    ''' <summary>
    ''' Reacts only while adding or editing, and only to a committed PointId command that yields an
    ''' ISHPoint. Aborted picks and other commands are ignored.
    ''' </summary>
    Private Sub OnCommandCommitAbort(sender As Object, e As ISHDocuments.CommandCommitAbortEventArgs)
        If (m_AddingNew OrElse m_Editing) Then
            If (e.CommandText = ISHGDocument.DrawCommands.PointId AndAlso TypeOf e.CommandObj Is ISHPoint AndAlso e.RealCommandText = ISHGDocument.DrawCommands.Commit) Then
                Dim point As ISHPoint = CType(e.CommandObj, ISHPoint)
                Dim doc = XMLDoc.CurrentXMLDoc

                HandlePointCommand(point, doc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the picked point and then reconciles the room assignment. The room is the
    ''' smallest-area polyline containing the point. For example, if polylines with areas 200 and 50
    ''' both contain it, the one with area 50 supplies the RKVId and GewerkID.
    ''' </summary>
    Private Sub HandlePointCommand(ByVal point As ISHPoint, ByVal doc As XMLDocument.XMLDoc)
        Dim desc As String = Nothing
        Dim GewerkId As Integer? = Nothing

        'Der nachfolgende Code liest die Daten aus der kleinsten POLY,
        'die den gespeicherten Punkt überdeckt.
        Dim ishgbase As ISHGBase = doc.GraphDoc.GraphObjects.Cast(Of ISHGBase).Where(Function(base) base.GraphObjectType = GraphObjectType.PolyLine AndAlso ISH.ISH2DEngine.Math.Math.PointInArea(point, DirectCast(base, ISHGPolyLine).Points) > 0) _
                                                   .OrderBy(Function(base) DirectCast(base, ISHGPolyLine).Area) _
                                                   .FirstOrDefault()
        ' When no polyline contains the point, desc and GewerkId stay Nothing and are stored that
        ' way.
        If (ishgbase IsNot Nothing) Then
            desc = ishgbase.RKVId
            GewerkId = ishgbase.GewerkID
        End If

        ' A new pick inserts a row with the point's Z. An edit keeps the stored Z_REL and changes
        ' only X and Y. Both cases reload the row afterwards so the properties show the saved
        ' values.
        If (m_AddingNew) Then
            ' Insert New Position
            DataElementPosition.InsertPosition(m_ds, New Guid(m_SelectedElement.GUID), doc.DWGPath, doc.XMLPath, point.X, point.Y, point.Z, "GG", desc, GewerkId)
            QueryCurrentElementPosition()
        ElseIf (m_Editing) Then
            DataElementPosition.UpdatePosition(m_ds, m_CurrentPosRow("POS_UID"), point.X, point.Y, m_CurrentPosRow("Z_REL"), "GG", desc, GewerkId)
            QueryCurrentElementPosition()
        End If

        ' Refresh scripticons
        Dim sih As ISHGScriptIconHandlerBase = ISHGScriptIconManager.GetHandler(HandlerName)
        If (sih IsNot Nothing AndAlso TypeOf sih Is TorranorScriptIconHandler) Then
            CType(sih, TorranorScriptIconHandler).OnXmlDocChanged(doc, m_ds, m_AppSpace)
        End If

        ' Flags and IsPositioning are reset before the assignment dialogs, so a placement counts
        ' as finished even if the user declines every question.
        SessionService.Set("ElementPositioningBox", "TORRANOR_ElementPositioning_IsPositioning", False)

        m_AddingNew = False
        m_Editing = False

        RaiseCanExecuteChanged()

        ' Skipped entirely when the HID2ROOM type is not configured. With no existing assignment,
        ' an assignment to the found room is inserted silently when a room was found.
        Dim posElementTypeUid = AppSpace.GetAssignTypeId("HID2ROOM")
        If (posElementTypeUid <> Guid.Empty) Then
            'Prüfe ob bereits eine element Zuweisung besteht
            Dim elementAssignCount = DataElements.HasAssigns(m_ds, posElementTypeUid, m_SelectedElement.HID.ToString, AppSpace)

            ' Automatic changes happen only with exactly one existing assignment. For example, a
            ' count of 2 leads only to the notice that nothing can be changed automatically.
            If (elementAssignCount > 0) Then
                ' Nur wenn eine Zuweisung besteht
                If (desc <> String.Empty) Then
                    ' With one assignment that differs from the found room, the user may replace
                    ' it, which deletes the old assignment and inserts one to desc.
                    If (Not DataElements.ExsitsAssign(m_ds, posElementTypeUid, m_SelectedElement.HID.ToString, desc) AndAlso
                        elementAssignCount = 1 AndAlso
                        MsgBox("Das Element wurde in einem Raum / Flächenelement positioniert welches zur aktuellen Raumzuweisung abweicht." & vbNewLine &
                               "Wollen Sie die Zuweisung aktualisieren?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Raumzuweisungen...") = MsgBoxResult.Yes) Then

                        DataElements.DeleteAssigns(m_ds, posElementTypeUid, m_SelectedElement.HID.ToString, DataElements.Side.Left, AppSpace.SecurityProvider.UID)
                        DataElements.InsertAssign(AppSpace.SecurityProvider.UID, m_ds, posElementTypeUid, m_SelectedElement.HID.ToString, desc, Nothing, Nothing)
                    End If
                Else
                    ' A point outside every room with a single assignment leads to an offer to
                    ' delete that assignment.
                    If (elementAssignCount = 1) Then
                        If (MsgBox("Das Element wurde in keinem Raum positioniert." & vbNewLine &
                                   "Möchten Sie die bestehende Raumzuweisung löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Raumzuweisungen...") = MsgBoxResult.Yes) Then
                            DataElements.DeleteAssigns(m_ds, posElementTypeUid, m_SelectedElement.HID.ToString, DataElements.Side.Left, AppSpace.SecurityProvider.UID)
                        End If
                    ElseIf (elementAssignCount > 1) Then
                        MsgBox("Element hat bereits mehrere Raumzuweisen, dadurch können keine Zuweisungen autom. gelöscht / aktualisiert werden", MsgBoxStyle.Information, "Raumzuweisungen...")
                    End If
                End If
            ElseIf (desc <> String.Empty) Then
                'Insert new AssignPosInRoom
                DataElements.InsertAssign(AppSpace.SecurityProvider.UID, m_ds, posElementTypeUid, m_SelectedElement.HID.ToString, desc, Nothing, Nothing)
            End If

        End If
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Resolves the element row for a PIDX_UID and returns the first graph object whose HID matches
    ''' it. It returns Nothing when no drawn object carries that HID.
    ''' </summary>
    Public Function GetElementFromPIDXUID(ByVal pidxUid As String) As ISHGBase
        With XMLDoc.CurrentXMLDoc.GraphDoc
            Dim PIDXRow = DataElements.SelectElement(m_ds, pidxUid, "")

            Dim elements = .GraphObjects.Cast(Of ISHGBase).Where(Function(base) base.HID = PIDXRow.HID.ToString()).ToArray()
            If (elements.Length > 0) Then
                Return elements(0)
            End If
            Return Nothing
        End With
    End Function

#End Region
End Class

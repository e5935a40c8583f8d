' Loads the inventory list from the database on a background task and exposes it as a DataView,
' together with a filter string that narrows it to the room currently selected in the graphics
' view. That selection arrives through a Prism event, and the filter is rebuilt whenever the
' selection or the FilterCurrentRoom switch changes. Commands registered in the constructor take
' the selected grid rows, collapse duplicates by their "hid" column, and open modal dialogs to
' assign a room, a Lager or a comment. After confirmation the changes go to the database through
' framework data layers, and the DataTable is accepted so that no row stays marked as pending.
Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports System.Windows.Data
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH.XMLStructure
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.LogHandler
Imports ISH.PlugInLib
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports System.Windows
Imports System.ComponentModel
Imports TORRANOR.Framework.Core.UI

Public Class InventarMainListViewModel
    Inherits ViewModelBase


    ''' <summary>
    ''' Replaced as a whole on each load, never edited in place, so the setter raises
    ''' PropertyChanged each time.
    ''' </summary>
    Private m_InventarElements As DataView
    Private m_FilterCurrentRoom As Boolean
    Private m_ManualFilterStr As String
    ''' <summary>
    ''' The RKV id of the selected room, or empty when the current graph selection contains no
    ''' matching element.
    ''' </summary>
    Private m_SelectedRoomRkvId As String
    Property InventarElements As DataView
        Get
            Return m_InventarElements
        End Get
        Set(ByVal value As DataView)
            m_InventarElements = value
            OnPropertyChanged(NameOf(InventarElements))
        End Set
    End Property

    Property FilterCurrentRoom As Boolean
        Get
            Return m_FilterCurrentRoom
        End Get
        Set(ByVal value As Boolean)
            m_FilterCurrentRoom = value
            OnPropertyChanged(NameOf(FilterCurrentRoom))

            ' Re-applies the filter straight away, so toggling the switch takes effect without
            ' waiting for a new selection.
            Call FilterCurrentRoomFunc()
        End Set
    End Property

    ''' <summary>
    ''' Resets the room first, so a selection without a matching element, or an empty selection,
    ''' clears the filter. Only the first element with GewerkID 49 and a non-empty RKVId counts, and
    ''' the loop exits there.
    ''' </summary>
    Private Sub OnSelectedGraphElementsChanged(ByVal e As SelectedGraphElementsChangedEventArgs)
        m_SelectedRoomRkvId = String.Empty

        If e.Elements IsNot Nothing Then
            For Each Element As ISHGBase In e.Elements
                If Element.GewerkID = 49 And Element.RKVId <> String.Empty Then
                    m_SelectedRoomRkvId = Element.RKVId
                    Exit For
                End If
            Next
        End If

        FilterCurrentRoomFunc()
    End Sub

    ''' <summary>
    ''' Builds an equality expression on ASSIGN_RKV_ID. For example, RKVId R7 gives
    ''' ASSIGN_RKV_ID='R7'. It yields an empty string when the switch is off or no room is selected.
    ''' </summary>
    Private Sub FilterCurrentRoomFunc()
        If m_SelectedRoomRkvId <> String.Empty AndAlso FilterCurrentRoom Then
            ManualFilter = "ASSIGN_RKV_ID='" & m_SelectedRoomRkvId & "'"
        Else
            ManualFilter = ""
        End If

    End Sub
    Property ManualFilter As String
        Get
            Return m_ManualFilterStr
        End Get
        Set(value As String)
            m_ManualFilterStr = value
            OnPropertyChanged(NameOf(ManualFilter))
        End Set
    End Property

    ''' <summary>
    ''' Commands are registered by name for the view to bind to. The subscription keeps a strong
    ''' reference, so the event aggregator keeps this view model alive.
    ''' </summary>
    Sub New(container As IUnityContainer, ByVal appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        RegisterCommand("CommandRefreshList", AddressOf CommandOnRefreshList)

        RegisterCommand("CommandAssignRoom", AddressOf CommandOnAssignRoom)
        RegisterCommand("CommandAssignLager", AddressOf CommandOnAssignLager)
        RegisterCommand("CommandAssignBemerkung", AddressOf CommandOnAssignBemerkung)

        RegisterCommand("CommandRefreshDataProvider", AddressOf CommandOnRefreshDataProvider)
        m_Eventaggregator.GetEvent(Of SelectedGraphElementsChangedEvent)().Subscribe(AddressOf OnSelectedGraphElementsChanged, True)

        Call RaiseCanExecuteChanged()
        ' Not awaited, so the constructor returns before the data arrives. Load errors are caught
        ' and shown inside LoadInventarElementsAsync.
        LoadInventarElementsAsync()
    End Sub

    Private Sub CommandOnAssignRoom(ByVal param As Object)
        Try
            If param Is Nothing Then Exit Sub

            ' Keyed by hid, so a row that appears twice in the selection is processed only once,
            ' and its first occurrence wins.
            Dim rows As New Dictionary(Of String, DataRowView)
            ' The parameter must enumerate DataRowView items, such as a grid's selected items. Any
            ' other item type throws, and the Catch below reports it.
            For Each itm As DataRowView In CType(param, System.Collections.IEnumerable)
                If rows.ContainsKey(itm.Item("hid")) = False Then
                    rows.Add(itm.Item("hid"), itm)
                End If
            Next

            EditStandort(rows)
        Catch ex As Exception
            ShowError(GetType(InventarMainListViewModel), "Fehler beim Zuweisen des Raumes!" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub CommandOnAssignLager(ByVal param As Object)
        Try
            If param Is Nothing Then Exit Sub

            Dim rows As New Dictionary(Of String, DataRowView)
            For Each itm As DataRowView In CType(param, System.Collections.IEnumerable)
                If rows.ContainsKey(itm.Item("hid")) = False Then
                    rows.Add(itm.Item("hid"), itm)
                End If
            Next

            EditLager(rows)
        Catch ex As Exception
            ShowError(GetType(InventarMainListViewModel), "Fehler beim Einlagern!" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub CommandOnRefreshDataProvider(ByVal param As Object)
        Try
            ' Does nothing when no XML document is loaded.
            If XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing Then
                With m_Container.Resolve(Of ITDocDataProvider)()
                    .PublishAll(XMLDocument.XMLDoc.CurrentXMLDoc)
                End With
            End If

        Catch ex As Exception
            ShowError(GetType(InventarMainListViewModel), "Fehler beim publizieren der Daten.", ex)
        End Try

    End Sub

    Private Sub CommandOnAssignBemerkung(ByVal param As Object)
        Try
            If param Is Nothing Then Exit Sub

            Dim rows As New Dictionary(Of String, DataRowView)
            For Each itm As DataRowView In CType(param, System.Collections.IEnumerable)
                If rows.ContainsKey(itm.Item("hid")) = False Then
                    rows.Add(itm.Item("hid"), itm)
                End If
            Next

            ' The object type comes from the TYPE_UID of the first selected item, and every row is
            ' edited with that type's field definition.
            Dim ot As ObjectType = AppSpace.ObjectTypes.Item(param(0)("TYPE_UID"))
            EditDefaultColumn("COMMENT", ot, rows)

        Catch ex As Exception
            ShowError(GetType(InventarMainListViewModel), "Fehler beim Ändern der Bemerkung!" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A lookup field gets a lookup control. Otherwise the editor is chosen by matching the field's
    ''' type against both the short and the full name, for example "Int32" or "System.Int32". On OK,
    ''' one value is written to every row and saved. The function returns True even if saving
    ''' failed, because the error is shown instead, and False on cancel.
    ''' </summary>
    Private Function EditDefaultColumn(ByVal columnName As String, ByVal objectType As TORRANOR.Framework.Core.ObjectType,
                                       ByVal rowsByHID As Dictionary(Of String, DataRowView)) As Boolean

        Dim fieldDefinition As TORRANOR.Framework.Core.ObjectTypeFieldDefinition = objectType.Field(columnName)
        Dim editor As FrameworkElement = Nothing
        If fieldDefinition.LookupTypeId IsNot Nothing Then
            Dim lookupField As New TORRANOR.Framework.Core.UI.ucLookupField(m_AppSpace, m_ds)
            Dim binding As New System.Windows.Data.Binding(columnName)

            lookupField.ValueBinding = binding

            editor = lookupField
        Else
            Select Case fieldDefinition.Type
                Case GetType(String).Name, GetType(String).ToString
                    editor = New TextBox
                Case GetType(Date).Name, GetType(Date).ToString
                    editor = New Microsoft.Windows.Controls.DatePicker
                Case GetType(Integer).Name, GetType(Integer).ToString
                    editor = New Xceed.Wpf.Toolkit.IntegerUpDown
                Case GetType(Double).Name, GetType(Double).ToString
                    editor = New Xceed.Wpf.Toolkit.DoubleUpDown
            End Select
        End If

        editor.Width = 200
        editor.Margin = New Thickness(5)

        Dim c As New TORRANOR.Framework.Core.ucChangeValues
        c.AddLayoutRoot(editor)
        c.WindowStartupLocation = WindowStartupLocation.CenterScreen
        If c.ShowDialog Then

            ' Clears earlier pending changes, so the row states handed to UpdateDataElements
            ' reflect only this edit.
            rowsByHID.Values.ElementAtOrDefault(0).DataView.Table.AcceptChanges()

            Try
                'Objekte aktualisieren
                For Each Item As DataRowView In rowsByHID.Values
                    ' Reads the value back by the editor's runtime type, matching the choice made
                    ' above.
                    Select Case editor.GetType.Name
                        Case GetType(TextBox).Name
                            Item(columnName) = CType(editor, TextBox).Text
                        Case GetType(Microsoft.Windows.Controls.DatePicker).Name
                            If Not CType(editor, Microsoft.Windows.Controls.DatePicker).SelectedDate.HasValue Then
                                Item(columnName) = DBNull.Value
                            Else
                                Item(columnName) = CType(editor, Microsoft.Windows.Controls.DatePicker).SelectedDate
                            End If
                        Case GetType(Xceed.Wpf.Toolkit.IntegerUpDown).Name
                            Item(columnName) = CType(editor, Xceed.Wpf.Toolkit.IntegerUpDown).Value
                        Case GetType(Xceed.Wpf.Toolkit.DoubleUpDown).Name
                            Item(columnName) = CType(editor, Xceed.Wpf.Toolkit.DoubleUpDown).Value
                        Case GetType(TORRANOR.Framework.Core.UI.ucLookupField).Name
                            Item(columnName) = CType(editor, TORRANOR.Framework.Core.UI.ucLookupField).txtValue.Text
                    End Select
                    Item.EndEdit()
                Next

                ' Saves the whole table of the first row. The flag is False only when the edited
                ' column is "name", compared case-insensitively.
                TORRANOR.Framework.Core.DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, rowsByHID.Values.ElementAtOrDefault(0).DataView.Table, columnName.ToLower <> "name", m_AppSpace.SecurityProvider.UID)

                'Nach dem Updaten kann die DataTable abgeglichen werden
                rowsByHID.Values.ElementAtOrDefault(0).DataView.Table.AcceptChanges()

            Catch ex As Exception
                ISH.LogHandler.ShowError(GetType(TORRANOR.Framework.Core.ObjectList), "Fehler beim Ändern der Daten" & vbNewLine & ex.Message, ex)
            End Try
            Return True
        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' The assign type depends on the application space and is also used later to re-read location
    ''' data. On OK, each component is moved from its old room to the one chosen in the selector.
    ''' The row's location columns are then refreshed from the room info view. If the dialog is
    ''' cancelled, nothing is changed.
    ''' </summary>
    Private Function EditStandort(ByVal rowsByHID As Dictionary(Of String, DataRowView)) As Boolean
        Dim standortSelector As TORRANOR.Framework.Core.UI.ITDocStandortSelector = m_Container.Resolve(Of TORRANOR.Framework.Core.UI.ITDocStandortSelector)
        standortSelector.AssignType = If(m_AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid, TORRANOR.Framework.Core.FixedGUIDs.QuadrigaStandortAssignType, TORRANOR.Framework.Core.FixedGUIDs.INV_RaumzuweisungAssignUID)

        standortSelector.HorizontalAlignment = HorizontalAlignment.Stretch
        standortSelector.VerticalAlignment = VerticalAlignment.Stretch

        Dim changeValueDialog As New ucChangeValues
        changeValueDialog.LayoutRootProp.Children.Add(standortSelector)
        changeValueDialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        changeValueDialog.MinHeight = 130
        changeValueDialog.MinWidth = 380


        If rowsByHID IsNot Nothing AndAlso rowsByHID.Count > 0 Then
            ' Only the first row's current room is preselected, even when the selected rows sit in
            ' different rooms.
            Dim rkvid = rowsByHID.Values.ElementAtOrDefault(0)("ASSIGN_RKV_ID").ToString

            If rkvid <> String.Empty Then
                standortSelector.InternalStandortSelector.RKVID = rkvid
            End If
        End If

        If changeValueDialog.ShowDialog Then
            For Each itm In rowsByHID.Values

                Dim hid As String = TORRANOR.Framework.Core.Tools.GetRealHidFromRow(itm)

                Dim componentTypeUid = itm("TYPE_UID")
                ' The old room is read before the row's location columns are overwritten below.
                Dim rkvID = itm("ASSIGN_RKV_ID").ToString

                If m_AppSpace.Id = FixedGUIDs.IT_AppSpaceUid Then
                    Dim komKonfigString = itm("kom_konfiguration").ToString
                    ' The IT variant also passes the row's kom_konfiguration value. Both variants
                    ' receive the new RKV id first and the old one second.
                    standortSelector.ChangeComponentLocationIT(hid, componentTypeUid, standortSelector.InternalStandortSelector.RKVID, rkvID, komKonfigString, True)
                Else
                    standortSelector.ChangeComponentLocationInv(hid, componentTypeUid, standortSelector.InternalStandortSelector.RKVID, rkvID, True)
                End If


                ' A room assignment removes the row's Lager in the grid.
                itm("LagerId") = DBNull.Value
                itm("LagerName") = DBNull.Value

                Dim dt = TORRANOR.Framework.Core.DataElements.SelectAssignFromRoomInfoView(m_ds, hid, standortSelector.AssignType)

                ' If the view returns no row, the location columns are blanked instead of keeping
                ' stale values.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                    itm("ASSIGN_Liegenschaft") = dt.Rows(0)("ASSIGN_Liegenschaft")
                    itm("ASSIGN_Objekt") = dt.Rows(0)("ASSIGN_Objekt")
                    itm("ASSIGN_Geschoss") = dt.Rows(0)("ASSIGN_Geschoss")
                    itm("ASSIGN_Raum") = dt.Rows(0)("ASSIGN_Raum")
                    itm("ASSIGN_RKV_ID") = dt.Rows(0)("ASSIGN_RKV_ID")

                Else

                    itm("ASSIGN_Liegenschaft") = ""
                    itm("ASSIGN_Objekt") = ""
                    itm("ASSIGN_Geschoss") = ""
                    itm("ASSIGN_Raum") = ""
                    itm("ASSIGN_RKV_ID") = ""

                End If

                itm.EndEdit()
            Next


            ' The row edits only mirror what the selector calls already changed, so they are
            ' accepted rather than saved again.
            rowsByHID.Values.ElementAtOrDefault(0).DataView.Table.AcceptChanges()

            Return True
        End If
    End Function

    ''' <summary>
    ''' On OK with a Lager chosen, each row is first unstored if it already has a LagerId and then
    ''' stored by UID. The call passes the Lager's RKV_ID and ID and the current user's ID.
    ''' </summary>
    Private Function EditLager(ByVal rowsByHID As Dictionary(Of String, DataRowView)) As Boolean
        Dim selectorDialog As FDialog = FDialog.CreateDialog(Of TORRANOR.Framework.Core.LagerSelector)("Lager auswählen", m_Container)

        selectorDialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        selectorDialog.SizeToContent = SizeToContent.WidthAndHeight
        ' Opened modally, with the process main window as owner.
        selectorDialog.ShowDialog(System.Diagnostics.Process.GetCurrentProcess.MainWindowHandle)

        If selectorDialog.UIPart.DialogResult Then
            Dim selectedLager = CType(selectorDialog.UIPart, TORRANOR.Framework.Core.LagerSelector).SelectedLager
            If selectedLager IsNot Nothing Then
                Dim userId = PlugInManager.Instance.SecurityProvider.CurrentUser.ID

                For Each itm In rowsByHID.Values
                    Dim existingLagerId = itm("LagerId")

                    Dim hid As String = TORRANOR.Framework.Core.Tools.GetRealHidFromRow(itm)

                    If existingLagerId.ToString <> String.Empty Then
                        Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.UnStoreByHID(m_ds, hid, m_AppSpace)
                    End If

                    TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.StoreByUID(m_ds, itm("UID"), m_AppSpace, selectedLager("RKV_ID").ToString, selectedLager("ID"), userId)

                    ' Rows moved to a Lager flagged IsElimination are deleted from the table, and
                    ' the AcceptChanges below then removes them for good.
                    If CBool(selectedLager("IsElimination")) Then
                        itm.EndEdit()
                        itm.Row.Delete()

                    Else
                        itm("LagerId") = selectedLager("ID")
                        itm("LagerName") = selectedLager("Name")
                        If CBool(selectedLager("IsElimination")) Then
                            itm("STATE") = 30
                        End If


                        ' Chooses the same assign type as EditStandort, so location columns are
                        ' refreshed the same way after storing.
                        Dim standortAssignType = If(m_AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid, TORRANOR.Framework.Core.FixedGUIDs.QuadrigaStandortAssignType, TORRANOR.Framework.Core.FixedGUIDs.INV_RaumzuweisungAssignUID)
                        Dim dt = TORRANOR.Framework.Core.DataElements.SelectAssignFromRoomInfoView(m_ds, hid, standortAssignType)

                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then


                            itm("ASSIGN_Liegenschaft") = dt.Rows(0)("ASSIGN_Liegenschaft")
                            itm("ASSIGN_Objekt") = dt.Rows(0)("ASSIGN_Objekt")
                            itm("ASSIGN_Geschoss") = dt.Rows(0)("ASSIGN_Geschoss")
                            itm("ASSIGN_Raum") = dt.Rows(0)("ASSIGN_Raum")
                            itm("ASSIGN_RKV_ID") = dt.Rows(0)("ASSIGN_RKV_ID")

                        Else

                            itm("ASSIGN_Liegenschaft") = ""
                            itm("ASSIGN_Objekt") = ""
                            itm("ASSIGN_Geschoss") = ""
                            itm("ASSIGN_Raum") = ""
                            itm("ASSIGN_RKV_ID") = ""

                        End If


                        itm.EndEdit()
                    End If
                Next

            End If

            ' Runs whenever the dialog is confirmed, even if no Lager was chosen.
            rowsByHID.Values.ElementAtOrDefault(0).DataView.Table.AcceptChanges()

            Return True
        End If

    End Function
    ''' <summary>
    ''' Runs on a thread-pool thread through Task.Run and returns the default view of a newly loaded
    ''' table.
    ''' </summary>
    Private Function LoadInventarElements() As DataView
        Return ModuleLayers.ITDoc.DBLayerInventar.SelectInventarMainList(m_ds).DefaultView
    End Function
    ''' <summary>
    ''' Async Sub, because command handlers return nothing. Exceptions cannot escape, since the
    ''' awaited method catches them.
    ''' </summary>
    Private Async Sub CommandOnRefreshList()
        Await Me.LoadInventarElementsAsync
    End Sub
    Private Async Function LoadInventarElementsAsync() As Task
        Try
            ' The assignment runs after the await on the captured context. When loading starts on
            ' the UI thread, PropertyChanged is therefore raised there.
            InventarElements = Await Task.Run(AddressOf LoadInventarElements)
        Catch ex As Exception
            ShowError(GetType(InventarMainListViewModel), "Fehler beim Laden der Inventarliste!" & vbNewLine & ex.Message, ex)
        End Try
    End Function
End Class

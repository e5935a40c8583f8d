' This partial class loads the data behind a maintenance tree view. Region parameters set the
' initial view flags and range checks. A cancellable background query fetches the maintenance list
' for the selected element, and its completion callback turns the result into MaintainList.
' Selection-driven helpers push the selected maintenance row's PIDX_HID, ASSIGN_UID and INS_ID
' into the document, contract, order-template and field-trigger view models, and they load history
' and sub-maintenances. The range filter table keeps a "show all" row at index 0; a RowChanged
' handler keeps it consistent with the other checks and builds a filter prefix for the list.
#Region "Imports"

Imports System.Linq
Imports System.IO
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports RKVView.BLL
Imports ADECommon.Basics
Imports ADECommon.Entities
Imports ADECommon.Imports
Imports ISH.BLL
Imports System.Threading
Imports ISH.Localization
Imports ISH.XMLStructure.Interface
Imports ISH.PlugInLib
Imports ISH.Wpf.Controls.TreeGrid

#End Region

Partial Public Class MTTreeViewModel
    Inherits ViewModelBase

#Region "private member"


#End Region

#Region "private methods"
    ''' <summary>
    ''' Exits quietly when there is no view or its region name cannot be found. Both
    ''' QueryMaintainNodes and OnFilterWiRangesChanged return early while SuspendDataUpdates is
    ''' True, so the flag and check changes below start no query and rebuild no filter prefix.
    ''' </summary>
    Private Sub ApplyRegionSettings()

        If Me.View Is Nothing Then Exit Sub

        Dim regionName As String = TORRANORRegionManager.FindRegionName(Me.View)

        If regionName Is Nothing Then Exit Sub
        Dim regionId As String = TORRANORRegionHandler.GetRegionId(regionName)

        Dim ristSingle As String = TORRANOR.Framework.Core.DataRegions.SelectRegionParameter(m_ds, regionId, "MTTREE_SHOW_SINGLE", m_AppSpace.Id)
        Dim ristIncludeSubDefinitions As String = TORRANOR.Framework.Core.DataRegions.SelectRegionParameter(m_ds, regionId, "MTTREE_SHOW_SINGLE_SUB", m_AppSpace.Id)

        'While Data Update are suspended, FillData must be called manually.
        SuspendDataUpdates = True

        ' Only the value "1" switches the flag on. Any other value, including an empty or missing
        ' parameter, leaves the current value as it is instead of setting it to False.
        If ristSingle <> String.Empty Then
            If ristSingle = "1" Then ShowSingleMTDefinitionView = True
        End If

        If ristIncludeSubDefinitions <> String.Empty Then
            If ristIncludeSubDefinitions = "1" Then ShowSingleMTDefinitionsRecursive = True
        End If

        Dim dtRange As DataTable = TORRANOR.Framework.Core.DataRegions.SelectRegionParameters(m_ds, regionId, "MTTREE_SELECTED_RANGE", m_AppSpace.Id)

        If dtRange IsNot Nothing AndAlso dtRange.Rows.Count > 0 Then

            ' Each parameter row's VALUE is compared to every range ID as lower-cased strings, so
            ' GUID text in either case matches. A match checks that range, and every selected
            ' range also unchecks the "show all" row, whose ID is Guid.Empty.
            For Each row In dtRange.Rows

                Dim idRange = row("VALUE")

                For Each Item In FilterWiRanges

                    If Item("ID").ToString.ToLower = idRange.ToString.ToLower Then
                        Item("IS_CHECKED") = True
                    ElseIf Item("ID").ToString.ToLower = Guid.Empty.ToString.ToLower Then
                        Item("IS_CHECKED") = False
                    End If

                Next

            Next

        End If

        SuspendDataUpdates = False

        ' Raised after suspension ends so that bindings on the range list pick up the IS_CHECKED
        ' values set above.
        OnPropertyChanged("FilterWiRanges")

    End Sub

    Friend Sub QueryMaintainNodes_old()

    End Sub

    ''' <summary>
    ''' QueryMaintainNodes sets this to False while a query runs, and SetMaintainListData sets it
    ''' back to True when the query ends.
    ''' </summary>
    Public Property IsMTListEnabled As Boolean
        Get
            Return m_IsMTListEnabled
        End Get
        Set(value As Boolean)
            m_IsMTListEnabled = value
            OnPropertyChanged("IsMTListEnabled")
        End Set
    End Property

    Public Sub QueryMaintainNodes_Old_Async()

    End Sub

    ''' <summary>
    ''' If a query is already running, the call only cancels it and returns. The completion callback
    ''' sees the cancellation and calls this method again, so any number of calls made during one
    ''' run collapse into a single new query with the latest settings.
    ''' </summary>
    Public Sub QueryMaintainNodes()

        If SuspendDataUpdates Then Exit Sub

        If m_TaskQueryMaintainNodes IsNot Nothing Then
            m_TaskQueryMaintainNodes.Cancel(True)
            Exit Sub
        End If

        If IsMTListEnabled Then IsMTListEnabled = False

        IsLoadingMaintainNodes = True

        ' ShowClosed and ShowOnlyStartedDefinitions are read inside the lambda, so their values at
        ' the time the task executes are used. SetMaintainListData runs when the task finishes.
        m_TaskQueryMaintainNodes =
            TaskHelper(Of DataTable).Create(
                  Function(token)

                      Return Me.InternalSelectMaintainList(token, ShowClosed, ShowOnlyStartedDefinitions)

                  End Function,
                  AddressOf SetMaintainListData)


    End Sub


    ''' <summary>
    ''' Resolves the HID to query from the selected element, using the original HID for PIDX
    ''' entries, and then runs one of three argument combinations. Recursive single view passes
    ''' True/False as the fifth and sixth arguments, non-recursive single view passes False/True,
    ''' and the normal view passes True/True. The token is handed on so that the database layer can
    ''' observe cancellation.
    ''' </summary>
    Private Function InternalSelectMaintainList(token As CancellationToken, includeClosed As Boolean, showOnlyStarted As Boolean) As DataTable

        Dim myresult As DataTable = Nothing

        'Bei WI bestimmt das WI zu welchem die PIDX gefiltert wird die Liste der Wartungslisten, deswegen official_hid des PIDX
        Dim selected_hid As String = String.Empty

        If TypeOf m_SelectedElement Is TORRANOR.Framework.Core.PIDXViewEntry Then
            selected_hid = DirectCast(m_SelectedElement, TORRANOR.Framework.Core.PIDXViewEntry).OriginalHID.ToString()
        Else
            selected_hid = m_SelectedElement.HID.ToString()
        End If

        ' Stops before the database call if the query was cancelled while the HID was being
        ' resolved.
        token.ThrowIfCancellationRequested()

        If ShowSingleMTDefinitionView Then
            If ShowSingleMTDefinitionsRecursive Then
                myresult = DBLayerWI.SelectMaintainListExtended(m_ds, m_SelectedElement.TypeId, selected_hid, ShowDeactivatedDefinitions, ShowSingleMTDefinitionsRecursive, False, True, FilterResponsible, ShowExpiredDefinitions, ShowIntervallOnlyDaily, includeClosed, token, showOnlyStarted)
            Else
                myresult = DBLayerWI.SelectMaintainListExtended(m_ds, m_SelectedElement.TypeId, selected_hid, ShowDeactivatedDefinitions, False, True, True, FilterResponsible, ShowExpiredDefinitions, ShowIntervallOnlyDaily, includeClosed, token, showOnlyStarted)
            End If
        Else
            myresult = DBLayerWI.SelectMaintainListExtended(m_ds, m_SelectedElement.TypeId, selected_hid, ShowDeactivatedDefinitions, True, True, True, FilterResponsible, ShowExpiredDefinitions, ShowIntervallOnlyDaily, includeClosed, token, showOnlyStarted)
        End If

        Return myresult

    End Function

    ''' <summary>
    ''' Completion of the query task. A query that was cancelled meanwhile is dropped and a new one
    ''' runs with the current settings; otherwise its table becomes MaintainList.
    ''' </summary>
    Private Function SetMaintainListData(task As Task(Of DataTable)) As Object
        Try
            ' The flag is read before the field is cleared, and the field must be cleared so that
            ' the QueryMaintainNodes call below starts a new task instead of only cancelling
            ' again. Because cancellation is checked first, task.Result is never read for a
            ' cancelled query.
            Dim requestCanceled As Boolean = m_TaskQueryMaintainNodes.TokenSource.IsCancellationRequested
            m_TaskQueryMaintainNodes = Nothing
            If requestCanceled Then
                QueryMaintainNodes()
                Return Nothing
            End If
            ' Each row is one node of the list, keyed by its position.
            task.Result.Columns.Add("NODE_ID", GetType(String))
            ' Gives each row a string key from its position: a three-row result gets "#0", "#1"
            ' and "#2". AcceptChanges keeps these writes from leaving the rows in the Modified
            ' state.
            For i = 0 To task.Result.Rows.Count - 1
                task.Result.Rows(i)("NODE_ID") = "#" & i
            Next
            task.Result.AcceptChanges()
            MaintainList = task.Result.DefaultView
            UpdateDataViewFilter()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Laden der Wartungen.", ex)
        End Try
        ' Runs after both success and a logged error, so the list is enabled again either way. The
        ' cancelled path returns earlier and leaves loading active until the follow-up query
        ' completes.
        IsLoadingMaintainNodes = False
        IsMTListEnabled = True
        Return Nothing
    End Function


    ''' <summary>
    ''' Does nothing without a document viewer. With a selection, every history row's INS_ID becomes
    ''' an additional key. The current HID and key come from the selected instance when INS_ID is
    ''' set; otherwise they come from its PIDX_HID with an empty key. Documents are then labelled
    ''' with their maintenance dates.
    ''' </summary>
    Private Sub SetDocumentSub_Key_Value_Instances()

        If Me.DocumentViewerViewModelInstances Is Nothing Then Return

        If Not Me.SelectedMaintain Is Nothing Then


            'Dokumente der Wartung holen
            If Me.MaintainHistoryList IsNot Nothing AndAlso Me.MaintainHistoryList.Count > 0 Then
                Me.DocumentViewerViewModelInstances.Sub_Key_Additional_Values = (From drv As DataRowView In Me.MaintainHistoryList
                                                                                 Select InsId = drv("INS_ID").ToString()).ToList()
            Else
                Me.DocumentViewerViewModelInstances.Sub_Key_Additional_Values = Nothing
            End If

            If Not IsDBNull(Me.SelectedMaintain("INS_ID")) Then
                Me.DocumentViewerViewModelInstances.CurrentHID = CType(Me.SelectedMaintain("INS_HID"), String)
                Me.DocumentViewerViewModelInstances.Sub_Key_Value = Me.SelectedMaintain("INS_ID").ToString
            Else
                Me.DocumentViewerViewModelInstances.CurrentHID = CType(Me.SelectedMaintain("PIDX_HID"), String)
                Me.DocumentViewerViewModelInstances.Sub_Key_Value = String.Empty
            End If

            ' Setzen der DMS Felder INS_DATEMT und INS_DATEPROCESSEDFORMATTED
            ' für die konkrete Wartung
            Dim doDt = Me.DocumentViewerViewModelInstances.Documents
            Dim mhList = Me.MaintainHistoryList
            If Not mhList Is Nothing AndAlso Not doDt Is Nothing Then
                If Not doDt.Columns.Contains("INS_DATEMT") Then
                    doDt.Columns.Add("INS_DATEMT", GetType(String))
                End If
                For Each dr As DataRow In doDt.Rows
                    ' A document's key_value is matched against the history rows' INS_ID compared
                    ' as text. If no history row matches but the key equals the selected
                    ' instance's key, the selected maintenance row is used instead.
                    Dim foundRows() As DataRow = mhList.Table.Select("convert(ins_id,'System.String') = '" & dr("key_value").ToString() & "'")
                    If foundRows.Length = 0 AndAlso dr("key_value").ToString <> String.Empty AndAlso Me.DocumentViewerViewModelInstances.Sub_Key_Value = dr("key_value") Then
                        foundRows = {Me.SelectedMaintain}
                    End If
                    If foundRows.Length > 0 Then
                        dr("INS_DATEMT") = foundRows(0)("INS_DATEMT")
                        ' Builds text such as "<prefix><date> durchgeführt am: <processed date>,
                        ' <status>". The processed part is left out when its formatted value is
                        ' empty, giving "<prefix><date>, <status>".
                        Dim dmsinstext As String = DirectCast(ISH.BLL.Localization.ISHResourceManager.SR, ISH.Localization.ResourceManager).GetResource("TORRANOR.Modules.WI.ControlText$MT_FROM_DOCUMENT") & foundRows(0).Item("INS_DATEMTFORMATTED")
                        If foundRows(0)("INS_DATEPROCESSEDFORMATTED").ToString <> String.Empty Then
                            dmsinstext &= " durchgeführt am: " & foundRows(0).Item("INS_DATEPROCESSEDFORMATTED")
                        End If
                        dmsinstext &= ", " & foundRows(0).Item("INS_STATUSTEXT")
                        dr("Zuweisungstext") = dmsinstext
                    End If
                Next
                ' Sort datatable for default view
                doDt.DefaultView.Sort = "INS_DATEMT desc"
            End If
        Else
            ' Without a selection, the HID, entry type and key are cleared so that the viewer
            ' shows no maintenance-specific documents.
            Me.DocumentViewerViewModelInstances.CurrentHID = String.Empty
            Me.DocumentViewerViewModelInstances.CurrentPIDXEntryTypeUID = Guid.Empty
            Me.DocumentViewerViewModelInstances.Sub_Key_Value = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Both the document viewer and the contract assignment model are keyed by the selected row's
    ''' PIDX_HID and ASSIGN_UID. The contract model is reloaded with or without a selection, but
    ''' only when the document viewer exists.
    ''' </summary>
    Private Sub SetDocumentSub_Key_Value_Definitions()

        If Me.DocumentViewerViewModelDefinitions IsNot Nothing Then

            If Me.SelectedMaintain IsNot Nothing Then
                Me.DocumentViewerViewModelDefinitions.CurrentHID = CType(Me.SelectedMaintain("PIDX_HID"), String)
                Me.DocumentViewerViewModelDefinitions.Sub_Key_Value = Me.SelectedMaintain("ASSIGN_UID").ToString
                Me.VertragAssignViewModelDefinitions.AssignHID = CType(Me.SelectedMaintain("PIDX_HID"), String)
                Me.VertragAssignViewModelDefinitions.AssignUID = Me.SelectedMaintain("ASSIGN_UID").ToString
            Else
                Me.DocumentViewerViewModelDefinitions.CurrentHID = String.Empty
                Me.DocumentViewerViewModelDefinitions.CurrentPIDXEntryTypeUID = Guid.Empty
                Me.DocumentViewerViewModelDefinitions.Sub_Key_Value = String.Empty
                Me.VertragAssignViewModelDefinitions.AssignHID = String.Empty
                Me.VertragAssignViewModelDefinitions.AssignUID = String.Empty
            End If

            Me.VertragAssignViewModelDefinitions.LoadData()
        End If

    End Sub


    ''' <summary>
    ''' Uses the same PIDX_HID and ASSIGN_UID keying as the definitions, clears the keys when
    ''' nothing is selected, and always reloads the template assignments.
    ''' </summary>
    Private Sub SetATVTemplateAssignDefinitions()

        If Me.SelectedMaintain IsNot Nothing Then
            Me.AuftragTemplateAssignViewModel.AssignHID = CType(Me.SelectedMaintain("PIDX_HID"), String)
            Me.AuftragTemplateAssignViewModel.AssignUID = Me.SelectedMaintain("ASSIGN_UID").ToString
        Else
            Me.AuftragTemplateAssignViewModel.AssignHID = String.Empty
            Me.AuftragTemplateAssignViewModel.AssignUID = String.Empty
        End If

        Me.AuftragTemplateAssignViewModel.LoadData()

    End Sub


    ''' <summary>
    ''' Keys the field-trigger assignments by PIDX_HID and ASSIGN_UID, or by empty strings without a
    ''' selection, and then reloads the assigned fields.
    ''' </summary>
    Private Sub SetADEFieldTriggerAssignDefinitions()

        If Me.SelectedMaintain IsNot Nothing Then
            Me.ADEFieldTriggerAssignViewModel.AssignHID = CType(Me.SelectedMaintain("PIDX_HID"), String)
            Me.ADEFieldTriggerAssignViewModel.AssignUID = Me.SelectedMaintain("ASSIGN_UID").ToString
        Else
            Me.ADEFieldTriggerAssignViewModel.AssignHID = String.Empty
            Me.ADEFieldTriggerAssignViewModel.AssignUID = String.Empty
        End If

        Me.ADEFieldTriggerAssignViewModel.LoadAssignedFields()

    End Sub

    ''' <summary>
    ''' Walks the selected nodes in order. A node without history sets the list to Nothing and the
    ''' loop continues; the first node with history sets the list and ends the loop. The result is
    ''' therefore the first non-empty history, or Nothing.
    ''' </summary>
    Private Sub QueryHistoryForSelectedElements()

        If m_SelectedMaintains IsNot Nothing Then
            For Each RTNCurrentrow As HierachicalDataViewTreeNode In m_SelectedMaintains

                Dim currentDataRow As DataRow = RTNCurrentrow.Row

                Dim resultTable As DataTable = DBLayerWI.SelectMaintainHistoryExtended(m_ds, CType(currentDataRow("PIDX_HID"), String), CType(currentDataRow("ASSIGN_UID"), System.Guid), ShowDeactivatedDefinitions)

                If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                    MaintainHistoryList = resultTable.DefaultView
                    Exit For 'only the frst is relevant, multiple selection reserved until multiprocessing
                Else
                    MaintainHistoryList = Nothing
                End If

            Next
        Else
            MaintainHistoryList = Nothing
        End If

    End Sub

    Private Sub QuerySubMaintains()

        If m_SelectedMaintains IsNot Nothing Then
            ' Only the first selected node is used, so a non-null selection must contain at least
            ' one node. The sub-definitions of its DEF_UID are shown ordered by NUMBER.
            Dim currentDataRow As DataRow = DirectCast(m_SelectedMaintains(0), ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode).Row

            SubMaintainList = DBLayerWI.SelectSubMaintainDefinition(m_ds, CType(currentDataRow("DEF_UID"), System.Guid)).DefaultView
            SubMaintainList.Sort = "NUMBER"
        Else
            SubMaintainList = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Lists the report templates in the Templates folder below the application data path, with
    ''' .xltx matches ahead of .xlt matches. A leading "keine Vorlage" row with path "-1" stands for
    ''' choosing no template. If the folder is missing or unreadable, the error is shown and
    ''' AuflistungVorlagen keeps its previous value.
    ''' </summary>
    Private Sub LoadExcelTemplates()
        Try

            'Hier werden nun alle Dateien im Unterordner <AppDataPath>\Templates\ ausgegeben 
            Dim directory As String = System.IO.Path.Combine(PlugInManager.AppDataPath, "Templates")

            Dim filesX As String() = IO.Directory.GetFiles(directory, "Report_Wartungsplan*xltx")
            Dim filesOld As String() = IO.Directory.GetFiles(directory, "Report_Wartungsplan*xlt")
            Dim files = filesX.Concat(filesOld)

            Dim dt As New DataTable
            dt.Columns.Add("Vorlage")
            dt.Columns.Add("Pfad")

            Dim drNull As DataRow = dt.NewRow
            drNull("Vorlage") = "keine Vorlage"
            drNull("Pfad") = "-1"
            dt.Rows.Add(drNull)

            For Each file As String In files
                Dim dr As DataRow = dt.NewRow
                dr("Vorlage") = System.IO.Path.GetFileName(file)
                dr("Pfad") = file
                dt.Rows.Add(dr)
            Next

            AuflistungVorlagen = dt.DefaultView

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Befüllen der Excelvorlagen " & vbNewLine & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Every range starts unchecked. Two fixed rows are inserted at the top: "Alle anzeigen" with
    ''' Guid.Empty, checked, at index 0, and "Ohne Bereichszuweisung" with the fixed GUID at index
    ''' 1. OnFilterWiRangesChanged relies on the "show all" row staying at index 0.
    ''' </summary>
    Private Sub LoadFilterWiRanges()

        Dim dt = DBLayerWI.SelectAllRanges(m_ds)

        dt.Columns.Add("IS_CHECKED", GetType(Boolean))

        For Each Row As DataRow In dt.Rows
            Row("IS_CHECKED") = False
        Next

        Dim rowMA_RANGE_ALL As DataRow = dt.NewRow
        rowMA_RANGE_ALL("ID") = Guid.Empty
        rowMA_RANGE_ALL("NAME") = "Alle anzeigen"
        rowMA_RANGE_ALL("IS_CHECKED") = True
        dt.Rows.InsertAt(rowMA_RANGE_ALL, 0)

        Dim rowMA_RANGE_NONE As DataRow = dt.NewRow
        rowMA_RANGE_NONE("ID") = FixedGUIDs.WI_MA_RANGE_NONE
        rowMA_RANGE_NONE("NAME") = "Ohne Bereichszuweisung"
        rowMA_RANGE_NONE("IS_CHECKED") = False
        dt.Rows.InsertAt(rowMA_RANGE_NONE, 1)

        Me.FilterWiRanges = dt.DefaultView

    End Sub

    ''' <summary>
    ''' Ignores changes while updates are suspended. Otherwise it keeps the "show all" row exclusive
    ''' of the specific ranges and rebuilds MaintainListFilterPrefix from the checked ranges.
    ''' </summary>
    Private Sub OnFilterWiRangesChanged(sender As Object, e As System.Data.DataRowChangeEventArgs)

        If SuspendDataUpdates Then Exit Sub

        Try

            ' The handler is detached while it writes IS_CHECKED itself, so those writes do not
            ' call it again recursively. It is attached again at the end, even when an exception
            ' is swallowed.
            RemoveHandler e.Row.Table.RowChanged, AddressOf OnFilterWiRangesChanged

            Dim isUidEmpty As Boolean = DirectCast(e.Row("ID"), Guid) = Guid.Empty
            Dim allShown = e.Row.Table.Rows(0)("IS_CHECKED")

            ' Holds the checked rows other than "show all". The "Ohne Bereichszuweisung" row has a
            ' non-empty GUID, so it counts as a specific selection.
            Dim SelectedItems = (From row As DataRow In e.Row.Table.Rows Where CBool(row("IS_CHECKED")) = True AndAlso DirectCast(row("ID"), Guid) <> Guid.Empty).ToList

            ' If "show all" was the changed row and is now checked, the specific checks are
            ' removed. If it was unchecked and nothing else is checked, it is checked again. If a
            ' specific range changed, "show all" is unchecked while any range is checked, and it
            ' is checked again once none are.
            If isUidEmpty = True Then

                If allShown AndAlso SelectedItems.Count > 0 Then

                    For Each Item In SelectedItems
                        Item("IS_CHECKED") = False
                    Next

                    SelectedItems.Clear()

                ElseIf Not allShown AndAlso SelectedItems.Count = 0 Then
                    e.Row("IS_CHECKED") = True
                End If

            Else
                If allShown AndAlso SelectedItems.Count > 0 Then
                    e.Row.Table.Rows(0)("IS_CHECKED") = False
                ElseIf SelectedItems.Count = 0 Then
                    e.Row.Table.Rows(0)("IS_CHECKED") = True
                End If

            End If


            'set the filter for MT
            Dim filterstring = ""

            ' Example: "none" plus range X gives " ( ISNULL(MA_RANGES_IDS,'') = '' OR
            ' MA_RANGES_IDS Like '%X%' OR ". The Substring call drops the final "OR ", and ") "
            ' closes the group. An empty selection leaves the prefix empty, so ranges are not
            ' restricted.
            If SelectedItems.Count > 0 Then
                filterstring = " ("

                For Each item In SelectedItems
                    If DirectCast(item("ID"), Guid) = FixedGUIDs.WI_MA_RANGE_NONE Then
                        filterstring &= " ISNULL(MA_RANGES_IDS,'') = '' OR "
                    Else
                        filterstring &= " MA_RANGES_IDS Like '%" + item("ID").ToString + "%' OR "
                    End If
                Next
                filterstring = filterstring.Substring(0, filterstring.Length - 3) + ") "
            End If

            Me.MaintainListFilterPrefix = filterstring

        Catch ex As Exception
        End Try

        AddHandler e.Row.Table.RowChanged, AddressOf OnFilterWiRangesChanged

    End Sub

#End Region

End Class

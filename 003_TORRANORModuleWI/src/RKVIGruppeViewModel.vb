' Loads the rows of the selected group element into a grid whose columns are built at runtime,
' lets the user edit cells in bulk and delete rows, and writes the pending table changes back on
' save. It also compares stored data with either the baseline ("Bestand") or a chosen version on a
' background worker, lets the user assign an action to each difference row, and applies those
' actions in one transaction. Control flows from a tree selection through LoadData and
' LoadItemsTask into Items, after which the Items filters are filled; the difference path flows
' from OnShowDifference through the worker into Changes, after which the Changes filters are
' filled. Commands are registered by name in the constructor, and their can-execute predicates are
' re-queried whenever either table raises RowChanged or a selection changes. The versions list is
' loaded in the constructor and must have set SelectedVersion before differences are computed or
' applied.
Imports ISH
Imports ISH.BLL
Imports ISH.BLL.Extensions
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Utils
Imports TORRANOR.Framework.Core.Cio
Imports TORRANOR.Framework.Core.ModuleLayers.RKVI
Imports TORRANOR.[Module].WAKS
Imports ISH.XMLStructure
Imports ISH.Wpf.Controls
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.Win32

Public Class RKVIGruppeViewModel
    Inherits ViewModelBase
    'filter spezial !!!!!!
    Private m_ReadOnlyCol As New HashSet(Of String)(New String() {"HID", "Wirtschaftskoerper"})
    ''' <summary>
    ''' Columns shown as editable and accepted by OnChangeValues. AttributesToTable adds every
    ''' ATT_VALUE_ column it finds, so the set only grows over successive loads and is never reset.
    ''' </summary>
    Private m_EditableCol As New HashSet(Of String)(New String() {"RKV_ID", "GEWERK_ID", "NAME", "DESCRIPTION", "COMMENT"})
    ''' <summary>
    ''' Attribute names (the part after ATT_VALUE_) whose columns are not added to the grid.
    ''' AttributesToTable still adds such columns to m_EditableCol.
    ''' </summary>
    Private m_ExcludeAttributeColumns As New HashSet(Of String)(New String() {"RAUM_ID", "PARKPLATZ_ID"})
    ''' <summary>
    ''' While False, OnRowChanged skips the command re-query. OnSetChanges clears it for a batch of
    ''' row writes and restores it in Finally, so a failed batch never leaves it off.
    ''' </summary>
    Private m_AllowChanges As Boolean = True

    Private m_LiegFilter As DataTable
    ''' <summary>
    ''' Non-Nothing exactly while an items load is running. LoadItemsTask uses it to cancel and
    ''' restart a running load instead of starting a second one beside it.
    ''' </summary>
    Private m_TaskLoadItems As TaskHelper(Of DataTable)

    Private m_Items As DataView
    ''' <summary>
    ''' Grid rows. Setting a new view moves the RowChanged subscription from the old table to the
    ''' new one.
    ''' </summary>
    Property Items() As DataView
        Get
            Return m_Items
        End Get
        Set(ByVal value As DataView)

            Dim exValue = m_Items
            m_Items = value
            ' Unsubscribing the old table stops edits to a table that is no longer shown from
            ' still re-querying the commands.
            If exValue IsNot Nothing Then
                RemoveHandler exValue.Table.RowChanged,
                    AddressOf OnRowChanged
            End If
            If m_Items IsNot Nothing Then
                AddHandler m_Items.Table.RowChanged,
                    AddressOf OnRowChanged
            End If
            ' Save depends on whether the table holds pending changes, so the command state must
            ' be refreshed when the table is swapped.
            RaiseCanExecuteChanged()
            OnPropertyChanged("Items")
        End Set
    End Property

    Private m_Columns As New ObservableCollection(Of DataGridColumn)
    Property Columns() As ObservableCollection(Of DataGridColumn)
        Get
            Return m_Columns
        End Get
        Set(ByVal value As ObservableCollection(Of DataGridColumn))
            m_Columns = value
            OnPropertyChanged("Columns")
        End Set
    End Property

    Private m_SelectedItems As System.Collections.IList
    Property SelectedItems() As System.Collections.IList
        Get
            Return m_SelectedItems
        End Get
        Set(ByVal value As System.Collections.IList)
            m_SelectedItems = value
            OnPropertyChanged("SelectedItems")
        End Set
    End Property
    Private m_SelectedItemsCells As IList(Of DataGridCellInfo)
    Property SelectedItemsCells() As IList(Of DataGridCellInfo)
        Get
            Return m_SelectedItemsCells
        End Get
        Set(ByVal value As IList(Of DataGridCellInfo))
            m_SelectedItemsCells = value
            ' The commands on the selected cells are enabled by the selection.
            RaiseCanExecuteChanged()
        End Set
    End Property

    Private m_FilerLiegenschaft As DataView
    Property FilterLiegenschaft_() As DataView
        Get
            Return m_FilerLiegenschaft
        End Get
        Set(ByVal value As DataView)
            m_FilerLiegenschaft = value
            OnPropertyChanged("FilterLiegenschaft_")
        End Set
    End Property

    Private m_AssignedLiegenschaften As List(Of String)
    Property AssignedLiegenschaften() As List(Of String)
        Get
            Return m_AssignedLiegenschaften
        End Get
        Set(ByVal value As List(Of String))
            m_AssignedLiegenschaften = value
            OnPropertyChanged("AssignedLiegenschaften")
        End Set
    End Property
    Private m_SelectedFilterLiegenschaft As DataRowView
    ''' <summary>
    ''' Selecting an entry immediately rebuilds ItemsFilter through FilterItems.
    ''' </summary>
    Property SelectedFilterLiegenschaft() As DataRowView
        Get
            Return m_SelectedFilterLiegenschaft
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilterLiegenschaft = value
            OnPropertyChanged("SelectedFilterLiegenschaft")
            FilterItems()
        End Set
    End Property
    Private m_ItemsFilter As String
    ''' <summary>
    ''' Row filter string written by FilterItems. Items.RowFilter itself is set separately by
    ''' ApplyFilters from FilterLiegenschaft and FilterObjekt.
    ''' </summary>
    Property ItemsFilter() As String
        Get
            Return m_ItemsFilter
        End Get
        Set(ByVal value As String)
            m_ItemsFilter = value
            OnPropertyChanged("ItemsFilter")
        End Set
    End Property

    Private m_Changes As DataView
    ''' <summary>
    ''' Difference rows from the worker. The setter uses the same handler swap as Items, so edits to
    ''' either table re-query the commands through OnRowChanged.
    ''' </summary>
    Property Changes() As DataView
        Get
            Return m_Changes
        End Get
        Set(ByVal value As DataView)

            Dim exValue = m_Changes
            m_Changes = value
            If exValue IsNot Nothing Then
                RemoveHandler exValue.Table.RowChanged,
                 AddressOf OnRowChanged
            End If
            If m_Changes IsNot Nothing Then
                AddHandler m_Changes.Table.RowChanged,
                    AddressOf OnRowChanged
            End If
            RaiseCanExecuteChanged()
            OnPropertyChanged("Changes")
        End Set
    End Property
    Private m_ChangeOptions As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Maps each ChangeOptionsEnum integer to its Description text. It is filled lazily by
    ''' FillChangeOptions on the first difference run.
    ''' </summary>
    Property ChangeOptions() As Dictionary(Of Integer, String)
        Get
            Return m_ChangeOptions
        End Get
        Set(ByVal value As Dictionary(Of Integer, String))
            m_ChangeOptions = value
            OnPropertyChanged("ChangeOptions")
        End Set
    End Property
    Private m_SelectedChanges As System.Collections.IList
    Property SelectedChanges() As System.Collections.IList
        Get
            Return m_SelectedChanges
        End Get
        Set(ByVal value As System.Collections.IList)
            m_SelectedChanges = value
            OnPropertyChanged("SelectedChanges")
        End Set
    End Property
    Private m_SelectedChangesCells As IList(Of DataGridCellInfo)
    Property SelectedChangesCells() As IList(Of DataGridCellInfo)
        Get
            Return m_SelectedChangesCells
        End Get
        Set(ByVal value As IList(Of DataGridCellInfo))
            m_SelectedChangesCells = value
            ' The commands on the selected cells are enabled by the selection.
            RaiseCanExecuteChanged()
        End Set
    End Property

    Private m_GetDifferenceWorkerProgress As Integer
    ''' <summary>
    ''' Progress of the difference worker. The getter reports 0 once the value reaches 100, so a
    ''' finished run resets the bar: 65 reads back as 65, but 100 reads back as 0.
    ''' </summary>
    Property GetDifferenceWorkerProgress() As Integer
        Get
            If (m_GetDifferenceWorkerProgress < 100) Then
                Return m_GetDifferenceWorkerProgress
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            m_GetDifferenceWorkerProgress = value
            OnPropertyChanged("GetDifferenceWorkerProgress")
        End Set
    End Property

    Private m_Versions As DataView
    ''' <summary>
    ''' Versions to compare against. Row 0 is always the inserted "Bestand" entry with UID
    ''' Guid.Empty.
    ''' </summary>
    Property Versions() As DataView
        Get
            Return m_Versions
        End Get
        Set(ByVal value As DataView)
            m_Versions = value
            RaiseCanExecuteChanged()
            OnPropertyChanged("Versions")
        End Set
    End Property

    Private m_SelectedVersion As DataRowView
    ''' <summary>
    ''' A UID of Guid.Empty selects the baseline comparison queries; any other UID selects the
    ''' version-to-version queries in both DoWork and OnApplyDifference.
    ''' </summary>
    Property SelectedVersion() As DataRowView
        Get
            Return m_SelectedVersion
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedVersion = value
            RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedVersion")
        End Set
    End Property

    Private m_LowerCaseCompare As Boolean
    ''' <summary>
    ''' Passed to FilterChanges when the worker runs, so the version and baseline values are
    ''' compared case-insensitively when it is True.
    ''' </summary>
    Property LowerCaseCompare() As Boolean
        Get
            Return m_LowerCaseCompare
        End Get
        Set(ByVal value As Boolean)
            m_LowerCaseCompare = value
            OnPropertyChanged("LowerCaseCompare")
        End Set
    End Property

    Private m_LoadFilterSelectedLiegs As New List(Of String)
    Property LoadFilterSelectedLiegs() As List(Of String)
        Get
            Return m_LoadFilterSelectedLiegs
        End Get
        Set(ByVal value As List(Of String))
            m_LoadFilterSelectedLiegs = value
            OnPropertyChanged("LoadFilterSelectedLiegs")
        End Set
    End Property
    Private m_LoadFilterSelectedObjekte As New List(Of String)
    Property LoadFilterSelectedObjekte() As List(Of String)
        Get
            Return m_LoadFilterSelectedObjekte
        End Get
        Set(ByVal value As List(Of String))
            m_LoadFilterSelectedObjekte = value
            OnPropertyChanged("LoadFilterSelectedObjekte")
        End Set
    End Property

    ''' <summary>
    ''' WorkerReportsProgress must be True because DoWork calls ReportProgress, which
    ''' BackgroundWorker rejects otherwise.
    ''' </summary>
    Property GetDifferenceWorker As New BackgroundWorker With {.WorkerReportsProgress = True}

    ''' <summary>
    ''' Registers each command with its can-execute predicate, fetches the two shared application
    ''' commands, wires the worker events and loads the versions list, so SelectedVersion is set
    ''' before any difference command can run.
    ''' </summary>
    Public Sub New(ByVal eventaggregator As IEventAggregator, appSpace As ApplicationSpace, container As IUnityContainer, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        RegisterCommand(Of String)("CommandSaveTF", AddressOf OnSaveTF, AddressOf OnCanSaveTF)
        RegisterCommand(Of String)("CommandChangeValue", AddressOf OnChangeValue, AddressOf OnCanChangeValue)
        RegisterCommand(Of String)("CommandChangeSelectInTree", AddressOf OnSelectInTree, AddressOf OnCanSelectInTree)
        RegisterCommand(Of String)("CommandChangeDelete", AddressOf OnDelete, AddressOf OnCanDelete)

        RegisterCommand(Of Object)("CommandShowDifference", AddressOf OnShowDifference, AddressOf OnCanShowDifference)
        RegisterCommand(Of String)("CommandApplyDifference", AddressOf OnApplyDifference, AddressOf OnCanApplyDifference)

        RegisterCommand(Of String)("CommandSelectChangesInTree", AddressOf OnSelectChangeInTree, AddressOf OnCanSelectChangeInTree)

        RegisterCommand(Of String)("CommandSetChangesNoChange", AddressOf OnSetChangesNoChange, AddressOf OnCanSetChanges)
        RegisterCommand(Of String)("CommandSetChangesAccepted", AddressOf OnSetChangesAccepted, AddressOf OnCanSetChanges)
        RegisterCommand(Of String)("CommandSetChangesDeleted", AddressOf OnSetChangesDeleted, AddressOf OnCanSetChanges)
        RegisterCommand(Of String)("CommandReloadVersions", AddressOf OnReloadVersions, AddressOf OnCanReloadVersions)

        ' Used only for its CanExecute check in OnDelete. The rows themselves are removed from the
        ' table and persisted by OnSaveTF.
        m_DeleteCommand = m_AppSpace.GetCommand("TORRANOR_Object_Delete")
        m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")

        AddHandler GetDifferenceWorker.DoWork, AddressOf GetDifferencesWorker_DoWork
        ' ProgressChanged is raised on the thread that started the worker, so the bound property
        ' is updated there.
        AddHandler GetDifferenceWorker.ProgressChanged, Sub(s, e)
                                                            GetDifferenceWorkerProgress = e.ProgressPercentage
                                                        End Sub

        AddHandler GetDifferenceWorker.RunWorkerCompleted, AddressOf GetDifferencesWorker_OnRunWorkerCompleted
        ' DoWork and OnApplyDifference both read SelectedVersion("UID"), so this load must succeed
        ' for the difference commands to work.
        LoadTeilflaechenVersions()

    End Sub
    ''' <summary>
    ''' Reacts only when a group element is selected. It reads the "id2" values of the assignments
    ''' of the selected element's parent into AssignedLiegenschaften and then reloads the grid; for
    ''' other types the grid keeps its current data.
    ''' </summary>
    Protected Overrides Sub OnObjectTreeSelectionChanged(e As MultiEntryCommandParameter)
        MyBase.OnObjectTreeSelectionChanged(e)
        If m_SelectedElement.TypeId = FixedGUIDs.RKVI_TypeID_Gruppe Then
            Dim rowsLiegAssign = From row As DataRow In DBLayerRKVI.GetLiegAssigns(m_ds, m_SelectedElement.HID.Parent) Select id2 = row("id2").ToString()
            AssignedLiegenschaften = rowsLiegAssign.ToList
            LoadData()
        End If
    End Sub
    ''' <summary>
    ''' Shared RowChanged handler for both the Items and the Changes tables.
    ''' </summary>
    Private Sub OnRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_AllowChanges Then
            Return
        End If
        RaiseCanExecuteChanged()
    End Sub
    Private Sub LoadData()
        LoadItems()
    End Sub
    ''' <summary>
    ''' Columns are cleared before the task starts because the completion callback rebuilds them
    ''' from the loaded table. A cancelled run calls back into this method, so the columns are
    ''' cleared again before the restarted load adds its own.
    ''' </summary>
    Private Sub LoadItems()
        Try

            Columns.Clear()

            LoadItemsTask()

        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIMerkmalViewModel), "Fehler beim Laden der Attribute!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs at most one items load at a time. If a load is already running it is only cancelled;
    ''' its completion callback sees the cancellation, clears m_TaskLoadItems and calls LoadItems
    ''' again, so the restarted load reads whatever element is selected by then.
    ''' </summary>
    Public Sub LoadItemsTask()
        Dim AsyncLoadItemsTask = Function(token As CancellationToken)
                                     Dim itemsDt As DataTable = Nothing
                                     Try
                                         token.ThrowIfCancellationRequested()

                                         ' m_SelectedElement is read when the task body runs, not
                                         ' when the task is created, so a restarted load picks up
                                         ' the latest selection.
                                         itemsDt = DBLayerRKVI.GetItems(m_ds, m_SelectedElement.HID)

                                         token.ThrowIfCancellationRequested()
                                     Catch ex As OperationCanceledException
                                         LogHandler.LogError(GetType(DocumentViewerViewModel),
                                           "Task has been canceled in query AsyncLoadItemsTask.", ex)

                                     Catch ex As Exception
                                         LogHandler.LogError(GetType(DocumentViewerViewModel),
                                           "Error in query AsyncLoadItemsTask.", ex)
                                         ' The wrapped exception faults the task, so task.Result
                                         ' in the completion callback throws and that callback's
                                         ' Catch shows the error.
                                         Throw New Exception("Fehler beim Laden der Attribute.", ex)
                                     End Try
                                     Return itemsDt
                                 End Function


        Dim AsyncLoadItemsFinished = Function(task As Task(Of DataTable))
                                         Try
                                             ' The cancellation flag is read before the field is
                                             ' cleared, because once it is Nothing a following
                                             ' LoadItems starts a fresh task instead of
                                             ' cancelling.
                                             Dim isCanceled As Boolean = m_TaskLoadItems.TokenSource.IsCancellationRequested
                                             m_TaskLoadItems = Nothing
                                             If Not isCanceled Then
                                                 Dim itemsDt As DataTable = task.Result
                                                 If itemsDt Is Nothing Then
                                                     Items = Nothing
                                                 Else
                                                     ' Only columns named in the two fixed sets get grid
                                                     ' columns here, in the order in which they appear in
                                                     ' the loaded table.
                                                     For Each dc As DataColumn In itemsDt.Columns
                                                         If m_ReadOnlyCol.Contains(dc.ColumnName) Then
                                                             AddColumn(dc.ColumnName, dc.Caption, dc.ColumnName, 0, GetType(String), True, Colors.Black)
                                                         End If
                                                         If m_EditableCol.Contains(dc.ColumnName) Then
                                                             AddColumn(dc.ColumnName, dc.Caption, dc.ColumnName, 0, GetType(String), False, Colors.Black)
                                                         End If
                                                     Next

                                                     ' Called after the fixed columns, so the attribute
                                                     ' columns always appear to the right of them.
                                                     AttributesToTable(itemsDt)

                                                     ' Assigning Items rewires RowChanged to the new
                                                     ' table. LoadFilters must run after this because it
                                                     ' reads the values from Items.
                                                     Items = itemsDt.DefaultView
                                                     LoadFilters()

                                                 End If
                                             Else
                                                 ' A cancelled run is restarted, which sets
                                                 ' m_TaskLoadItems again.
                                                 LoadItems()
                                             End If

                                             ' Stays True only when the restart above has started
                                             ' another load.
                                             IsItemsLoading = m_TaskLoadItems IsNot Nothing
                                         Catch ex As Exception
                                             IsItemsLoading = m_TaskLoadItems IsNot Nothing
                                             LogHandler.ShowError(GetType(DocumentViewerViewModel),
                                             "Fehler beim Laden der Dokumente.", ex)
                                         End Try
                                         Return Nothing
                                     End Function

        If m_TaskLoadItems IsNot Nothing Then
            m_TaskLoadItems.Cancel(True)
        Else
            IsItemsLoading = True
            m_TaskLoadItems = TaskHelper(Of DataTable).Create(AsyncLoadItemsTask, AsyncLoadItemsFinished)
        End If
    End Sub
    ''' <summary>
    ''' Loads the stored versions and inserts a row at position 0 with UID Guid.Empty and NAME
    ''' "Bestand", then selects it, so the default comparison is always against the baseline. The
    ''' table returned by GetVersions must have UID and NAME columns.
    ''' </summary>
    Private Sub LoadTeilflaechenVersions()
        Try
            Dim dt As DataTable = DBLayerRKVI.GetVersions(m_ds)
            Dim dr As DataRow = dt.NewRow
            dr("UID") = Guid.Empty
            dr("NAME") = "Bestand"
            dt.Rows.InsertAt(dr, 0)
            Versions = dt.DefaultView
            SelectedVersion = Versions(0)
        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIGruppeViewModel), " " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keys are the enum integers (doNothing 0, accept 1, delete 2) and values are their
    ''' Description texts. It is called from DoWork on the first difference run.
    ''' </summary>
    Private Sub FillChangeOptions()
        ChangeOptions = New Dictionary(Of Integer, String)
        For Each op In [Enum].GetValues(GetType(ChangeOptionsEnum))
            ChangeOptions.Add(op, IshEnum.GetEnumDescription(CType(op, ChangeOptionsEnum)))
        Next
        OnPropertyChanged("ChangeOptions")
    End Sub

    ''' <summary>
    ''' Builds a RKV_ID prefix filter from the selected entry. For a LIEGID of 123456 the text " AND
    ''' RKV_ID like '123456%'" is built, and trimming the characters of " AND " from both ends
    ''' yields "RKV_ID like '123456%'". With no selection the filter is empty.
    ''' </summary>
    Private Sub FilterItems()
        Dim rowFilter As String = ""
        If SelectedFilterLiegenschaft IsNot Nothing Then
            ' A liegID of "-1" marks the "all" entry and adds no condition.
            If SelectedFilterLiegenschaft("liegID") <> "-1" Then
                rowFilter &= " AND " & "RKV_ID like '" & SelectedFilterLiegenschaft("LIEGID").ToString & "%'"
            End If
        End If

        rowFilter = rowFilter.Trim(" AND ".ToCharArray)
        ItemsFilter = rowFilter
    End Sub

    ''' <summary>
    ''' After DBLayerRKVI.AttributesToTable has processed the ATTRIBUTES column, every column named
    ''' ATT_VALUE_ followed by a non-empty suffix gets an editable grid column, unless its suffix is
    ''' excluded, and is added to m_EditableCol. A Nothing or empty table is left untouched and gets
    ''' no attribute columns.
    ''' </summary>
    Public Sub AttributesToTable(ByRef itemsDt As DataTable)
        If itemsDt?.Rows.Count > 0 Then
            DBLayerRKVI.AttributesToTable(itemsDt, "ATTRIBUTES", "")
            'show attribute columns
            For Each dc In itemsDt.Columns
                ' Like "ATT_VALUE_*" matches the prefix; the bare name ATT_VALUE_ with no suffix
                ' is skipped.
                If dc.ColumnName Like "ATT_VALUE_*" AndAlso dc.ColumnName <> "ATT_VALUE_" Then
                    ' For example, ATT_VALUE_RAUM_ID has the suffix RAUM_ID, so it gets no grid
                    ' column.
                    If Not m_ExcludeAttributeColumns.Contains(dc.ColumnName.ToString.Replace("ATT_VALUE_", "")) Then
                        AddColumn(dc.ColumnName, dc.Caption, dc.ColumnName, 0, GetType(String), False, Colors.Black)
                    End If

                    ' Excluded attribute columns are still added here, so they stay editable
                    ' through the bulk edit.
                    If Not m_EditableCol.Contains(dc.ColumnName) Then
                        m_EditableCol.Add(dc.ColumnName)
                    End If


                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a grid column bound to dataField. Only String and Boolean produce a column; for any
    ''' other type col stays Nothing and the SetValue call below throws, so callers must pass one of
    ''' these two types.
    ''' </summary>
    Private Sub AddColumn(ByVal name As String, ByVal header As String, ByVal dataField As String, ByVal rot As Double, ByVal type As Type, ByVal [readOnly] As Boolean, ByVal color As Color)
        Dim col As DataGridColumn = Nothing
        Dim binding As New Binding(dataField)


        ' Select Case compares Type objects for equality, so only the exact types match, not
        ' derived ones.
        Select Case type
            Case GetType(String)

                col = New ExtendedTextBoxColumn
                CType(col, DataGridBoundColumn).Binding = binding
                CType(col, ExtendedTextBoxColumn).VerticalAlignment = VerticalAlignment.Center
                CType(col, ExtendedTextBoxColumn).HorizontalAlignment = HorizontalAlignment.Left
            Case GetType(Boolean)
                col = New AutoCommitCheckBoxColumn
                CType(col, DataGridBoundColumn).Binding = binding
                CType(col, AutoCommitCheckBoxColumn).VerticalAlignment = VerticalAlignment.Center
                CType(col, AutoCommitCheckBoxColumn).HorizontalAlignment = HorizontalAlignment.Center

        End Select
        ' The name is set through the dependency property because DataGridColumn has no Name
        ' property of its own.
        col.SetValue(FrameworkElement.NameProperty, name)
        col.Header = header
        col.IsReadOnly = [readOnly]
        Columns.Add(col)
    End Sub

    ''' <summary>
    ''' Bulk-edits one column across the selected rows. The column is taken from the first selected
    ''' cell and applied to every row; two selected cells in the same row (the same HID) abort with
    ''' a message. The edit goes ahead only if every involved object type has the field and the
    ''' column is editable and not read-only.
    ''' </summary>
    Private Sub OnChangeValues()
        Dim rowsByHID As New Dictionary(Of String, System.Data.DataRowView)
        Dim column As String = String.Empty
        Dim columnName As String = String.Empty
        Dim objectType As ObjectType = Nothing
        Dim typesByHID As New Dictionary(Of Guid, ObjectType)

        Dim isPIDXItemChanged As Boolean
        For Each cell In Me.SelectedItemsCells
            Dim row As DataRowView = cell.Item

            ' Object types are looked up once per TYPE_UID and cached, since several rows usually
            ' share a type.
            If Not typesByHID.ContainsKey(row.Item("TYPE_UID")) Then
                typesByHID.Add(row.Item("TYPE_UID"), m_AppSpace.ObjectTypes(row.Item("TYPE_UID")))
            End If
            If column = String.Empty Then
                column = CType(CType(cell.Column, DataGridBoundColumn).Binding, Binding).Path.Path
                columnName = cell.Column.Header
                objectType = typesByHID(row.Item("TYPE_UID"))
            End If

            If rowsByHID.ContainsKey(row.Item("HID")) Then
                MsgBox("Es kann nur eine Spalte mehrfach bearbeitet werden.", MsgBoxStyle.Exclamation, "Daten ändern...")
                Exit Sub
            End If
            rowsByHID.Add(row.Item("HID"), row)

        Next

        ' Starts as True and is cleared as soon as any involved object type lacks the field.
        isPIDXItemChanged = True

        For Each ot In typesByHID.Values

            Dim field = ot.Field(column)
            If field Is Nothing Then
                ' An attribute column has no field of its own. For example, ATT_VALUE_X passes
                ' when the type has an ATTRIBUTES field, even without an ATT_VALUE_X field.
                If column Like "ATT_VALUE_*" Then field = ot.Field("ATTRIBUTES")
                If field Is Nothing Then
                    isPIDXItemChanged = False
                End If
            End If
        Next

        If Not isPIDXItemChanged Then
            MsgBox("Die angegebene Spalte ist nicht bei allen ausgewählten Elementen vorhanden.", MsgBoxStyle.Exclamation, "Daten ändern...")

        ElseIf m_EditableCol.Contains(column) AndAlso Not m_ReadOnlyCol.Contains(column) Then
            EditDefaultColumn(column, objectType, rowsByHID)
        Else
            MsgBox("Diese Spalte ist nicht in der Komponentenliste bearbeitbar.", MsgBoxStyle.Information, "Daten ändern...")
        End If


        ' Edited rows become Modified, so Save must be re-queried.
        RaiseCanExecuteChanged()
    End Sub
    ''' <summary>
    ''' Picks an editor control for the field: a lookup field if it has a lookup type, otherwise one
    ''' chosen by the field's type name. It shows the dialog and writes the entered value into every
    ''' row. It returns True whenever the dialog is confirmed, even if a write failed and was
    ''' reported.
    ''' </summary>
    Private Function EditDefaultColumn(ByVal columnName As String, ByVal objectType As ObjectType, ByVal rowsByHID As Dictionary(Of String, System.Data.DataRowView)) As Boolean
        Dim field = objectType.Field(columnName)
        Dim fe As FrameworkElement = Nothing

        If field Is Nothing Then
            If columnName Like "ATT_VALUE_*" Then field = objectType.Field("ATTRIBUTES")
            If field Is Nothing Then
                Return False
            End If
        End If

        If field.LookupTypeId.HasValue Then
            Dim lf As New UI.ucLookupField(m_AppSpace, m_ds)
            Dim valueBinding As New Binding(columnName)

            lf.ValueBinding = valueBinding
            fe = lf
        Else
            ' Both the short name ("String") and the full name ("System.String") are matched. For
            ' a type outside these four, fe stays Nothing, the Width assignment below throws, and
            ' OnChangeValue reports the error.
            Select Case field.Type
                Case GetType(String).Name, GetType(String).ToString
                    fe = New System.Windows.Controls.TextBox With {.TabIndex = 0}
                Case GetType(DateTime).Name, GetType(DateTime).ToString
                    fe = New Microsoft.Windows.Controls.DatePicker With {.TabIndex = 0}
                Case GetType(Integer).Name, GetType(Integer).ToString
                    fe = New Xceed.Wpf.Toolkit.IntegerUpDown With {.TabIndex = 0}
                Case GetType(Double).Name, GetType(Double).ToString
                    fe = New Xceed.Wpf.Toolkit.DoubleUpDown With {.TabIndex = 0}

            End Select
        End If

        fe.Width = 200
        fe.Margin = New Thickness(5)

        Dim wnd As New ucChangeValues
        wnd.LayoutRootProp.Children.Add(fe)

        wnd.WindowStartupLocation = WindowStartupLocation.CenterScreen

        If wnd.ShowDialog() Then
            ' Pending changes stay in the grid table, so GetChanges in OnSaveTF reports earlier
            ' unsaved edits and deletions together with the rows edited here.
            Try
                For Each dv As DataRowView In rowsByHID.Values
                    'value prüfen...
                    Select Case fe.GetType.Name
                        Case GetType(System.Windows.Controls.TextBox).Name
                            dv.Item(columnName) = CType(fe, System.Windows.Controls.TextBox).Text
                            ' An edit to namewe is also copied into NAME.
                            If columnName.ToLower = "namewe" Then
                                dv.Item("NAME") = CType(fe, System.Windows.Controls.TextBox).Text
                            End If

                        Case GetType(Microsoft.Windows.Controls.DatePicker).Name
                            If CType(fe, Microsoft.Windows.Controls.DatePicker).SelectedDate Is Nothing Then
                                dv.Item(columnName) = DBNull.Value
                            Else
                                dv.Item(columnName) = CType(fe, Microsoft.Windows.Controls.DatePicker).SelectedDate
                            End If
                        Case GetType(Xceed.Wpf.Toolkit.IntegerUpDown).Name
                            dv.Item(columnName) = CType(fe, Xceed.Wpf.Toolkit.IntegerUpDown).Value
                        Case GetType(Xceed.Wpf.Toolkit.DoubleUpDown).Name
                            dv.Item(columnName) = CType(fe, Xceed.Wpf.Toolkit.DoubleUpDown).Value

                        Case GetType(UI.ucLookupField).Name
                            dv.Item(columnName) = CType(fe, UI.ucLookupField).txtValue.Text
                    End Select
                    ' An edit to any of the three warranty inputs recomputes kom_endegarantie. For
                    ' example, kom_garantie 3 with kom_g_frist_kurz "J" adds three years to
                    ' kom_asd, and "M" adds three months.
                    If columnName.ToLower = "kom_asd" Or columnName.ToLower = "kom_garantie" Or columnName.ToLower = "kom_g_frist_kurz" Then
                        Try

                            ' If a row lacks these columns or has unusable values, the inner Catch
                            ' only logs the error, so the edited value itself is kept.
                            If Not IsDBNull(dv.Item("kom_asd")) AndAlso IsNumeric(dv.Item("kom_garantie")) AndAlso dv.Item("kom_g_frist_kurz") = "J" Then

                                dv.Item("kom_endegarantie") = CDate(dv.Item("kom_asd")).AddYears(dv.Item("kom_garantie"))
                            ElseIf Not IsDBNull(dv.Item("kom_asd")) AndAlso IsNumeric(dv.Item("kom_garantie")) AndAlso dv.Item("kom_g_frist_kurz") = "M" Then

                                dv.Item("kom_endegarantie") = CDate(dv.Item("kom_asd")).AddMonths(dv.Item("kom_garantie"))
                            End If
                        Catch ex As Exception
                            LogHandler.LogError(GetType(ObjectList), ex.ToString, ex)
                        End Try


                    End If
                    ' EndEdit commits the edit to the table, marking the row Modified so that
                    ' GetChanges in OnSaveTF finds it.
                    dv.EndEdit()


                Next
            Catch ex As Exception
                LogHandler.ShowError(GetType(ObjectList),
                        "Fehler beim Ändern der Daten" & vbCrLf & ex.Message, ex)

            End Try
            Return True
        Else

            Return False

        End If
    End Function

    ''' <summary>
    ''' Writes the action into CHANGE_OPTION of each distinct selected difference row. FilterChanges
    ''' has accepted those rows, so this write is what makes a row Modified and visible to
    ''' OnApplyDifference. The per-row re-query is suppressed during the loop and done once
    ''' afterwards.
    ''' </summary>
    Private Sub OnSetChanges(change As ChangeOptionsEnum)
        Try
            If SelectedChangesCells?.Count > 0 Then
                m_AllowChanges = False
                For Each rw In GetRowsFromCells(SelectedChangesCells)
                    rw.Item("CHANGE_OPTION") = change
                Next
                RaiseCanExecuteChanged()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIGruppeViewModel), "Fehler beim Setzen der Aktion.", "Aktion setzen...", ex)
        Finally
            m_AllowChanges = True
        End Try

    End Sub
    ''' <summary>
    ''' Reduces cell selections to distinct rows, so a row with three selected cells counts once.
    ''' Nothing or an empty list gives an empty set.
    ''' </summary>
    Private Function GetRowsFromCells(cells As IList(Of DataGridCellInfo)) As HashSet(Of DataRowView)
        Dim rows As New HashSet(Of DataRowView)
        If cells?.Count > 0 Then
            For Each cell In cells
                If Not rows.Contains(cell.Item) Then
                    rows.Add(cell.Item)
                End If
            Next
        End If
        Return rows
    End Function

    ''' <summary>
    ''' Keeps only rows in which at least one of the seven VERSION_/BESTAND_ column pairs differs
    ''' when compared as text. Each differing row gets ChangeState "C" and one CHANGES entry per
    ''' differing pair; rows without any difference are deleted. For example, VERSION_FLAECHE "12,5"
    ''' against BESTAND_FLAECHE "12,50" counts as different, while "Holz" against "holz" is equal
    ''' only when lowerCaseCompare is True.
    ''' </summary>
    Private Sub FilterChanges(dtChanges As DataTable, lowerCaseCompare As Boolean)
        If dtChanges?.Rows.Count > 0 Then

            Dim bestandKoln As New Dictionary(Of String, String)

            bestandKoln.Add("VERSION_TUERSNR", "BESTAND_TUERSNR")
            bestandKoln.Add("VERSION_NUTZUNG", "BESTAND_NUTZUNG")
            bestandKoln.Add("VERSION_FLAECHE", "BESTAND_FLAECHE")
            bestandKoln.Add("VERSION_BODENBELAG", "BESTAND_BODENBELAG")
            bestandKoln.Add("VERSION_FL_NUTZ_ID", "BESTAND_FL_NUTZ_ID")
            bestandKoln.Add("VERSION_OBERFLAECHENBELAG", "BESTAND_OBERFLAECHENBELAG")
            bestandKoln.Add("VERSION_BESCHRIFTUNG", "BESTAND_BESCHRIFTUNG")



            For Each dr As DataRow In dtChanges.Rows
                Dim isDifferent As Boolean = False
                For Each bestandKey In bestandKoln
                    ' DBNull.ToString gives an empty string, so a null value and an empty text
                    ' compare equal.
                    Dim versionValue As String = dr(bestandKey.Key).ToString
                    Dim bestandValue As String = dr(bestandKey.Value).ToString
                    If lowerCaseCompare Then
                        versionValue = versionValue.ToLower
                        bestandValue = bestandValue.ToLower
                    End If
                    If versionValue <> bestandValue Then
                        isDifferent = True
                        dr("ChangeState") = "C"
                        ' The column caption is used as the label, or the column name if the
                        ' caption is empty; an entry reads like "Caption (version ≠ bestand) ".
                        dr("CHANGES") &= $"{If(dtChanges.Columns(bestandKey.Key).Caption = "", bestandKey.Key, dtChanges.Columns(bestandKey.Key).Caption)} ({dr(bestandKey.Key).ToString} ≠ {dr(bestandKey.Value).ToString}) "
                    End If
                Next
                If Not isDifferent Then
                    dr.Delete()
                End If
            Next
            ' AcceptChanges removes the deleted rows and marks all remaining rows Unchanged, so
            ' only later user actions make them Modified.
            dtChanges.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Runs three queries for the parent element (changed, new and missing rows), each in a
    ''' version-to-version or a baseline variant, and merges their results. Only the changed rows
    ''' pass through FilterChanges. On failure the error is shown, progress is set to 0 and the
    ''' result stays Nothing, so Changes is cleared on completion.
    ''' </summary>
    Private Sub GetDifferencesWorker_DoWork(s As BackgroundWorker, e As DoWorkEventArgs)
        Try

            If ChangeOptions Is Nothing Then
                FillChangeOptions()
            End If
            s.ReportProgress(10)
            ' Set by OnShowDifference before the worker is started.
            Dim filterlist As List(Of String) = m_SelectLoadFilterRKVIDs
            ' Guid.Empty marks the inserted "Bestand" row.
            Dim useVersion As Boolean = SelectedVersion("UID") <> Guid.Empty
            'setup as version filter and use Filter for both TF
            Dim dt As DataTable = Nothing
            s.ReportProgress(20)

            Dim dtTmp As DataTable
            If useVersion Then
                dtTmp = DBLayerRKVI.GetVersionVersionChanges(m_ds, m_SelectedElement.Parent.GUID, SelectedVersion("UID").ToString, filterlist)
            Else
                dtTmp = DBLayerRKVI.GetVersionBestandChanges(m_ds, m_SelectedElement.Parent.GUID, m_SelectedElement.Parent.HID.ToString, filterlist)
            End If
            s.ReportProgress(35)
            If dtTmp IsNot Nothing Then
                FilterChanges(dtTmp, LowerCaseCompare)
                dt = dtTmp
            End If
            s.ReportProgress(45)
            If useVersion Then
                dtTmp = DBLayerRKVI.GetNewVersionVersionChanges(m_ds, m_SelectedElement.Parent.GUID, SelectedVersion("UID").ToString, filterlist)
            Else
                dtTmp = DBLayerRKVI.GetNewVersionBestandChanges(m_ds, m_SelectedElement.Parent.GUID, m_SelectedElement.Parent.HID.ToString, filterlist)
            End If
            s.ReportProgress(65)
            If dtTmp IsNot Nothing Then
                If dt Is Nothing Then
                    dt = dtTmp
                Else
                    ' Merge appends the rows, matching them by primary key if the tables have one,
                    ' and adds columns missing from dt.
                    dt.Merge(dtTmp)
                End If
            End If
            s.ReportProgress(75)
            If useVersion Then
                dtTmp = DBLayerRKVI.GetMissingVersionVersionChanges(m_ds, m_SelectedElement.Parent.GUID, m_SelectedElement.Parent.HID.ToString, SelectedVersion("UID").ToString, filterlist)
            Else
                dtTmp = DBLayerRKVI.GetMissingVersionBestandChanges(m_ds, m_SelectedElement.Parent.GUID, m_SelectedElement.Parent.HID.ToString, filterlist)
            End If
            If dtTmp IsNot Nothing Then
                If dt Is Nothing Then
                    dt = dtTmp
                Else
                    dt.Merge(dtTmp)
                End If
            End If

            ' The result is a view of the merged table, or Nothing if all three queries returned
            ' Nothing.
            e.Result = If(dt Is Nothing, Nothing, (dt.DefaultView))
            s.ReportProgress(100)
        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Auslesen der Versionsunterschiede!" & ex.ToString, ex)
            s.ReportProgress(0)

        End Try

    End Sub

    ''' <summary>
    ''' Runs after DoWork on the thread that started the worker. Assigning Changes rewires
    ''' RowChanged; the filters are rebuilt from the new rows, and the commands are re-queried
    ''' because the worker is no longer busy.
    ''' </summary>
    Private Sub GetDifferencesWorker_OnRunWorkerCompleted(s As BackgroundWorker, e As RunWorkerCompletedEventArgs)
        Changes = e.Result
        LoadChangedFilters()
        RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Persists the table's pending changes: deleted rows first, then modified rows. Afterwards it
    ''' reloads every object tree whose key does not contain "standard" and reloads the grid, which
    ''' replaces the table and so drops its pending state.
    ''' </summary>
    Private Sub OnSaveTF(ByVal param As String)
        Try
            Dim dtTfChangesComplete As DataTable = Items.Table.GetChanges(DataRowState.Modified)
            Dim dtTfChangesDeleted As DataTable = Items.Table.GetChanges(DataRowState.Deleted)
            If dtTfChangesDeleted?.Rows.Count > 0 Then
                For Each dr As DataRow In dtTfChangesDeleted.Rows
                    ' A Deleted row cannot be read in its current version, so the UID is taken
                    ' from the original version.
                    DataElements.DeleteElement(m_ds, dr("UID", DataRowVersion.Original).ToString, m_AppSpace.SecurityProvider.UID)
                Next
            End If

            If dtTfChangesComplete?.Rows.Count > 0 Then
                ' DBLayerRKVI.AttributesFromTable is applied to the copy of the modified rows
                ' before that copy is passed to UpdateDataElements.
                DBLayerRKVI.AttributesFromTable(dtTfChangesComplete)
                DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, dtTfChangesComplete, False, m_AppSpace.SecurityProvider.UID)
            End If

            For Each tKey In UI.ObjectTree.Instances(m_AppSpace).Keys
                If Not tKey.ToLower.Contains("standard") Then
                    UI.ObjectTree.Instances(m_AppSpace)(tKey).ViewModel.LoadTreeData()
                End If
            Next
            LoadData()
            MsgBox("Änderungen gespeichert!")
        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Speichern der Teilflächen!", ex)
        End Try
    End Sub

    Private Function OnCanSaveTF(ByVal param As String) As Boolean
        ' Any pending change (added, modified or deleted) enables Save. If Items is Nothing or
        ' there are no changes, the count falls back to 0 and the result is False.
        Return If(Items?.Table.GetChanges()?.Rows.Count, 0) > 0
    End Function


    Private Sub OnChangeValue(ByVal param As String)
        Try
            OnChangeValues()
        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Werte Ändern!", ex)
        End Try
    End Sub

    Private Function OnCanChangeValue(ByVal param As String) As Boolean
        Return SelectedItemsCells IsNot Nothing AndAlso SelectedItemsCells.Count > 0
    End Function


    Private m_DeleteCommand As UICommand
    ''' <summary>
    ''' After confirmation, each selected row is checked against the shared delete command using the
    ''' element looked up by its HID. Only allowed rows are deleted, and only in the table; OnSaveTF
    ''' persists them. The names of the refused elements are listed afterwards. The prompt uses the
    ''' singular text for exactly one row.
    ''' </summary>
    Private Sub OnDelete(param As String)
        Try
            Dim rowsToDelete = GetRowsFromCells(SelectedItemsCells)
            If MsgBox("Wollen Sie " & If(rowsToDelete?.Count = 1, "das Element", "die Elemente") & " wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Element löschen...") = MsgBoxResult.Yes Then
                Dim entriesNotDeleted As New List(Of SingleEntryCommandParameter)
                For Each row_ In rowsToDelete
                    Dim pidxEntry As PIDXEntry = DataElements.SelectElement(m_ds, New HID(row_("HID")), "")
                    Dim e As New SingleEntryCommandParameter(pidxEntry.HID.ToString, pidxEntry.GUID, pidxEntry)
                    If m_DeleteCommand.CanExecute(e) Then
                        row_.Delete()
                    Else
                        entriesNotDeleted.Add(e)
                    End If
                Next
                If entriesNotDeleted.Count > 0 Then
                    Dim msg As String = ""
                    For Each entry In entriesNotDeleted
                        msg &= entry.PIDXEntry.Name & vbCrLf
                    Next
                    MsgBox("Folgende Elemente konnten nicht gelöscht werden." & vbCrLf & msg, MsgBoxStyle.OkOnly, "Löschen...")
                End If
                RaiseCanExecuteChanged()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIGruppeViewModel), "Fehler beim Löschen des Elementes.", "Element löschen...", ex)
        End Try

    End Sub

    Private Function OnCanDelete(ByVal param As String) As Boolean
        Return SelectedItemsCells IsNot Nothing AndAlso SelectedItemsCells.Count > 0
    End Function

    Private m_SelectInTreeCommand As UICommand
    ''' <summary>
    ''' Collects the elements of the selected rows, skipping rows with a null hid, and passes them
    ''' to the shared select-in-tree command, which is fetched again if the constructor got Nothing.
    ''' </summary>
    Private Sub OnSelectInTree(param As String)
        If SelectedItemsCells?.Count > 0 Then
            Dim elems As New List(Of PIDXEntry)
            Dim rows As HashSet(Of DataRowView) = GetRowsFromCells(SelectedItemsCells)
            For Each row In rows
                If Not IsDBNull(row("hid")) Then
                    Dim item As PIDXEntry = DataElements.SelectElement(m_ds, New HID(row("HID")), "")
                    elems.Add(item)
                End If
            Next

            Dim args As New TORRANOR.Framework.Core.MultiEntryCommandParameter(elems.ToArray)
            If m_SelectInTreeCommand Is Nothing Then
                m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
            End If
            m_SelectInTreeCommand.Execute(args)
        End If
    End Sub

    Private Function OnCanSelectInTree(param As String) As Boolean
        Return SelectedItemsCells IsNot Nothing AndAlso SelectedItemsCells.Count > 0
    End Function


    Private m_SelectLoadFilterRKVIDs As List(Of String) = New List(Of String)
    Property SelectLoadFilterRKVIDs() As List(Of String)
        Get
            Return m_SelectLoadFilterRKVIDs
        End Get
        Set(ByVal value As List(Of String))
            m_SelectLoadFilterRKVIDs = value
            OnPropertyChanged("SelectLoadFilterRKVIDs")
        End Set
    End Property

    ''' <summary>
    ''' Ignored while a run is in progress. The parameter must be the selector control, whose RKV
    ''' IDs become the load filter that DoWork reads.
    ''' </summary>
    Private Sub OnShowDifference(ByVal param As Object)
        Try
            If GetDifferenceWorker.IsBusy Then
                Return
            End If
            Dim sel As ISH.BLL.ucMultiObjektLiegenschaftSelector = param
            SelectLoadFilterRKVIDs = sel.SelectedRKVIDs
            GetDifferenceWorker.RunWorkerAsync(Me)
            ' Re-queried so that the Show command is disabled while the worker is busy.
            RaiseCanExecuteChanged()

        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Auslesen der Unterschiede!" & ex.ToString, ex)

        End Try
    End Sub
    Private Function OnCanShowDifference(param As Object) As Boolean
        Return Not GetDifferenceWorker.IsBusy
    End Function
    ''' <summary>
    ''' Applies the action of every Modified difference row inside one transaction; any exception
    ''' rolls all of them back. Rows whose action is doNothing fall through the Select and change
    ''' nothing.
    ''' </summary>
    Private Sub OnApplyDifference(param As String)
        Try
            If Changes?.Table.Rows.Count > 0 Then
                Dim Differences As DataTable = Changes.Table.GetChanges(DataRowState.Modified)

                Dim useVersion As Boolean = SelectedVersion("UID") <> Guid.Empty

                m_ds.BeginTransaction()
                For Each dr In Differences.Rows
                    ' For accept, the branch depends on whether a version element (VERSION_TF_UID)
                    ' exists, whether a version or the baseline is selected, and whether the
                    ' baseline data exists.
                    Select Case CType(dr("CHANGE_OPTION"), ChangeOptionsEnum)
                        Case ChangeOptionsEnum.accept

                            If IsDBNull(dr("VERSION_TF_UID")) OrElse IsNothing(dr("VERSION_TF_UID")) Then
                                'versionstf loscht oder neu
                                If useVersion Then
                                    'import version to bestand
                                    If Not IsDBNull(dr("BESTAND_TF_UID")) AndAlso Not IsNothing(dr("BESTAND_TF_UID")) Then
                                        'import version to bestand
                                        DBLayerRKVI.ImportVersion(m_ds, dr("VERSION_HID"), dr("BESTAND_TF_HID"))
                                    End If
                                Else
                                    'übernehme alles aus dem bestand und erzeuge TF

                                    If Not IsDBNull(dr("BESTAND_RKV_ID")) AndAlso Not String.IsNullOrWhiteSpace(dr("BESTAND_RKV_ID")) Then
                                        ' In the baseline comparison, a row without a version
                                        ' element is filled from the baseline RKV ID, if that ID
                                        ' is not blank.
                                        DBLayerRKVI.FillVersion(m_ds, dr("VERSION_HID"), dr("BESTAND_RKV_ID"))
                                    End If
                                End If
                            Else
                                'versionstf ist nicht nothing
                                If useVersion Then
                                    If Not IsDBNull(dr("BESTAND_TF_UID")) AndAlso Not IsNothing(dr("BESTAND_TF_UID")) Then
                                        'kopiere info aus der version zum bestand tf
                                        'importiere nur bei bedarf flache aus version
                                        Dim versionSOFnr As Guid = If(IsDBNull(dr("VERSION_FL_NUTZ_UID")), Guid.Empty, dr("VERSION_FL_NUTZ_UID"))
                                        Dim bestandSOFnr As Guid = If(IsDBNull(dr("BESTAND_FL_NUTZ_UID")), Guid.Empty, dr("BESTAND_FL_NUTZ_UID"))
                                        Dim bestandSOFid As Integer = If(IsDBNull(dr("BESTAND_FL_NUTZ_ID")), 0, dr("BESTAND_FL_NUTZ_ID"))
                                        Dim currentuserID As Integer = m_AppSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID
                                        DBLayerRKVI.UpdateTfFromVersion(m_ds, dr("VERSION_TF_UID"), versionSOFnr, dr("BESTAND_TF_UID"), bestandSOFnr, bestandSOFid, currentuserID)
                                    Else
                                        'wenn es als bestand keine gibt muß der datensatz gelöscht werden
                                        DataElements.DeleteElement(m_ds, dr("VERSION_TF_UID").ToString, m_AppSpace.SecurityProvider.UID)
                                    End If
                                Else
                                    'übernehme alles aus dem bestand und erzeuge TF falls bestandtf da

                                    If Not IsDBNull(dr("BESTAND_RKV_ID")) AndAlso Not String.IsNullOrWhiteSpace(dr("BESTAND_RKV_ID")) Then
                                        Dim currentUserID As Integer = m_AppSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID

                                        ' A null VERSION_FL_NUTZ_UID is passed as Nothing and a
                                        ' null BESTAND_FL_NUTZ_ID as 0.
                                        DBLayerRKVI.UpdateTfFromBestand(m_ds, dr("VERSION_TF_UID"), dr("BESTAND_RKV_ID").ToString, If(IsDBNull(dr("VERSION_FL_NUTZ_UID")), Nothing, dr("VERSION_FL_NUTZ_UID")), If(IsDBNull(dr("BESTAND_FL_NUTZ_ID")), 0, dr("BESTAND_FL_NUTZ_ID")), currentUserID)
                                    Else
                                        DataElements.DeleteElement(m_ds, dr("VERSION_TF_UID").ToString, m_AppSpace.SecurityProvider.UID)
                                    End If
                                End If

                            End If
                        Case ChangeOptionsEnum.delete
                            ' The delete action removes the version element only if the row has
                            ' one; otherwise nothing happens.
                            If Not IsDBNull(dr("VERSION_TF_UID")) AndAlso Not IsNothing(dr("VERSION_TF_UID")) Then
                                DataElements.DeleteElement(m_ds, dr("VERSION_TF_UID").ToString, m_AppSpace.SecurityProvider.UID)
                            End If
                    End Select
                Next
                m_ds.CommitTransaction()
                ' After the commit the rows are accepted, so none of them counts as Modified and
                ' Apply is disabled until new actions are set.
                Changes.Table.AcceptChanges()
                RaiseCanExecuteChanged()
                ' The grid is reloaded so that it shows the data as written by the transaction.
                LoadData()
                MsgBox("Unterschiede wurden erfolgreich übernommen.", MsgBoxStyle.Information, "Unterschiede Übernehmen...")
            End If

        Catch ex As Exception
            m_ds.RollbackTransaction()
            LogHandler.ShowError(GetType(RKVIMainViewModel), "Fehler beim Übernehmen der Unterschiede!" & vbCrLf & "Die Änderungen wurden nicht übernommen!", ex)

        End Try
    End Sub
    ''' <summary>
    ''' True only when at least one difference row has been given an action and is therefore
    ''' Modified.
    ''' </summary>
    Private Function OnCanApplyDifference(param As String) As Boolean
        Dim res As Boolean = False
        If Changes IsNot Nothing Then
            Dim Differences As DataTable = Changes.Table.GetChanges(DataRowState.Modified)
            If Differences?.Rows.Count > 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Selects the version elements of the selected difference rows in the tree. Rows with a null
    ''' VERSION_TF_HID, and HIDs that return no element, are skipped.
    ''' </summary>
    Private Sub OnSelectChangeInTree(param As String)
        Try
            If SelectedChangesCells?.Count > 0 Then
                Dim elems As New List(Of PIDXEntry)
                Dim rows As HashSet(Of DataRowView) = GetRowsFromCells(SelectedChangesCells)
                For Each row In rows
                    If Not IsDBNull(row("VERSION_TF_HID")) Then
                        Dim item As PIDXEntry = DataElements.SelectElement(m_ds, New HID(row("VERSION_TF_HID").ToString), "")
                        If item IsNot Nothing Then
                            elems.Add(item)
                        End If
                    End If
                Next

                Dim args As New MultiEntryCommandParameter(elems.ToArray)
                If m_SelectInTreeCommand Is Nothing Then
                    m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                End If
                m_SelectInTreeCommand.Execute(args)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIGruppeViewModel), "Fehler beim Selektieren im Baum.", "Element selektieren...", ex)
        End Try

    End Sub
    Private Function OnCanSelectChangeInTree(param As String) As Boolean
        Return SelectedChangesCells IsNot Nothing AndAlso SelectedChangesCells.Count > 0
    End Function

    Private Sub OnSetChangesNoChange(param As String)
        OnSetChanges(ChangeOptionsEnum.doNothing)
    End Sub
    Private Sub OnSetChangesAccepted(param As String)
        OnSetChanges(ChangeOptionsEnum.accept)
    End Sub
    Private Sub OnSetChangesDeleted(param As String)
        OnSetChanges(ChangeOptionsEnum.delete)
    End Sub
    Private Function OnCanSetChanges(param As String) As Boolean
        Return SelectedChangesCells IsNot Nothing AndAlso SelectedChangesCells.Count > 0
    End Function
    Private Sub OnReloadVersions(param As String)
        Try
            LoadTeilflaechenVersions()
        Catch ex As Exception
            LogHandler.ShowError(GetType(RKVIGruppeViewModel), "Fehler beim Laden der Versionen!", ex)
        End Try
    End Sub
    Private Function OnCanReloadVersions(param As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' LIKE filter on RKV_ID; the value "alle" marks it as off. Entries are keyed by the first six
    ''' characters of each ID, so all IDs sharing those six characters collapse into one entry
    ''' labelled by GetRKVInfo.
    ''' </summary>
    Property FilterLiegenschaft As DataViewFilter(Of String) = New DataViewFilter(Of String)("RKV_ID", DataViewFilter(Of String).FilterType.LIKE, "alle") With {.ItemDicValueSelector = Function(liegid As String) GetRKVInfo(liegid, RKVIDType.Liegenschaft), .ItemDicKeySelector = Function(liegid As String) liegid.Substring(0, Math.Min(liegid.Length, 6))}
    ''' <summary>
    ''' Same as FilterLiegenschaft but keyed by the first ten characters, so that IDs are grouped
    ''' one level finer.
    ''' </summary>
    Property FilterObjekt As DataViewFilter(Of String) = New DataViewFilter(Of String)("RKV_ID", DataViewFilter(Of String).FilterType.LIKE, "alle") With {.ItemDicValueSelector = Function(objid As String) GetRKVInfo(objid, RKVIDType.Objekt), .ItemDicKeySelector = Function(objid As String) objid.Substring(0, Math.Min(objid.Length, 10))}
    ''' <summary>
    ''' Same grouping as the Items filters, but applied to BESTAND_RKV_ID in the difference rows.
    ''' </summary>
    Property ChangesFilterLiegenschaft As DataViewFilter(Of String) = New DataViewFilter(Of String)("BESTAND_RKV_ID", DataViewFilter(Of String).FilterType.LIKE, "alle") With {.ItemDicValueSelector = Function(liegid As String) GetRKVInfo(liegid, RKVIDType.Liegenschaft), .ItemDicKeySelector = Function(liegid As String) liegid.Substring(0, Math.Min(liegid.Length, 6))}
    Property ChangesFilterObjekt As DataViewFilter(Of String) = New DataViewFilter(Of String)("BESTAND_RKV_ID", DataViewFilter(Of String).FilterType.LIKE, "alle") With {.ItemDicValueSelector = Function(objid As String) GetRKVInfo(objid, RKVIDType.Objekt), .ItemDicKeySelector = Function(objid As String) objid.Substring(0, Math.Min(objid.Length, 10))}
    ''' <summary>
    ''' EQUALS filter on CHANGE_OPTION. The default 99 is no enum value, so it marks the filter as
    ''' off without clashing with any action.
    ''' </summary>
    Property ChangesFilterAktion As DataViewFilter(Of Integer) = New DataViewFilter(Of Integer)("CHANGE_OPTION", DataViewFilter(Of Integer).FilterType.EQUALS, 99) With {
        .ItemDicValueSelector = Function(aktion As Integer) IshEnum.GetEnumDescription(CType(aktion, ChangeOptionsEnum))
    }
    ''' <summary>
    ''' EQUALS filter on ChangeState, with the empty string as the off value. FillItems labels each
    ''' value through ChangeTypes, so every ChangeState value in Changes must be one of its keys.
    ''' </summary>
    Property ChangesFilterArt As DataViewFilter(Of String) = New DataViewFilter(Of String)("ChangeState", DataViewFilter(Of String).FilterType.EQUALS, "") With {
       .ItemDicValueSelector = Function(art) ChangeTypes(art)
    }
    ''' <summary>
    ''' The integer values 0, 1 and 2 are what OnSetChanges stores in CHANGE_OPTION and what
    ''' OnApplyDifference casts back. The Description texts feed ChangeOptions and the action filter
    ''' labels.
    ''' </summary>
    Public Enum ChangeOptionsEnum
        <Description("Überspringen")> doNothing
        <Description("Übernehmen")> accept
        <Description("Löschen")> delete
    End Enum
    ''' <summary>
    ''' "S" and "C" share a label; FilterChanges writes "C" for the rows it keeps.
    ''' </summary>
    Private Property ChangeTypes As New Dictionary(Of String, String) From {
        {"S", "Änderung"},
        {"VN", "Neu in Version"},
        {"BN", "Neu in Bestand"},
        {"C", "Änderung"}
    }
    Public Enum RKVIDType
        Liegenschaft
        Objekt
    End Enum

    ''' <summary>
    ''' Initializers run in declaration order, so these lists must stay below the filter properties
    ''' they reference, or they would capture Nothing.
    ''' </summary>
    Private Property ChangesFiltersString As List(Of DataViewFilter(Of String)) = New List(Of DataViewFilter(Of String)) From {
        ChangesFilterLiegenschaft, ChangesFilterObjekt, ChangesFilterArt
    }

    Private Property ChangesFiltersEnum As List(Of DataViewFilter(Of Integer)) = New List(Of DataViewFilter(Of Integer)) From {
        ChangesFilterAktion
    }

    ''' <summary>
    ''' Refills the string filters from the current Changes values and the action filter from all
    ''' enum values, then resets every filter to its default, which turns it off.
    ''' </summary>
    Private Sub LoadChangedFilters()
        For Each filter As DataViewFilter(Of String) In ChangesFiltersString
            LoadFilter(filter, Changes)
            filter.SelectedItem = filter.DefaultValue
        Next
        For Each filter As DataViewFilter(Of Integer) In ChangesFiltersEnum
            filter.FillItems([Enum].GetValues(GetType(ChangeOptionsEnum)))
            filter.SelectedItem = filter.DefaultValue
        Next
    End Sub

    ''' <summary>
    ''' Joins the conditions of all active filters with " and "; Union drops duplicate conditions.
    ''' With no active filter the row filter is empty and all rows show. Errors are only logged.
    ''' </summary>
    Public Sub ApplyChangedFilters()
        Try

            If Changes IsNot Nothing Then
                Changes.RowFilter = String.Join(" and ", GetFilterStrings(ChangesFiltersString).Union(GetFilterStrings(ChangesFiltersEnum)))
            End If
        Catch ex As Exception
            LogHandler.LogError(MyBase.GetType(), "Fehler beim Anwenden der Filter")
        End Try
    End Sub
    Private Property FiltersString As List(Of DataViewFilter(Of String)) = New List(Of DataViewFilter(Of String)) From {
        FilterLiegenschaft, FilterObjekt
    }

    ''' <summary>
    ''' Refills the Items filters from the loaded rows and resets them to off; it is called after
    ''' each completed load.
    ''' </summary>
    Private Sub LoadFilters()
        For Each filter As DataViewFilter(Of String) In FiltersString
            LoadFilter(filter, Items)
            filter.SelectedItem = filter.DefaultValue
        Next
    End Sub
    ''' <summary>
    ''' String filters take each value through ToString, so DBNull becomes an empty key; other types
    ''' are converted with CType. Nothing is done if either argument is Nothing.
    ''' </summary>
    Private Sub LoadFilter(Of t)(filter As DataViewFilter(Of t), view As DataView)
        If filter IsNot Nothing AndAlso view IsNot Nothing Then
            Dim rows = From row As DataRow In view.Table

            If GetType(t) Is GetType(String) Then
                filter.FillItems(rows.Select(Function(row) row(filter.DataViewColumn).ToString))
            Else
                filter.FillItems(rows.Select(Function(row) CType(row(filter.DataViewColumn), t)))
            End If

        End If
    End Sub
    Public Sub ApplyFilters()
        ' Items must already be loaded, since its RowFilter is set directly.
        Items.RowFilter = String.Join(" and ", GetFilterStrings(FiltersString))
    End Sub

    Private Function GetFilterStrings(Of t)(filters As IEnumerable(Of DataViewFilter(Of t))) As String()
        ' Filters whose selection equals their default are skipped. For example,
        ' FilterLiegenschaft set to "123456" yields "RKV_ID like '123456%'", while FilterObjekt
        ' left at "alle" yields nothing.
        Return (From filter In filters Where Not EqualityComparer(Of t).Default.Equals(filter.SelectedItem, filter.DefaultValue) Select filter.GetFilterString()).ToArray()
    End Function

#Region "BackgroundWorker Helper"

    Private m_LiegConverter As New LiegConverter
    Private m_ObjConverter As New ObjConverter
    ''' <summary>
    ''' Builds the label "converted text (id)" only for IDs of the exact length, 6 characters for a
    ''' Liegenschaft or 10 for an Objekt. The all-zero ID of either length, and any other length,
    ''' get the "none" text.
    ''' </summary>
    Private Function GetRKVInfo(rkvid As String, rkvtype As RKVIDType) As String
        Select Case rkvtype
            Case RKVIDType.Liegenschaft
                If rkvid.Length = 6 AndAlso rkvid <> "000000" Then
                    Return m_LiegConverter.Convert(rkvid, Nothing, Nothing, Nothing) & $" ({rkvid})"
                Else
                    Return "(Keine Liegenschaft)"
                End If
            Case RKVIDType.Objekt
                If rkvid.Length = 10 AndAlso rkvid <> "000000-000" Then
                    Return m_ObjConverter.Convert(rkvid, Nothing, Nothing, Nothing) & $" ({rkvid})"
                Else
                    Return "(Kein Objekt)"
                End If
        End Select
        Return ""
    End Function

#End Region
    Private m_IsItemsLoading As Boolean
    ''' <summary>
    ''' True while an items load is running; it is set before a task starts and recomputed in the
    ''' completion callback.
    ''' </summary>
    Property IsItemsLoading() As Boolean
        Get
            Return m_IsItemsLoading
        End Get
        Set(ByVal value As Boolean)
            m_IsItemsLoading = value
            OnPropertyChanged("IsItemsLoading")
        End Set
    End Property

    ''' <summary>
    ''' Contains filter and value information
    ''' </summary>
    ''' <typeparam name="t">Filter type, use for better type acces</typeparam>
    Public Class DataViewFilter(Of t)
        Implements INotifyPropertyChanged
#Region "Properties"
        ''' <summary>
        ''' Maps each filter key to its display label. FillItems rebuilds it sorted by label.
        ''' </summary>
        Private _Items As Dictionary(Of t, String) = New Dictionary(Of t, String)
        Property Items As Dictionary(Of t, String)
            Get
                Return _Items
            End Get
            Set(ByVal value As Dictionary(Of t, String))
                _Items = value
                OnPropertyChanged("Items")
            End Set
        End Property


        Private _SelectedItem As t
        Property SelectedItem As t
            Get
                Return _SelectedItem
            End Get
            Set(ByVal value As t)
                _SelectedItem = value
                OnPropertyChanged("SelectedItem")
            End Set
        End Property

        ''' <summary>
        ''' Turns a key into its label; FillItems needs it to be set.
        ''' </summary>
        Property ItemDicValueSelector As Func(Of t, String)
        ''' <summary>
        ''' Maps each raw value to its grouping key; the default keeps the value unchanged.
        ''' </summary>
        Property ItemDicKeySelector As Func(Of t, t) = Function(key As t) key

        ''' <summary>
        ''' A value which marks a disabled filter
        ''' </summary>
        Property DefaultValue As t
        ''' <summary>
        ''' LIKE matches a prefix and EQUALS the whole value, as written by GetFilterString.
        ''' </summary>
        Enum FilterType
            [LIKE]
            EQUALS
        End Enum
        Property FilterCompareType As FilterType

        ''' <summary>
        ''' Gives the name of the DataViewColumn
        ''' </summary>
        ''' <returns></returns>
        Property DataViewColumn As String
#End Region
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The default value doubles as the "off" selection that GetFilterStrings skips.
        ''' </summary>
        Public Sub New(column As String, ByVal filtertype As FilterType, defaultvalue As t)
            DataViewColumn = column
            FilterCompareType = filtertype
            Me.DefaultValue = defaultvalue

        End Sub

        ''' <summary>
        ''' Groups the raw values through ItemDicKeySelector, labels each group and adds the default
        ''' key labelled "(Alle)" unless that key is already present. For example, "123456-001" and
        ''' "123456-002" with a six-character key selector become one entry, "123456".
        ''' </summary>
        Public Sub FillItems(keys As IEnumerable(Of t))
            'get only list of first values getting into the dictionary converter, remove duplicates
            keys = keys.Select(ItemDicKeySelector).Distinct()
            Dim w = keys.ToDictionary(Function(key) key, ItemDicValueSelector)
            w.TryAdd(DefaultValue, "(Alle)")
            ' The dictionary is rebuilt in label order.
            Items = (From pair As KeyValuePair(Of t, String) In w Order By pair.Value).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value)
        End Sub

        Public Function GetFilterString() As String
            Select Case FilterCompareType
                Case FilterType.LIKE
                    ' For example, column RKV_ID with the selection 123456 gives "RKV_ID like
                    ' '123456%'".
                    Return $"{DataViewColumn} like '{SelectedItem}%'"
                Case FilterType.EQUALS
                    ' An integer selection is quoted as well; the accept action gives
                    ' "CHANGE_OPTION = '1'".
                    Return $"{DataViewColumn} = '{SelectedItem}'"
                Case Else
                    Throw New NotImplementedException("Ungültiger Filtertyp")
            End Select
        End Function

#Region "INotifyPropertyChanged"
        ''' <summary>
        '''   Raises the <see cref = "PropertyChanged" /> event.
        ''' </summary>
        ''' <param name = "propertyName">Name of a changed property</param>
        Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when there are no subscribers.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
#End Region
    End Class
End Class

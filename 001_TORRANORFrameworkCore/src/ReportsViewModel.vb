' Drives a report panel for a list of selected elements. The constructor builds the selection
' table, creates the hosted ucReports control and then seeds the selection from m_SelectedElements
' or the current element. Every add or remove goes through UpdateReportControlSQLParameter, which
' turns the selection rows into SQL fragments and user data, writes them into the control's
' SQLParameters and enables report output only while at least one row is selected. Object view and
' edit commands change only the current element; it reaches the selection table only through
' AddSelectionCommand.
Imports System.Data
Imports ISH.PlugInLib
Imports ISH.MVVM
Imports ISH.LocalizationLib
Imports ISH.BLL.Reporting
Imports ISH.BLL.Common
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core.Events

Public Class ReportsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Current element, set by the view and edit commands; it is added to the selection only by
    ''' OnAddSelection.
    ''' </summary>
    Private m_SelectedEntry As PIDXEntry
    ''' <summary>
    ''' Selection list with one row per HID and columns HID, ElementName and PIDXENTRY;
    ''' AddEntryToSelection keeps HIDs unique, and the entry in row 0 decides the view name in
    ''' UpdateReportControlSQLParameter.
    ''' </summary>
    Private m_SelectedEntries As DataTable

    Private m_SelectionListExpanded As Boolean
    ''' <summary>
    ''' Hosted WinForms report control; it stays Nothing if InitReportControl fails, and later
    ''' parameter updates then fail inside their Try and are logged.
    ''' </summary>
    Private m_ReportContent As System.Windows.Forms.Control

    Public ReadOnly Property ReportContent As System.Windows.Forms.Control
        Get
            Return m_ReportContent
        End Get
    End Property

    ''' <summary>
    ''' Aktuell selektiertes Element
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentElement() As PIDXEntry
        Get
            Return m_SelectedEntry
        End Get
    End Property

    ''' <summary>
    ''' Aktuell selektiertes Element
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentElementText() As String
        Get
            If m_SelectedEntry IsNot Nothing Then
                ' Delegates to DataElements.SelectRecursiveNameFromElement with the separator " -
                ' "; without a current element a fixed text is returned.
                Return DataElements.SelectRecursiveNameFromElement(m_ds, m_SelectedEntry.HID, " - ")
            Else
                Return "(keine Auswahl)"
            End If
        End Get
    End Property

    Public ReadOnly Property SelectedEntries As DataView
        Get
            ' Returns the table's DefaultView, so bound grids follow row adds and removes.
            Return m_SelectedEntries.DefaultView
        End Get
    End Property

    Private _SelectedGridEntry As DataRowView
    Public Property SelectedGridEntry As DataRowView
        Get
            Return _SelectedGridEntry
        End Get
        Set(value As DataRowView)
            ' Raises no change notification; OnRemoveSelection reads the value when it runs.
            _SelectedGridEntry = value
        End Set
    End Property

    Public Property SelectionListExpanded As Boolean
        Get
            Return m_SelectionListExpanded
        End Get
        Set(value As Boolean)
            m_SelectionListExpanded = value
            OnPropertyChanged("SelectionListExpanded")
        End Set
    End Property

    ''' <summary>
    ''' Set from outside; setting it does not refresh the report parameters, which read it only on
    ''' the next UpdateReportControlSQLParameter call.
    ''' </summary>
    Private m_SelectedInventurItems As System.Collections.IList
    Public Property SelectedInventurItems As System.Collections.IList
        Get
            Return m_SelectedInventurItems
        End Get
        Set(value As System.Collections.IList)
            m_SelectedInventurItems = value
        End Set
    End Property

    Public Sub New(ByVal container As IUnityContainer, ByVal appsSpace As ApplicationSpace, ds As ISH.XMLStructure.ISHDataSource, ByVal eventAggregator As IEventAggregator)
        MyBase.New(eventAggregator, appsSpace, container, ds)

        ' Typisierung der Spalten und Initialisierung der Data Table
        m_SelectedEntries = New DataTable("SelectedEntries")
        ' These column names are used as strings in AddEntryToSelection, OnRemoveSelection's row
        ' and UpdateReportControlSQLParameter, so renaming one means changing those too.
        m_SelectedEntries.Columns.Add("HID", GetType(String))
        m_SelectedEntries.Columns.Add("ElementName", GetType(String))
        m_SelectedEntries.Columns.Add("PIDXENTRY", GetType(PIDXEntry))

        m_AddSelectionCommand = New DelegateCommand(Of Object)(AddressOf OnAddSelection)
        m_RemoveSelectionCommand = New DelegateCommand(Of Object)(AddressOf OnRemoveSelection)

        ' Must run before OnAddSelection, because adding an entry calls
        ' UpdateReportControlSQLParameter, which casts m_ReportContent to the report control.
        InitReportControl()

        ' Initial Element aus der Liste übernehmen:
        OnAddSelection(Nothing)
        ' With no initial rows the selection list starts expanded.
        If m_SelectedEntries.Rows.Count = 0 Then
            SelectionListExpanded = True
        End If
    End Sub

    ''' <summary>
    ''' Only the object view and edit commands are handled; e.Param must be a
    ''' SingleEntryCommandParameter or DirectCast throws. Only CurrentElementText is notified, and
    ''' the selection table and report parameters stay unchanged.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        ' Eigentliche Auswahl
        If e.Command.Name = "TORRANOR_Object_View" OrElse e.Command.Name = "TORRANOR_Object_Edit" Then
            ' Element setzen
            ' Wenn als Parameter ein SingleEntryCommandParameter übergeben wird, ist das KomplettObj mit dem Eintrag bereits vorhanden
            ' jener muss als Auswahl übernommen werden:

            m_SelectedEntry = DirectCast(e.Param, SingleEntryCommandParameter).PIDXEntry
            OnPropertyChanged("CurrentElementText")
        End If
    End Sub

    ''' <summary>
    ''' Erstellt das Reports-Control
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitReportControl()
        Try
            ' Floor IDs arrive as one comma-separated string; an empty result is replaced by one
            ' fixed key, so the key array always has at least one element.
            Dim _ROOMIDs As String = ObjectKeyProvider.GetFloorIds_FromROOMs_SQLIn()
            Dim _ROOMKeys() As String
            If _ROOMIDs = String.Empty Then
                _ROOMKeys = New String() {"000000-000"}
            Else
                _ROOMKeys = _ROOMIDs.Split(","c)
            End If
            ' The RKV IDs are passed to the control as one unsplit string.
            Dim _RKVKeys As String = ObjectKeyProvider.GetRKVIds_FromCurrentSel_SQLIn("*")

            Dim _ReportsRoot As String = PlugInManager.ReportsPath

            ' Funktionale Einschränkung muss separat gesetzt werden.
            Dim _CallingAppId As String = String.Empty
            Try
                ' Resolves a named string registration; if that throws, the exception is
                ' swallowed, and a missing or empty value falls back to the application space Id.
                _CallingAppId = m_Container.Resolve(Of String)("CallingModule")
            Catch ex As Exception
            End Try
            If _CallingAppId = String.Empty Then
                _CallingAppId = m_AppSpace.Id.ToString
            End If

            ' Report scope key, e.g. "TORRANOR-APP-" followed by the calling module ID.
            Dim RepControl As ucReports = New ISH.BLL.Reporting.ucReports(_ReportsRoot, "TORRANOR-APP-" & _CallingAppId, _ROOMKeys, m_ds.Connection,
                                                                _RKVKeys, PlugInManager.Instance.SecurityProvider.CurrentUser.Name, ISH.BLL.Reporting.ReportWindowStyle.PossibleWorksheets, ISH.BLL.Reporting.EnumReportAusgabe.VORName)

            ' The control starts fully disabled with arrange buttons and selection combos hidden;
            ' ShowReportsEnabledState is False here because the table is still empty during
            ' construction.
            RepControl.SetEnabledStatusAll(False)
            RepControl.HideArrangeButtons()
            RepControl.SelGesEnabled = False
            RepControl.SelObjEnabled = False
            RepControl.SelLiegEnabled = False
            RepControl.SelectionLigObjSelVisible = False
            RepControl.SelectionObjectComboVisible = False
            RepControl.ShowReportsEnabledState = (m_SelectedEntries.Rows.Count > 0)
            m_ReportContent = RepControl

        Catch ex As Exception
            ' Any failure is shown and logged, and m_ReportContent then stays Nothing.
            ISH.LogHandler.ShowError(GetType(ReportsViewModel), "Fehler beim laden des Reportsteuerelements.", ex)
        End Try
    End Sub

    Public ReadOnly Property AddSelectionCommand As DelegateCommand(Of Object)
        Get
            Return m_AddSelectionCommand
        End Get
    End Property
    Public ReadOnly Property RemoveSelectionCommand As DelegateCommand(Of Object)
        Get
            Return m_RemoveSelectionCommand
        End Get
    End Property
    Private m_AddSelectionCommand As DelegateCommand(Of Object)
    Private m_RemoveSelectionCommand As DelegateCommand(Of Object)

    Private Sub OnAddSelection(param As Object)
        ' Several selected elements take precedence over the single current element; each is added
        ' separately, so the report parameters are rebuilt once per added entry.
        If m_SelectedElements IsNot Nothing AndAlso m_SelectedElements.Length > 0 Then
            For Each _PIDXEntry As PIDXEntry In m_SelectedElements
                AddEntryToSelection(_PIDXEntry)
            Next
        Else
            If m_SelectedEntry IsNot Nothing Then
                AddEntryToSelection(m_SelectedEntry)
            End If
        End If
    End Sub

    Private Sub AddEntryToSelection(entry As PIDXEntry)
        ' Duplicate check by HID text through a DataTable filter expression.
        Dim _ExistingSelect() As DataRow = m_SelectedEntries.Select("HID='" & entry.HID.ToString & "'")
        If _ExistingSelect IsNot Nothing AndAlso _ExistingSelect.Length > 0 Then
            ' A duplicate is reported in a message box and not added.
            MsgBox("Das Element " & entry.Name & " befindet sich bereits in der Auswahl.", MsgBoxStyle.Information, "Auswahl hinzufügen...")
        Else
            Dim newRow As DataRow = m_SelectedEntries.NewRow
            newRow.Item("HID") = entry.HID.ToString
            newRow.Item("ElementName") = entry.Name
            newRow.Item("PIDXENTRY") = entry
            m_SelectedEntries.Rows.Add(newRow)
            OnPropertyChanged("SelectedEntries")
            UpdateReportControlSQLParameter()
        End If
    End Sub

    Private Sub OnRemoveSelection(param As Object)
        If SelectedGridEntry IsNot Nothing Then
            ' Removes the row behind the grid's selected DataRowView, then rebuilds the
            ' parameters; without a grid selection nothing happens.
            m_SelectedEntries.Rows.Remove(SelectedGridEntry.Row)
            OnPropertyChanged("SelectedEntries")
            UpdateReportControlSQLParameter()
        End If
    End Sub

    Public Sub UpdateReportControlSQLParameter()

        Try
            With CType(m_ReportContent, ISH.BLL.Reporting.ucReports)
                'Übergeben des aktuellen Filters (bzw. Suchstrings) als SQLParameter
                '----------------------------------
                'Aktuelle HID aus der ContentRecord heraus aufsplitten:
                '-------------------------------------

                Dim strSelectedHid As String = ""
                Dim strRootHids As String = ""
                If m_SelectedEntries.Rows.Count > 0 Then

                    strSelectedHid = "(SELECT HID FROM @schema.PIDX WHERE "
                    strRootHids = "(SELECT HID FROM @schema.PIDX WHERE ("
                    ' Only the first row decides: if its entry is a PIDXViewEntry, both prefixes
                    ' select ORIG_HID from its View_Name instead of HID from PIDX, while the WHERE
                    ' conditions still test HID.
                    If TypeOf m_SelectedEntries.Rows(0).Item("PIDXENTRY") Is PIDXViewEntry Then
                        ' Hier die Schema- oder Datenbanknahme übernehmen:
                        strSelectedHid = strSelectedHid.Replace("PIDX", CType(m_SelectedEntries.Rows(0).Item("PIDXENTRY"), PIDXViewEntry).View_Name).Replace(" HID ", " ORIG_HID ")
                        strRootHids = strRootHids.Replace("PIDX", CType(m_SelectedEntries.Rows(0).Item("PIDXENTRY"), PIDXViewEntry).View_Name).Replace(" HID ", " ORIG_HID ")
                    End If
                    ' For HIDs A-1 and B this builds (SELECT HID FROM @schema.PIDX WHERE
                    ' (HID='A-1' OR LEFT(HID,4)='A-1-') OR (HID='B' OR LEFT(HID,2)='B-') OR , and
                    ' the root list gets only the exact matches HID='A-1' OR HID='B' OR .
                    For Each dr As DataRow In m_SelectedEntries.Rows
                        ' Single quotes are doubled for the SQL literal; the LEFT length is the
                        ' unescaped HID length plus one for the '-', so it matches HIDs that begin
                        ' with this HID followed by '-'.
                        Dim hidValue As String = CStr(dr.Item("HID")).Replace("'", "''")
                        strSelectedHid = strSelectedHid & "(HID='" & hidValue & "' OR LEFT(HID," & Len(dr.Item("HID")) + 1 & ")='" & hidValue & "-') OR "

                        strRootHids = strRootHids & "HID='" & hidValue & "' OR "
                    Next
                    ' Length - 3 removes the trailing "OR " left by the loop; the root list closes
                    ' with two parentheses because its WHERE opened one of its own.
                    strSelectedHid = Data.PrepareSql(strSelectedHid.Substring(0, strSelectedHid.Length - 3) & ")")

                    strRootHids = Data.PrepareSql(strRootHids.Substring(0, strRootHids.Length - 3) & "))")
                Else
                    strSelectedHid = ""
                    strRootHids = ""
                End If

                Dim _HidAssignedString As String = AppSpace.SecurityProvider.IsHidAssignedSQL("PIDX")

                .SQLParameters("@selectedHids") = strSelectedHid
                .SQLParameters("@assignedHidsSec") = _HidAssignedString
                .SQLParameters("@rootHids") = strRootHids
                .SQLParameters("@userid") = CStr(ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                .SQLParameters("@userpnr") = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.PNR

                'Kostenstelle selektieren...
                '   Kostenstellenselektion wird von außen gesetzt in dieser Klasse
                .SQLParameters("@dstnrzk") = ""
                ' With no inventory items the parameter gets the quoted empty literal '' instead
                ' of an empty string.
                If m_SelectedInventurItems IsNot Nothing AndAlso m_SelectedInventurItems.Count > 0 Then
                    .SQLParameters("@selectedInvUID") = GetInventoryUIDListString(m_SelectedInventurItems)
                Else
                    .SQLParameters("@selectedInvUID") = "''"
                End If

                ' Menü aktivieren...:
                .ShowReportsEnabledState = (m_SelectedEntries.Rows.Count > 0)

                ' Both enable flags follow the row count, so removing the last row turns report
                ' output off again.
                .CmdShowReportEnabled = (m_SelectedEntries.Rows.Count > 0)
            End With
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ReportsViewModel), "Fehler beim sammeln der Reportfilterdaten.", ex)
        End Try
    End Sub

    Private Function GetInventoryUIDListString(tItems As System.Collections.IList) As String
        ' Returns a quoted, comma-separated list; items yielding the UIDs a and b'c plus one item
        ' without INVENTORY_UID give 'a','b''c'.
        If tItems Is Nothing OrElse tItems.Count = 0 Then
            GetInventoryUIDListString = "''"
        Else
            Dim _UID_List As New List(Of String)
            For Each _entry As Object In tItems
                Dim _UID As String = ""
                ' DataRowView items are read by column; other items by a public INVENTORY_UID
                ' property through reflection, and items without that property are skipped.
                If TypeOf (_entry) Is DataRowView Then
                    _UID = CType(_entry, DataRowView).Item("INVENTORY_UID").ToString
                Else
                    Dim prop As System.Reflection.PropertyInfo = _entry.GetType.GetProperty("INVENTORY_UID")
                    If prop IsNot Nothing Then
                        _UID = Convert.ToString(prop.GetValue(_entry, Nothing))
                    End If
                End If
                If Not String.IsNullOrEmpty(_UID) Then
                    _UID_List.Add(_UID.Replace("'", "''"))
                End If
            Next
            ' If every item yields an empty UID, the join is empty and the result is '', the same
            ' as for no items.
            GetInventoryUIDListString = "'" & String.Join("','", _UID_List) & "'"
        End If
    End Function
End Class

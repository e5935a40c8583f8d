' Backs a device list view. It loads the devices below an ancestor of the selected tree element
' and keeps only those the security provider reports as assigned. It turns three checkbox tables
' (status, type, department) into a row-filter string that the view reads through ManualFilter.
' Selecting a row resolves its tree entry, and most can-execute checks and actions depend on that
' entry. Accept, deny, test and retire actions open dialogs, write through the data layers, drive
' maintenance requests through application commands, then reload every object tree and force a
' list reload. Reports, an Excel export from a template and an Excel import complete the class;
' export and import rely on two fixed column-layout tables sharing their column order with the
' workbook sheets.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Markup
Imports System.Windows.Shell
Imports System.Xml.Serialization
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports ISH.BLL
Imports ISH.LogHandler
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports OfficeOpenXml
Imports OfficeOpenXml.FormulaParsing.Excel.Functions.RefAndLookup
Imports ISH.PM.Runtime.ClientInterface
Imports ADECommon


Public Class GeraeteListViewModel
    Inherits ViewModelBase


#Region "Private Members"
    ''' <summary>
    ''' Plugin manager passed to the constructor and stored here; OnPruefen and the import read the
    ''' shared PlugInManager.Instance instead of this field.
    ''' </summary>
    Private m_PluginManager As PlugInLib.PlugInManager

    ''' <summary>
    ''' View over the loaded device table. Each reload replaces it as a whole, and the department
    ''' filter list is rebuilt from its underlying table.
    ''' </summary>
    Private m_Geraete As DataView
    ''' <summary>
    ''' Kept in step with m_SelectedGeraetEntry by the SelectedGeraet setter; both are Nothing when
    ''' no row is selected.
    ''' </summary>
    Private m_SelectedGeraet As DataRowView
    ''' <summary>
    ''' Select-in-tree command, fetched from the application space on the first call of
    ''' OnSelectGeraet and reused afterwards.
    ''' </summary>
    Private m_SelectInTreeCommand As UICommand

    ''' <summary>
    ''' Each of the three filter tables has an IsChecked column, and a RowChanged handler on it
    ''' reruns Filter whenever the user toggles a row.
    ''' </summary>
    Private m_FilterStates As DataView
    Private m_Abteilungen As DataView
    Private m_Typen As DataView

    ''' <summary>
    ''' Tree entry of the selected row. The can-execute methods require it, and the accept, deny,
    ''' test and retire actions pass it to the maintenance commands.
    ''' </summary>
    Private m_SelectedGeraetEntry As PIDXEntry
#End Region

#Region "Public Members"
    Public Property FilterStates As DataView
        Get
            Return m_FilterStates
        End Get
        Set(value As DataView)
            m_FilterStates = value
            OnPropertyChanged("FilterStates")
        End Set
    End Property

    Public Property FilterStatesLinq As Object

    Public Property Abteilungen As DataView
        Get
            Return m_Abteilungen
        End Get
        Set(value As DataView)
            m_Abteilungen = value
            OnPropertyChanged("Abteilungen")
        End Set
    End Property

    Public Property Typen As DataView
        Get
            Return m_Typen
        End Get
        Set(value As DataView)
            m_Typen = value
            OnPropertyChanged("Typen")
        End Set
    End Property

    Public Property Geraete As DataView
        Get
            Return m_Geraete
        End Get
        Set(value As DataView)
            m_Geraete = value
            OnPropertyChanged("Geraete")
        End Set
    End Property


    ''' <summary>
    ''' Setting a row looks up its tree entry by the row's HID text, and setting Nothing clears the
    ''' entry. Command states are refreshed before the property change is raised, so bound buttons
    ''' query their can-execute methods against the new entry.
    ''' </summary>
    Public Property SelectedGeraet As DataRowView
        Get
            Return m_SelectedGeraet
        End Get
        Set(value As DataRowView)
            m_SelectedGeraet = value
            If value IsNot Nothing Then
                m_SelectedGeraetEntry = DataElements.SelectElement(m_ds, New HID(value.Item("HID").ToString), "")
            Else
                m_SelectedGeraetEntry = Nothing
            End If
            RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedGeraet")
        End Set
    End Property

    ''' <summary>
    ''' Multi-selection supplied from outside. OnShowReport treats its items as DataRowView and
    ''' falls back to all rows of Geraete when it is Nothing or empty.
    ''' </summary>
    Public Property SelectedGeraete As IList


#End Region

#Region "Sonstiges"

    ''' <summary>
    ''' Builds the status and type filter tables, then registers the commands by name. The
    ''' department table is only created by the first device load.
    ''' </summary>
    Public Sub New(Container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ByVal ds As ISHDataSource, pm As PlugInLib.PlugInManager)
        MyBase.New(eventaggregator, appSpace, Container, ds)


        m_PluginManager = pm

        ' The status and type tables must exist before any filtering runs, because Filter
        ' enumerates m_FilterStates and m_Typen without a Nothing check; only the department table
        ' may still be missing.
        LoadFilterStates()
        LoadFilterTypen()


        'Befehle registrieren
        RegisterCommand(Of Object)("AcceptGeraetCommand", AddressOf OnAcceptGeraet, AddressOf OnCanAcceptGeraet)
        ' Each command is bound by name to an execute method and, where given, a can-execute
        ' method; RaiseCanExecuteChanged re-queries the latter.
        RegisterCommand(Of Object)("DenyGeraetCommand", AddressOf OnDenyGeraet, AddressOf OnCanDenyGeraet)
        RegisterCommand(Of Object)("DeactivateGeraetCommand", AddressOf OnDeactivateGeraet, AddressOf OnCanDeactivateGeraet)
        RegisterCommand(Of Object)("SelectGeraetCommand", AddressOf OnSelectGeraet, AddressOf OnCanSelectGeraet)
        RegisterCommand(Of Object)("CommandPruefen", AddressOf OnPruefen, AddressOf OnCanPruefen)

        ' Its handler is empty; filtering runs through the RowChanged handlers of the checkbox
        ' tables instead.
        RegisterCommand(Of Object)("FilterChangedCommand", AddressOf OnFilterChanged)

        ' For reports the String parameter is the report name that OnShowReport matches in its
        ' Select Case.
        RegisterCommand(Of String)("CommandShowReport", AddressOf OnShowReport, AddressOf OnCanShowReport)
        RegisterCommand(Of Object)("ExcelExportCommand", AddressOf OnExcelExport, AddressOf OnCanExcelExport)
        RegisterCommand(Of String)("ExcelImportCommand", AddressOf OnExcelImport, AddressOf OnCanExcelImport)
    End Sub


    ''' <summary>
    ''' After the edit or view object command runs, the list is re-queried without force, so it only
    ''' reloads when the selected element now lies under a different ancestor than the last loaded
    ''' one.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                QueryGeraete(False)
        End Select
    End Sub

    ''' <summary>
    ''' Forced reload for callers elsewhere in the assembly; it bypasses the ancestor-change check
    ''' in QueryGeraete.
    ''' </summary>
    Friend Sub UpdateGeraete()
        QueryGeraete(True)
    End Sub

#End Region

#Region "Queries"
    ''' <summary>
    ''' Ancestor HID of the last load, compared case-insensitively. It stays empty until the first
    ''' load with a selected element, which keeps the report command disabled until then.
    ''' </summary>
    Private m_LastParentHID As String = String.Empty
    ''' <summary>
    ''' Loads the devices for the ancestor that Parent(2) returns for the selected element. Without
    ''' Force, a reload happens only if that ancestor differs from the previous one; selecting
    ''' another element under the same ancestor changes nothing. Without a selected element nothing
    ''' happens. Errors are logged but not shown, so a failed load leaves the previous list in
    ''' place.
    ''' </summary>
    Private Sub QueryGeraete(Force As Boolean)
        Try

            If m_SelectedElement IsNot Nothing Then
                Dim ParentHID As String = m_SelectedElement.HID.Parent(2).ToString
                If Force OrElse (Not LCase(m_LastParentHID) = LCase(ParentHID)) Then
                    m_LastParentHID = ParentHID
                    'Geräte laden
                    Dim tbl As DataTable = ModuleLayers.WI.DBLayerIGP.SelectGeraeteZumPruefen(m_ds, ParentHID)



                    ' Rows are collected first and removed afterwards, because removing rows from
                    ' the collection while enumerating it would break the enumeration.
                    Dim toRemove As New List(Of DataRow)
                    For Each item As DataRow In tbl.Rows
                        ' Only devices whose HID the security provider reports as assigned to the
                        ' current user stay in the table.
                        If Not m_AppSpace.SecurityProvider.IsHidAssigned(New HID(item.Item("HID").ToString)) Then
                            toRemove.Add(item)
                        End If
                    Next
                    For Each item In toRemove
                        tbl.Rows.Remove(item)
                    Next
                    ' Commits the table so the new view starts without pending row changes.
                    tbl.AcceptChanges()

                    ' The view is replaced first, then the departments are rebuilt from its table,
                    ' then the filter string is recomputed. This way the department choices match
                    ' the loaded rows; the rebuild also drops earlier department checks.
                    Geraete = tbl.DefaultView
                    LoadFilterAbteilungen()
                    Filter()
                    RaiseCanExecuteChanged()
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(Me.[GetType](), "Fehler beim Laden der Geräte.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Intentionally empty; the checkbox tables call Filter through their RowChanged handlers.
    ''' </summary>
    Private Sub OnFilterChanged(param As Object)
    End Sub

    ''' <summary>
    ''' Two fixed device types, both unchecked, so by default the type group adds no condition to
    ''' the filter.
    ''' </summary>
    Private Sub LoadFilterTypen()
        Dim dt As New DataTable
        dt.Columns.Add("TYPE_UID", GetType(Guid))
        dt.Columns.Add("TYPE_NAME", GetType(String))
        dt.Columns.Add("IsChecked", GetType(Boolean)).DefaultValue = False
        dt.Rows.Add(FixedGUIDs.IGP_Internes_Geraet, "Privatgerät", False)
        dt.Rows.Add(FixedGUIDs.IGP_Hausgeraet, "Hausgerät", False)
        dt.AcceptChanges()
        ' The handler is attached only after the rows are added and committed, so building the
        ' table does not call Filter.
        AddHandler dt.RowChanged,
            Sub(sender, e)
                Filter()
            End Sub
        Typen = dt.DefaultView
    End Sub

    ''' <summary>
    ''' Five status rows. Only "Noch nicht überprüft" (100) starts checked, so the first filter
    ''' string after a load shows only devices with GE_FAKE_STATUS 100. The value 500 is not
    ''' compared directly; Filter turns it into a condition on status 300 and a date.
    ''' </summary>
    Private Sub LoadFilterStates()
        Dim dt As New DataTable
        dt.Columns.Add("StatusNum", GetType(Integer))
        dt.Columns.Add("StatusText", GetType(String))
        dt.Columns.Add("IsChecked", GetType(Boolean)).DefaultValue = False

        dt.Rows.Add(100, "Noch nicht überprüft", True)

        dt.Rows.Add(300, "Aktiv", False)

        dt.Rows.Add(200, "Ausgeschieden", False)
        dt.Rows.Add(400, "Darf nicht verwendet werden", False)
        dt.Rows.Add(500, "Prüfung ausstehend", False)


        dt.AcceptChanges()
        ' Attached after the seed rows are committed, for the same reason as in LoadFilterTypen.
        AddHandler dt.RowChanged, AddressOf OnFilterStatesChanged

        FilterStates = dt.DefaultView

    End Sub

    ''' <summary>
    ''' Creates one unchecked row per distinct non-null DSTNRZK of the loaded devices, sorted by
    ''' name. If Geraete is Nothing, the null-conditional comparison yields Nothing, which If treats
    ''' as false; with zero rows the same branch is skipped. In both cases the previous department
    ''' list is kept unchanged.
    ''' </summary>
    Private Sub LoadFilterAbteilungen()
        If Geraete?.Table.Rows.Count > 0 Then
            Dim dt As New DataTable
            dt.Columns.Add("DSTNRZK", GetType(String))
            dt.Columns.Add("IsChecked", GetType(Boolean)).DefaultValue = False

            ' Set of department values already seen. For example, rows with "A", "B", "A" and
            ' DBNull produce two filter rows, A and B.
            Dim m_dic As New HashSet(Of String)
            For Each row As DataRow In Geraete.Table.Rows
                If Not IsDBNull(row.Item("DSTNRZK")) AndAlso Not m_dic.Contains(row.Item("DSTNRZK")) Then
                    m_dic.Add(row.Item("DSTNRZK"))
                    dt.Rows.Add(row.Item("DSTNRZK"), False)
                End If
            Next

            dt.AcceptChanges()
            ' Shares the status table's handler, which only calls Filter.
            AddHandler dt.RowChanged, AddressOf OnFilterStatesChanged

            Abteilungen = dt.DefaultView
            Abteilungen.Sort = "DSTNRZK"
        End If
    End Sub

    ''' <summary>
    ''' Shared RowChanged handler of the status and department tables.
    ''' </summary>
    Private Sub OnFilterStatesChanged(sender As Object, e As DataRowChangeEventArgs)
        Filter()
    End Sub

#End Region

#Region "Filter"

    ''' <summary>
    ''' Builds a DataView row-filter expression. Conditions inside a group are joined by OR, and
    ''' non-empty groups are joined by AND in the order status, type, department. Example: statuses
    ''' 100 and 300 and type Hausgerät checked, no department: " (GE_FAKE_STATUS ='100' OR
    ''' GE_FAKE_STATUS ='300' ) " followed by " AND (TYPE_UID ='&lt;guid&gt;' ) ". With nothing
    ''' checked the result is an empty string. The expression is published through ManualFilter and
    ''' not applied to Geraete here.
    ''' </summary>
    Public Sub Filter()

        Dim my_filter As String = ""


        'FilterStates
        Dim filter_statistics As String = ""
        For Each rowview As DataRowView In m_FilterStates
            If rowview.Item("ischecked") = True Then
                If rowview.Item("StatusNum") = 500 Then
                    ' "Prüfung ausstehend" (500) matches devices with status 300 whose INS_DATEMT
                    ' is at or before the current time. Both sides are compared as text in the
                    ' format produced by ToX14DateNulled.
                    filter_statistics &= "(GE_FAKE_STATUS = '300' AND INS_DATEMT <= '" & FMCommon.ToX14DateNulled(Now) & "') OR "
                Else
                        filter_statistics &= "GE_FAKE_STATUS ='" & rowview.Item("StatusNum") & "' OR "
                End If
            End If
        Next
        ' Every condition ends in " OR " (four characters), which is cut off the last one; a
        ' string of four characters or fewer holds no complete condition.
        If filter_statistics.Length > 4 Then filter_statistics = filter_statistics.Substring(0, filter_statistics.Length - 4)
        ' my_filter is still empty at this point, so the status group always takes the plain
        ' parenthesised form on the next line.
        If filter_statistics <> String.Empty AndAlso my_filter <> String.Empty Then filter_statistics = " AND (" & filter_statistics & " ) "
        If filter_statistics <> String.Empty AndAlso my_filter = String.Empty Then filter_statistics = " (" & filter_statistics & " ) "


        my_filter &= filter_statistics

        Dim filter_typen = ""
        For Each rowview As DataRowView In m_Typen
            If rowview.Item("ischecked") = True Then
                filter_typen &= "TYPE_UID ='" & rowview.Item("TYPE_UID").ToString & "' OR "
            End If
        Next
        ' Same trimming of the trailing " OR " as for the status group.
        If filter_typen.Length > 4 Then filter_typen = filter_typen.Substring(0, filter_typen.Length - 4)
        ' The type group gets a leading AND only if the status group produced a condition.
        If filter_typen <> String.Empty AndAlso my_filter <> String.Empty Then filter_typen = " AND (" & filter_typen & " ) "
        If filter_typen <> String.Empty AndAlso my_filter = String.Empty Then filter_typen = " (" & filter_typen & " ) "

        my_filter &= filter_typen


        'Abteilung
        Dim filter_abteilungen As String = ""
        ' The department table is Nothing until the first load that returned devices, hence the
        ' check.
        If m_Abteilungen IsNot Nothing Then
            For Each rowview As DataRowView In m_Abteilungen
                If rowview.Item("ischecked") = True Then
                    filter_abteilungen &= "DSTNRZK ='" & rowview.Item("DSTNRZK") & "' OR "
                End If
            Next
        End If
        If filter_abteilungen.Length > 4 Then filter_abteilungen = filter_abteilungen.Substring(0, filter_abteilungen.Length - 4)
        ' When neither status nor type is checked, this line does nothing and the department
        ' conditions are appended without brackets; as the only group they need none.
        If filter_abteilungen <> String.Empty AndAlso my_filter <> String.Empty Then filter_abteilungen = " AND (" & filter_abteilungen & " ) "

        my_filter &= filter_abteilungen

        ' Stored and announced so the bound view can apply the new expression.
        m_ManualFilter = my_filter
        OnPropertyChanged("ManualFilter")

    End Sub

    ''' <summary>
    ''' Backing field for ManualFilter. Only Filter writes it, so it is Nothing until the first load
    ''' or checkbox change.
    ''' </summary>
    Private m_ManualFilter As Object
    Public ReadOnly Property ManualFilter As String
        Get
            Return m_ManualFilter
        End Get
    End Property

#End Region


#Region "CommandClose"
    ''' <summary>
    ''' Accepts a device after its first inspection. The tree entry is captured first; if it is
    ''' Nothing, reading its HID throws and the error is shown. After a confirmed dialog the
    ''' inspection record is saved, the device is marked accepted, and a maintenance start is
    ''' requested. The object trees are reloaded even when the dialog is cancelled.
    ''' </summary>
    Private Sub OnAcceptGeraet(param As Object)
        Try
            Dim v_geraet = m_SelectedGeraetEntry
            ' Selects the device in the object tree before the dialog opens.
            OnSelectGeraet(Nothing)

            Dim f As New FEPruef()
            Dim v_hid As String = v_geraet.HID.ToString
            f.DurchgefuehrtAm = Now
            If f.ShowDialog = True Then
                f.InsertUpdateEPruef(m_ds, v_hid)
                GeraetPruefen(True)
                ' The start request gets the inspection date and a due date five years later; a
                ' device inspected in year N is due in year N+5. The list is reloaded right after,
                ' and again below.
                m_AppSpace.GetCommand("WI_Request_Start_MT").Execute(New MTCommandParameter(0, v_geraet, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, f.DurchgefuehrtAm, Nothing, Nothing, f.DurchgefuehrtAm.AddYears(5), False))
                QueryGeraete(True)
            End If

            ' Runs the reload command of every object tree in this application space so the trees
            ' show the changed states. The cast requires each tree's command to be a
            ' DelegateCommand(Of Object).
            For Each tree In UI.ObjectTree.Instances(m_AppSpace).Values
                CType(tree.ViewModel.CommandReloadElements, DelegateCommand(Of Object)).Execute(Nothing)
            Next

            QueryGeraete(True)
        Catch ex As Exception
            LogHandler.ShowError(GetType(GeraeteListViewModel), "Fehler bei der Erstprüfung des Gerätes.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Enabled only for a selected device with status 100 whose TYPE_UID is the internal-device
    ''' type and whose tree entry was resolved. The start command's CanExecute result is discarded;
    ''' its LastError decides, and an empty LastError means the action is allowed.
    ''' </summary>
    Private Function OnCanAcceptGeraet(param As Object) As Boolean


        If SelectedGeraet IsNot Nothing AndAlso SelectedGeraet.Item("GE_FAKE_STATUS") = 100 Then
            If CType(SelectedGeraet.Item("TYPE_UID"), Guid) = FixedGUIDs.IGP_Internes_Geraet Then
                If Not m_SelectedGeraetEntry Is Nothing Then
                    m_AppSpace.GetCommand("WI_Request_Start_MT").CanExecute(New MTCommandParameter(0, m_SelectedGeraetEntry, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, Nothing, Nothing, Nothing, Nothing, False))
                    Return m_AppSpace.GetCommand("WI_Request_Start_MT").LastError = String.Empty
                End If


            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Rejects a device after its first inspection. It only runs for the internal-device type, so
    ''' for other types the enabled command does nothing. Unlike acceptance, no maintenance request
    ''' is started. It reads m_SelectedGeraetEntry after the tree selection, so it depends on that
    ''' entry still being set.
    ''' </summary>
    Private Sub OnDenyGeraet(param As Object)
        Try
            If SelectedGeraet IsNot Nothing Then
                If CType(SelectedGeraet.Item("TYPE_UID"), Guid) = FixedGUIDs.IGP_Internes_Geraet Then

                    OnSelectGeraet(Nothing)
                    Dim f As New FEPruef
                    Dim v_hid As String = m_SelectedGeraetEntry.HID.ToString
                    f.DurchgefuehrtAm = Now
                    If f.ShowDialog = True Then
                        f.InsertUpdateEPruef(m_ds, v_hid)
                        ' Records the rejection, which also asks for a reason and marks the device
                        ' inactive.
                        GeraetPruefen(False)
                    End If

                    For Each tree In UI.ObjectTree.Instances(m_AppSpace).Values
                        CType(tree.ViewModel.CommandReloadElements, DelegateCommand(Of Object)).Execute(Nothing)
                    Next

                    QueryGeraete(True)
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(GeraeteListViewModel), "Fehler beim Ablehnen des Gerätes.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled by status 100 alone; the type and the tree entry are checked only in OnDenyGeraet.
    ''' </summary>
    Private Function OnCanDenyGeraet(param As Object) As Boolean
        If SelectedGeraet IsNot Nothing AndAlso SelectedGeraet.Item("GE_FAKE_STATUS") = 100 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Repeat inspection of an active device. The dialog is prefilled from the newest existing
    ''' record: its inspector number, or the free inspector text when that number is blank. Without
    ''' any record, the current user's PNR is used. On confirm the record is saved and open
    ''' maintenance is closed, with the inspection date passed twice and the date five years later
    ''' passed twice.
    ''' </summary>
    Private Sub OnPruefen(param As Object)
        Try
            Dim f As New FEPruef
            Dim v_hid As String = m_SelectedGeraetEntry.HID.ToString
            Dim DtEPruef As DataTable
            DtEPruef = ModuleLayers.WI.DBlayerGEPruef.SelectEPruef(m_ds, v_hid)
            If DtEPruef IsNot Nothing AndAlso DtEPruef.Rows.Count > 0 Then
                Dim DRows() As DataRow
                ' An empty filter returns all rows, ordered by PRUEF_DAT descending, so DRows(0)
                ' is the newest inspection.
                DRows = DtEPruef.Select("", "PRUEF_DAT DESC")
                f.PNR = DRows(0).Item("PRUEFER").ToString
                If f.PNR = String.Empty Then
                    f.PrueferText = DRows(0).Item("PRUEFER_TEXT").ToString
                End If

            Else
                f.PNR = PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.PNR
            End If
            f.DurchgefuehrtAm = Now
            If f.ShowDialog = True Then
                f.InsertUpdateEPruef(m_ds, v_hid)
                ' Close request with the inspection date and the five-year follow-up date, each
                ' passed in two positions; the list is reloaded afterwards.
                m_AppSpace.GetCommand("WI_Request_Close_MT").Execute(New MTCommandParameter(0, m_SelectedGeraetEntry, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, f.DurchgefuehrtAm, f.DurchgefuehrtAm, f.DurchgefuehrtAm.AddYears(5), f.DurchgefuehrtAm.AddYears(5), False))
                QueryGeraete(True)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(GeraeteListViewModel), "Fehler beim Prüfen des Gerätes.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled for status 300 (Aktiv) with a resolved tree entry. As with acceptance, the close
    ''' command's LastError decides, not its CanExecute result.
    ''' </summary>
    Private Function OnCanPruefen(param As Object)
        If SelectedGeraet IsNot Nothing AndAlso SelectedGeraet.Item("GE_FAKE_STATUS") = 300 Then
            If Not m_SelectedGeraetEntry Is Nothing Then
                m_AppSpace.GetCommand("WI_Request_Close_MT").CanExecute(New MTCommandParameter(0, m_SelectedGeraetEntry, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, Nothing, Nothing, Nothing, Nothing, False))
                Return m_AppSpace.GetCommand("WI_Request_Close_MT").LastError = String.Empty
            End If

        End If

        Return False

    End Function

    ''' <summary>
    ''' Retires an active device. The HID is read before the tree selection changes, and the
    ''' retirement date defaults to now. On confirm, open maintenance is aborted first, then the
    ''' device is retired with the chosen date and the user UID. The trees and the list are reloaded
    ''' afterwards. Cancelling leaves everything unchanged.
    ''' </summary>
    Private Sub OnDeactivateGeraet(param As Object)

        If Me.SelectedGeraet IsNot Nothing Then

            Dim geraethid = SelectedGeraet.Item("HID")

            OnSelectGeraet(Nothing)
            ' The dialog hosts an Ausscheidedatum part. Its view model is resolved from the
            ' container and read back after the dialog closes to get the chosen date.
            Dim f As FDialog = FDialog.CreateDialog(Of Ausscheidedatum)("Gerät ausscheiden...", m_Container)
            CType(f.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of AusscheideDatumViewModel)
            f.SizeToContent = SizeToContent.WidthAndHeight
            Dim vm As AusscheideDatumViewModel = CType(f.UIPart, IUIPart).ViewModel

            vm.DateNextLast = Now

            If f.ShowDialog Then

                ' The abort request uses m_SelectedGeraetEntry as it is when the dialog is
                ' confirmed.
                m_AppSpace.GetCommand("WI_Request_Abort_MT").Execute(New MTCommandParameter(0, m_SelectedGeraetEntry, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, Nothing, Nothing, Nothing, Nothing, False))
                ModuleLayers.WI.DBLayerIGP.GeraetAusscheiden(m_ds, m_AppSpace.InfrastructureContainer, geraethid, vm.DateNextLast, m_AppSpace.SecurityProvider.UID)

                For Each tree In UI.ObjectTree.Instances(m_AppSpace).Values
                    CType(tree.ViewModel.CommandReloadElements, DelegateCommand(Of Object)).Execute(Nothing)
                Next
                QueryGeraete(True)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Enabled for status 300 with a resolved tree entry, using the abort command's LastError.
    ''' </summary>
    Private Function OnCanDeactivateGeraet(param As Object) As Boolean
        If SelectedGeraet IsNot Nothing AndAlso SelectedGeraet.Item("GE_FAKE_STATUS") = 300 Then
            If Not m_SelectedGeraetEntry Is Nothing Then
                m_AppSpace.GetCommand("WI_Request_Abort_MT").CanExecute(New MTCommandParameter(0, m_SelectedGeraetEntry, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, Nothing, Nothing, Nothing, Nothing, False))
                Return m_AppSpace.GetCommand("WI_Request_Abort_MT").LastError = String.Empty
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks the tree entry up again from the row's HID instead of using m_SelectedGeraetEntry. It
    ''' then executes the select-in-tree command with the HID text, the GUID and the entry. Without
    ''' a selected row nothing happens; the parameter is ignored.
    ''' </summary>
    Private Sub OnSelectGeraet(param As Object)
        If SelectedGeraet IsNot Nothing Then
            Dim e As PIDXEntry = DataElements.SelectElement(m_ds, New HID(SelectedGeraet.Item("HID")), "")
            Dim sp As New SingleEntryCommandParameter(e.HID.ToString, e.GUID, e)

            ' Fetched once from the application space and cached in the field.
            If m_SelectInTreeCommand Is Nothing Then m_SelectInTreeCommand = MyBase.AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
            m_SelectInTreeCommand.Execute(sp)
        End If
    End Sub


    ''' <summary>
    ''' Always enabled; without a selection OnSelectGeraet simply returns.
    ''' </summary>
    Private Function OnCanSelectGeraet(param As Object) As Boolean
        Return True
    End Function

#Region "Report"
    ''' <summary>
    ''' param is the report name. Only the two list reports and the blank test sheet get extra SQL
    ''' parameters; any other name runs with an empty parameter collection.
    ''' </summary>
    Private Sub OnShowReport(param As String)
        Try


            Dim params As New NameValueCollection

            Select Case param

                Case "Geräteliste", "Geräteliste detailliert"

                    ' Example: with m_LastParentHID "AB.CD" (5 characters) the subquery reads
                    ' HID='AB.CD' OR LEFT(HID,5)='AB.CD'. This selects the node itself and every
                    ' row whose HID starts with it. Single quotes are doubled so the value stays
                    ' inside the SQL literal.
                    params.Add("@selectedHids", "(SELECT HID FROM ISH_TORRANOR.PIDX WHERE (HID='" & m_LastParentHID.Replace("'", "''") & "' OR LEFT(HID," & Len(m_LastParentHID) & ")='" & m_LastParentHID.Replace("'", "''") & "'))")

                    Dim sAbteilungen = ""
                    If m_Abteilungen IsNot Nothing Then
                        For Each rowview As DataRowView In m_Abteilungen
                            If rowview.Item("ischecked") = True Then
                                ' Each checked department is wrapped in quotes with inner quotes
                                ' doubled and followed by a comma.
                                sAbteilungen &= "'" & rowview.Item("DSTNRZK").ToString.Replace("'", "''") & "',"
                            End If
                        Next
                    End If
                    ' Removes the trailing comma, e.g. 'A','B', becomes 'A','B'.
                    sAbteilungen = sAbteilungen.TrimEnd(",")

                    If sAbteilungen <> String.Empty Then
                        ' With no department checked the parameter is passed as an empty string;
                        ' otherwise it carries a complete AND condition on pers.DSTNRZK.
                        sAbteilungen = " AND pers.DSTNRZK in (" & sAbteilungen & ")"
                    End If

                    params.Add("@dstnrzk", sAbteilungen)

                Case "PruefzettelElektrisch leer"
                    Dim hids As String = ""
                    ' The multi-selection takes precedence; without one, every row of the Geraete
                    ' view is used.
                    If SelectedGeraete IsNot Nothing AndAlso SelectedGeraete.Count > 0 Then
                        For Each rowview As DataRowView In SelectedGeraete
                            hids &= "'" & rowview.Item("HID").ToString.Replace("'", "''") & "',"
                        Next
                    Else
                        For Each rowview As DataRowView In Geraete
                            hids &= "'" & rowview.Item("HID").ToString.Replace("'", "''") & "',"
                        Next
                    End If

                    hids = hids.TrimEnd(",")

                    ' A single empty literal is passed instead of nothing, so the parameter is
                    ' never an empty list.
                    If hids = String.Empty Then
                        hids = "''"
                    End If
                    params.Add("@rootHids", hids)

            End Select

            Reports.RunReport("IGP", "Berichte Interne Geräteverwaltung", param, params, m_Container)

        Catch ex As Exception
            LogHandler.ShowError(GetType(GeraeteListViewModel), "Fehler beim Öffnen des Berichts.", ex)
        End Try



    End Sub

    ''' <summary>
    ''' Enabled once a device list has been loaded, since the list reports need m_LastParentHID.
    ''' </summary>
    Private Function OnCanShowReport(param As String) As Boolean
        Return m_LastParentHID <> String.Empty
    End Function
#End Region

#Region "Excel Export"
    ''' <summary>
    ''' Exports the devices and inspections of the selected element into a copy of the template
    ''' workbook and opens it. Query rows are copied by column name into the fixed-layout tables,
    ''' and those tables are written to both sheets from cell A3. A missing template gives a warning
    ''' and no file.
    ''' </summary>
    Private Sub OnExcelExport(param As Object)
        Try
            If m_SelectedElement IsNot Nothing Then
                Dim sfd As New SaveFileDialog
                sfd.Filter = "Excel|*.xlsx"
                Dim dn = MyBase.ElementSelection.SelectedElement.Name
                ' Characters that are invalid in file names are replaced by "_", so the element name
                ' can be part of the proposed file name.
                For Each c In Path.GetInvalidFileNameChars
                    ' Each character that is invalid in a file name is replaced, e.g. "Halle/1"
                    ' becomes "Halle_1".
                    If dn.Contains(c) Then
                        dn = dn.Replace(c, "_")
                    End If
                Next


                ' Example: element "Halle 1" exported at some moment gives "MGD_Export_Halle
                ' 1_<yyyyMMddHHmmss>.xlsx".
                sfd.FileName = String.Format("MGD_Export_{0}_{1}.xlsx", dn, Date.Now.ToString("yyyyMMddHHmmss"))

                If sfd.ShowDialog = DialogResult.OK Then

                    ' Empty tables with the fixed column layout. The column order of these tables,
                    ' not of the query result, decides the sheet columns, and the import reads
                    ' them back by the same order.
                    Dim stammdaten As DataTable = GetStammdatenTable()
                    Dim pruefungen As DataTable = GetPruefdatenTable()

                    Dim excelvorlage = IO.Path.Combine(PlugInLib.PlugInManager.AppDataPath, "Templates\MGD_Pruefdaten_Vorlage.xltx")
                    If IO.File.Exists(excelvorlage) Then


                        Dim selHid As HID = m_SelectedElement.HID

                        ' Collects any conversion messages that UpdateRow reports during the
                        ' export.
                        Dim Lookuptable As New Dictionary(Of Integer, List(Of String))
                        Dim ds As DataSet = ModuleLayers.WI.DBLayerMGD.SelectMGDExportTables(m_ds, selHid.ToString)
                        If ds.Tables.Contains("Stammdaten") Then
                            For Each Row As DataRow In ds.Tables("Stammdaten").Rows
                                Dim dRow As DataRow = stammdaten.NewRow

                                ' Copies the columns present in both rows by name. Boolean source
                                ' values become "Ja" or "Nein" because the target columns are
                                ' text.
                                UpdateRow(Row, dRow, Lookuptable)

                                stammdaten.Rows.Add(dRow)
                            Next
                        End If

                        If ds.Tables.Contains("Pruefdaten") Then


                            Dim df = ds.Tables("Pruefdaten")

                            ' The numeric code column is renamed and a new text column is added
                            ' under the original name. UpdateRow then copies the readable name
                            ' instead of the number into the sheet.
                            If df.Columns.Contains("PRUEF_ART") Then
                                df.Columns("PRUEF_ART").ColumnName = "PRUEF_ART_NUM"
                                df.Columns.Add("PRUEF_ART")
                            End If

                            If df.Columns.Contains("PRUEF_GRUND") Then
                                df.Columns("PRUEF_GRUND").ColumnName = "PRUEF_GRUND_NUM"
                                df.Columns.Add("PRUEF_GRUND")
                            End If

                            Dim pnr_namecon As New PNRNameConverter

                            For Each Row As DataRow In df.Rows
                                ' Enum.GetName gives the member name for the stored number; a
                                ' number with no member yields Nothing.
                                Row.Item("PRUEF_ART") = [Enum].GetName(GetType(ModuleLayers.WI.GePruefArt), Row.Item("PRUEF_ART_NUM"))
                                Row.Item("PRUEF_GRUND") = [Enum].GetName(GetType(ModuleLayers.WI.GePruefGrund), Row.Item("PRUEF_GRUND_NUM"))
                                If Not IsDBNull(Row.Item("PRUEFER_TEXT")) Then
                                    ' Replaces the stored inspector text with the converter's
                                    ' result unless that result is empty.
                                    Dim name = pnr_namecon.Convert(Row.Item("PRUEFER_TEXT"), GetType(String), Nothing, Nothing)
                                    If name <> String.Empty Then
                                        Row.Item("PRUEFER_TEXT") = name
                                    End If
                                End If

                                Dim dRow As DataRow = pruefungen.NewRow

                                UpdateRow(Row, dRow, Lookuptable)

                                pruefungen.Rows.Add(dRow)
                            Next
                        End If


                        stammdaten.AcceptChanges()
                        pruefungen.AcceptChanges()


                        ' Opens a package for the target file based on the template. Rows are
                        ' written from A3 without headers, so the template supplies the header
                        ' rows above; the import likewise starts reading at row 3.
                        Using xlPackage As New ExcelPackage(New FileInfo(sfd.FileName), New FileInfo(excelvorlage))


                            Dim Worksheet As ExcelWorksheet = xlPackage.Workbook.Worksheets("Stammdaten")
                            Worksheet = xlPackage.Workbook.Worksheets("Stammdaten")
                            Worksheet.Cells("A3").LoadFromDataTable(stammdaten, False)

                            Worksheet = xlPackage.Workbook.Worksheets("Prüfungen")
                            Worksheet.Cells("A3").LoadFromDataTable(pruefungen, False)

                            ' Saves the workbook, after which it is opened with the program
                            ' associated with .xlsx.
                            xlPackage.Save()
                        End Using


                        Process.Start(sfd.FileName)
                    Else
                        LogHandler.ShowWarn(GetType(MGDMainViewModel),
                                              "Die Vorlagedatei ""MGD_Pruefdaten_Vorlage.xltx"" ist nicht vorhanden.", Nothing)
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MGDMainViewModel),
                                         "Fehler beim Exportieren.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Export depends on the IGP_Export right of the current user.
    ''' </summary>
    Private Function OnCanExcelExport(param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.IGP_Export)
    End Function

#End Region

    ''' <summary>
    ''' Imports devices and inspections from a workbook in the export layout, only into a node whose
    ''' HID ends with "HAUS" in any case. Each Stammdaten row is handled on its own. Problems are
    ''' collected per sheet and Excel row instead of aborting, and at the end either an error window
    ''' or a success message is shown.
    ''' </summary>
    Private Sub OnExcelImport(param As Object)
        Try
            If m_SelectedElement IsNot Nothing Then
                Dim selHid As String = m_SelectedElement.HID.ToString


                If selHid.ToUpper.EndsWith("HAUS") Then

                    Dim ofd As New OpenFileDialog()
                    ofd.Filter = "Excel|*.xlsx"


                    If ofd.ShowDialog() = DialogResult.OK Then

                        Dim stamm_table As DataTable = GetStammdatenTable()
                        Dim pruef_table As DataTable = GetPruefdatenTable()

                        Using package As New ExcelPackage(New FileInfo(ofd.FileName))
                            ' Both sheets are read from row 3, where the export starts writing.
                            ' Sheet column n goes into table column n-1, so the workbook must keep
                            ' the export column order.
                            ExcelSheetToTable(package, "Stammdaten", stamm_table, 3)
                            ExcelSheetToTable(package, "Prüfungen", pruef_table, 3)
                        End Using

                        Dim lookuptabel_err_stamm As New Dictionary(Of Integer, List(Of String))
                        Dim lookuptabel_err_pruef As New Dictionary(Of Integer, List(Of String))
                        Dim defaultitemcache As New Dictionary(Of String, String)
                        Dim itemcache As New Dictionary(Of String, String)
                        'Standortcache da bei änderung ausgefragt werden muss ob gewechselt weden darf.
                        Dim standortcache As New Dictionary(Of String, String)
                        ' Object IDs are cached per property ID and object name, since the lookup
                        ' depends on both.
                        Dim objektcache As New Dictionary(Of Tuple(Of String, String), String)
                        ' Set to True once the user agrees to import despite a property mismatch,
                        ' and stays True for the remaining rows. After a No, the next mismatching
                        ' row asks again.
                        Dim standortabfragen As Boolean = False

                        For Each StammRow As DataRow In stamm_table.Rows

                            ' A barcode is required; rows without one get "Keine Geräte ID
                            ' angegeben".
                            If Not IsDBNull(StammRow.Item("GE_BARCODE")) AndAlso StammRow.Item("GE_BARCODE").ToString <> String.Empty Then

                                Dim DefaultElementID As Object = StammRow.Item("GE_BARCODE")

                                Dim p_carriesRKV As Boolean = False
                                ' If a device with this barcode exists under the import node, it
                                ' is updated; otherwise a new one is created further down.
                                Dim existingID = ModuleLayers.WI.DBLayerIGP.ExistsItemByBarcode(m_ds, DefaultElementID, selHid)
                                If Not existingID = String.Empty Then p_carriesRKV = True
                                ' MGD_TYPE must not be null, but its text does not choose the
                                ' type; the type is fixed to the house-device type below.
                                If Not IsDBNull(StammRow.Item("MGD_TYPE")) Then

                                    Dim elart As String = StammRow.Item("MGD_TYPE").ToString

                                    'Hardcodierte IGP Hausgeräteart
                                    Dim m_elTypeUID As Guid = FixedGUIDs.IGP_Hausgeraet

                                    ' If that type is not registered in the application space, the
                                    ' row gets "Elementvorlage nicht vorhanden".
                                    If m_AppSpace.ObjectTypes.ContainsKey(m_elTypeUID) Then

                                        Dim m_elType = m_AppSpace.ObjectTypes(m_elTypeUID)


                                        Dim m_targetContainer As PIDXEntry
                                        Dim m_targetRow As DataRow


                                        'Standort ermitteln...

                                        Dim SL_Liegenschaft = StammRow.Item("Liegenschaft").ToString
                                        Dim SL_Objekt = StammRow.Item("Objekt").ToString
                                        Dim SL_RoomNum = StammRow.Item("Raum").ToString
                                        Dim SL_STDORT_LIEG_ID As String = String.Empty
                                        Dim SL_STDORT_OBJ_ID As String = String.Empty
                                        Dim SL_STDORT_TRSNR_ID As String = String.Empty
                                        ' Room ID of the import node; it is the fallback property
                                        ' and the reference for the mismatch check.
                                        Dim existingroomID = DataElements.SelectRKVIDByHID(m_ds, m_SelectedElement.HID, True, "")

                                        'Liegenschaft
                                        If SL_Liegenschaft.Trim = String.Empty Then
                                            ' A blank property falls back to the node's own room
                                            ' ID, which then counts as a match.
                                            SL_STDORT_LIEG_ID = existingroomID
                                        Else
                                            If Not standortcache.ContainsKey(SL_Liegenschaft) Then
                                                standortcache.Add(SL_Liegenschaft, FMLiegenschaftsLayer.GetLiegIDByName(m_ds, SL_Liegenschaft))
                                            End If
                                            SL_STDORT_LIEG_ID = standortcache(SL_Liegenschaft)
                                        End If

                                        'Objekt
                                        If Not SL_STDORT_LIEG_ID = String.Empty Then
                                            ' IDs are compared case-insensitively; the question
                                            ' only comes up while no earlier row was accepted.
                                            If standortabfragen = False AndAlso Not SL_STDORT_LIEG_ID.ToLower = existingroomID.ToLower Then
                                                If MsgBox("Achtung die angegebene Liegenschaft stimmt nicht mit der Liegenschaft des Importknotens überein. Wollen Sie die Daten dennoch importieren?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Import...") = MsgBoxResult.Yes Then
                                                    standortabfragen = True
                                                End If

                                            End If

                                            ' Continues when the property matches or a mismatch
                                            ' was accepted; otherwise the row gets "Die
                                            ' Liegenschaft stimmt nicht überein".
                                            If SL_STDORT_LIEG_ID.ToLower = existingroomID.ToLower OrElse standortabfragen = True Then
                                                If SL_Objekt.Trim = String.Empty Then
                                                    ' A blank object ends the row without an error entry
                                                    ' and without importing its inspections. For
                                                    ' example, a row with blank property and blank
                                                    ' object, under a node with a room ID, ends here.
                                                    Continue For
                                                Else
                                                    Dim objektKey = Tuple.Create(SL_STDORT_LIEG_ID, SL_Objekt)
                                                    If Not objektcache.ContainsKey(objektKey) Then
                                                        objektcache.Add(objektKey, FMObjektLayer.GetObjIDByName(m_ds, SL_Objekt, SL_STDORT_LIEG_ID))
                                                    End If
                                                    SL_STDORT_OBJ_ID = objektcache(objektKey)
                                                End If

                                                If Not SL_STDORT_OBJ_ID = String.Empty Then
                                                    If SL_RoomNum.Trim = String.Empty Then
                                                        ' A blank room likewise ends the row without an
                                                        ' error entry.
                                                        Continue For
                                                    Else
                                                        ' Looks up the room by its door sign number within
                                                        ' the key "<property ID>-<object ID>". An empty
                                                        ' result means no room, and the text
                                                        ' "TUERSNR_not_unique" signals several matches.
                                                        SL_STDORT_TRSNR_ID = FMRKVLayer.GetRoomRkvIDByTuerSNR(m_ds, SL_RoomNum, SL_STDORT_LIEG_ID & "-" & SL_STDORT_OBJ_ID)
                                                        If SL_STDORT_TRSNR_ID = String.Empty Then

                                                            If Not lookuptabel_err_stamm.ContainsKey(StammRow.Item("ExcelRow")) Then lookuptabel_err_stamm.Add(StammRow.Item("ExcelRow"), New List(Of String))
                                                            lookuptabel_err_stamm(StammRow.Item("ExcelRow")).Add("Kein Raum gefunden")

                                                            Continue For
                                                        ElseIf SL_STDORT_TRSNR_ID = "TUERSNR_not_unique" Then
                                                            If Not lookuptabel_err_stamm.ContainsKey(StammRow.Item("ExcelRow")) Then lookuptabel_err_stamm.Add(StammRow.Item("ExcelRow"), New List(Of String))
                                                            lookuptabel_err_stamm(StammRow.Item("ExcelRow")).Add("Türschildnummer ist nicht eindeutig")
                                                            Continue For
                                                        End If
                                                    End If
                                                Else
                                                    If Not lookuptabel_err_stamm.ContainsKey(StammRow.Item("ExcelRow")) Then lookuptabel_err_stamm.Add(StammRow.Item("ExcelRow"), New List(Of String))
                                                    lookuptabel_err_stamm(StammRow.Item("ExcelRow")).Add("Das Objekt wurde nicht gefunden")

                                                    Continue For
                                                End If
                                            Else

                                                If Not lookuptabel_err_stamm.ContainsKey(StammRow.Item("ExcelRow")) Then lookuptabel_err_stamm.Add(StammRow.Item("ExcelRow"), New List(Of String))
                                                lookuptabel_err_stamm(StammRow.Item("ExcelRow")).Add("Die Liegenschaft stimmt nicht überein")

                                                Continue For
                                            End If
                                        End If

                                        ' A new device gets the node's HID combined with a fresh
                                        ' GUID whose hyphens are replaced by underscores. It is
                                        ' inserted with ELART_BENUTZER_TEXT and the type's table
                                        ' name.
                                        If p_carriesRKV = False Then
                                            existingID = HID.Combine(selHid, Guid.NewGuid.ToString.Replace("-", "_"))
                                            DataElements.InsertElement(m_ds, existingID, m_elTypeUID, StammRow.Item("ELART_BENUTZER_TEXT").ToString, m_elType.TableName, m_AppSpace.SecurityProvider.UID)

                                        End If
                                        ' Loads the entry and its full data row so the sheet
                                        ' values can be written into it.
                                        m_targetContainer = DataElements.SelectElement(m_ds, New HID(existingID), "")
                                        m_targetRow = DataElements.SelectFullElement(m_ds, m_targetContainer)

                                        ' The exclusion keeps the HID column unchanged. Because
                                        ' UpdateRow tests with a substring, "hid;" also excludes a
                                        ' column named ID.
                                        UpdateRow(StammRow, m_targetRow, lookuptabel_err_stamm, "hid;")
                                        Dim DtGePruef As DataTable = ModuleLayers.WI.DBlayerGEPruef.SelectGeElData(m_ds, m_targetRow.Item("UID"))
                                        Dim DrGePruef As DataRow
                                        ' Uses the device's existing detail row if there is one,
                                        ' otherwise a new row of the same table.
                                        If DtGePruef.Rows.Count > 0 Then
                                            DrGePruef = DtGePruef.Rows(0)
                                        Else
                                            DrGePruef = DtGePruef.NewRow
                                        End If
                                        UpdateRow(StammRow, DrGePruef, lookuptabel_err_stamm, "hid;")

                                        ' Saving happens only if this Excel row has no error. An
                                        ' error from either UpdateRow call blocks the device's
                                        ' save, its location change and all its inspections.
                                        If Not lookuptabel_err_stamm.ContainsKey(StammRow.Item("ExcelRow")) Then

                                            DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, m_targetRow.Table, False, m_AppSpace.SecurityProvider.UID)

                                            'Standort ändern...
                                            If Not SL_STDORT_TRSNR_ID = String.Empty Then
                                                ' Existing location assignments are deleted before
                                                ' the new one is inserted, so the device keeps
                                                ' exactly the imported room.
                                                DataElements.DeleteAssigns(m_ds, FixedGUIDs.IGP_PIDX_ASSIGN_TYPE_Standort, existingID, DataElements.Side.Left, m_AppSpace.SecurityProvider.UID)
                                                DataElements.InsertAssign(m_AppSpace.SecurityProvider.UID, m_ds, FixedGUIDs.IGP_PIDX_ASSIGN_TYPE_Standort, existingID, SL_STDORT_TRSNR_ID, Nothing, Nothing)
                                            End If

                                            If Not DrGePruef Is Nothing Then
                                                ModuleLayers.WI.DBlayerGEPruef.InsertUpdateGePruefElData(m_ds, DrGePruef, m_targetRow.Item("UID"), True, True)
                                            End If

                                            ' Inspections belong to the device by barcode; quotes
                                            ' are doubled so the value stays inside the Select
                                            ' expression.
                                            For Each PruefRow As DataRow In pruef_table.Select("GE_BARCODE = '" & StammRow.Item("GE_BARCODE").ToString.Replace("'", "''") & "'")
                                                'Hier Prüfung updaten

                                                Dim FehlerString As String = PruefRow.Item("PRUEF_DAT").ToString
                                                Dim PrueftDatum As Date? = Nothing
                                                Dim PrueftDatumInvalid As Boolean = False
                                                ' A 14-character value goes through FromX14Date. A
                                                ' value shaped like "##.##.####" goes through
                                                ' Date.TryParse in the current culture. Anything
                                                ' else is invalid, e.g. "1.2.2020" does not fit the
                                                ' pattern.
                                                If FehlerString.Length = 14 Then
                                                    Try
                                                        PrueftDatum = FMCommon.FromX14Date(FehlerString)
                                                    Catch ex As Exception
                                                        PrueftDatumInvalid = True
                                                    End Try
                                                ElseIf FehlerString Like "##.##.####" Then
                                                    Try
                                                        Dim PrueftDatum_2 As Date
                                                        If Date.TryParse(FehlerString, PrueftDatum_2) Then
                                                            PrueftDatum = PrueftDatum_2
                                                        Else
                                                            PrueftDatumInvalid = True
                                                        End If

                                                    Catch ex As Exception
                                                        PrueftDatumInvalid = True
                                                    End Try
                                                Else
                                                    PrueftDatumInvalid = True
                                                End If
                                                If PrueftDatumInvalid = True Then
                                                    If Not lookuptabel_err_pruef.ContainsKey(PruefRow.Item("ExcelRow")) Then lookuptabel_err_pruef.Add(PruefRow.Item("ExcelRow"), New List(Of String))
                                                    lookuptabel_err_pruef(PruefRow.Item("ExcelRow")).Add($"Der Wert '{FehlerString}' kann nicht in ein Datum umgewandelt werden.")
                                                Else
                                                    ' An inspection on the same calendar day as an
                                                    ' existing record of the device is reported and not
                                                    ' inserted.
                                                    Dim dtEPruef As DataTable = ModuleLayers.WI.DBlayerGEPruef.SelectEPruef(m_ds, existingID)
                                                    For Each DrEPruef As DataRow In dtEPruef.Rows
                                                        If PrueftDatum.Value.Date = CDate(DrEPruef.Item("PRUEF_DAT")).Date Then
                                                            If Not lookuptabel_err_pruef.ContainsKey(PruefRow.Item("ExcelRow")) Then lookuptabel_err_pruef.Add(PruefRow.Item("ExcelRow"), New List(Of String))
                                                            lookuptabel_err_pruef(PruefRow.Item("ExcelRow")).Add("Auf dem Gerät existiert bereits eine Prüfung mit dem angegebenen Datum.")
                                                            Exit For
                                                        End If
                                                    Next
                                                End If

                                                Dim prüfart As ModuleLayers.WI.GePruefArt
                                                Dim PruefArtString As String = PruefRow.Item("PRUEF_ART").ToString

                                                ' Compared case-insensitively; any other value is
                                                ' reported and prüfart keeps its default.
                                                Select Case PruefArtString.ToLower
                                                    Case "Elektrisch".ToLower
                                                        prüfart = ModuleLayers.WI.GePruefArt.Elektrisch
                                                    Case "Mechanisch".ToLower
                                                        prüfart = ModuleLayers.WI.GePruefArt.Mechanisch
                                                    Case Else
                                                        If Not lookuptabel_err_pruef.ContainsKey(PruefRow.Item("ExcelRow")) Then lookuptabel_err_pruef.Add(PruefRow.Item("ExcelRow"), New List(Of String))
                                                        lookuptabel_err_pruef(PruefRow.Item("ExcelRow")).Add($"Der Wert '{PruefArtString}' ist keine gültige Prüfart.")
                                                End Select

                                                Dim prüfgrund As ModuleLayers.WI.GePruefGrund
                                                Dim PruefGrundString = PruefRow.Item("PRUEF_GRUND").ToString

                                                ' "ü" is replaced by "ue" first, so
                                                ' "Eingangsprüfung" and "Eingangspruefung" both
                                                ' match.
                                                Select Case PruefGrundString.ToLower.Replace("ü", "ue")
                                                    Case "Eingangspruefung".ToLower
                                                        prüfgrund = ModuleLayers.WI.GePruefGrund.Eingangspruefung
                                                    Case "Instandsetzung".ToLower
                                                        prüfgrund = ModuleLayers.WI.GePruefGrund.Instandsetzung
                                                    Case "Wiederkehrend".ToLower
                                                        prüfgrund = ModuleLayers.WI.GePruefGrund.Wiederkehrend
                                                    Case Else
                                                        If Not lookuptabel_err_pruef.ContainsKey(PruefRow.Item("ExcelRow")) Then lookuptabel_err_pruef.Add(PruefRow.Item("ExcelRow"), New List(Of String))
                                                        lookuptabel_err_pruef(PruefRow.Item("ExcelRow")).Add($"Der Wert '{PruefGrundString}' ist kein gültiger Prüfgrund.")
                                                End Select


                                                ' Blank counts as False, and a value starting with j
                                                ' or n is read by its first letter; anything else
                                                ' gives Nothing plus an error for this row.
                                                Dim ggehaeuse = GetBoolValue(PruefRow.Item("CHECK_GEHAEUSE").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim kabelleitung = GetBoolValue(PruefRow.Item("CHECK_KABELLEITUNGEN").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim stecker = GetBoolValue(PruefRow.Item("CHECK_STECKER").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim druggnopf = GetBoolValue(PruefRow.Item("CHECK_DREHKNOPF").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim schalter = GetBoolValue(PruefRow.Item("CHECK_SCHALTER").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim sicherung = GetBoolValue(PruefRow.Item("CHECK_SICHERUNGSWERTE_OK").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim zubehoer = GetBoolValue(PruefRow.Item("CHECK_ZUBEHOERTEILE").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim betraunterl = GetBoolValue(PruefRow.Item("CHECK_BEDIENUNGSANLEITUNG").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim technunterl = GetBoolValue(PruefRow.Item("CHECK_TECHUNTERLAGEN").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim funktion = GetBoolValue(PruefRow.Item("CHECK_FUNKTION").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim aufschr = GetBoolValue(PruefRow.Item("CHECK_AUFSCHRIFT").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim kontrolleuchten = GetBoolValue(PruefRow.Item("CHECK_KONTROLLLEUCHTEN").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))
                                                Dim zustandinorndung = GetBoolValue(PruefRow.Item("ZUSTAND_IN_ORDNUNG").ToString, lookuptabel_err_pruef, PruefRow.Item("ExcelRow"))

                                                ' Measured values stay as text. Each one's has-value
                                                ' flag in the insert call is True when its text is
                                                ' non-empty.
                                                Dim RPE = PruefRow.Item("VAL_RPE").ToString
                                                Dim RISO = PruefRow.Item("VAL_RISO").ToString
                                                Dim IGE = PruefRow.Item("VAL_IGE").ToString
                                                Dim IAE = PruefRow.Item("VAL_IAE").ToString
                                                ' Inserted only if this inspection row has no error.
                                                ' One bad checkbox drops the whole row, while other
                                                ' rows of the same device are still imported.
                                                If Not lookuptabel_err_pruef.ContainsKey(PruefRow.Item("ExcelRow")) Then
                                                    ModuleLayers.WI.DBlayerGEPruef.InsertUpdateEPruef(m_ds, Nothing, existingID, String.Empty, PruefRow.Item("PRUEFER_TEXT"), PrueftDatum, PruefRow.Item("COMMENT"), prüfart, prüfgrund, ggehaeuse, kabelleitung, stecker, druggnopf, schalter, sicherung, zubehoer, betraunterl, technunterl, funktion, aufschr, zustandinorndung, kontrolleuchten, False, String.Empty, PruefRow.Item("TEXT_MAENGEL").ToString, PruefRow.Item("TEXT_TAETIGKEIT").ToString, RPE <> String.Empty, RISO <> String.Empty, IGE <> String.Empty, IAE <> String.Empty, RPE, RISO, IGE, IAE)
                                                    If m_elTypeUID = FixedGUIDs.MGD_Geraet_EL AndAlso PruefRow.Item("MT_IntervallType").ToString.ToLower = "Jährlich".ToLower Then

                                                        If Not PruefRow.Item("MT_Intervall").ToString = String.Empty AndAlso IsNumeric(PruefRow.Item("MT_Intervall")) Then
                                                            Dim intervall = CInt(PruefRow.Item("MT_Intervall"))
                                                            Dim assignuid As Guid = Guid.Empty

                                                            Select Case intervall
                                                                Case 1
                                                                    assignuid = FixedGUIDs.IGP_Hausgeraet_Pruefung_1Jaehrig_ASGUID
                                                                Case 3
                                                                    assignuid = FixedGUIDs.IGP_Hausgeraet_Pruefung_3Jaehrig_ASGUID
                                                                Case 5
                                                                    assignuid = FixedGUIDs.IGP_Hausgeraet_Pruefung_5Jaehrig_ASGUID
                                                            End Select

                                                            Dim MtInstances As DataTable = ModuleLayers.WI.DBLayerWI.SelectMaintainList(m_ds, m_elTypeUID, existingID, False, False, False, False, False)
                                                            For Each MtInstance As DataRow In MtInstances.Rows

                                                                If MtInstance.Item("ASSIGN_UID") = assignuid Then
                                                                    Dim Pruefdatum As Date?
                                                                    Dim parsedate As Date
                                                                    Pruefdatum = Nothing
                                                                    If Date.TryParse(CStr(PruefRow.Item("PRUEF_DAT")), parsedate) Then
                                                                        Pruefdatum = parsedate
                                                                    End If

                                                                    If Pruefdatum.HasValue Then
                                                                        Dim nextMtDate = ModuleLayers.WI.DBLayerWI.CalculateNextDate(m_ds, MtInstance.Item("INTERVALL"), MtInstance.Item("ITYPE_ID"), Pruefdatum, "", "")
                                                                        If Not IsDBNull(MtInstance.Item("INS_STATE")) AndAlso MtInstance.Item("INS_STATE") = ModuleLayers.WI.MTStates.Opened Then
                                                                            ModuleLayers.WI.DBLayerWI.CloseMaintainInstance(m_ds, MtInstance.Item("INS_ID"), True, True, Pruefdatum, nextMtDate, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID, False)
                                                                        Else
                                                                            'neues Intervall eintragen 14 Tage vorher sollte reichen
                                                                            ModuleLayers.WI.DBLayerWI.InsertMaintainInstance(m_ds, MtInstance.Item("ASSIGN_UID"), existingID, Pruefdatum, nextMtDate, nextMtDate.Value.AddDays(-14), String.Empty, String.Empty, String.Empty, 0, "MAN", CStr(0), PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Else
                                        lookuptabel_err_stamm.Add(StammRow.Item("ExcelRow"), New List(Of String))
                                        lookuptabel_err_stamm(StammRow.Item("ExcelRow")).Add("Elementvorlage nicht vorhanden")
                                        Continue For
                                    End If
                                End If
                            Else
                                lookuptabel_err_stamm.Add(StammRow.Item("ExcelRow"), New List(Of String))
                                lookuptabel_err_stamm(StammRow.Item("ExcelRow")).Add("Keine Geräte ID angegeben")
                            End If
                        Next

                        ' Lists every message, first for Stammdaten and then for Prüfungen; Zeile
                        ' holds the Excel row number.
                        If lookuptabel_err_stamm.Count > 0 Or lookuptabel_err_pruef.Count > 0 Then

                            Dim tbl As New DataTable
                            tbl.Columns.Add("Blatt")
                            tbl.Columns.Add("Zeile")
                            tbl.Columns.Add("Fehler")

                            For Each fkey In lookuptabel_err_stamm.Keys

                                For Each message In lookuptabel_err_stamm.Item(fkey)

                                    tbl.Rows.Add("Stammdaten", fkey, message)

                                Next

                            Next

                            For Each fkey In lookuptabel_err_pruef.Keys

                                For Each message In lookuptabel_err_pruef.Item(fkey)

                                    tbl.Rows.Add("Prüfungen", fkey, message)

                                Next

                            Next


                            ' The error window is built in code with a read-only-style grid and
                            ' shown modally.
                            Dim win As New Windows.Window()
                            win.Title = "Import Fehler..."
                            win.Width = 800
                            win.Height = 600
                            win.WindowStartupLocation = WindowStartupLocation.CenterOwner

                            Dim layoutGrid As New Grid
                            Dim errorGrid As New System.Windows.Controls.DataGrid()
                            errorGrid.CanUserAddRows = False
                            errorGrid.CanUserDeleteRows = False
                            errorGrid.CanUserReorderColumns = False

                            errorGrid.ItemsSource = tbl.DefaultView
                            layoutGrid.Children.Add(errorGrid)
                            win.Content = layoutGrid

                            win.ShowDialog()

                        Else
                            ' The success message appears only when neither sheet produced an
                            ' error.
                            LogHandler.ShowInfo(GetType(GeraeteListViewModel), "Import erfolgreich abgeschlossen")
                        End If


                    End If
                Else
                    ' Shown when the selected node's HID does not end with "HAUS".
                    LogHandler.ShowInfo(GetType(GeraeteListViewModel), "Wählen Sie bitte eine Hauseigene Gerätegruppe aus")
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(GeraeteListViewModel),
                                         "Fehler beim Importieren.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Overload without excluded columns.
    ''' </summary>
    Private Sub UpdateRow(ByVal sourceRow As DataRow, ByVal sinkRow As DataRow, ByVal errors As Dictionary(Of Integer, List(Of String)))
        UpdateRow(sourceRow, sinkRow, errors, "")
    End Sub
    ''' <summary>
    ''' Copies every column of sinkRow that also exists in sourceRow, matched by name, and converts
    ''' by the target column type. Errors are recorded under the source row's ExcelRow value and
    ''' leave the target value unchanged. excludeColumns is a semicolon-terminated list, tested
    ''' case-insensitively by substring.
    ''' </summary>
    Private Sub UpdateRow(ByVal sourceRow As DataRow, ByVal sinkRow As DataRow, ByVal errors As Dictionary(Of Integer, List(Of String)), excludeColumns As String)

        For Each imCol As DataColumn In sinkRow.Table.Columns
            ' Example: with "hid;" a column HID is skipped, and so is a column ID, because "id;"
            ' is contained in "hid;".
            If Not excludeColumns.ToLower.Contains(imCol.ColumnName.ToLower & ";") Then
                If sourceRow.Table.Columns.Contains(imCol.ColumnName) Then

                    ' The text "NULL" is treated the same as a database null.
                    If sourceRow.Item(imCol.ColumnName).ToString = "NULL" OrElse IsDBNull(sourceRow.Item(imCol.ColumnName)) Then
                        sinkRow.Item(imCol.ColumnName) = DBNull.Value
                    ElseIf imCol.DataType = GetType(Date) Then
                        Dim Fehler As Boolean = False
                        Dim FehlerString = sourceRow.Item(imCol.ColumnName).ToString
                        ' For date targets, blank gives null, 14 characters go through
                        ' FromX14Date, and anything else is an error. The dotted format accepted
                        ' for inspection dates is not accepted here.
                        If Trim(FehlerString) = String.Empty Then
                            sinkRow.Item(imCol.ColumnName) = DBNull.Value
                        ElseIf FehlerString.Length = 14 Then
                            Try
                                Dim dat = FMCommon.FromX14Date(FehlerString)
                                sinkRow.Item(imCol.ColumnName) = dat
                            Catch ex As Exception
                                Fehler = True
                            End Try
                        Else
                            Fehler = True
                        End If
                        If Fehler Then
                            If Not errors.ContainsKey(sourceRow.Item("ExcelRow")) Then errors.Add(sourceRow.Item("ExcelRow"), New List(Of String))
                            errors(sourceRow.Item("ExcelRow")).Add($"Der Wert '{FehlerString}' in der Spalte '{imCol.ColumnName}' kann nicht in ein Datum umgewandelt werden.")
                        End If
                    ElseIf imCol.DataType = GetType(Boolean) Then
                        Dim compareValue As String = sourceRow.Item(imCol.ColumnName).ToString
                        ' For Boolean targets, "Ja" becomes True, "nein" and blank become False,
                        ' and "x" is reported as an error.
                        If compareValue.ToLower.StartsWith("j") OrElse compareValue.ToLower.StartsWith("n") OrElse compareValue = String.Empty Then
                            sinkRow.Item(imCol.ColumnName) = compareValue.ToLower.StartsWith("j")
                        Else
                            If Not errors.ContainsKey(sourceRow.Item("ExcelRow")) Then errors.Add(sourceRow.Item("ExcelRow"), New List(Of String))
                            errors(sourceRow.Item("ExcelRow")).Add($"Der Wert '{compareValue}' in der Spalte '{imCol.ColumnName}' kann nicht in einen Boolschen Wert umgewandelt werden.")
                        End If
                    ElseIf sourceRow.Table.Columns(imCol.ColumnName).DataType Is GetType(Boolean) Then
                        ' Export direction: a Boolean source written into a text column becomes
                        ' "Ja" or "Nein".
                        sinkRow.Item(imCol.ColumnName) = If(sourceRow.Item(imCol.ColumnName), "Ja", "Nein")
                    Else
                        Try
                            ' Any other assignment relies on the column's own conversion; the
                            ' exception message is recorded on failure.
                            sinkRow.Item(imCol.ColumnName) = sourceRow.Item(imCol.ColumnName)
                        Catch ex As Exception
                            If Not errors.ContainsKey(sourceRow.Item("ExcelRow")) Then errors.Add(sourceRow.Item("ExcelRow"), New List(Of String))
                            errors(sourceRow.Item("ExcelRow")).Add(ex.Message)
                        End Try

                    End If

                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same rules as the Boolean branch of UpdateRow, but it returns Nothing for an invalid value
    ''' instead of leaving a target untouched.
    ''' </summary>
    Private Function GetBoolValue(value As String, errors As Dictionary(Of Integer, List(Of String)), excelRow As Integer) As Boolean?
        Dim ret As Boolean? = Nothing
        If value.ToLower.StartsWith("j") OrElse value.ToLower.StartsWith("n") OrElse value = String.Empty Then
            ret = value.ToLower.StartsWith("j")
        Else
            ' Errors are recorded only when a dictionary is given and the row number is positive.
            If Not errors Is Nothing And excelRow > 0 Then
                If Not errors.ContainsKey(excelRow) Then errors.Add(excelRow, New List(Of String))
                errors(excelRow).Add($"Der Wert '{value}' kann nicht in einen Boolschen Wert umgewandelt werden.")
            End If
        End If
        Return ret
    End Function

    Private Function OnCanExcelImport(param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.IGP_Import)
    End Function

    ''' <summary>
    ''' Column layout of the Stammdaten sheet: 41 untyped columns, so each holds text. The order
    ''' must match the template and the import, which map by position.
    ''' </summary>
    Private Function GetStammdatenTable() As DataTable
        Dim table As New DataTable
        With table.Columns
            .Add("GE_BARCODE")
            .Add("ELART_BENUTZER_TEXT")
            .Add("EL_HERSTELLER")
            .Add("EL_LIEFERANT")
            .Add("EL_TYPE")
            .Add("EL_FABNR")
            .Add("EL_INVNR")
            .Add("EL_BAUJAHR")
            .Add("RaumText")
            .Add("abteilung")
            .Add("Liegenschaft")
            .Add("Objekt")
            .Add("Geschoss")
            .Add("raum")
            .Add("Anschaffungsdatum")
            .Add("Ausmusterungsdatum")
            .Add("Ausmusterungsgrund")
            .Add("COMMENT")
            .Add("MGD_TYPE")
            .Add("HID")
            .Add("EL_SPG")
            .Add("EL_STROM")
            .Add("EL_FREQUENZ")
            .Add("EL_LEISTUNG_W")
            .Add("EL_LEISTUNG_VA")
            .Add("KZ_CE")
            .Add("KZ_CE_NUMMER")
            .Add("KZ_TUV")
            .Add("KZ_VDE")
            .Add("KZ_GS")
            .Add("KZ_KON_RL93_42_EWG")
            .Add("KZ_SONST_TEXT")
            .Add("EL_ENERGIEEFFIZIENZKLASSE")
            .Add("SK_WERT")
            .Add("SK_SCHUTZART")
            .Add("SK_ANWENDUNGSTEIL")
            .Add("EX_SCHUTZ")
            .Add("EX_GRUPPE")
            .Add("EX_KATEGORIE")
            .Add("EX_ZUENDSCHUTZ")
            .Add("EX_TEMPKLASSE")
        End With
        table.AcceptChanges()
        Return table
    End Function

    ''' <summary>
    ''' Column layout of the Prüfungen sheet: 28 text columns, with the same positional rule as the
    ''' Stammdaten layout.
    ''' </summary>
    Private Function GetPruefdatenTable() As DataTable
        Dim table As New DataTable
        With table.Columns
            .Add("GE_BARCODE")
            .Add("HID")
            .Add("PRUEFER_TEXT")
            .Add("PRUEF_DAT")
            .Add("COMMENT")
            .Add("PRUEF_GRUND")
            .Add("PRUEF_ART")
            .Add("CHECK_GEHAEUSE")
            .Add("CHECK_KABELLEITUNGEN")
            .Add("CHECK_STECKER")
            .Add("CHECK_KONTROLLLEUCHTEN")
            .Add("CHECK_DREHKNOPF")
            .Add("CHECK_SCHALTER")
            .Add("CHECK_SICHERUNGSWERTE_OK")
            .Add("CHECK_ZUBEHOERTEILE")
            .Add("CHECK_BEDIENUNGSANLEITUNG")
            .Add("CHECK_TECHUNTERLAGEN")
            .Add("CHECK_FUNKTION")
            .Add("CHECK_AUFSCHRIFT")
            .Add("ZUSTAND_IN_ORDNUNG")
            .Add("VAL_RPE")
            .Add("VAL_RISO")
            .Add("VAL_IGE")
            .Add("VAL_IAE")
            .Add("TEXT_MAENGEL")
            .Add("TEXT_TAETIGKEIT")
            .Add("MT_IntervallType")
            .Add("MT_Intervall")
        End With
        table.AcceptChanges()
        Return table
    End Function


    ''' <summary>
    ''' Names the columns after the header row's cell text, then copies each later row's cell text
    ''' by column position.
    ''' </summary>
    Private Function ExcelSheetToTable(ByVal pkg As ExcelPackage,
                                       ByVal sheetName As String,
                                       ByVal headerRow As Integer,
                                       ByVal firstDataRow As Integer) As DataTable
        Dim table As New DataTable
        Dim Worksheet As ExcelWorksheet
        Worksheet = pkg.Workbook.Worksheets(sheetName)
        For Each Col As ExcelRangeBase In Worksheet.Cells(headerRow, 1, headerRow, Worksheet.Dimension.End.Column)
            table.Columns.Add(Col.Text)
        Next

        For i As Integer = firstDataRow To Worksheet.Dimension.End.Row
            Dim rng As ExcelRange = Worksheet.Cells(i, 1, i, Worksheet.Dimension.End.Column)
            Dim dRow = table.NewRow
            For Each cell As ExcelRangeBase In rng
                dRow(cell.Start.Column - 1) = cell.Text
            Next
            table.Rows.Add(dRow)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Fills the given table from the sheet, starting at firstDataRow. An ExcelRow column is
    ''' appended once and holds the sheet row number of each row, which keys the import error lists.
    ''' </summary>
    Private Sub ExcelSheetToTable(ByVal pkg As ExcelPackage,
                                   ByVal sheetName As String,
                                   ByVal table As DataTable,
                                   ByVal firstDataRow As Integer)
        If Not table.Columns.Contains("ExcelRow") Then table.Columns.Add("ExcelRow")

        Dim Worksheet As ExcelWorksheet = pkg.Workbook.Worksheets(sheetName)


        For i As Integer = firstDataRow To Worksheet.Dimension.End.Row
            Dim rng As ExcelRange = Worksheet.Cells(i, 1, i, Worksheet.Dimension.End.Column)
            Dim dRow As DataRow = table.NewRow
            For Each cell As ExcelRangeBase In rng
                ' The count includes ExcelRow, so sheet columns 1 to Count-1 land in the data
                ' columns and anything further right is dropped. Stammdaten, with 41 data columns,
                ' reads sheet columns 1 to 41.
                If table.Columns.Count > cell.Start.Column Then
                    dRow(cell.Start.Column - 1) = cell.Text
                End If
            Next
            dRow.Item("ExcelRow") = i
            table.Rows.Add(dRow)
        Next
        ' Commits the rows so the table starts without pending changes.
        table.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Stores the operation decision on the selected device, then closes the device's ticket and
    ''' creates the process event. Both accept and reject set GE_STATE to None (out of the test); a rejection
    ''' also sets STATE to Inactive and asks for a reason.
    ''' </summary>
    Private Sub GeraetPruefen(Accept As Boolean)

        Dim m_targetContainer As PIDXEntry
        Dim m_targetRow As DataRow

        ' The target comes from SelectedGeraet, so a row must still be selected when this runs;
        ' the ticket and the event use m_SelectedGeraetEntry.
        m_targetContainer = DataElements.SelectElement(m_ds, New HID(SelectedGeraet.Item("HID")), "")
        m_targetRow = DataElements.SelectFullElement(m_ds, m_targetContainer)

        m_targetRow.Item("GE_BETRIEB_JA") = Accept
        m_targetRow.Item("GE_BETRIEB_NEIN") = Not Accept
        If Not Accept Then
            ' InputBox returns an empty string when cancelled, so the rejection is then stored
            ' with an empty reason.
            m_targetRow.Item("GE_BETRIEB_GRUND") = InputBox("Geben Sie bitte einen Grund für die Ablehnung ein.", "Gerät ablehnen...")
        End If
        m_targetRow.Item("GE_STATE") = PIDXEntryState.None
        If Not Accept Then
            m_targetRow.Item("STATE") = PIDXEntryState.Inactive

        End If
        ' Saves the changed row through the data layer with the current user's UID.
        DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, m_targetRow.Table, False, m_AppSpace.SecurityProvider.UID)
        ' Sets the ticket of the device's HID to the status text "Abgeschlossen".
        ISH.BLL.FMTicketLayer.UpdateTicketStatus(m_ds, FixedGUIDs.IGP_Internes_Geraet_TicketType.ToString, m_SelectedGeraetEntry.HID.ToString, "Abgeschlossen")

        ' Records the initial-inspection event with the accept flag and the current user's ID.
        PMClient.CreateEventAbortExsisting(m_ds, "IGP", "Geraet_Erstpruefung", m_SelectedGeraetEntry.HID.ToString, Accept, GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID)

    End Sub

#End Region

End Class

' Supplies a data-bound summary screen with item counts: totals, per property and per store, for
' either the IT application space or the inventory one. OnRefresh runs at construction, through
' CommandRefresh and whenever CombinePercent changes. It awaits the database queries, folds the
' smallest rows into a "Sonstiges" row with the CombineLastPercent functions, and publishes the
' results through change-notifying properties. QueryComponents also shortens each store table's
' name to its key and stores the remaining id in m_TableNamesRKVIDs. The store-selection command
' reads that id to locate the store in the object tree. Other commands jump to a clicked row's
' element, export a store's detail list to Excel, or raise an API import event.
Imports System.Windows
Imports System.Windows.Threading
Imports ISH.LogHandler
Imports ISH.BLL.Report

Public Class SummaryViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase

    ''' <summary>
    ''' Summary view of items, already combined by CombineLastPercentGeraete and sorted by Anzahl
    ''' descending.
    ''' </summary>
    Dim m_Geraete As DataView
    ''' <summary>
    ''' Per-property summary view, combined by CombineLastPercentLieg in the same way as m_Geraete.
    ''' </summary>
    Dim m_Lieg As DataView
    Dim m_GeraeteInfo As DataView
    ''' <summary>
    ''' Threshold in percent of the total Anzahl; 0 turns the "Sonstiges" combining off.
    ''' </summary>
    Dim m_CombinePercent As Double

    Public Property Geraete As DataView
        Get
            Return m_Geraete
        End Get
        Set(value As DataView)
            m_Geraete = value
            OnPropertyChanged("Geraete")
        End Set
    End Property

    Public Property Lieg As DataView
        Get
            Return m_Lieg
        End Get
        Set(value As DataView)
            m_Lieg = value
            OnPropertyChanged("Lieg")
        End Set
    End Property

    Public Property GeraeteInfo As DataView
        Get
            Return m_GeraeteInfo
        End Get
        Set(value As DataView)
            m_GeraeteInfo = value
            OnPropertyChanged("GeraeteInfo")
        End Set
    End Property

    Public Property CombinePercent As Double
        Get
            Return m_CombinePercent
        End Get
        Set(value As Double)
            m_CombinePercent = value
            OnPropertyChanged("CombinePercent")
            ' The combining removes rows from the queried tables themselves, so a new threshold
            ' can only be applied to freshly loaded data; the setter therefore reloads everything.
            OnRefresh(Nothing)
        End Set
    End Property

    ''' <summary>
    ''' One DataTable per store. After QueryComponents runs, each table's name is only the part
    ''' before the first ";" of its original name.
    ''' </summary>
    Dim m_LagerTables As System.Data.DataSet
    Public Property LagerTables As System.Data.DataSet
        Get
            Return m_LagerTables
        End Get
        Set(value As System.Data.DataSet)
            m_LagerTables = value
            OnPropertyChanged("LagerTables")
        End Set
    End Property

    Dim m_SelectedLager As System.Data.DataTable
    Public Property SelectedLager As System.Data.DataTable
        Get
            Return m_SelectedLager
        End Get
        Set(value As System.Data.DataTable)
            m_SelectedLager = value
            ' The select command's availability depends on this table and its entry in
            ' m_TableNamesRKVIDs, so bound controls are told to re-query it.
            CommandSelectLager.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedLager")
        End Set
    End Property

    ''' <summary>
    ''' The three label properties return device wording for the IT application space and inventory
    ''' wording for any other space.
    ''' </summary>
    Public ReadOnly Property ItemsAllText As String
        Get
            If m_AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid Then
                Return "Geräte (ohne Lager)"
            Else
                Return "Inventar (ohne Lager)"
            End If
        End Get
    End Property
    Public ReadOnly Property ItemsPerLiegText As String
        Get
            If m_AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid Then
                Return "Geräte per Liegenschaft (ohne Lager)"
            Else
                Return "Inventar per Liegenschaft (ohne Lager)"
            End If
        End Get
    End Property
    Public ReadOnly Property ItemsInStoreText As String
        Get
            If m_AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid Then
                Return "Geräte im Lager"
            Else
                Return "Inventar im Lager"
            End If
        End Get
    End Property

    Dim m_CanImportDevices As Boolean
    Public ReadOnly Property CanImportDevices As Boolean
        Get
            Return m_CanImportDevices
        End Get
    End Property

    ''' <summary>
    ''' Maps a store table's shortened name to the last ";"-separated part of its original name. It
    ''' is rebuilt on every refresh.
    ''' </summary>
    Dim m_TableNamesRKVIDs As New Dictionary(Of String, String)

    ''' <summary>
    ''' The base constructor receives the shared services, including the data source m_ds used by
    ''' every query below.
    ''' </summary>
    Public Sub New(ByVal container As Unity.IUnityContainer, ByVal appSpace As TORRANOR.Framework.Core.ApplicationSpace, ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        ' OnRefresh is not awaited here; the views are filled once its queries finish.
        RaiseCanExecuteChanged()
        OnRefresh(Nothing)
    End Sub

    Dim m_CommandRefresh As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnRefresh)
    Public ReadOnly Property CommandRefresh As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandRefresh
        End Get
    End Property

    Dim m_CommandSelectLager As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSelectLager, AddressOf OnCanSelectLager)
    Public ReadOnly Property CommandSelectLager As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandSelectLager
        End Get
    End Property
    ''' <summary>
    ''' Selects the current store in the object tree by building a HID from its stored id. The index
    ''' differs by application space.
    ''' </summary>
    Private Sub OnSelectLager(ByVal param As Object)
        Try
            ' Nothing happens unless the security provider makes the tree-selection command
            ' available.
            If m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_SelectInObjectTree") Then
                Dim cmd As TORRANOR.Framework.Core.UICommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                Dim pe As TORRANOR.Framework.Core.PIDXEntry
                If m_AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid Then
                    pe = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(m_TableNamesRKVIDs.Item(SelectedLager.TableName)), "PIDX_IT_Verwaltung")
                Else 'Inventarmanagement
                    Dim sRKVID As String = m_TableNamesRKVIDs.Item(SelectedLager.TableName)
                    ' For inventory, the id is prefixed with "INV-", the character at index 15 is
                    ' dropped, and every "-" after it becomes "_". An id shorter than 16
                    ' characters makes Substring throw, and the Catch below reports it.
                    sRKVID = "INV-" + sRKVID.Substring(0, 15) & sRKVID.Substring(16).Replace("-", "_")
                    pe = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(sRKVID), "PIDX_Inventar")
                End If
                ' SelectElement may find no entry. In that case the tree selection is skipped
                ' silently.
                If pe IsNot Nothing Then
                    Dim CmdPar As New TORRANOR.Framework.Core.SingleEntryCommandParameter(pe.HID.ToString, pe.GUID, pe)
                    cmd.Execute(CmdPar)
                End If
            End If
        Catch ex As Exception
            ShowError(GetType(SummaryViewModel), "Fehler beim selektieren des Lagerelementes im Baum.", ex)
        End Try
    End Sub
    'Commands Lager-Baum
    Private Function OnCanSelectLager(ByVal param As Object) As Boolean
        ' Enabled only when a store is selected and its table name maps to a non-empty id. Tables
        ' whose shortened name was a duplicate stay unmapped, so they keep this command disabled.
        If SelectedLager IsNot Nothing AndAlso m_TableNamesRKVIDs IsNot Nothing AndAlso
            m_TableNamesRKVIDs.ContainsKey(SelectedLager.TableName) AndAlso m_TableNamesRKVIDs.Item(SelectedLager.TableName) <> String.Empty Then
            Return True
        Else
            Return False
        End If
    End Function

    Dim m_CommandImportFromAPI As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object) = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf ImportFromAPI)
    Public Property CommandImportFromAPI As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandImportFromAPI
        End Get
        Set(value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
            m_CommandImportFromAPI = value
        End Set
    End Property

    ''' <summary>
    ''' Only creates an "IT_ImportDevices" event through the process-management client. The import
    ''' itself happens outside this view model.
    ''' </summary>
    Private Sub ImportFromAPI(ByVal param As Object)
        ISH.PM.Runtime.ClientInterface.PMClient.CreateEventAbortExsisting(m_ds, "API", "IT_ImportDevices", "1")
    End Sub

    '--- ComboBox Element
    'Commands JumpToElement
    Dim m_CommandJumpToElement As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnJumpToElement, AddressOf OnCanJumpToElement)
    Public ReadOnly Property CommandJumpToElement As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandJumpToElement
        End Get
    End Property
    ''' <summary>
    ''' Expects a DataRowView from a bound row that has a "UID" column. Any other parameter type is
    ''' ignored.
    ''' </summary>
    Private Sub OnJumpToElement(ByVal param As Object)
        Try
            If TypeOf (param) Is DataRowView AndAlso m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_SelectInObjectTree") Then
                Dim cmd As TORRANOR.Framework.Core.UICommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                Dim data As DataRowView = CType(param, DataRowView)
                ' The element is looked up by the row's UID string, with an empty index name.
                Dim pe As TORRANOR.Framework.Core.PIDXEntry = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, data("UID").ToString, "")
                If pe IsNot Nothing Then
                    Dim CmdPar As New TORRANOR.Framework.Core.SingleEntryCommandParameter(pe.HID.ToString, pe.GUID, pe)
                    cmd.Execute(CmdPar)
                End If
            End If
        Catch ex As Exception
            ShowError(GetType(SummaryViewModel), "Fehler beim selektieren des Lagerelementes im Baum.", ex)
        End Try
    End Sub
    Private Function OnCanJumpToElement(ByVal param As Object) As Boolean
        ' Always enabled; invalid parameters are filtered inside OnJumpToElement instead.
        Return True
    End Function

    'Commands Lager exportieren
    Dim m_CommandExportDetailList As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnExportDetailList, AddressOf OnCanExportDetailList)
    Public ReadOnly Property CommandExportDetailList As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandExportDetailList
        End Get
    End Property
    ''' <summary>
    ''' Exports the selected store's detail rows to an Excel report and offers to open the file. It
    ''' requires a "LagerId" Guid in the table's ExtendedProperties.
    ''' </summary>
    Private Sub OnExportDetailList(param As Object)
        Try
            If SelectedLager IsNot Nothing AndAlso SelectedLager.ExtendedProperties.ContainsKey("LagerId") Then
                Dim impType As TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.ImportType
                impType = If(m_AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid, TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.ImportType.IT, TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.ImportType.Inventar)
                Dim LagerId As Guid = SelectedLager.ExtendedProperties.Item("LagerId")
                ' The IT space lists components and the inventory space lists inventory items.
                ' Both branches otherwise build the same one-table DataSet and report.
                If impType = TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.ImportType.IT Then
                    Dim t As System.Data.DataTable = TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectComponentsInLagerDetails(m_ds, LagerId)
                    Dim ds As New DataSet
                    ds.Tables.Add(t)
                    Dim cfg As New ExcelReportConfig("IT-Verwaltung Lagerdetailliste")
                    ISH.BLL.Report.Excel.WriteExcel(m_ds, ds, cfg, True)

                    If MsgBox("Die Lagerliste wurde erfolgreich erstellt." & vbNewLine & "Wollen Sie die Liste öffnen?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        ' Opens the written file with its associated application through the path
                        ' the report config holds after WriteExcel.
                        Process.Start(cfg.OutPutPath)
                    End If
                Else
                    Dim t As System.Data.DataTable = TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectInventoryInLagerDetails(m_ds, LagerId)
                    Dim ds As New DataSet
                    ds.Tables.Add(t)
                    Dim cfg As New ExcelReportConfig("Inventarmanagement Lagerdetailliste")
                    ISH.BLL.Report.Excel.WriteExcel(m_ds, ds, cfg, True)

                    If MsgBox("Die Lagerliste wurde erfolgreich erstellt." & vbNewLine & "Wollen Sie die Liste öffnen?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Process.Start(cfg.OutPutPath)
                    End If
                End If
            End If
        Catch ex As Exception
            ShowError(GetType(SummaryViewModel), "Fehler beim exportieren der Lagerliste.", ex)
        End Try
    End Sub
    Private Function OnCanExportDetailList(param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Folds the smallest rows into one "Sonstiges" row while their combined share stays within the
    ''' percent. Example: Anzahl values 1, 2, 3, 4 and 10 give a total of 20 and shares of 5, 10,
    ''' 15, 20 and 50 percent. With percent 20, the first two (5+10=15) are removed, the third would
    ''' reach 30 and stops the loop, and "Sonstiges" gets Anzahl 20/100*15 = 3, shown as "Sonstiges
    ''' (3)".
    ''' </summary>
    Private Function CombineLastPercentGeraete(ByVal percent As Double, geraete As DataView) As DataView
        ' The view and its table are modified in place, so the caller's DataTable loses the
        ' combined rows.
        Dim dv As DataView = geraete
        Try
            If CombinePercent <> 0 Then
                Dim total As Double = 0
                Dim oversize As New List(Of DataRowView)
                Dim currentpercent As Double = 0
                ' Ascending order makes the loop below collect the smallest counts first.
                dv.Sort = "Anzahl"

                'Wie gross ist der gesamtbestand?
                For Each item As DataRowView In dv
                    ' Anzahl values are summed through late binding. A DBNull value raises an
                    ' exception that falls through to the Catch.
                    total += item("Anzahl")
                Next
                'Wie viele
                For Each item As DataRowView In dv
                    Dim itempercent As Double = (item("Anzahl") / total * 100)
                    If currentpercent + itempercent <= percent Then
                        currentpercent += itempercent
                        oversize.Add(item)
                    Else
                        ' The loop stops at the first row that would exceed the threshold, so only
                        ' a leading run of small rows is combined.
                        Exit For
                    End If
                Next

                For Each item As DataRowView In oversize
                    ' Rows are removed only after the enumeration has finished, because removing
                    ' them while iterating the view would change it mid-loop.
                    dv.Table.Rows.Remove(item.Row)
                Next

                Dim newrow As DataRow = dv.Table.NewRow
                newrow("Name") = "Sonstiges"
                ' The share is converted back to a count. This equals the sum of the removed rows,
                ' apart from floating-point rounding.
                newrow("Anzahl") = (total / 100 * currentpercent)
                ' "Anzeige" is the display text, "name (count)". A "Sonstiges" row is added even
                ' when nothing was combined, for example one with count 0 for an empty table.
                newrow("Anzeige") = newrow("Name") & " (" & newrow("Anzahl") & ")"
                dv.Table.Rows.Add(newrow)

                dv.Sort = "Anzahl DESC"
            End If
        Catch ex As Exception
            ' On failure this returns the view currently held by the property, so the caller's
            ' assignment keeps the previous summary.
            dv = Geraete
        End Try
        Return dv
    End Function

    ''' <summary>
    ''' Same algorithm as CombineLastPercentGeraete, except that the label is written to
    ''' "Wirtschaftskoerper" instead of "Name".
    ''' </summary>
    Private Function CombineLastPercentLieg(ByVal percent As Double, lieg As DataView) As DataView
        Dim dv As DataView = lieg
        Try
            If CombinePercent <> 0 Then
                Dim total As Double = 0
                Dim oversize As New List(Of DataRowView)
                Dim currentpercent As Double = 0

                dv.Sort = "Anzahl"

                'Wie gross ist der gesamtbestand?
                For Each item As DataRowView In dv
                    total += item("Anzahl")
                Next
                'Wie viele
                For Each item As DataRowView In dv
                    Dim itempercent As Double = (item("Anzahl") / total * 100)
                    If currentpercent + itempercent <= percent Then
                        currentpercent += itempercent
                        oversize.Add(item)
                    Else
                        Exit For
                    End If
                Next

                For Each item As DataRowView In oversize
                    dv.Table.Rows.Remove(item.Row)
                Next

                Dim newrow As DataRow = dv.Table.NewRow
                newrow("Wirtschaftskoerper") = "Sonstiges"
                newrow("Anzahl") = (total / 100 * currentpercent)
                newrow("Anzeige") = newrow("Wirtschaftskoerper") & " (" & newrow("Anzahl") & ")"
                dv.Table.Rows.Add(newrow)

                dv.Sort = "Anzahl DESC"
            End If

        Catch ex As Exception
            ' On failure the currently published per-property view is returned unchanged.
            dv = Lieg
        End Try

        Return dv
    End Function

    ''' <summary>
    ''' Applies the same combining to every store table through its DefaultView. The tables are
    ''' changed in place, so the same DataSet is returned.
    ''' </summary>
    Private Function CombineLastPercentLager(ByVal percent As Double, lager As System.Data.DataSet) As System.Data.DataSet
        Try
            If CombinePercent <> 0 Then
                For Each tab As DataTable In lager.Tables
                    Dim dv As DataView = tab.DefaultView
                    Dim total As Double = 0
                    Dim oversize As New List(Of DataRowView)
                    Dim currentpercent As Double = 0

                    dv.Sort = "Anzahl"

                    'Wie gross ist der gesamtbestand?
                    For Each item As DataRowView In dv
                        total += item("Anzahl")
                    Next
                    'Wie viele
                    For Each item As DataRowView In dv
                        Dim itempercent As Double = (item("Anzahl") / total * 100)
                        If currentpercent + itempercent <= percent Then
                            currentpercent += itempercent
                            oversize.Add(item)
                        Else
                            Exit For
                        End If
                    Next

                    For Each item As DataRowView In oversize
                        dv.Table.Rows.Remove(item.Row)
                    Next

                    Dim newrow As DataRow = dv.Table.NewRow
                    newrow("Name") = "Sonstiges"
                    newrow("Anzahl") = (total / 100 * currentpercent)
                    newrow("Anzeige") = newrow("Name") & " (" & newrow("Anzahl") & ")"
                    dv.Table.Rows.Add(newrow)

                    dv.Sort = "Anzahl DESC"
                    ' The table copy produced here is discarded. The sorted DefaultView of each
                    ' table carries the result.
                    dv.ToTable()
                Next
            End If

        Catch ex As Exception
            lager = lager
        End Try

        Return lager
    End Function

    ''' <summary>
    ''' Queries run one after another, and each result is published as soon as it arrives, so
    ''' bindings may briefly show new summaries next to old store tables.
    ''' </summary>
    Private Async Function QueryComponents() As Task
        If AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid Then
            Geraete = CombineLastPercentGeraete(CombinePercent, (Await TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectComponentSummaryAsync(m_ds)).DefaultView)
            Lieg = CombineLastPercentLieg(CombinePercent, (Await TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectComponentSummaryPerLiegAsync(m_ds)).DefaultView)
        Else
            Geraete = CombineLastPercentGeraete(CombinePercent, (Await TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectInventorySummaryAsync(m_ds)).DefaultView)
            Lieg = CombineLastPercentLieg(CombinePercent, (Await TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectInventorySummaryPerLiegAsync(m_ds)).DefaultView)
        End If

        'SELECT Lagertab COUNT: ITDoc_Component: Lager: ReferencePIDXID: (Name: ('ITDoc_Lager')) GROUP BY FTS_AID
        Dim impt As TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.ImportType = If(m_AppSpace.Id = TORRANOR.Framework.Core.FixedGUIDs.IT_AppSpaceUid, TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.ImportType.IT, TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.ImportType.Inventar)
        ' Store tables are combined while they still carry their full ";"-separated names, before
        ' the renaming loop below.
        LagerTables = CombineLastPercentLager(CombinePercent, Await TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectLagerTablesAsync(m_ds, impt))

        ' Cleared so that ids from stores no longer returned do not linger.
        m_TableNamesRKVIDs.Clear()

        For Each dt As DataTable In LagerTables.Tables
            ' Example: a name with three ";"-separated parts maps its first part to its third. A
            ' name without ";" maps to itself.
            Dim tn() As String = dt.TableName.Split(";"c)
            ' Only the first table with a given key is mapped and renamed. Later duplicates keep
            ' their full name, which also avoids a duplicate table name in the DataSet.
            If Not m_TableNamesRKVIDs.ContainsKey(tn(0)) Then
                m_TableNamesRKVIDs.Add(tn(0), tn(tn.Length - 1))
                dt.TableName = tn(0)
            End If
        Next
        If LagerTables.Tables.Count > 0 Then
            ' Keeps the user's store selected across refreshes by matching its name in the new
            ' DataSet. Otherwise the first table is selected. SelectedLager is left unchanged when
            ' no tables were returned.
            Dim lg As DataTable = SelectedLager
            If lg IsNot Nothing Then
                If LagerTables.Tables.Contains(lg.TableName) Then
                    SelectedLager = LagerTables.Tables.Item(lg.TableName)
                Else
                    SelectedLager = LagerTables.Tables.Item(0)
                End If
            Else
                SelectedLager = LagerTables.Tables.Item(0)
            End If
        End If
    End Function

    ''' <summary>
    ''' Async Sub, so callers do not wait for it. Any exception from the queries is shown to the
    ''' user here instead of reaching the caller.
    ''' </summary>
    Private Async Sub OnRefresh(ByVal param As Object)
        Try
            Await QueryComponents()
        Catch ex As Exception
            ShowError(GetType(SummaryViewModel), "Fehler beim Laden der Übersicht.", ex)
        End Try
    End Sub

End Class

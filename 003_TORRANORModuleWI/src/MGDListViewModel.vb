Imports System
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports System.Data
Imports ISH
Imports ISH.PlugInLib
Imports ISH.BLL
Imports System.Windows.Media
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Unity
Imports Microsoft.VisualBasic.Information

''' <summary>
''' m_ds, m_AppSpace, m_Container and m_SelectedElement are used here without being declared in this
''' class; every database call passes m_ds, and FillMGDList reads m_SelectedElement as the root of
''' the list.
''' </summary>
Public Class MGDListViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase

    Private m_Eventtoken As Microsoft.Practices.Prism.Events.SubscriptionToken
    ''' <summary>
    ''' Table produced by the last FillMGDList; when a filter is active it is replaced by the copy
    ''' that holds only the matching rows.
    ''' </summary>
    Private m_MGDList As DataTable
    ''' <summary>
    ''' View bound as MGDElementList and rebuilt on each FillMGDList; its items are the DataRowViews
    ''' that the SelectedItem setter accepts.
    ''' </summary>
    Private m_MGDElementList As DataView
    ''' <summary>
    ''' Nothing means no device is selected: DetailsIsEnabled is then False, both header
    ''' visibilities are Collapsed and the can-execute checks that test the selection return False.
    ''' </summary>
    Private m_SelectedItem As MGDElement
    ''' <summary>
    ''' HID text of the element the list was last filled for; it is set to String.Empty before the
    ''' refills that follow an import, a save or an inspection.
    ''' </summary>
    Private m_LastElementListFilled As String

    Private m_PruefPos As DataView
    Private m_Maengel As DataView
    Private m_EPruef As DataView
    Private m_Wartungen As DataView
    Private m_Einweisungen As DataView

    ''' <summary>
    ''' The three selected detail rows feed the can-execute checks of the Mangel, EPruef report and
    ''' Einweisung commands, so their setters call RaiseCanExecuteChanged.
    ''' </summary>
    Private m_SelectedMangelRow As DataRowView
    Private m_SelectedEPruefRow As DataRowView
    Private m_SelectedEinweisung As DataRowView

    ''' <summary>
    ''' Region context resolved from the container and shared as a key/value store; this class
    ''' writes SelectedItem, CommandShowReportEPruef and SHOW_GEPRUEF, and reads GEPRUEF_RESULT,
    ''' SelectedEPruefRow and SelectedEPruefRows.
    ''' </summary>
    Private m_RegionContextGePruef As TORRANOR.Framework.Core.TORRANORRegionContext

    ''' <summary>
    ''' Starts as True, so the first fill in the constructor already applies the last-year clause
    ''' together with the state clause.
    ''' </summary>
    Private m_FilterLastYear As Boolean = True
    Private m_FilterOnlyDefect As Boolean
    Private m_FilterDeleted As Boolean
    Private m_FilterWithoutPruef As Boolean

    ''' <summary>
    ''' Looked up by type name in the constructor; each stays Nothing when no object type carries
    ''' that name.
    ''' </summary>
    Private m_TypeMGDMain As TORRANOR.Framework.Core.ObjectType
    Private m_TypeMGDElement As TORRANOR.Framework.Core.ObjectType

    ''' <summary>
    ''' Set by OnNewMDGElement and read by OnSaveNewMDGElement and OnCancelNewMDGElement, which the
    ''' panel's Save and Cancel commands call while the dialog is still open.
    ''' </summary>
    Private m_NewOEP As TORRANOR.Framework.Core.UI.ObjectEditingPanel = Nothing
    Private m_NewMGDDlg As TORRANOR.Framework.Core.FDialog

    ''' <summary>
    ''' State of one Pruefbericht dialog at a time, filled by OnPruefen or OnShowPruefung and read
    ''' and then cleared by OnPruefberichtSave or OnPruefberichtCancel.
    ''' </summary>
    Private m_Pruefbericht As Pruefbericht = Nothing
    Private m_PruefDlg As TORRANOR.Framework.Core.FDialog
    Private m_Pruefung As DataRowView

    Public ReadOnly Property DetailsIsEnabled() As Boolean
        Get
            Return (Not m_SelectedItem Is Nothing)
        End Get
    End Property

    Public ReadOnly Property MGDElementList() As DataView
        Get
            Return m_MGDElementList
        End Get
    End Property

    ''' <summary>
    ''' Assigning a DataRowView rebuilds all detail views; assigning the current value to itself is
    ''' how write actions in this class reload the details of the same device.
    ''' </summary>
    Public Property SelectedItem() As DataRowView
        Get
            If m_SelectedItem Is Nothing Then
                Return Nothing
            End If

            Return m_SelectedItem.Row
        End Get
        Set(ByVal value As DataRowView)
            ' TypeOf is also False for Nothing, so clearing the selection takes the Else branch.
            If (TypeOf (value) Is DataRowView) Then
                m_SelectedItem = New MGDElement(m_ds, value)
            Else
                m_SelectedItem = Nothing
            End If

            Dim param As TORRANOR.Framework.Core.SingleEntryCommandParameter = Nothing

            If Not m_SelectedItem Is Nothing Then
                ' The full PIDX entry is looked up so the application command gets HID, GUID and
                ' entry together; without a selection it gets Nothing.
                Dim entry As PIDXEntry = DataElements.SelectElement(m_ds, m_SelectedItem.Pidx_Uid, "")
                param = New TORRANOR.Framework.Core.SingleEntryCommandParameter(m_SelectedItem.Pidx_Hid, m_SelectedItem.Pidx_Uid, entry)
            End If

            ' Executed on every assignment, including Nothing, so listeners of
            ' WI_MGD_SelectMGDElement follow both a new selection and a cleared one.
            m_AppSpace.GetCommand("WI_MGD_SelectMGDElement").Execute(param)

            If Not m_SelectedItem Is Nothing Then
                PruefPos = m_SelectedItem.PruefPos
                Maengel = DBLayerMGD.SelectMaengel(m_ds, m_SelectedItem.tuv_id).DefaultView
                EPruefungen = DBlayerGEPruef.SelectEPruef(m_ds, m_SelectedItem.Pidx_Hid).DefaultView
                Wartungen = DBLayerWI.SelectMaintainList(m_ds, Nothing, m_SelectedItem.Pidx_Hid, False, False, False, True, False).DefaultView
                Einweisungen = DBLayerMGD.SelectEinweisungen(m_ds, m_SelectedItem.Pidx_Uid).DefaultView
                ' The three name columns are added to the table returned by this load; nothing in
                ' this class fills them.
                Einweisungen.Table.Columns.Add("PERS_EINWEISENDER_NAME", GetType(String))
                Einweisungen.Table.Columns.Add("PERS_EINWEISENDER_NAME2", GetType(String))
                Einweisungen.Table.Columns.Add("PERS_EINGEWIESENE_NAME", GetType(String))
            Else
                PruefPos = Nothing
                Maengel = Nothing
                EPruefungen = Nothing
                Wartungen = Nothing
                Einweisungen = Nothing
            End If

            ' The raw DataRowView, or Nothing, is published so consumers of the shared region
            ' context follow the same selection.
            RegionContextGePruef("SelectedItem") = value

            ' Many registered commands test m_SelectedItem, so their enabled state is re-evaluated
            ' before the bound properties are notified.
            Me.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedItem")
            OnPropertyChanged("HeaderVisiblePos")
            OnPropertyChanged("HeaderVisibleMaengel")
            OnPropertyChanged("DetailsIsEnabled")
        End Set
    End Property

    Public Property SelectedMangelRow() As DataRowView
        Get
            Return m_SelectedMangelRow
        End Get
        Set(ByVal value As DataRowView)
            ' CommandPatchMangel and CommandCreateEPruef both read this row in their can-execute
            ' checks.
            m_SelectedMangelRow = value
            Me.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedMangelRow")
        End Set
    End Property

    Public Property SelectedEPruefRow() As DataRowView
        Get
            Return m_SelectedEPruefRow
        End Get
        Set(ByVal value As DataRowView)
            ' OnCanShowReportEPruef depends only on this row being set.
            m_SelectedEPruefRow = value
            Me.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedEPruefRow")
        End Set
    End Property

    Public Property PruefPos() As DataView
        Get
            Return m_PruefPos
        End Get
        Set(ByVal value As DataView)
            m_PruefPos = value
            OnPropertyChanged("PruefPos")
        End Set
    End Property

    Public Property Maengel() As DataView
        Get
            Return m_Maengel
        End Get
        Set(ByVal value As DataView)
            m_Maengel = value
            OnPropertyChanged("Maengel")
        End Set
    End Property

    Public Property EPruefungen() As DataView
        Get
            Return m_EPruef
        End Get
        Set(ByVal value As DataView)
            m_EPruef = value
            OnPropertyChanged("EPruefungen")
        End Set
    End Property

    Public Property Wartungen() As DataView
        Get
            Return m_Wartungen
        End Get
        Set(ByVal value As DataView)
            m_Wartungen = value
            OnPropertyChanged("Wartungen")
        End Set
    End Property

    Public Property Einweisungen() As DataView
        Get
            Return m_Einweisungen
        End Get
        Set(ByVal value As DataView)
            m_Einweisungen = value
            OnPropertyChanged("Einweisungen")
        End Set
    End Property

    Public Property SelectedEinweisung() As DataRowView
        Get
            Return m_SelectedEinweisung
        End Get
        Set(ByVal value As DataRowView)
            ' CommandDeleteEinweisung is enabled only while an instruction row is selected.
            m_SelectedEinweisung = value
            Me.RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedEinweisung")
        End Set
    End Property

    Public ReadOnly Property RegionContextGePruef() As TORRANOR.Framework.Core.TORRANORRegionContext
        Get
            Return m_RegionContextGePruef
        End Get
    End Property

    Public ReadOnly Property HeaderMaengel() As String
        Get
            ' With three rows in Maengel the header reads "Mängel (3)"; with no view loaded it is
            ' just "Mängel".
            Return "Mängel" & If(m_Maengel Is Nothing, "", " (" & m_Maengel.Count & ")")
        End Get
    End Property

    Public ReadOnly Property HeaderPos() As String
        Get
            ' Same pattern: five inspection steps give "Arbeitsschritte (5)".
            Return "Arbeitsschritte" & If(m_PruefPos Is Nothing, "", " (" & m_PruefPos.Count & ")")
        End Get
    End Property

    Public ReadOnly Property FilterMaengel() As DataView
        Get
            Return Nothing
        End Get
    End Property

    Public Property FilterLastYear() As Boolean
        Get
            Return m_FilterLastYear
        End Get
        Set(ByVal value As Boolean)
            ' Each of these filter setters refills at once, which clears the selected device and
            ' then selects it again if its row is still in the filtered list.
            m_FilterLastYear = value
            FillMGDList()
            OnPropertyChanged("FilterLastYear")
        End Set
    End Property

    Public Property FilterOnlyDefect() As Boolean
        Get
            Return m_FilterOnlyDefect
        End Get
        Set(ByVal value As Boolean)
            m_FilterOnlyDefect = value
            FillMGDList()
            OnPropertyChanged("FilterOnlyDefect")
        End Set
    End Property

    Public Property FilterDeleted() As Boolean
        Get
            Return m_FilterDeleted
        End Get
        Set(ByVal value As Boolean)
            m_FilterDeleted = value
            FillMGDList()
            OnPropertyChanged("FilterDeleted")
        End Set
    End Property

    Public Property FilterWithoutPruef() As Boolean
        Get
            Return m_FilterWithoutPruef
        End Get
        Set(ByVal value As Boolean)
            m_FilterWithoutPruef = value
            OnPropertyChanged("FilterWithoutPruef")
        End Set
    End Property

    Public ReadOnly Property HeaderVisiblePos() As Windows.Visibility
        Get
            ' With no selection the null-conditional comparison yields Nothing, which If treats as
            ' False, so the result is Collapsed; only devices of the MGD_Geraet_TUV type make it
            ' Visible.
            Return If(m_SelectedItem?.Pidx_TypeId = FixedGUIDs.MGD_Geraet_TUV, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Get
    End Property

    Public ReadOnly Property HeaderVisibleMaengel() As Windows.Visibility
        Get
            ' Defects and inspection steps are shown and hidden together.
            Return HeaderVisiblePos
        End Get
    End Property


    Public Sub New(eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, _
                    appSpace As TORRANOR.Framework.Core.ApplicationSpace, container As Unity.IUnityContainer, _
                    ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        ' Commands are registered first because the CMD lookup a few lines below reads
        ' CommandShowReportEPruef from them.
        InitializeCommands()

        m_RegionContextGePruef = container.Resolve(Of TORRANOR.Framework.Core.TORRANORRegionContext)()

        ' The Like patterns contain no wildcard characters, so they compare the upper-cased names
        ' as whole strings; Take(1).FirstOrDefault returns Nothing when no type matches.
        m_TypeMGDMain = (From type In m_AppSpace.ObjectTypes.Values Where type.Name.ToUpper Like "Medizingerätedatei Hauptübersicht".ToUpper).Take(1).FirstOrDefault
        m_TypeMGDElement = (From type In m_AppSpace.ObjectTypes.Values Where type.Name.ToUpper Like "Medizingeräte".ToUpper).Take(1).FirstOrDefault

        ' The report command is placed in the region context so the part that shares it can invoke
        ' it.
        m_RegionContextGePruef("CommandShowReportEPruef") = MyBase.CMD("CommandShowReportEPruef")

        ' FillMGDList dereferences m_SelectedElement, so an element must already be selected when
        ' the constructor reaches this call.
        FillMGDList()
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        Try
            LogHandler.LogDebug(GetType(MGDListViewModel), "CommandExecuted: " & e.Command.Name)

            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    ' DirectCast needs a SingleEntryCommandParameter; any other parameter throws,
                    ' and the Catch below ends the handler without further action.
                    Dim selectedGuid As String = (DirectCast(e.Param, SingleEntryCommandParameter)).GUID
                    ' m_SelectedElement is replaced only by an element of the main overview
                    ' type, so later fills, for example from filter toggles, stay below the
                    ' overview the list shows. While that type is unknown, as in the base
                    ' constructor's replay of the last view, any element is taken.
                    Dim viewedElement As PIDXEntry = DataElements.SelectElement(m_ds, selectedGuid, "")
                    If m_TypeMGDMain Is Nothing Then m_SelectedElement = viewedElement

                    If ((Not viewedElement Is Nothing) AndAlso (Not m_TypeMGDMain Is Nothing)) Then
                        ' Viewing an element of any other type leaves the current list and
                        ' selection as they are.
                        If (viewedElement.TypeId = m_TypeMGDMain.TypeId) Then
                            m_SelectedElement = viewedElement
                            FillMGDList()
                        End If
                    End If
                Case Commands.MGD_DataImported
                    ' After an import the marker is cleared and the list reloaded from the
                    ' database for the same root element.
                    m_LastElementListFilled = String.Empty
                    FillMGDList()
            End Select

        Catch ex As Exception

        End Try
    End Sub

    Private Sub FillMGDList()
        ' Dereferences m_SelectedElement, so a root element must have been viewed before any fill.
        m_LastElementListFilled = m_SelectedElement.HID.ToString

        ' The Kopf_Guid of the current selection is remembered so that row can be selected again
        ' after the table has been rebuilt.
        Dim guidBefore As String = If(m_SelectedItem Is Nothing, Nothing, m_SelectedItem.Kopf_Guid)
        m_MGDList = DBLayerMGD.SelectMGDList(m_ds, m_SelectedElement.HID)

        'Library von Matrixoptionen hinzufügen
        m_MGDList = AppendMGDItemsFromMatrixOptions(m_MGDList)

        If Not m_MGDList Is Nothing Then
            ' TypeImage and TypeTooltip are filled only for rows whose TYPE_UID is a registered
            ' object type; other rows keep DBNull in both columns.
            m_MGDList.Columns.Add("TypeImage", GetType(ImageSource))
            m_MGDList.Columns.Add("TypeTooltip", GetType(String))
            For Each row As DataRow In m_MGDList.Rows
                If (m_AppSpace.ObjectTypes.ContainsKey(row("TYPE_UID"))) Then
                    row("TypeImage") = m_AppSpace.ObjectTypes(row("TYPE_UID")).Image.Image.Image
                    row("TypeTooltip") = m_AppSpace.ObjectTypes(row("TYPE_UID")).Name
                End If
            Next
        End If

        ' With any of the three filters on, one row filter is built from clauses joined by AND and
        ' applied to a copy of the table.
        If FilterLastYear OrElse FilterOnlyDefect OrElse FilterDeleted Then
            'Following command is important: Do not delete this line!
            DBLayerMGD.SelectMaxProefKopfEndDate(m_ds, m_SelectedElement.HID)
            Dim rowfilter As String = ""

            If FilterLastYear Then
                ' Keeps rows with no fkenn_139 or whose fkenn_139 ends with a dot plus that row's
                ' lastFKENN_139; with the dd.MM.yyyy text OnPruefen writes, this compares the part
                ' after the last dot.
                rowfilter += " (fkenn_139 like '%.' + lastFKENN_139  or fkenn_139 is null) AND "
            End If

            If FilterOnlyDefect Then
                ' Keeps rows whose fkenn_147 is b or c and whose defect is not marked patched; a
                ' NULL patched value counts as not patched.
                rowfilter += "(fkenn_147='b' or fkenn_147='c') and (patched = False or patched is null) AND "
            End If

            If FilterDeleted Then
                ' The state clause is appended in both cases and comes last, so the string ends
                ' with ") " and never with a dangling AND.
                rowfilter += "(pidx_state=" & CInt(PIDXEntryState.None) & " or pidx_state=" & CInt(PIDXEntryState.Deleted) & ") "
            Else
                rowfilter += "(pidx_state=" & CInt(PIDXEntryState.None) & ") "
            End If

            If Not rowfilter = String.Empty Then
                ' TrimEnd works on characters, not on the substring, and strips any trailing
                ' space, A, N or D; since the string ends with ") " only the last space goes. With
                ' only FilterLastYear on the result is "( (fkenn_139 like … is null) AND
                ' (pidx_state=N))" where N is the numeric value of PIDXEntryState.None.
                rowfilter = rowfilter.TrimEnd(" AND ".ToCharArray)
                rowfilter = "(" & rowfilter & ")"

                ' CurrentRows skips deleted DataRows; ToTable copies the matching rows into a new
                ' table, which replaces m_MGDList.
                Dim dv As New DataView(m_MGDList, rowfilter, "", DataViewRowState.CurrentRows)
                m_MGDList = dv.ToTable
                m_MGDElementList = m_MGDList.DefaultView
            Else
                m_MGDElementList = m_MGDList.DefaultView
            End If
        Else
            ' Without any filter only rows in the None state are shown; ToTable then copies them,
            ' so the bound view belongs to a separate table rather than to m_MGDList itself.
            m_MGDList.DefaultView.RowFilter = "pidx_state=" & CInt(PIDXEntryState.None)
            m_MGDElementList = m_MGDList.DefaultView.ToTable.DefaultView
        End If

        ' Clearing first resets all detail views and sends the empty selection, even when the same
        ' row is selected again below.
        SelectedItem = Nothing

        ' In VB both Nothing and "" compare equal to String.Empty, so with no previous selection
        ' the search is skipped.
        If Not guidBefore = String.Empty Then
            For Each row In m_MGDElementList
                'Selektiertes Element setzen
                If row("guid").ToString = guidBefore Then
                    SelectedItem = row
                    Exit For
                End If
            Next
        End If

        ' Notified last, after the selection has been restored, so the view gets the finished
        ' list.
        OnPropertyChanged("MGDElementList")
    End Sub

    Private Sub FilterMGDList()

    End Sub

    Private Function AppendMGDItemsFromMatrixOptions(mgdList As DataTable) As DataTable
        ' Without an RkvId on the root element, or without a list, the table is returned
        ' unchanged.
        If Not mgdList Is Nothing AndAlso m_SelectedElement.RkvId <> String.Empty Then
            Dim rkvList As DataTable = DataElements.SelectElementsByRKV_ID(m_ds, m_SelectedElement.RkvId)
            Dim hidList As New HashSet(Of String)
            For Each row In rkvList.Rows
                ' Collects each other HID once: if the RKV rows carry HIDs A, B, B and the root's
                ' own C, the set ends as {A, B}.
                If CType(row("HID").ToString, HID) <> m_SelectedElement.HID AndAlso Not hidList.Contains(row("HID").ToString) Then
                    'alle HIDs ohne das aktuelle Element in Set einfügen
                    hidList.Add(row("HID").ToString)
                End If
            Next

            If hidList.Count > 0 Then
                Dim matrixOptionsList As DataTable = DBLayerMGD.SelectMGDListFromMatrixOptions(m_ds, hidList)
                For Each row As DataRow In matrixOptionsList.Rows
                    ' ItemArray is copied by position, so the matrix-option table must have the
                    ' same column order as the main list; AcceptChanges then marks the appended
                    ' rows Unchanged like the loaded ones.
                    mgdList.Rows.Add(row.ItemArray)
                Next

                mgdList.AcceptChanges()
            End If
        End If

        Return mgdList
    End Function

    Private Sub InitializeCommands()
        ' Each name is bound to its execute handler and, where given, a can-execute check that
        ' RaiseCanExecuteChanged re-evaluates.
        RegisterCommand(Of Object)("CommandPatchMangel", AddressOf OnPatchMangel, AddressOf OnCanPatchMangel)

        RegisterCommand(Of Object)("CommandCreateEPruef", AddressOf OnCreateEPruef, AddressOf OnCanCreateEPruef)

        RegisterCommand(Of Object)("CommandShowReportEPruef", AddressOf OnShowReportEPruef, AddressOf OnCanShowReportEPruef)

        RegisterCommand(Of Object)("CommandNewMGD", AddressOf OnNewMDGElement, AddressOf OnCanNewMGDElement)

        RegisterCommand(Of Object)("CommandDeactivateMGD", AddressOf OnDeactivateMGD, AddressOf OnCanDeactivateMGD)
        RegisterCommand(Of Object)("CommandActivateMGD", AddressOf OnActivateMGD, AddressOf OnCanActivateMGD)

        RegisterCommand(Of Object)("CommandSelectMGDElement", AddressOf OnSelectMGDElement, AddressOf OnCanSelectMGDElement)
        ' The double-click variant runs the same handler without any can-execute check.
        RegisterCommand(Of Object)("CommandSelectMGDElementDblClick", AddressOf OnSelectMGDElement)

        ' CommandPruefen is typed with DataRowView; its parameter is the maintenance row whose
        ' inspection is started.
        RegisterCommand(Of DataRowView)("CommandPruefen", AddressOf OnPruefen, AddressOf OnCanPruefen)
        RegisterCommand(Of Object)("CommandShowPruefung", AddressOf OnShowPruefung, AddressOf OnCanShowPruefung)

        RegisterCommand(Of Object)("CommandCreateEinweisung", AddressOf OnCreateEinweisung, AddressOf OnCanCreateEinweisung)
        RegisterCommand(Of Object)("CommandDeleteEinweisung", AddressOf OnDeleteEinweisung, AddressOf OnCanDeleteEinweisung)
        RegisterCommand(Of Object)("CommandSaveEinweisungen", AddressOf OnSaveEinweisungen, AddressOf OnCanSaveEinweisungen)
        RegisterCommand(Of Object)("CommandPrintEinweisung", AddressOf OnPrintEinweisungen, AddressOf OnCanPrintEinweisungen)

        RegisterCommand(Of Object)("CommandSavePruefPos", AddressOf OnSavePruefPos, AddressOf OnCanSavePruefPos)
    End Sub

    Private Sub OnPatchMangel(ByVal param As Object)
        Dim dlg As New FPatchMangel()
        ' The dialog opens with Behoben preset; only a true result writes the patch for the
        ' selected defect's kopf_uid and reloads the Maengel view.
        dlg.Behoben = True

        If dlg.ShowDialog Then
            DBLayerMGD.InsertMangelPatch(m_ds, m_SelectedMangelRow("kopf_uid").ToString, m_SelectedItem.tuv_id, dlg.PNR, dlg.BehobenAm, dlg.Comment)
            Maengel = DBLayerMGD.SelectMaengel(m_ds, m_SelectedItem.tuv_id).DefaultView
        End If
    End Sub

    Private Function OnCanPatchMangel(ByVal param As Object) As Boolean
        ' PATCHED is compared as lowercase text: True blocks the command, while False or DBNull,
        ' which gives an empty string, allow it when MGD_Write is available.
        If Not m_SelectedMangelRow Is Nothing AndAlso ((Not m_SelectedMangelRow("PATCHED").ToString.ToLower = "true")) Then
            Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
        End If

        Return False
    End Function

    Private Sub OnCreateEPruef(ByVal param As Object)
        ' The result is read straight after SHOW_GEPRUEF is set and stored as the EPruef link of
        ' the selected defect; SelectedItem is then assigned to itself to reload the details.
        RegionContextGePruef("SHOW_GEPRUEF") = 1
        Dim epruefGuid As Object = RegionContextGePruef("GEPRUEF_RESULT")
        DBLayerMGD.UpdateMangelEPruef(m_ds, m_SelectedMangelRow("MANGEL_ID"), epruefGuid)
        SelectedItem = SelectedItem
    End Sub

    Private Function OnCanCreateEPruef(ByVal param As Object) As Boolean
        ' Only the parameter EPRUEF_MANGEL can enable the command, and only for a defect row that
        ' has a MANGEL_ID.
        If param = "EPRUEF_MANGEL" AndAlso Not m_SelectedMangelRow Is Nothing AndAlso Not IsDBNull(m_SelectedMangelRow("MANGEL_ID")) Then
            Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
        End If

        Return False
    End Function

    Private Sub OnShowReportEPruef(ByVal param As String)
        Try
            ' CallingModule is registered for the report window and set back to an empty string
            ' after the Try block, so the reset also happens after an error.
            m_Container.RegisterInstance("CallingModule", "WI_IM_MGD")

            Dim dlg As FDialog = Reports.CreateReportWindow("Berichte Medizingeräte", Me.m_Container)
            Dim report = CType(CType(dlg.UIPart, Reports).DataContext, TORRANOR.Framework.Core.ReportsViewModel).ReportContent

            ' The selected EPruef row is taken from the shared region context, not from this
            ' class's own binding.
            m_SelectedEPruefRow = m_RegionContextGePruef("SelectedEPruefRow")

            GePruefListViewModel.ShowReportEPruef(m_ds, Me.m_AppSpace, dlg, report, m_RegionContextGePruef("SelectedEPruefRows"), m_RegionContextGePruef("SelectedEPruefRow"), m_SelectedItem.Pidx_Hid, New Guid(m_SelectedItem.Pidx_Uid), m_SelectedItem.Pidx_TypeId)


        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MGDListViewModel), "Fehler beim Öffnen des Berichts.", ex)
        End Try

        m_Container.RegisterInstance("CallingModule", String.Empty)
    End Sub

    Private Function OnCanShowReportEPruef(ByVal param As String) As Boolean
        Return Not m_SelectedEPruefRow Is Nothing
    End Function

    Private Sub OnDeactivateMGD(ByVal param As Object)
        If Xceed.Wpf.Toolkit.MessageBox.Show("Wollen Sie dieses Gerät wirklich deaktivieren?", "Gerät deaktivieren...", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' The device is set to the Deleted state; unless FilterDeleted is on, the refilled
            ' list no longer contains it.
            DataElements.UpdateElementState(m_ds, m_SelectedItem.Pidx_Uid, PIDXEntryState.Deleted, m_AppSpace.SecurityProvider.UID)

            FillMGDList()
            Xceed.Wpf.Toolkit.MessageBox.Show("Gerät erfolgreich deaktiviert.", "Gerät deaktivieren...", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Function OnCanDeactivateMGD(ByVal param As Object) As Boolean
        If Not m_SelectedItem Is Nothing AndAlso m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write) Then
            Dim entry As PIDXEntry = DataElements.SelectElement(m_ds, m_SelectedItem.Pidx_Uid, "")
            ' The decision is delegated to the application's TORRANOR_Object_Delete command with a
            ' one-element parameter list, so deactivation follows the same rules as deleting.
            Dim entryParam As New TORRANOR.Framework.Core.SingleEntryCommandParameter(entry.HID, entry.GUID, entry)
            Dim paramList As New Generic.List(Of SingleEntryCommandParameter)
            paramList.Add(entryParam)
            If (m_AppSpace.GetCommand("TORRANOR_Object_Delete").CanExecute(paramList)) Then
                Return True
            End If
        End If

        Return False
    End Function

    Private Sub OnActivateMGD(ByVal param As Object)
        If Xceed.Wpf.Toolkit.MessageBox.Show("Wollen Sie dieses Gerät wirklich aktivieren?", "Gerät aktivieren...", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            DataElements.UpdateElementState(m_ds, m_SelectedItem.Pidx_Uid, PIDXEntryState.None, m_AppSpace.SecurityProvider.UID)
            FillMGDList()

            Xceed.Wpf.Toolkit.MessageBox.Show("Gerät erfolgreich aktiviert.", "Gerät aktivieren...", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Function OnCanActivateMGD(ByVal param As Object) As Boolean
        If Not m_SelectedItem Is Nothing AndAlso m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write) Then
            Dim entry As PIDXEntry = DataElements.SelectElement(m_ds, m_SelectedItem.Pidx_Uid, "")

            ' Activation is offered only for devices in the Deleted or Inactive state.
            If (entry.State = PIDXEntryState.Deleted) OrElse (entry.State = PIDXEntryState.Inactive) Then
                Return True
            End If
        End If

        Return False
    End Function

    Private Sub OnNewMDGElement(ByVal param As Object)
        Dim tuvId As String = String.Empty

        Try
            m_NewMGDDlg = FDialog.CreateDialog(Of TORRANOR.Framework.Core.UI.ObjectEditingPanel)("Neues Element", m_AppSpace.UnityContainer, True)
            m_NewOEP = m_NewMGDDlg.Content

            ' The dialog gets a fixed size while the panel's NaN width and height let it size to
            ' the dialog.
            m_NewMGDDlg.Width = 660
            m_NewMGDDlg.Height = 660

            m_NewOEP.Width = Double.NaN
            m_NewOEP.Height = Double.NaN

            ' UI command registration is turned off and Save and Cancel are pointed at this class,
            ' so saving passes the TÜV-number check in OnSaveNewMDGElement.
            m_NewOEP.RegisterUICommands = False

            m_NewOEP.SaveCommand = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of TORRANOR.Framework.Core.SingleEntryCommandParameter)(AddressOf OnSaveNewMDGElement)
            m_NewOEP.CancelCommand = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of TORRANOR.Framework.Core.SingleEntryCommandParameter)(AddressOf OnCancelNewMDGElement)

            ' Creation goes on only when both the EL and the MECH device types are registered;
            ' otherwise a message is shown and nothing is created.
            If m_AppSpace.ObjectTypes.ContainsKey(FixedGUIDs.MGD_Geraet_EL) AndAlso _
                m_AppSpace.ObjectTypes.ContainsKey(FixedGUIDs.MGD_Geraet_MECH) Then

                Dim typeCreated As Boolean = True
                Dim objType As Guid = Guid.Empty

                ' For TUV: with no reserved numbers for the root HID the device is created without
                ' a number; with reserved numbers but none free, a message is shown and creation
                ' stops.
                If param = "TUV" Then
                    Dim tuvNrs As DataTable = DBLayerMGD.SelectReservedTuevNumberByHID(m_ds, m_SelectedElement.HID.ToString)

                    If tuvNrs Is Nothing OrElse tuvNrs.Rows.Count = 0 Then
                    Else
                        tuvId = DBLayerMGD.SelectNextFreeReservedTuevNumber(m_ds, m_SelectedElement.HID.ToString)
                        If tuvId = String.Empty Then
                            MsgBox("Gerät kann leider nicht angelegt werden, da keine freie TÜV Nummer mehr vorhanden ist!", MsgBoxStyle.Exclamation, "Gerät anlegen...")
                            typeCreated = False
                        End If

                        ' The number is marked as used by the current user before the element
                        ' exists; the cancel and error paths below release it again by passing
                        ' Nothing.
                        DBLayerMGD.UpdateReservedTuevNumberUsed(m_ds, tuvId, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                    End If

                    objType = FixedGUIDs.MGD_Geraet_TUV
                ElseIf param = "EL" Then
                    objType = FixedGUIDs.MGD_Geraet_EL
                ElseIf param = "MECH" Then
                    objType = FixedGUIDs.MGD_Geraet_MECH
                Else
                    ' Any other parameter creates no element and shows no dialog.
                    typeCreated = False
                End If

                If typeCreated Then
                    ' The new HID is derived from the root element's HID with "_" as separator, so
                    ' the device sits below the listed overview.
                    Dim newHid As HID = HID.NewHIDGuid(m_SelectedElement.HID.ToString, "_")
                    Dim mgdType As ObjectType = m_AppSpace.ObjectTypes(objType)
                    Dim guids As HashSet(Of String) = DataElements.InsertElement(m_ds, newHid, mgdType.TypeId, "Neues Element", mgdType.TableName, m_AppSpace.SecurityProvider.UID)
                    ' The entry is loaded by the first GUID returned by InsertElement.
                    Dim entry As PIDXEntry = DataElements.SelectElement(m_ds, guids(0), "")

                    If Not tuvId = String.Empty Then
                        'FIX: Die TuevId wird zwar richtig angelegt, jedoch dann angezeigt das sie noch nicht eingegeben wurde. Lösung speichern
                        Dim pidxRow As DataRow = DataElements.SelectFullElement(m_ds, entry)
                        ' tuv_id is written only when the full element row has that column.
                        If Not pidxRow Is Nothing AndAlso pidxRow.Table.Columns.Contains("tuv_id") Then
                            pidxRow("tuv_id") = tuvId
                        End If
                        DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, pidxRow.Table, False, m_AppSpace.SecurityProvider.UID)
                    End If

                    m_NewOEP.UseNewEdit = True
                    m_NewOEP.Entry = entry

                    ' Comparing with Not True is comparing with False: OnCancelNewMDGElement sets
                    ' False, and then the element created above is removed and its TÜV number
                    ' released; OnSaveNewMDGElement sets True and keeps it.
                    If m_NewMGDDlg.ShowDialog() = Not True Then
                        DataElements.RemoveElement(m_ds, m_NewOEP.Entry.GUID, m_AppSpace)

                        If Not tuvId = String.Empty Then
                            DBLayerMGD.UpdateReservedTuevNumberUsed(m_ds, tuvId, Nothing)
                        End If
                    End If

                    ' The dialog is disposed and cleared after either outcome.
                    m_NewMGDDlg.Dispose()
                    m_NewMGDDlg = Nothing
                End If
            Else
                MsgBox("Medizingerätedefinition wurde leider nicht gefunden!", MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            ' On an error the element and the reserved number are cleaned up; failures during
            ' cleanup are ignored so the original error is the one shown.
            Try
                DataElements.RemoveElement(m_ds, m_NewOEP.Entry.GUID, m_AppSpace)
                If Not tuvId = String.Empty Then
                    DBLayerMGD.UpdateReservedTuevNumberUsed(m_ds, tuvId, Nothing)
                End If
            Catch
            End Try

            LogHandler.ShowError(GetType(MGDListViewModel), "Fehler beim anlegen eines neuen Geräts." & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Function OnCanNewMGDElement(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
    End Function

    Private Sub OnSaveNewMDGElement(ByVal param As TORRANOR.Framework.Core.SingleEntryCommandParameter)
        Dim oepVm = CType(m_NewOEP.DataContext, TORRANOR.Framework.Core.ObjectEditingPanelViewModel)
        Dim ret As Boolean = False

        ' The uniqueness check excludes the element's own GUID and is skipped for an empty tuv_id.
        If Not oepVm.Data("tuv_id").ToString = String.Empty Then
            ret = DBLayerMGD.ExistsMGDItem(m_ds, oepVm.Data("tuv_id").ToString, New Guid(param.GUID))
        End If

        If ret Then
            MsgBox("Diese TÜV Id ist bereits vergeben.", MsgBoxStyle.Exclamation)
            ' Leaving here keeps the dialog open, so the user can change the number and save
            ' again.
            Exit Sub
        End If

        ' Saving goes through the panel, and DialogResult True makes ShowDialog in OnNewMDGElement
        ' return True, so the element is kept.
        CType(m_NewMGDDlg.Content, TORRANOR.Framework.Core.UI.ObjectEditingPanel).OnSave(oepVm.EntryParam)

        m_NewMGDDlg.DialogResult = True
        m_NewMGDDlg.Close()
        m_LastElementListFilled = String.Empty
        FillMGDList()
    End Sub

    Private Sub OnCancelNewMDGElement(ByVal param As TORRANOR.Framework.Core.SingleEntryCommandParameter)
        ' DialogResult False makes OnNewMDGElement remove the new element and release its TÜV
        ' number.
        m_NewMGDDlg.DialogResult = False
        m_NewMGDDlg.Close()
    End Sub

    Private Function OnCanSelectMGDElement(ByVal param As Object) As Boolean
        Return (Not m_SelectedItem Is Nothing)
    End Function

    Private Sub OnSelectMGDElement(ByVal param As Object)
        Try
            ' A HID starting with MGD is selected in this application's object tree; any other HID
            ' switches to the application space it is assigned to, or a message is shown when none
            ' is found.
            If m_SelectedItem.Pidx_Hid Like "MGD*" Then
                Dim syncCommand As UICommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")

                If Not syncCommand Is Nothing Then
                    syncCommand.Execute(New SingleEntryCommandParameter(m_SelectedItem.Pidx_Hid, m_SelectedItem.Pidx_Uid, DataElements.SelectElement(m_ds, m_SelectedItem.Pidx_Uid, "")))
                End If
            Else
                Dim elementHid As String = m_SelectedItem.Pidx_Hid
                Dim assignedAppSpaceUID As String = DataAppSpaces.GetAppSpaceUid(m_ds, elementHid)

                If Not elementHid = String.Empty AndAlso Not assignedAppSpaceUID = String.Empty Then
                    PlugInManager.PluginSwitch.SwitchPluginTORRANOR(assignedAppSpaceUID, elementHid)
                Else
                    MsgBox("Es konnte keine Zuweisung gefunden werden!", MsgBoxStyle.Information, "Medizingeräte...")
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MGDListViewModel), "Fehler beim selektieren des Medizingerätes.", ex)
        End Try
    End Sub

    Private Function OnCanPruefen(ByVal param As DataRowView) As Boolean
        Return Not m_SelectedItem Is Nothing AndAlso _
            m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
    End Function

    Private Sub OnPruefen(ByVal param As DataRowView)
        Try
            'Wartung anlegen, wenn keine vorhanden
            If IsDBNull(param("INS_ID")) Then
                DBLayerWI.InsertMaintainInstance(m_ds, param("ASSIGN_UID"), param("PIDX_HID"), Nothing, Now, Now, String.Empty, String.Empty, String.Empty, 0, "MAN", 0, 0)

                'Erzeugte Subwartung selektieren
                Dim row As DataRow = DBLayerWI.SelectMaintainList(m_ds, Nothing, m_SelectedItem.Pidx_Hid, False, False, False, True, False).Select("ASSIGN_UID = '" & param("ASSIGN_UID").ToString & "'")(0)
                param.Row.ItemArray = row.ItemArray
            End If

            ' Checked again because the block above may just have filled INS_ID.
            If Not IsDBNull(param("INS_ID")) Then
                'WI starten
                Dim dlg As FDialog = FDialog.CreateDialog(Of MTStartOptions)("Wartung abschießen und neu starten...", m_Container)
                dlg.UIPart.ViewModel = (m_Container.Resolve(Of MTStartOptionsViewModel))
                DirectCast(dlg.UIPart, MTStartOptions).cmdOK.Content = "OK"
                Dim prop As MTStartOptionsViewModel = dlg.UIPart.ViewModel

                Dim pnr As String = If(param("INS_REMINDPNR") <> String.Empty, param("INS_REMINDPNR"), String.Empty)
                ' Person numbers are turned into names using ";" as the separator for the dialog.
                Dim names As String = If(pnr <> String.Empty, FMPerson.PNRs2Names(m_ds, pnr, ";"), String.Empty)
                Dim mails As String = If(param("INS_REMINDMAIL") <> String.Empty, param("INS_REMINDMAIL"), String.Empty)

                Dim dateMt As Date = FMCommon.FromX14Date(param("INS_DATEMT"))

                Dim dateRemindo As Date? = FMCommon.FromX14Date(param("INS_DATEREMIND"))

                ' The next due date is calculated from INS_DATEMT and the reminder date from
                ' INS_DATEREMIND, both with the row's interval, type and time window.
                Dim dateNextLast As Date? = DBLayerWI.CalculateNextDate(m_ds, param("INTERVALL"), param("ITYPE_ID"), New Date?(dateMt), param("DEF_ZEIT").ToString, param("DEF_ENDZEIT").ToString)
                Dim dateRemind As Date? = DBLayerWI.CalculateNextDate(m_ds, param("INTERVALL"), param("ITYPE_ID"), New Date?(dateRemindo), param("DEF_ZEIT").ToString, param("DEF_ENDZEIT").ToString)

                ' A next date outside the definition's validity presets StopMT and flags the date
                ' as invalid before the dialog is shown.
                If Not dateNextLast Is Nothing AndAlso Not DBLayerWI.IsMaintainGueltig(m_ds, param("DEF_UID"), dateNextLast) Then
                    prop.StopMT = True
                    prop.IsNextDateValid = False
                End If

                prop.IsNext = True
                prop.DateNextLast = dateNextLast
                prop.DateRemind = dateRemind
                prop.Names = names
                prop.PNRs = pnr
                prop.Mails = mails
                prop.DateProcessed = Now

                ' Each True result from the dialog is handled below; a False result ends the loop
                ' without writing anything.
                While dlg.ShowDialog()
                    If prop.StopMT Then
                        ' With StopMT only the current instance is closed; no new maintenance or
                        ' inspection is started.
                        DBLayerWI.CloseMaintainInstance(m_ds, param("INS_ID"), False, prop.DateProcessed)
                        Exit While
                    Else
                        prop = dlg.UIPart.ViewModel
                        pnr = If(prop.PNRs <> String.Empty, prop.PNRs, String.Empty)
                        mails = If(prop.Mails <> String.Empty, prop.Mails, String.Empty)
                        dateRemindo = prop.DateRemind

                        ' When CheckDates reports a date that could not be calculated, a message
                        ' is shown and a new dialog with the same view model is opened, so the
                        ' loop shows it again.
                        If DBLayerWI.CheckDates(m_ds, param("INTERVALL"), param("ITYPE_ID"), dateRemind, dateNextLast, prop.DateNextLast, prop.IsNext, param("DEF_ZEIT").ToString, param("DEF_ENDZEIT").ToString) Then
                            MsgBox("Bitte prüfen Sie ihre Eingaben da ein Datum nicht berechnet werden konnte.", MsgBoxStyle.Exclamation, "Neue Wartung...")
                            dlg = FDialog.CreateDialog(Of MTStartOptions)("Wartung starten...", m_Container)
                            dlg.UIPart.ViewModel = prop
                        Else
                            DBLayerWI.CheckDates(m_ds, param("INTERVALL"), param("ITYPE_ID"), dateRemind, dateNextLast, prop.DateNextLast, prop.IsNext, param("DEF_ZEIT").ToString, param("DEF_ENDZEIT").ToString)
                            Dim typeID As Integer = 0
                            Dim typeName As String = "MAN"


                            ' The current instance is closed before the next one is inserted with
                            ' the calculated next and reminder dates and the reminder date the
                            ' user entered.
                            DBLayerWI.CloseMaintainInstance(m_ds, param("INS_ID"), False, prop.DateProcessed)
                            'Neue Wartung starten
                            DBLayerWI.InsertMaintainInstance(m_ds, param("ASSIGN_UID"), param("PIDX_HID"), dateNextLast, dateRemind, dateRemindo, pnr, mails, prop.Comment, typeID, typeName, 0, 0)

                            ' A new Pruefkopf row is created with a new GUID that links the copied
                            ' inspection steps and the Pruefung row created below.
                            Dim tabNewKopf As DataTable = MGDMainViewModel.CreatePruefKopfTab
                            Dim rowNewKopf As DataRow = tabNewKopf.NewRow
                            Dim newKopfGuid As Guid = Guid.NewGuid

                            rowNewKopf("GUID") = newKopfGuid
                            rowNewKopf("FKENN_ID") = m_SelectedItem.tuv_id
                            ' Both dates are written as dd.MM.yyyy text; FillMGDList's last-year
                            ' filter reads fkenn_139 in this form.
                            rowNewKopf("FKENN_138") = FMCommon.FromX14Date(param("INS_DATEMT")).ToString("dd.MM.yyyy")
                            rowNewKopf("FKENN_139") = FMCommon.FromX14Date(param("INS_DATEMT")).ToString("dd.MM.yyyy")

                            DBLayerMGD.InsertUpdatePruefKopf(m_ds, rowNewKopf)

                            'Hole Typ Dokument
                            Dim element As PIDXEntry = DataElements.SelectElement(m_ds, m_SelectedItem.Pidx_Uid, "")

                            'Lege GeräteDaten zuerst neu an
                            DBLayerMGD.CopyPruefPos(m_ds, element.TypeId, m_SelectedItem.tuv_id, newKopfGuid)

                            Dim tabPruefung As DataTable = DBLayerMGD.SelectPruefungTable(m_ds)
                            Dim rowNewPruef As DataRow = tabPruefung.NewRow

                            ' Boolean columns start as False instead of DBNull so the report's
                            ' bindings get a value.
                            For Each columnPruef As DataColumn In tabPruefung.Columns
                                If columnPruef.DataType Is GetType(Boolean) Then
                                    rowNewPruef(columnPruef) = False
                                End If
                            Next

                            tabPruefung.Rows.Add(rowNewPruef)
                            m_Pruefung = tabPruefung.DefaultView(0)

                            Dim newPruefGuld As Guid = Guid.NewGuid

                            m_Pruefung("GUID") = newPruefGuld
                            m_Pruefung("PRUEFKOPF_GUID") = newKopfGuid

                            m_PruefDlg = FDialog.CreateDialog(Of Pruefbericht)("Pruefbericht", m_AppSpace.UnityContainer, True)
                            m_Pruefbericht = m_PruefDlg.Content
                            m_Pruefbericht.Data.DataContext = m_Pruefung

                            ' Save inserts m_Pruefung through OnPruefberichtSave; Cancel only
                            ' closes, and the Pruefkopf and steps written above remain.
                            AddHandler m_Pruefbericht.Save, AddressOf OnPruefberichtSave
                            AddHandler m_Pruefbericht.Cancel, AddressOf OnPruefberichtCancel

                            m_PruefDlg.SizeToContent = SizeToContent.Width
                            m_PruefDlg.ShowDialog()

                            Exit While
                        End If
                    End If
                End While
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MGDListViewModel), "Fehler bei der Prüfung!", ex)
        End Try
        ' After the Try block, even after an error, the list is refilled and the details reloaded.
        m_LastElementListFilled = String.Empty
        FillMGDList()
        SelectedItem = SelectedItem
    End Sub

    Private Sub OnPruefberichtSave()
        ' The row bound to the dialog is written, and then the dialog is closed and all three
        ' fields cleared for the next Pruefbericht.
        DBLayerMGD.InsertPruefung(m_ds, m_Pruefung.Row)

        m_PruefDlg.Close()
        m_PruefDlg = Nothing
        m_Pruefbericht = Nothing
        m_Pruefung = Nothing
    End Sub

    Private Sub OnPruefberichtCancel()
        m_PruefDlg.Close()
        m_PruefDlg = Nothing
        m_Pruefbericht = Nothing
        m_Pruefung = Nothing
    End Sub

    Private Sub OnCreateEinweisung(ByVal param As Object)
        ' The new instruction row is only added to the table in the Added state; it reaches the
        ' database when CommandSaveEinweisungen runs.
        Dim tabrow As DataRow = m_Einweisungen.Table.NewRow

        tabrow("PIDX_UID") = m_SelectedItem.Pidx_Uid
        tabrow("UNTERWEISUNG_DATUM") = Date.Now
        tabrow("UNTERWEISUNG_DAUER") = "1 Stunde"
        tabrow("ABGESCHLOSSEN") = False


        m_Einweisungen.Table.Rows.Add(tabrow)
    End Sub

    Private Function OnCanCreateEinweisung() As Boolean
        Return Not SelectedItem Is Nothing AndAlso m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
    End Function

    Private Sub OnDeleteEinweisung(ByVal param As Object)
        ' Deleting a row that was never saved removes it outright; a saved row is marked Deleted
        ' and removed from the database on the next save.
        SelectedEinweisung.Delete()
    End Sub

    Private Function OnCanDeleteEinweisung(ByVal param As Object) As Boolean
        Return Not SelectedEinweisung Is Nothing AndAlso m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
    End Function

    Private Sub OnSaveEinweisungen(ByVal param As Object)
        For Each row As DataRow In Einweisungen.Table.Rows
            Select Case row.RowState
                Case DataRowState.Added, DataRowState.Modified
                    DBLayerMGD.InsertUpdateEinweisung(m_ds, row)
                Case DataRowState.Deleted
                    ' Current values of a deleted DataRow cannot be read, so the ID comes from the
                    ' Original version.
                    DBLayerMGD.DeleteEinweisung(m_ds, row("ID", DataRowVersion.Original))
            End Select
        Next

        ' AcceptChanges runs after the loop, so every handled row counts as unchanged afterwards
        ' and is not written twice.
        Einweisungen.Table.AcceptChanges()
    End Sub

    Private Function OnCanSaveEinweisungen(ByVal param As Object) As Boolean
        Return Not SelectedItem Is Nothing AndAlso m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
    End Function

    Private Sub OnPrintEinweisungen(ByVal param As Object)
        Dim pArray(0) As String
        pArray(0) = "000000-000-000"
        Dim reportsPath As String = ISH.PlugInLib.PlugInManager.ReportsPath
        ' Opens the report window on the fixed report Einweisung and disables switching to another
        ' report.
        Dim dlgReport As New BLL.DRARALIO.FReports(reportsPath, "TORRANOR-APP-WI_MGD", pArray, m_ds.Connection, "", "Administrator", BLL.DRARALIO.ReportWindowStyle.NormalSize, CType(0, BLL.DRARALIO.EnumReportAusgabe))

        With dlgReport
            .Filter = CType(5, ISH.BLL.DRARALIO.FReports.FilterScope)
            .SelectedReport = "Einweisung"
            .SelectReportEnabled = False

            .Show()
            .RunReport()
        End With
    End Sub

    Private Function OnCanPrintEinweisungen(ByVal param As Object) As Boolean
        ' Printing needs read or write permission for MGD.
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write) OrElse m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Read)
    End Function

    Private Sub OnShowPruefung(ByVal param As Object)
        m_PruefDlg = FDialog.CreateDialog(Of Pruefbericht)("Pruefbericht", m_AppSpace.UnityContainer, True)
        m_Pruefbericht = m_PruefDlg.Content

        ' The first Pruefung row for the selected device's Kopf_Guid is bound to the dialog.
        m_Pruefung = DBLayerMGD.SelectPruefungByKopfGUID(m_ds, New Guid(m_SelectedItem.Kopf_Guid)).DefaultView(0)

        For Each c As DataColumn In m_Pruefung.Row.Table.Columns
            ' DBNull Boolean values are set to False so the report's bindings get a value.
            If c.DataType Is GetType(Boolean) AndAlso IsDBNull(m_Pruefung.Row.Item(c)) Then
                m_Pruefung.Row.Item(c) = False
            End If
        Next

        m_Pruefbericht.Data.DataContext = m_Pruefung

        AddHandler m_Pruefbericht.Save, AddressOf OnPruefberichtSave
        AddHandler m_Pruefbericht.Cancel, AddressOf OnPruefberichtCancel

        m_PruefDlg.SizeToContent = SizeToContent.Width
        m_PruefDlg.ShowDialog()

        ' After the dialog closes the list is refilled and the details reloaded, so saved changes
        ' appear.
        m_LastElementListFilled = String.Empty
        FillMGDList()
        SelectedItem = SelectedItem
    End Sub

    Private Function OnCanShowPruefung(ByVal param As Object) As Boolean
        Dim dt As DataTable = Nothing

        Try
            ' Only TUV devices with a Kopf_Guid qualify; a Kopf_Guid that is not a GUID throws in
            ' New Guid, the Catch leaves dt as Nothing and the check returns False.
            If Not m_SelectedItem Is Nothing AndAlso m_SelectedItem.Pidx_TypeId = FixedGUIDs.MGD_Geraet_TUV AndAlso m_SelectedItem.Kopf_Guid <> String.Empty Then
                dt = DBLayerMGD.SelectPruefungByKopfGUID(m_ds, New Guid(m_SelectedItem.Kopf_Guid))
            End If
        Catch ex As Exception
        End Try

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub OnSavePruefPos(ByVal param As Object)
        For Each row As DataRow In PruefPos.Table.Rows
            Select Case row.RowState
                Case DataRowState.Modified
                    ' Only modified step rows are written; added and deleted rows are ignored.
                    DBLayerMGD.InsertUpdatePruefPos(m_ds, row)

                    'Alle Daten als String abspeichern
                    Dim pruefung As DataRowView = DBLayerMGD.SelectPruefungByKopfGUID(m_ds, CType(row("GUID_KOPF"), Guid)).DefaultView(0)
                    Dim value As String = row("FKENN_434").ToString
                    ' The step name in FKENN_11 picks the target fields: for Geräteableitstrom
                    ' with FKENN_434 "Ja", ABLEIT_GERAET_PRUEF becomes True and ABLEIT_GERAET
                    ' takes FKENN_435; any text other than ja in any case gives False.
                    Select Case row("FKENN_11").ToString
                        Case "Sichtprüfung" : If value.ToLower = "ja" Then pruefung("SICHTPRUEFUNG") = True Else pruefung("SICHTPRUEFUNG") = False
                        Case "Geräteableitstrom"
                            If value.ToLower = "ja" Then pruefung("ABLEIT_GERAET_PRUEF") = True Else pruefung("ABLEIT_GERAET_PRUEF") = False
                            pruefung("ABLEIT_GERAET") = row("FKENN_435")
                        Case "Patientenableitstrom"
                            If value.ToLower = "ja" Then pruefung("ABLEIT_PATIENT_PRUEF") = True Else pruefung("ABLEIT_PATIENT_PRUEF") = False
                            pruefung("ABLEIT_PATIENT") = row("FKENN_435")
                        Case "Isolationswiderstand" : If value.ToLower = "ja" Then pruefung("ISOLATIONSWIDERSTAND_PRUEF") = True Else pruefung("ISOLATIONSWIDERSTAND_PRUEF") = False
                            pruefung("ISOLATIONSWIDERSTAND") = row("FKENN_435")
                        Case "Schutzleiterwiderstand" : If value.ToLower = "ja" Then pruefung("SCHUTZLEITERWIDERSTAND_PRUEF") = True Else pruefung("SCHUTZLEITERWIDERSTAND_PRUEF") = False
                            pruefung("SCHUTZLEITERWIDERSTAND") = row("FKENN_435")
                    End Select

                    ' The Pruefung row is written again for each modified step, with that step's
                    ' result included.
                    DBLayerMGD.InsertPruefung(m_ds, pruefung.Row)

            End Select
        Next

        ' Accepting changes marks the steps unchanged so the next save does not write them again.
        PruefPos.Table.AcceptChanges()
    End Sub

    Private Function OnCanSavePruefPos(ByVal param As Object) As Boolean
        Return Not SelectedItem Is Nothing AndAlso m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
    End Function


End Class

' Backs an inventory list: it loads the inventories the user may see into Inventur and the
' elements of the chosen inventory into InventurElements. It also offers commands to create, close
' and export inventories and to show element changes. Toggling ShowClosed, the Reload command and
' finished object edit or view commands all run QueryInventur. QueryInventur reloads the table and
' restores the selection, and the SelectedInventur setter then reloads the elements. Creating an
' inventory opens a non-modal dialog whose Closing handler saves the header and its planned
' elements and reloads with the new inventory selected.
Imports ISH.XMLStructure
Imports System.Data
Imports System.ComponentModel
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Data
Imports TORRANOR.Framework.Core.ModuleLayers
Imports Microsoft.Practices.Prism.Commands
Imports ISH
Imports ISH.PlugInLib
Imports System.Windows.Forms
Imports ISH.BLL.Report
Imports System.Windows

Public Class InventurListeViewModel
    Inherits ViewModelBase

    Private m_PluginManager As PlugInManager

    ''' <summary>
    ''' Registers the Reload and export commands by name with the base class and loads the list
    ''' once, so the view has data right after construction. The plugin manager is kept for the
    ''' current-user filter in QueryInventur.
    ''' </summary>
    Public Sub New(ByVal Container As Unity.IUnityContainer, ByVal appSpace As TORRANOR.Framework.Core.ApplicationSpace, ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal ds As ISHDataSource, ByVal pm As PlugInManager)
        MyBase.New(eventaggregator, appSpace, Container, ds)
        m_PluginManager = pm
        RegisterCommand(Of Object)("Reload", AddressOf Relaod)
        RegisterCommand(Of Object)("CommandExportInventoryElements", AddressOf OnExportInventoryElements)
        QueryInventur()
    End Sub

    ''' <summary>
    ''' After an object edit or view command finishes, the list is reloaded so changed inventory
    ''' data shows up. Other commands get only the base handling.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                QueryInventur()
        End Select
    End Sub

    ''' <summary>
    ''' Target of the registered Reload command and of CreateInventur_Closing. A non-null Guid makes
    ''' that inventory the selection after the reload.
    ''' </summary>
    Friend Sub Relaod(Optional selectInvUid As Guid? = Nothing)
        QueryInventur(selectInvUid)
    End Sub

    Private Sub QueryInventur(Optional selectInvUid As Guid? = Nothing)
        Try
            ' Nothing is loaded unless the user holds either show right. Without one, Inventur
            ' keeps its previous view.
            If (m_AppSpace.SecurityProvider.IsCommandAviable(Commands.INV_ShowInventory) OrElse m_AppSpace.SecurityProvider.IsCommandAviable(Commands.INV_ShowAllInventory)) Then
                Dim tDt As DataTable = ITDoc.DBLayerInventar.LoadInventur(m_ds, ShowClosed)
                ' The selection to restore is the current row's UID, but an explicit selectInvUid
                ' wins. For example, after creating an inventory, the new UID is selected instead
                ' of the old one.
                Dim tInvUid As Guid? = Nothing
                If (Me.SelectedInventur IsNot Nothing) Then
                    tInvUid = Me.SelectedInventur("INVENTORY_UID")
                End If
                If (selectInvUid IsNot Nothing) Then
                    tInvUid = selectInvUid
                End If
                ' Inventuren ausfiltern, wenn der Anwender keine Berechtigung für alle Inventuren hat
                If (Not m_AppSpace.SecurityProvider.IsCommandAviable(Commands.INV_ShowAllInventory)) Then
                    ' Walking backwards keeps the remaining indexes valid even if Delete removes a
                    ' row at once. Users with the show-all right skip this filter and see every
                    ' loaded inventory.
                    For i As Integer = tDt.Rows.Count - 1 To 0 Step -1
                        ' Inventuren ausfiltern, die nicht vom angemeldeten Benutzer angelegt wurden
                        If (tDt.Rows(i)("CRUID") <> m_PluginManager.SecurityProvider.CurrentUser.ID) Then
                            tDt.Rows(i).Delete()
                        End If
                    Next
                End If
                ' Commits the deletions so the view exposes only the rows the user may see.
                tDt.AcceptChanges()
                Inventur = tDt.DefaultView
                ' Both commands re-query their can-execute state because the list was replaced.
                CommandCloseInventur.RaiseCanExecuteChanged()
                CommandShowChanges.RaiseCanExecuteChanged()
                If (tInvUid IsNot Nothing) Then
                    ' Looks the row up by UID in the new view, because the old DataRowView belongs
                    ' to the replaced table. If no row matches, for example because it was
                    ' filtered out, the selection becomes Nothing and the elements view is
                    ' cleared.
                    Dim tRow As DataRowView = (From tRow2 As Object In Inventur Where tRow2("INVENTORY_UID") = tInvUid).FirstOrDefault()
                    Me.SelectedInventur = tRow
                End If
            End If
        Catch ex As Exception
            ' Load errors are shown through LogHandler instead of propagating, and the previous
            ' Inventur view stays in place.
            LogHandler.ShowError(GetType(InventurListeViewModel), "Fehler beim Laden der Inventuren.", ex)
        End Try
    End Sub

    Private m_Inventur As DataView
    Public Property Inventur As DataView
        Get
            Return m_Inventur
        End Get
        Set(ByVal value As DataView)
            m_Inventur = value
            OnPropertyChanged("Inventur")
        End Set
    End Property

    Private m_SelectedInventur As DataRowView
    Public Property SelectedInventur As DataRowView
        Get
            Return m_SelectedInventur
        End Get
        Set(ByVal value As DataRowView)
            ' Setting the selection reloads its elements before the change notification. This way
            ' bindings reacting to SelectedInventur already find matching InventurElements.
            m_SelectedInventur = value
            QueryInventurElements()
            OnPropertyChanged("SelectedInventur")
        End Set
    End Property

    Private m_SelectedInventuren As IList
    ''' <summary>
    ''' Multi-selection from the view. Only the export reads it, and it expects DataRowView items.
    ''' </summary>
    Public Property SelectedInventuren As IList
        Get
            Return m_SelectedInventuren
        End Get
        Set(ByVal value As IList)
            m_SelectedInventuren = value
            OnPropertyChanged("SelectedInventuren")
        End Set
    End Property

#Region "TORRANOR.Object lesen"

    Private m_SelectInTreeCommand As UICommand
    Private m_SelectedInventurEntry As PIDXEntry

#End Region

    Private m_InventurElements As DataView
    Public Property InventurElements As DataView
        Get
            Return m_InventurElements
        End Get
        Set(ByVal value As DataView)
            m_InventurElements = value
            OnPropertyChanged("InventurElements")
        End Set
    End Property

    ''' <summary>
    ''' Loads the elements of the selected inventory by its INVENTORY_UID and clears them when
    ''' nothing is selected. On an error the previous element view is kept.
    ''' </summary>
    Private Sub QueryInventurElements()
        Try
            If (SelectedInventur IsNot Nothing) Then
                Dim tDt As DataTable = ITDoc.DBLayerInventar.LoadInventurElements(m_ds, SelectedInventur("INVENTORY_UID"))
                InventurElements = tDt.DefaultView
            Else
                InventurElements = Nothing
            End If
            CommandShowChanges.RaiseCanExecuteChanged()
        Catch ex As Exception
            LogHandler.ShowError(GetType(InventurListeViewModel), "Fehler beim Laden der Inventur-Element.", ex)
        End Try
    End Sub

    Private m_SelectedInventurElement As DataRowView
    Public Property SelectedInventurElement As DataRowView
        Get
            Return m_SelectedInventurElement
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedInventurElement = value
            OnPropertyChanged("SelectedInventurElement")
        End Set
    End Property

    Private m_ShowClosed As Boolean
    Public Property ShowClosed As Boolean
        Get
            Return m_ShowClosed
        End Get
        Set(ByVal value As Boolean)
            ' Any assignment, even of the same value, reloads the list at once with the new flag.
            ' The current selection is kept where it still exists.
            m_ShowClosed = value
            QueryInventur()
            OnPropertyChanged("ShowClosed")
        End Set
    End Property

#Region "Commands"

    Private m_CommandShowChanges As New DelegateCommand(Of Object)(AddressOf OnShowChanges, AddressOf OnCanShowChanges)
    Public ReadOnly Property CommandShowChanges As DelegateCommand(Of Object)
        Get
            Return m_CommandShowChanges
        End Get
    End Property

    ''' <summary>
    ''' Does nothing unless the parameter is an element's Guid. The Guid is passed to the changes
    ''' dialog's view model before the dialog is shown modally, owned by the process's main window.
    ''' </summary>
    Private Sub OnShowChanges(ByVal param As Object)
        Try
            If (param IsNot Nothing AndAlso TypeOf (param) Is Guid) Then
                Dim tView As FDialog = FDialog.CreateDialog(Of InventurChanges, InventurChangesViewModel)("Änderungen...", m_AppSpace.UnityContainer, True)
                CType(tView.UIPart, IUIPart(Of InventurChangesViewModel)).ViewModel.ElementUid = CType(param, Guid)
                tView.Width = 800
                tView.Height = 600
                tView.ShowDialog(Process.GetCurrentProcess.MainWindowHandle)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(InventarListeViewModel), "Fehler beim Laden der Änderungen.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The command stays enabled, because OnShowChanges itself ignores parameters that are not a
    ''' Guid.
    ''' </summary>
    Private Function OnCanShowChanges(ByVal param As Object) As Boolean
        Return True
    End Function

    Private m_CommandCloseInventur As New DelegateCommand(Of Object)(AddressOf OnCloseInventur, AddressOf OnCanCloseInventur)
    Public ReadOnly Property CommandCloseInventur As DelegateCommand(Of Object)
        Get
            Return m_CommandCloseInventur
        End Get
    End Property

    Private Sub OnCloseInventur(param As Object)
        Try
            ' The edit right is checked again on execution. Without it only a message is shown and
            ' nothing changes.
            If (m_AppSpace.SecurityProvider.IsCommandAviable(Commands.INV_EditInventory)) Then
                If (param IsNot Nothing AndAlso TypeOf (param) Is DataRowView) Then
                    ' Only a row whose STATE is 10 can be closed. Any other state is reported as
                    ' already closed.
                    If (CType(param, DataRowView)("STATE") = 10) Then
                        If (MsgBox("Möchten Sie Inventur wirklich abschließen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Inventur abschließen ...") = MsgBoxResult.Yes) Then
                            ' Scan data changes are applied first. The inventory is closed in the
                            ' database only when that returns True, so a failed apply leaves it
                            ' open and reports an error.
                            If (ITDoc.DBLayerInventar.ApplyInventoryScanDataChanges(m_ds, param("INVENTORY_UID"), TORRANOR.Framework.Core.Infrastructure.InfrastructureContainer)) Then
                                ITDoc.DBLayerInventar.CloseInventur(m_ds, param("INVENTORY_UID"), m_AppSpace.SecurityProvider.UID)
                                ' The local row is set to STATE 20 and committed so the view
                                ' reflects the close before the full reload below. The row is
                                ' expected to come from the current Inventur table.
                                CType(param, DataRowView)("STATE") = 20
                                Me.m_Inventur.Table.AcceptChanges()
                                CommandCloseInventur.RaiseCanExecuteChanged()
                                MsgBox("Inventur abgeschlossen!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Inventur abschließen ...")
                                QueryInventur()
                            Else
                                LogHandler.ShowError(GetType(InventurListeViewModel), "Fehler beim Anwenden der Inventur-Änderungsdaten.", Nothing)
                            End If
                        End If
                    Else
                        MsgBox("Die Inventur wurde bereits abgeschlossen!", MsgBoxStyle.Exclamation, "Inventur abschließen ...")
                    End If
                End If
            Else
                MsgBox("Sie besitzen nicht die erforderlichen Rechte!", MsgBoxStyle.Exclamation, "Inventur abschließen ...")
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(InventarListeViewModel), "Fehler beim Abschließen der Inventur.", ex)
        End Try
    End Sub

    Private Function OnCanCloseInventur(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.INV_EditInventory)
    End Function

    Private m_CommandNewInventur As New DelegateCommand(Of Object)(AddressOf OnNewInventur, AddressOf OnCanNewInventur)
    Public ReadOnly Property CommandNewInventur As DelegateCommand(Of Object)
        Get
            Return m_CommandNewInventur
        End Get
    End Property

    ''' <summary>
    ''' Adds a row to the current Inventur view as the dialog's inventory, prefilled with the start
    ''' time now and new elements disallowed. Inventur must already be loaded, otherwise AddNew
    ''' fails and the error is shown. The dialog is non-modal, so saving happens only in
    ''' CreateInventur_Closing.
    ''' </summary>
    Private Sub OnNewInventur(param As Object)
        Try
            Dim tView As FDialog = FDialog.CreateDialog(Of CreateInventur, CreateInventurViewModel)("neue Inventur...", m_AppSpace.UnityContainer, True)
            Dim tCreateInventurViewModel As CreateInventurViewModel = CType(tView.UIPart, IUIPart(Of CreateInventurViewModel)).ViewModel
            tCreateInventurViewModel.Inventur = m_Inventur.AddNew
            tCreateInventurViewModel.Inventur("DATE_BEGINN") = Now
            tCreateInventurViewModel.Inventur("ALLOW_NEW_ELEMENTS") = False
            tView.Width = 800
            tView.SizeToContent = SizeToContent.Height
            AddHandler tView.Closing, AddressOf CreateInventur_Closing
            tView.Show(Process.GetCurrentProcess.MainWindowHandle)
        Catch ex As Exception
            LogHandler.ShowError(GetType(InventarListeViewModel), "Fehler beim Erstellen der Inventur.", ex)
        End Try
    End Sub

    Private Function OnCanNewInventur(param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.INV_EditInventory)
    End Function

    ''' <summary>
    ''' The reload after the Try runs on cancel, on failure and on success. tInvUid is set only
    ''' after all inserts succeed, so a failure reloads with the previous selection instead.
    ''' </summary>
    Private Sub CreateInventur_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim tInvUid As Guid? = Nothing
        Try
        If (sender IsNot Nothing AndAlso TypeOf (sender) Is FDialog AndAlso TypeOf (CType(sender, FDialog).UIPart) Is CreateInventur) Then
            Dim tCreateInventur As CreateInventur = CType(CType(sender, FDialog).UIPart, CreateInventur)
            Dim tCreateInventurViewModel As CreateInventurViewModel = tCreateInventur.ViewModel
            If (tCreateInventur.Result AndAlso tCreateInventurViewModel IsNot Nothing) Then
                tCreateInventurViewModel.Inventur.Row("APPSPACE_UID") = m_AppSpace.Id
                ' The UID must be set before GetSelectedElements, which copies vm.Inventur
                ' INVENTORY_UID into every planned element.
                tCreateInventurViewModel.Inventur.Row("INVENTORY_UID") = Guid.NewGuid
                ITDoc.DBLayerInventar.InsertInventur(m_ds, tCreateInventurViewModel.Inventur.Row, m_AppSpace.SecurityProvider.UID)
                Dim tDtSelected As DataTable = GetSelectedElements(tCreateInventurViewModel)
                If (tDtSelected?.Rows.Count > 0) Then
                    ITDoc.DBLayerInventar.InsertInventurElements(m_ds, tDtSelected, tCreateInventurViewModel.Inventur.Row("INVENTORY_UID"))
                End If
                tInvUid = tCreateInventurViewModel.Inventur.Row("INVENTORY_UID")
            End If
        End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(InventurListeViewModel), "Fehler beim Erstellen der Inventur.", ex)
        End Try
        Relaod(tInvUid)
    End Sub

    ''' <summary>
    ''' Builds a quoted, comma-separated list of the application space's assign type keys, for
    ''' example keys A and B give 'A','B', or an empty string when there are none. It then loads the
    ''' elements under those parents, limited to the dialog's source items.
    ''' </summary>
    Private Function GetSelectedElements(vm As CreateInventurViewModel) As DataTable
        Dim tDt As DataTable = Nothing
        Dim tParent As String = ""
        If (m_AppSpace.AssignTypes.Count > 0) Then
            Dim tParentXids As List(Of String) = New List(Of String)
            For Each tGuid As Guid In m_AppSpace.AssignTypes.Keys
                tParentXids.Add(tGuid.ToString)
            Next
            tParent = "'" & Join(tParentXids.ToArray, "','") & "'"
        End If
        tDt = TORRANOR.Framework.Core.DataElements.SelectElementsByParent(m_ds, m_AppSpace, tParent, False, vm.SourceItems.ToArray)

        If (tDt IsNot Nothing) Then
            ' Adds the inventory-element columns that each kept row gets filled with below.
            tDt.Columns.Add("INVENTORY_ELEMENT_UID", GetType(Guid))
            tDt.Columns.Add("INVENTORY_UID", GetType(Guid))
            tDt.Columns.Add("IS_PLANNED", GetType(Boolean))
            tDt.Columns.Add("CRUID", GetType(Integer))
            tDt.Columns.Add("CRDAT", GetType(Date))
            tDt.Columns.Add("CHUID", GetType(Integer))
            tDt.Columns.Add("CHDAT", GetType(Date))
            For Each tRow As DataRow In tDt.Rows
                ' Deleted or inactive elements are marked for removal first. Each row that
                ' survives both checks becomes a planned element carrying a new UID, the new
                ' inventory's UID, and the current user and time as creator and changer.
                If (tRow("STATE") = TORRANOR.Framework.Core.PIDXEntryState.Deleted OrElse tRow("STATE") = TORRANOR.Framework.Core.PIDXEntryState.Inactive) Then
                    tRow.Delete()
                ElseIf (tRow("INTEND") < 2 OrElse tRow("ORIG_HID").ToString = "") Then ' INTEND = 1 => Element ist nicht im Bestand
                    tRow.Delete()
                Else
                    tRow("INVENTORY_ELEMENT_UID") = Guid.NewGuid
                    tRow("INVENTORY_UID") = vm.Inventur("INVENTORY_UID")
                    tRow("IS_PLANNED") = True
                    tRow("CRUID") = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                    tRow("CRDAT") = Now
                    tRow("CHUID") = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                    tRow("CHDAT") = Now
                End If
            Next
            ' AcceptChanges removes the marked rows, so the caller's Rows.Count counts only
            ' planned elements. When none remain, no elements are inserted.
            tDt.AcceptChanges()
        End If
        Return tDt
    End Function

    Private Sub OnExportInventoryElements(param As Object)
        Try
            ' Without a selection the user is told and no dialog opens. Cancelling the save dialog
            ' exports nothing.
            If SelectedInventuren IsNot Nothing AndAlso SelectedInventuren.Count > 0 Then
                Dim sfd As New SaveFileDialog()
                sfd.Filter = "Excel (xslx)|*.xlsx"
                sfd.FileName = "Inventurexport_" & DateTime.Now.ToString("yyyy_MM_dd")
                If sfd.ShowDialog() = Forms.DialogResult.OK Then
                    ' Joins the selected UIDs with a trailing comma, for example two rows give
                    ' "u1,u2,", which is passed unchanged to SelectInventurExport.
                    Dim InventurHeaderIDs As String = ""
                    For Each selectedInventur As DataRowView In SelectedInventuren
                        InventurHeaderIDs &= selectedInventur("INVENTORY_UID").ToString & ","
                    Next
                    Dim tdt = DBLayer.SelectInventurExport(m_ds, InventurHeaderIDs)
                    ' The export goes to one sheet named Elemente in a one-table DataSet, with
                    ' bold headers starting at cell A1, written to the chosen path.
                    tdt.TableName = "Elemente"
                    Dim ds As New DataSet
                    ds.Tables.Add(tdt)
                    Dim cfg As New ExcelReportConfig("Inventur Export")
                    cfg.BoldHeader = True
                    cfg.WriteHeaders = True
                    cfg.OutPutPath = sfd.FileName
                    cfg.DataStartCell = "A1"
                    Excel.WriteExcel(m_ds, ds, cfg, False)

                    MsgBox("Export erfolgreich.", MsgBoxStyle.Information)
                End If
            Else
                MsgBox("Keine Inventuren für den Export gewählt.", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(InventurListeViewModel), "Fehler beim Export der Inventurelemente.", ex)
        End Try
    End Sub
#End Region

End Class

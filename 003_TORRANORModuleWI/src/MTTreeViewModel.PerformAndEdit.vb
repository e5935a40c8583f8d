' Provides the command handlers for performing, closing, aborting and editing maintenance entries
' in the tree view, each execute handler paired with a can-execute predicate. The predicates share
' a set of guards: template region, expired-definition view, the app space command check, and a
' per-row security check keyed by PIDX_HID. Single-row checks read SelectedMaintain, while
' multi-row actions walk SelectedMaintains, whose tree nodes carry the instance and assignment
' columns in their Row. Execute handlers open modal dialogs through FDialog.CreateDialog and write
' through DBLayerWI on m_ds. Afterwards they either patch the node values in place so the grid
' updates at once, or reload the tree with QueryMaintainNodes. OnPerformMTWithComment feeds the
' edited comment into OnPerformMT as its param.
Imports System.Windows
Imports TORRANOR.Framework.Core.Extension
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.XMLStructure
Imports System.Xaml.Permissions
Imports TORRANOR.Framework.Core.ViewModelBase
Imports System.Diagnostics.CodeAnalysis
Imports ISH.BLL
Imports ISH.BLL.Localization
Imports ISH.LogHandler
Imports ISH.Wpf.Controls.TreeGrid
Imports System.Windows.Controls

Partial Public Class MTTreeViewModel
    Inherits ViewModelBase

#Region "Functions"

    ''' <summary>
    ''' Returns True only when at least one node is selected and every selected node passes all
    ''' checks; an empty or missing selection falls through to False. Any exception, such as a
    ''' failed cast of a column value, is logged and also yields False.
    ''' </summary>
    Private Function OnCanStartMT(param As String) As Boolean
        If IsTemplateRegion Then Return False
        If m_ShowExpiredDefinitions Then Return False
        Try
            If Not m_AppSpace.CanCommandExecute(Commands.WI_Start_Maintain, param) Then
                Return False
            End If

            If SelectedMaintains IsNot Nothing AndAlso SelectedMaintains.Count > 0 Then
                For Each node As ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode In SelectedMaintains

                    Dim row As System.Data.DataRow = node.Row

                    ' A row whose INTERVALL is 0 blocks the start for the whole selection, because
                    ' one failing node returns False at once.
                    Dim InstIntervalI As Integer = CType(row.Item("INTERVALL"), Integer)
                    Dim InstIntervalTypeI As Integer = CType(row.Item("ITYPE_ID"), Integer)
                    If InstIntervalI = 0 Then
                        Return False
                    End If
                    ' Security is checked per node against its own PIDX_HID, so a mixed selection
                    ' fails if the user lacks rights on any one hierarchy entry.
                    If Not MyBase.AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Start_Maintain, node.Row("PIDX_HID").ToString) Then
                        Return False
                    End If

                    ''' Wenn eine Zuweisung im Prozess ist ....
                    If DBLayerWI.HasAssignInstances(m_ds, CType(If(row.Item("ASSIGN_UID") Is Nothing, New Guid, row.Item("ASSIGN_UID")), System.Guid), CType(If(row.Item("PIDX_UID") Is Nothing, New Guid, row.Item("PIDX_UID")), System.Guid)) Then
                        Return False
                    End If

                    ' DEF_INACTIVE may be DBNull; the IsDBNull test comes first so only a real
                    ' True flag blocks the start.
                    If CBool(Not IsDBNull(row.Item("DEF_INACTIVE")) AndAlso row.Item("DEF_INACTIVE")) Then
                        Return False
                    End If

                Next
                Return True
            End If
        Catch ex As Exception
            LogError(GetType(MTDefinitionsViewModel), "Fehler In OnCanStartMT", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Eine Instanz kann abgeschlossen werden, wenn sie noch offen ist.
    ''' </summary>
    Private Function OnCanCloseMT(param As String) As Boolean
        If IsTemplateRegion Then Return False
        If m_ShowExpiredDefinitions Then Return False
        Try
            If Not m_AppSpace.CanCommandExecute(Commands.WI_Close_Maintain, param) Then
                Return False
            End If
            ' With no selected row the null-conditional chain passes Nothing as the hierarchy id
            ' to the security provider.
            If Not MyBase.AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Close_Maintain, SelectedMaintain?.Item("PIDX_HID").ToString) Then
                Return False
            End If
            ' Closing needs an existing instance (INS_ID not DBNull) that is still in the Opened
            ' state; rows without an instance are only assignments.
            Return Not SelectedMaintain Is Nothing AndAlso Not IsDBNull(SelectedMaintain.Item("INS_ID")) AndAlso
                CBool(SelectedMaintain.Item("INS_STATE") = MTStates.Opened)
        Catch ex As Exception
            LogError(GetType(MTDefinitionsViewModel), "Fehler In OnCanCloseAbortMT", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The param picks the scope. "today" needs at least one instance planned for the current day,
    ''' "over" needs at least one overdue instance, and any other value enables the command whenever
    ''' the list is non-empty. A Nothing param fails in ToLower, is logged and yields False.
    ''' </summary>
    Private Function OnCanCloseAllMT(param As String) As Boolean
        If IsTemplateRegion Then Return False
        If m_ShowExpiredDefinitions Then Return False
        Try
            If Not m_AppSpace.CanCommandExecute(Commands.WI_Close_Maintain, param) Then Return False
            If MaintainList Is Nothing OrElse MaintainList.Count = 0 Then Return False
            Select Case param.ToLower
                Case "today"
                    'Prüfe, ob mind. eine Instanz existiert, die heute geplant ist
                    For Each item As DataRowView In MaintainList
                        If Not IsDBNull(item.Item("INS_ID")) Then
                            ' INS_DATEMT is compared as text. Its first eight characters are
                            ' matched against today formatted as yyyyMMdd, so a value shorter than
                            ' eight characters throws and the whole check returns False.
                            If item.Item("INS_DATEMT").ToString.Substring(0, 8) = Now.ToString("yyyyMMdd") Then
                                Return True
                            End If
                        End If
                    Next
                    Return False
                Case "over"
                    'Prüfe, ob mind. eine Instanz existiert, die überfällig ist
                    For Each item As DataRowView In MaintainList
                        If Not IsDBNull(item.Item("INS_ID")) Then
                            ' The less-than test on yyyyMMdd strings works chronologically because
                            ' the fixed-width digits compare position by position, year first. So
                            ' any earlier day sorts below today.
                            If item.Item("INS_DATEMT").ToString.Substring(0, 8) < Now.ToString("yyyyMMdd") Then
                                Return True
                            End If
                        End If
                    Next
                    Return False
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            LogError(GetType(MTDefinitionsViewModel), "Fehler In OnCanCloseAllMT", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Mirrors OnCanCloseMT with the abort command, requiring an existing instance in the Opened
    ''' state.
    ''' </summary>
    Private Function OnCanAbortMT(param As String) As Boolean
        If IsTemplateRegion Then Return False
        If m_ShowExpiredDefinitions Then Return False
        Try
            If Not m_AppSpace.CanCommandExecute(Commands.WI_Abort_Maintain, param) Then
                Return False
            End If
            If Not MyBase.AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Abort_Maintain, SelectedMaintain?.Item("PIDX_HID")?.ToString) Then
                Return False
            End If
            Return Not SelectedMaintain Is Nothing AndAlso Not IsDBNull(SelectedMaintain.Item("INS_ID")) AndAlso
                CBool(SelectedMaintain.Item("INS_STATE") = MTStates.Opened)
        Catch ex As Exception
            LogError(GetType(MTDefinitionsViewModel), "Fehler In OnCanCloseAbortMT", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Unlike OnCanStartMT, this does not check the interval or DEF_INACTIVE. It adds rules on the
    ''' last-processed date and on user-defined actions, which OnPerformMT depends on.
    ''' </summary>
    Private Function OnCanPerformMT(param As String) As Boolean
        If IsTemplateRegion Then Return False
        If m_ShowExpiredDefinitions Then Return False
        Try
            If Not m_AppSpace.CanCommandExecute(Commands.WI_Start_Maintain, param) Then
                Return False
            End If

            If SelectedMaintains IsNot Nothing AndAlso SelectedMaintains.Count > 0 Then
                For Each node As ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode In SelectedMaintains
                    Dim row As System.Data.DataRow = node.Row


                    ''' Wenn eine Zuweisung im Prozess ist ....
                    If DBLayerWI.HasAssignInstances(m_ds, CType(If(row.Item("ASSIGN_UID") Is Nothing, New Guid, row.Item("ASSIGN_UID")), System.Guid), CType(If(row.Item("PIDX_UID") Is Nothing, New Guid, row.Item("PIDX_UID")), System.Guid)) Then
                        Return False
                    End If
                    ' If the row was already processed today, shown as "heute", performing again
                    ' is allowed only for the manual date-move interval type.
                    If row.Item("INS_DATEPLASTROCESSEDFORMATTED").ToString.ToLower = "heute" Then
                        'nur wenn Datumsverschiebung manuell
                        If row.Item("ITYPE_ID") <> MTIntervalTypes.ManuellDateMove Then
                            Return False
                        End If
                    End If
                    ' A row with a user-defined action enables the command only as a single
                    ' selection, because OnPerformMT reads the action from the first selected node
                    ' alone.
                    If row.Item("USERDEFINED_ACTION").ToString <> String.Empty Then
                        If SelectedMaintains.Count > 1 Then
                            Return False
                        End If

                    End If
                    If Not MyBase.AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Start_Maintain, node.Row("PIDX_HID").ToString) Then
                        Return False
                    End If

                Next
                Return True
            End If
        Catch ex As Exception
            LogError(GetType(MTDefinitionsViewModel), "Fehler In OnCanStartMT", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs one of two paths. If the first selected node has a user-defined action, that action's
    ''' dialog is shown. Otherwise an instance is inserted and closed at once for every selected
    ''' node, inside one transaction. The tree is reloaded at the end in every case, including
    ''' cancel and error.
    ''' </summary>
    Private Sub OnPerformMT(param As String)
        If SelectedMaintains.Count >= 1 Then
            Dim maxDateProc As DateTime = Date.Now
            Dim instanceDateProcessed As DateTime

            Try


                ' The action is taken from the first node only, which matches OnCanPerformMT
                ' allowing such rows only as a single selection. An action GUID other than the
                ' month-generation one does nothing.
                If SelectedMaintains(0)("USERDEFINED_ACTION") IsNot Nothing AndAlso Not IsDBNull(SelectedMaintains(0)("USERDEFINED_ACTION")) Then
                    If CType(SelectedMaintains(0)("USERDEFINED_ACTION"), System.Guid) = FixedGUIDs.WI_UDA_MonthMTGeneration Then
                        Dim ModalDlg4 As FDialog = TORRANOR.Framework.Core.FDialog.CreateDialog(Of MTUdaMonthMTGen, MTUdaMonthMTGenViewModel)(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$GEN_MT"), m_Container)
                        ' The dialog gets the definition and hierarchy id of the selected node.
                        ' Its dialog result is not evaluated here; the later requery shows any
                        ' changes.
                        CType(ModalDlg4.UIPart.ViewModel, MTUdaMonthMTGenViewModel).MTDefUid = CType(CType(SelectedMaintains(0), ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode).Row("DEF_UID"), Guid)
                        CType(ModalDlg4.UIPart.ViewModel, MTUdaMonthMTGenViewModel).HID = CStr(CType(SelectedMaintains(0), ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode).Row("PIDX_HID"))
                        If CType(ModalDlg4, Window).ShowDialog() Then

                        End If
                    End If
                Else

                    Dim ModalDlg2 As FDialog = TORRANOR.Framework.Core.FDialog.CreateDialog(Of MTStartOptions, MTStartOptionsViewModel)(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$CLOSE_MT"), m_Container)
                    CType(ModalDlg2.UIPart, MTStartOptions).cmdOK.Content = "Durchführen"
                    Dim vm2 As MTStartOptionsViewModel = CType(ModalDlg2.UIPart.ViewModel, MTStartOptionsViewModel)
                    ' The start options dialog is reduced to the processing-date input by hiding
                    ' the date options, the new-dates section and the stop option.
                    vm2.ShowDateOptions = False
                    vm2.ShowNewDates = False
                    vm2.ShowStopMT = False
                    Dim dateProcessed As Boolean = False
                    ' The loop repeats while the user confirms without a valid processing date. A
                    ' closed WPF window cannot be shown again, so a fresh dialog and view model
                    ' are built for each retry. Cancel ends the loop with dateProcessed still
                    ' False, and nothing is written.
                    Do While CType(ModalDlg2, Window).ShowDialog()
                        If vm2.DateProcessed.HasValue Then
                            dateProcessed = True
                            Exit Do
                        Else
                            MsgBox("Bitte geben Sie ein gültiges Durchführungsdatum ein.", vbInformation)
                            ModalDlg2 = TORRANOR.Framework.Core.FDialog.CreateDialog(Of MTStartOptions, MTStartOptionsViewModel)(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$CLOSE_MT"), m_Container)
                            CType(ModalDlg2.UIPart, MTStartOptions).cmdOK.Content = "Durchführen"
                            vm2 = CType(ModalDlg2.UIPart.ViewModel, MTStartOptionsViewModel)
                            vm2.ShowDateOptions = False
                            vm2.ShowNewDates = False
                            vm2.ShowStopMT = False
                        End If
                    Loop
                    If dateProcessed Then
                        ' All inserts and closes share one transaction, so either every selected
                        ' node gets a performed instance or, on an exception, the catch block
                        ' rolls all of them back.
                        m_ds.BeginTransaction()
                        For Each node As ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode In SelectedMaintains
                            Dim row As System.Data.DataRow = node.Row
                            ' The confirmed processing date is used for all three date arguments.
                            ' The param string is stored with the instance, which lets
                            ' OnPerformMTWithComment pass the edited comment through. The instance
                            ' is created with "MAN" as its origin code.
                            Dim InstanceID As Integer = DBLayerWI.InsertMaintainInstance(m_ds,
                                CType(If(row.Item("ASSIGN_UID") Is Nothing, New Guid, row.Item("ASSIGN_UID")), System.Guid), CStr(row.Item("PIDX_HID")), vm2.DateProcessed,
                                vm2.DateProcessed.Value, vm2.DateProcessed.Value, String.Empty, String.Empty, param, 0, "MAN", String.Empty, 0)

                            ' The new instance is closed right away with the same date, so
                            ' "perform" records a finished maintenance in one step.
                            DBLayerWI.CloseMaintainInstance(m_ds, InstanceID, False, vm2.DateProcessed)
                        Next
                        m_ds.CommitTransaction()
                    End If
                End If
            Catch ex As Exception
                m_ds.RollbackTransaction()

                ShowError(GetType(MTTreeViewModel), ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_PERFORM_MT"), ex)
            End Try
        End If
        QueryMaintainNodes()
    End Sub
    ''' <summary>
    ''' Adds the edit command and edit-rights checks on top of OnCanPerformMT. Because
    ''' OnCanPerformMT requires the start command as well, both permissions are needed.
    ''' </summary>
    Private Function OnCanPerformMTWithComment(param As String) As Boolean
        If Not m_AppSpace.CanCommandExecute(Commands.WI_Edit_Maintain, param) Then
            Return False
        End If
        If Not MyBase.AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Edit_Maintain, SelectedMaintain?.Item("PIDX_HID").ToString) Then
            Return False
        End If
        Return OnCanPerformMT(param)
    End Function
    Private Sub OnPerformMTWithComment(param As String)
        Try
            Dim ModalDlg As FDialog = TORRANOR.Framework.Core.FDialog.CreateDialog(Of EditComment)("Kommentar bearbeiten...", m_Container)
            ' The dialog is prefilled from the focused row's comment, even when several rows are
            ' selected.
            CType(ModalDlg.UIPart, EditComment).Comment = SelectedMaintain.Item("INS_COMMENT").ToString

            If CType(ModalDlg, Window).ShowDialog() Then
                ' Performing only happens on confirm; the comment text becomes the param that
                ' OnPerformMT stores on each inserted instance.
                OnPerformMT(CType(ModalDlg.UIPart, EditComment).Comment)
            End If

        Catch ex As Exception
            ShowError(GetType(MTTreeViewModel), "Fehler beim bearbeiten des Kommentars.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one comment to every selected node. Nodes with an instance get the instance comment
    ''' updated. Nodes without one are only assignments, and the text is stored as the EXT_COMMENT
    ''' extended attribute of the assignment and hierarchy entry.
    ''' </summary>
    Private Sub OnEditComment(param As String)
        Try
            Dim ModalDlg As FDialog = TORRANOR.Framework.Core.FDialog.CreateDialog(Of EditComment)("Kommentar bearbeiten...", m_Container)
            CType(ModalDlg.UIPart, EditComment).Comment = SelectedMaintain.Item("INS_COMMENT").ToString
            If CType(ModalDlg, Window).ShowDialog() Then
                For Each node As ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode In SelectedMaintains
                    If Not IsDBNull(node.Item("INS_ID")) AndAlso node.Item("INS_ID") IsNot Nothing Then
                        DBLayerWI.UpdateMaintainInstanceComment(m_ds, node.Item("INS_ID"), CType(ModalDlg.UIPart, EditComment).Comment)
                    Else
                        DBLayerWI.SetErweiterteZuweisung(m_ds, CType(node.Item("ASSIGN_UID"), Guid), node.Item("PIDX_HID"), "EXT_COMMENT", CType(ModalDlg.UIPart, EditComment).Comment)
                    End If
                    ' The node value is patched in place so the grid shows the new comment without
                    ' a reload.
                    node.Item("INS_COMMENT") = CType(ModalDlg.UIPart, EditComment).Comment
                Next
            End If
        Catch ex As Exception
            ShowError(GetType(MTTreeViewModel), "Fehler beim bearbeiten des Kommentars.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' An empty selection returns True, since the loop has nothing to reject; only a missing
    ''' selection or a row failing the edit-rights check disables editing.
    ''' </summary>
    Private Function OnCanEditComment(param As String) As Boolean
        If IsTemplateRegion Then Return False
        If SelectedMaintains Is Nothing Then Return False

        For Each item As Object In SelectedMaintains
            If Not MyBase.AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Edit_Maintain, item?("PIDX_HID").ToString) Then
                Return False
            End If
        Next

        Return True
    End Function
    Private Sub OnEditMTRemindDT(param As String)
        Try
            Dim ModalDlg As FDialog = TORRANOR.Framework.Core.FDialog.CreateDialog(Of EditMTRemindDate)("Erinnerungsdatum bearbeiten...", m_Container)
            ' The picker starts at the current reminder, read from the stored X14 date format.
            ' Dates before tomorrow are hidden from its display.
            CType(ModalDlg.UIPart, EditMTRemindDate).dtMTRemind.SelectedDate = ISH.BLL.FMCommon.FromX14Date(SelectedMaintain.Item("INS_DATEREMIND"))
            CType(ModalDlg.UIPart, EditMTRemindDate).dtMTRemind.DisplayDateStart = Now.AddDays(1)
            Dim newdt As DateTime
            Dim x14date As String
            Dim _space As String
            While CType(ModalDlg, Window).ShowDialog()
                newdt = CType(ModalDlg.UIPart, EditMTRemindDate).dtMTRemind.SelectedDate
                ' Validation runs after the dialog closes. A date picked for today carries a
                ' midnight time and is earlier than Now, so it is rejected with a message and the
                ' dialog is rebuilt.
                If newdt < Now Then
                    MsgBox("Erinnerungsdatum muss In der Zukunft liegen!", vbInformation)
                Else
                    x14date = FMCommon.ToX14Date(newdt)
                    _space = newdt.ToString("dd.MM.yyyy")
                    ' Only nodes with an instance are updated; assignment-only rows are skipped.
                    ' The database gets the new date together with the current user's UID.
                    For Each node As ISH.Wpf.Controls.TreeGrid.HierachicalDataViewTreeNode In SelectedMaintains
                        If Not IsDBNull(node.Item("INS_ID")) Then
                            DBLayerWI.UpdateMaintainInstanceDateRemind(m_ds, node.Item("INS_ID"), newdt, m_AppSpace.SecurityProvider.UID)
                            ' Both the raw X14 value and the dd.MM.yyyy display column are updated
                            ' on the node, so the grid reflects the change without a reload.
                            node.Item("INS_DATEREMIND") = x14date
                            node.Item("INS_DATEREMINDFORMATTED") = _space
                        End If
                    Next
                    ' The loop ends after a successful save; cancelling the dialog also ends it,
                    ' without changes.
                    Exit While
                End If
                ' Reached only after a rejected date, because a closed window cannot be shown
                ' again and a new dialog must be built.
                ModalDlg = TORRANOR.Framework.Core.FDialog.CreateDialog(Of EditMTRemindDate)("Erinnerungsdatum bearbeiten...", m_Container)
                CType(ModalDlg.UIPart, EditMTRemindDate).dtMTRemind.SelectedDate = ISH.BLL.FMCommon.FromX14Date(SelectedMaintain.Item("INS_DATEREMIND"))
                CType(ModalDlg.UIPart, EditMTRemindDate).dtMTRemind.DisplayDateStart = Now.AddDays(1)
            End While

        Catch ex As Exception
            ShowError(GetType(MTTreeViewModel), "Fehler beim bearbeiten des Kommentars.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Editing is allowed only when the focused row has a non-empty reminder at least one full day
    ''' ahead of the current moment, and all selected rows pass OnCanEditComment.
    ''' </summary>
    Private Function OnCanEditMTRemindDT(param As String) As Boolean
        If SelectedMaintain Is Nothing Then Return False
        If IsDBNull(SelectedMaintain.Item("INS_DATEREMIND")) Then Return False

        Dim c1 As Boolean = OnCanEditComment(param)

        If SelectedMaintain.Item("INS_DATEREMIND").ToString = String.Empty Then Return False
        Dim _date As Date = FMCommon.FromX14Date(SelectedMaintain.Item("INS_DATEREMIND"))
        ' Now.AddDays(1) keeps the current time of day, so a reminder less than 24 hours away
        ' disables the command.
        Return c1 And _date >= Now.AddDays(1)
    End Function
    ''' <summary>
    ''' Opens the instance edit dialog without passing it any row data and ignores its result;
    ''' errors are shown with the localized message.
    ''' </summary>
    Private Sub OnEditInstance(param As String)
        Try
            Dim ModalDlg As FDialog = TORRANOR.Framework.Core.FDialog.CreateDialog(Of MTInstanceEdit)(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$EDIT_MT_INSTANCE"), m_Container)
            CType(ModalDlg, Window).ShowDialog()
        Catch ex As Exception
            ShowError(GetType(MTTreeViewModel), ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_EDIT_MT_INSTANCE"), ex)
        End Try
    End Sub
    ''' <summary>
    ''' Enabled only outside the template region and expired-definition view, when the edit command
    ''' may run and the user has edit rights on the focused row's hierarchy entry.
    ''' </summary>
    Private Function OnCanEditInstance(param As String) As Boolean
        If IsTemplateRegion Then Return False
        If m_ShowExpiredDefinitions Then Return False
        If Not m_AppSpace.CanCommandExecute(Commands.WI_Edit_Maintain, param) Then Return False
        If Not MyBase.AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Edit_Maintain, SelectedMaintain?.Item("PIDX_HID").ToString) Then Return False

        Return True
    End Function

#End Region

End Class

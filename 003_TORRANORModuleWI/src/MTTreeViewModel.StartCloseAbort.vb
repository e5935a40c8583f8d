' Starts, closes, bulk-closes and aborts maintenance instances for the rows chosen in the
' maintenance tree. Each handler collects input through an MTStartOptions dialog bound to an
' MTStartOptionsViewModel, or through a yes/no message box. DBLayerWI then computes and checks
' dates and inserts, closes or aborts instance rows through the shared data set m_ds. The handlers
' read the current row SelectedMaintain, the selection SelectedMaintains or the full MaintainList.
' Rows whose INS_ID is DBNull are grouping rows and are skipped. After the data changes,
' QueryMaintainNodes reloads the tree so it shows the new instance states.
Imports System.Windows
Imports System.Windows.Threading
Imports ISH
Imports ISH.BLL
Imports ISH.BLL.Localization
Imports ISH.Wpf.Controls.TreeGrid
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports TORRANOR.Framework.Core.ModuleLayers
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core.ModuleLayers.DocumentManagement
Imports ISH.XMLStructure

Partial Public Class MTTreeViewModel : Inherits ViewModelBase

#Region "Public Shared"

  ''' <summary>
  ''' Opens a new instance for every selected maintenance that has none open. The dates are entered
  ''' once and checked against the current row, then recomputed for each selected row before
  ''' insertion.
  ''' </summary>
  Private Sub OnStartMT(param As String)

    ' Any exception from the dialog, the date calculations or the inserts is caught at the bottom
    ' and shown through LogHandler with the start-error text.
    Try
      ' Show dialog for MtTypes
      Dim DlgStartOptions As FDialog = FDialog.CreateDialog(Of MTStartOptions)(CType(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$START_MT"), String), m_Container)

      'Ausblenden STOP MT Checkbox
      CType(DlgStartOptions.UIPart, MTStartOptions).chkStopMT.Visibility = Visibility.Collapsed

      ' A fresh view model is resolved from the container for each call, so no input from an
      ' earlier start carries over.
      CType(DlgStartOptions.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of MTStartOptionsViewModel)()
      Dim StartOptionsVM As MTStartOptionsViewModel = CType(CType(DlgStartOptions.UIPart, IUIPart).ViewModel, MTStartOptionsViewModel)

      'Bemerkung anzeigen
      StartOptionsVM.Comment = SelectedMaintain("INS_COMMENT").ToString()

      'Erstes starten
      StartOptionsVM.IsMaintainFirstStart = True

      ' Open Dialog
      While DlgStartOptions.ShowDialog

        Dim pnr As String = If(StartOptionsVM.PNRs = String.Empty, String.Empty, StartOptionsVM.PNRs)
        Dim mail As String = If(StartOptionsVM.Mails = String.Empty, String.Empty, StartOptionsVM.Mails)
        Dim DateNextPrevious As Date?
        Dim DateNextLast As Date?
        Dim DateReminder As Date?

        ' With IsNext set, the entered reminder date is used as is. Otherwise the reminder is
        ' computed one interval of the current row after the entered date, using that row's
        ' interval count and interval type.
        If StartOptionsVM.IsNext = True Then
          DateReminder = StartOptionsVM.DateRemind
        Else
          DateReminder = DBLayerWI.CalculateNextDate(m_ds, CSng(SelectedMaintain("INTERVALL")), CType(CInt(SelectedMaintain("ITYPE_ID")), MTIntervalTypes), StartOptionsVM.DateRemind.Value, "", "")
        End If

        ' Check dates
        If DBLayerWI.CheckDates(m_ds, CInt(SelectedMaintain("INTERVALL")), CInt(SelectedMaintain("ITYPE_ID")), DateNextLast, DateNextPrevious, StartOptionsVM.DateNextLast.Value, StartOptionsVM.IsNext, SelectedMaintain("DEF_ZEIT").ToString(), SelectedMaintain("DEF_ENDZEIT").ToString()) = False Then

          ' These two values are passed unchanged to every InsertMaintainInstance call in this
          ' method.
          Dim GesperrteMT As Integer = 0
          Dim GesperrterUser As String = "MAN"

          ' The loop covers the whole selection, while the check above used only the current row.
          For Each MaintainNode As HierachicalDataViewTreeNode In SelectedMaintains
            Dim MaintainRow As DataRow = MaintainNode.Row

            ' offene MT suchen
            Dim OffeneMT As DataTable
            ' Only instances in the Opened state for this row's PIDX_HID and ASSIGN_UID are looked
            ' up.
            OffeneMT = DBLayerWI.SelectMaintainInstances(m_ds, CStr(MaintainRow("PIDX_HID")), CType(MaintainRow("ASSIGN_UID"), Guid), MTStates.Opened, False, False, False)

            ' A row that already has an open instance is skipped without any message, so a
            ' maintenance never gets a second open instance from this command.
            If OffeneMT.Rows.Count = 0 Then

              ' The dates are recomputed with this row's own interval and default times, because
              ' rows in the selection can differ in interval from the row used for the check.
              DBLayerWI.CheckDates(m_ds, CInt(MaintainRow("INTERVALL")), CInt(MaintainRow("ITYPE_ID")), DateNextLast, DateNextPrevious, StartOptionsVM.DateNextLast.Value, StartOptionsVM.IsNext, MaintainRow("DEF_ZEIT").ToString(), MaintainRow("DEF_ENDZEIT").ToString())

              Dim PidxHid As String = CStr(MaintainRow("PIDX_HID"))

              ' Open MT
              DBLayerWI.InsertMaintainInstance(m_ds, CType(MaintainRow("ASSIGN_UID"), Guid), PidxHid _
                                               , DateNextPrevious, DateNextLast.Value, DateReminder.Value _
                                               , pnr, mail, StartOptionsVM.Comment, GesperrteMT, GesperrterUser, CStr(0), 0)
            End If
          Next

          ' After a successful pass the loop must end here. Otherwise ShowDialog would reopen the
          ' dialog and the user could insert the instances a second time.
          Exit While
        Else
          MsgBox("Bitte prüfen Sie ihre Eingaben da ein Datum nicht berechnet werden konnte.", MsgBoxStyle.Exclamation, ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$START_MT"))

          'wieder neu aufrufen
          DlgStartOptions = FDialog.CreateDialog(Of MTStartOptions)(CType(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$START_MT"), String), m_Container)
          ' The rebuilt dialog gets the same view model back, so the user's entries stay filled in
          ' after the error message.
          CType(DlgStartOptions.UIPart, IUIPart).ViewModel = StartOptionsVM

        End If
      End While

      ' Reload Treeview
      QueryMaintainNodes()
      ' Command availability depends on the instance states, so it is refreshed after the reload.
      RaiseCanExecuteChanged()
    Catch ex As Exception
      LogHandler.ShowError(GetType(MTTreeViewModel), CStr(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_START_MT")), ex)
    End Try
  End Sub

  ''' <summary>
  ''' Close maintain
  ''' </summary>
  Private Sub OnCloseMT(param As String)

    ' A single selection gets an editable dialog that can reopen the maintenance. Several selected
    ' rows are closed in bulk. An empty selection only reloads the tree.
    If Me.SelectedMaintains.Count = 1 Then

      Dim DlgStartOptions As FDialog = FDialog.CreateDialog(Of MTStartOptions)(CType(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$CLOSE_MT"), String), m_Container)
      CType(DlgStartOptions.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of MTStartOptionsViewModel)()
      ' The button caption is set to "OK" so this dialog does not show the default caption of the
      ' start dialog.
      CType(DlgStartOptions.UIPart, MTStartOptions).cmdOK.Content = "OK"

      ' Get ViewModel
      Dim StartOptionsVM As MTStartOptionsViewModel = CType(CType(DlgStartOptions.UIPart, IUIPart).ViewModel, MTStartOptionsViewModel)

      ' Get pnrs for reminder back
      Dim pnr As String = If(SelectedMaintain("INS_REMINDPNR").ToString() <> String.Empty, SelectedMaintain("INS_REMINDPNR"), String.Empty)

      ' Get names for reminder back
      Dim names As String = If(pnr <> String.Empty, FMPerson.PNRs2Names(m_ds, pnr, ";"), String.Empty)

      ' mail for reminder back
      Dim mail As String = If(SelectedMaintain("INS_REMINDMAIL").ToString() <> String.Empty, SelectedMaintain("INS_REMINDMAIL"), String.Empty)

      ' next to close
      Dim dateNextToClose As Date = FMCommon.FromX14Date(CStr(SelectedMaintain("INS_DATEMT")))

      ' last to close
      Dim DateReminded As Date? = FMCommon.FromX14Date(CStr(SelectedMaintain("INS_DATEREMIND")))

      ' The proposed next due date is one interval after the current due date. The proposed
      ' reminder is one interval after the current reminder date.
      Dim NextDate As Date? = DBLayerWI.CalculateNextDate(m_ds, CSng(SelectedMaintain("INTERVALL")), CType(CInt(SelectedMaintain("ITYPE_ID")), MTIntervalTypes), dateNextToClose, SelectedMaintain("DEF_ZEIT").ToString(), SelectedMaintain("DEF_ENDZEIT").ToString())
      Dim NextDateReminder As Date? = DBLayerWI.CalculateNextDate(m_ds, CSng(SelectedMaintain("INTERVALL")), CType(CInt(SelectedMaintain("ITYPE_ID")), MTIntervalTypes), DateReminded.Value, SelectedMaintain("DEF_ZEIT").ToString(), SelectedMaintain("DEF_ENDZEIT").ToString())

      ' For monthly and quarterly start/end intervals, the reminder moves to the first of the next
      ' due date's month and keeps its time. A next date on the 17th at 08:00 gives a reminder on
      ' the 1st of that month at 08:00.
      If NextDate.HasValue AndAlso (SelectedMaintain("ITYPE_ID") = MTIntervalTypes.MonatlichAnfangEnde OrElse SelectedMaintain("ITYPE_ID") = MTIntervalTypes.QuartalAnfangEnde) Then

        NextDateReminder = New Date(NextDate.Value.Year, NextDate.Value.Month, 1, NextDate.Value.Hour, NextDate.Value.Minute, NextDate.Value.Second)

      End If

      If NextDate.HasValue Then

        ' If the definition is no longer valid on the next due date, stopping is preselected and
        ' the next date is marked invalid in the dialog.
        If Not DBLayerWI.IsMaintainGueltig(m_ds, CType(SelectedMaintain("DEF_UID"), Guid), NextDate.Value) Then
          StartOptionsVM.StopMT = True
          StartOptionsVM.IsNextDateValid = False
        End If
      End If

      ' A one-time maintenance always stops on close, and the stop option is hidden so it cannot
      ' be cleared.
      If SelectedMaintain("ITYPE_ID") = MTIntervalTypes.OneTimeMaintain Then
        StartOptionsVM.StopMT = True
        StartOptionsVM.ShowStopMT = False
      End If

      ' The dialog opens in "next" mode with the computed dates and the current reminder
      ' recipients, so confirming without edits simply moves the maintenance on by one interval.
      StartOptionsVM.IsNext = True
      StartOptionsVM.DateNextLast = NextDate
      StartOptionsVM.DateRemind = NextDateReminder
      StartOptionsVM.Names = names
      StartOptionsVM.PNRs = pnr
      StartOptionsVM.Mails = mail

      ' Initialize dates if necessary
      StartOptionsVM.DateProcessed = Now
      ' Date options are hidden for the single close.
      StartOptionsVM.ShowDateOptions = False

      Dim DateNextPrevious As Date?
      Dim DateNextLast As Date?

      ' Each pass either stops the maintenance, or closes it and reopens it with new dates. An
      ' input error rebuilds the dialog and repeats the loop.
      While DlgStartOptions.ShowDialog

        ' Is MT stopped
        If StartOptionsVM.StopMT Then
          ' Stopping closes the instance without opening a successor.
          DBLayerWI.CloseMaintainInstance(m_ds, CInt(SelectedMaintain("INS_ID")), False, StartOptionsVM.DateProcessed)
          Exit While
        Else
          ' The view model is read back from the dialog, which after an error is the rebuilt one
          ' carrying the same view model object.
          StartOptionsVM = CType(CType(DlgStartOptions.UIPart, IUIPart).ViewModel, MTStartOptionsViewModel)
        End If

        pnr = If(StartOptionsVM.PNRs = String.Empty, String.Empty, StartOptionsVM.PNRs)
        mail = If(StartOptionsVM.Mails = String.Empty, String.Empty, StartOptionsVM.Mails)

        ' The reminder follows the same rule as in OnStartMT: taken directly in "next" mode,
        ' otherwise one interval after the entered date.
        Dim DateReminder As Date? = If(StartOptionsVM.IsNext = True, StartOptionsVM.DateRemind, DBLayerWI.CalculateNextDate(m_ds, CSng(SelectedMaintain("INTERVALL")), CType(CInt(SelectedMaintain("ITYPE_ID")), MTIntervalTypes), StartOptionsVM.DateRemind.Value, "", ""))

        ' Check dates
        If DBLayerWI.CheckDates(m_ds, CInt(SelectedMaintain("INTERVALL")), CInt(SelectedMaintain("ITYPE_ID")), DateNextLast, DateNextPrevious, StartOptionsVM.DateNextLast.Value, StartOptionsVM.IsNext, SelectedMaintain("DEF_ZEIT").ToString(), SelectedMaintain("DEF_ENDZEIT").ToString()) = False Then

          DBLayerWI.CheckDates(m_ds, CInt(SelectedMaintain("INTERVALL")), CInt(SelectedMaintain("ITYPE_ID")), DateNextLast, DateNextPrevious, StartOptionsVM.DateNextLast.Value, StartOptionsVM.IsNext, SelectedMaintain("DEF_ZEIT").ToString(), SelectedMaintain("DEF_ENDZEIT").ToString())

          Dim GesperrteMT As Integer = 0
          Dim GesperrterUser As String = "MAN"

          ' cancel MT
          DBLayerWI.CloseMaintainInstance(m_ds, CInt(SelectedMaintain("INS_ID")), False, StartOptionsVM.DateProcessed)

          ' reopen MT
          DBLayerWI.InsertMaintainInstance(m_ds, CType(SelectedMaintain("ASSIGN_UID"), Guid), CType(SelectedMaintain("PIDX_HID"), String) _
                                           , DateNextPrevious, DateNextLast.Value, DateReminder.Value _
                                           , pnr, mail, StartOptionsVM.Comment, GesperrteMT, GesperrterUser, CStr(0), 0)

          Exit While
        Else
          MsgBox("Bitte prüfen Sie ihre Eingaben da ein Datum nicht berechnet werden konnte.", MsgBoxStyle.Exclamation, ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$START_MT"))

          'wieder neu aufrufen
          DlgStartOptions = FDialog.CreateDialog(Of MTStartOptions)(CType(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$START_MT"), String), m_Container)
          CType(DlgStartOptions.UIPart, IUIPart).ViewModel = StartOptionsVM

        End If

      End While
    ElseIf SelectedMaintains.Count > 1 Then
      ' Prüfen ob alle durchgeführt in durchgeführen Fenstern können
      Dim warning As New List(Of String)

      ' Every instance row is checked first, before any dialog is shown. A row whose definition is
      ' invalid on its next due date is added to the warning list as a readable label.
      For Each MaintainNode As HierachicalDataViewTreeNode In SelectedMaintains
        Dim SelectedMaintain As DataRow = MaintainNode.Row
        ' A grouping row has no instance and no dates, so it is not checked.
        If IsDBNull(SelectedMaintain("INS_ID")) Then Continue For

        ' next to close
        Dim dateNextToClose As Date = FMCommon.FromX14Date(CStr(SelectedMaintain("INS_DATEMT")))
        Dim NextDate As Date? = DBLayerWI.CalculateNextDate(m_ds, CSng(SelectedMaintain("INTERVALL")), CType(CInt(SelectedMaintain("ITYPE_ID")), MTIntervalTypes), dateNextToClose, SelectedMaintain("DEF_ZEIT").ToString(), SelectedMaintain("DEF_ENDZEIT").ToString())
        If NextDate.HasValue Then
          If Not DBLayerWI.IsMaintainGueltig(m_ds, CType(SelectedMaintain("DEF_UID"), Guid), NextDate.Value) Then
            warning.Add(SelectedMaintain("MTTYPE_TYPENAME") & " " & SelectedMaintain("NAME") & " (" & SelectedMaintain("INTERVALL") & " x " & SelectedMaintain("ITYPE_INTERVALLNAME") & ")")
          End If
        End If
      Next

      ' Case one: no row is affected, so all rows are closed in one dialog and the user's StopMT
      ' choice decides the flag passed to each close.
      If warning.Count = 0 Then
        Dim DlgStartOptions As FDialog = FDialog.CreateDialog(Of MTStartOptions)(CType(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$CLOSE_MT"), String), m_Container)
        CType(DlgStartOptions.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of MTStartOptionsViewModel)()
        CType(DlgStartOptions.UIPart, MTStartOptions).cmdOK.Content = "OK"

        ' Get ViewModel
        Dim StartOptionsVM As MTStartOptionsViewModel = CType(CType(DlgStartOptions.UIPart, IUIPart).ViewModel, MTStartOptionsViewModel)
        ' Initialize dates if necessary
        StartOptionsVM.DateProcessed = Now
        ' The bulk dialog hides the new-date inputs, because one set of dates cannot fit rows with
        ' different intervals.
        StartOptionsVM.HideNewDatesPerm = True

        If DlgStartOptions.ShowDialog Then
          For Each MaintainNode As HierachicalDataViewTreeNode In SelectedMaintains
            Dim SelectedMaintain As DataRow = MaintainNode.Row

            ' muss differenziert werden ob der Eintrag von der Gruppierung war oder wirklich eine WI Instanz ist
            If Not IsDBNull(SelectedMaintain("INS_ID")) Then
              DBLayerWI.CloseMaintainInstance(m_ds, CInt(SelectedMaintain("INS_ID")), Not StartOptionsVM.StopMT, StartOptionsVM.DateProcessed)
            End If
          Next
        End If

      ElseIf warning.Count = SelectedMaintains.Cast(Of HierachicalDataViewTreeNode).Count(Function(n) Not IsDBNull(n.Row("INS_ID"))) Then
        ' Abschließen wirklich abgeschlossen wird
        Dim DlgStartOptions As FDialog = FDialog.CreateDialog(Of MTStartOptions)(CType(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$END_MT"), String), m_Container)
        CType(DlgStartOptions.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of MTStartOptionsViewModel)()
        CType(DlgStartOptions.UIPart, MTStartOptions).cmdOK.Content = "OK"

        ' Get ViewModel
        Dim StartOptionsVM As MTStartOptionsViewModel = CType(CType(DlgStartOptions.UIPart, IUIPart).ViewModel, MTStartOptionsViewModel)
        ' Initialize dates if necessary
        StartOptionsVM.DateProcessed = Now
        StartOptionsVM.HideNewDatesPerm = True
        If DlgStartOptions.ShowDialog Then
          For Each MaintainNode As HierachicalDataViewTreeNode In SelectedMaintains
            Dim SelectedMaintain As DataRow = MaintainNode.Row

            ' muss differenziert werden ob der Eintrag von der Gruppierung war oder wirklich eine WI Instanz ist
            If Not IsDBNull(SelectedMaintain("INS_ID")) Then
              DBLayerWI.CloseMaintainInstance(m_ds, CInt(SelectedMaintain("INS_ID")), False, StartOptionsVM.DateProcessed)
            End If
          Next
        End If
      Else
        ' Case three: only some rows are affected. Nothing is closed, and the labels of the
        ' affected rows are listed so the user can narrow the selection.
        MsgBox(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_MULTICLOSE_MT") & vbCrLf & Join(warning.ToArray, vbCrLf), MsgBoxStyle.Exclamation, ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$CLOSE_MT"))
      End If

    End If

    ' Reload Treeview
    QueryMaintainNodes()

  End Sub

  ''' <summary>
  ''' Close all maintains in state non created
  ''' </summary>
  ''' <param name="param"></param>
  ''' <remarks></remarks>
  Private Sub OnCloseAllMT(param As String)
    ' The confirmation and the per-row closes share one handler, and its catch reports any failure
    ' with the close-error text.
    Try

      ' The confirmation offers only Yes or No. No leaves without changing anything.
      If MsgBox(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.MessageText$QUESTION_CLOSE_ALL_MT"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$FINALIZE_MT")) = MsgBoxResult.No Then
        Exit Sub
      End If

      ' Close all maintains in state "non created" (not stopped, not closed)
      For Each MaintainRow As System.Data.DataRowView In Me.MaintainList
        ' muss differenziert werden ob der Eintrag von der Gruppierung war oder wirklich eine WI Instanz ist
        If Not IsDBNull(MaintainRow("INS_ID")) Then

          'Close only the grants
          If AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Close_Maintain, MaintainRow?.Item("PIDX_HID")?.ToString) Then

            ' The command parameter picks the filter: "all" closes every permitted instance,
            ' "today" closes those due today, and "over" closes those due before today. Any other
            ' value closes nothing.
            Select Case param.ToLower
              Case "all"
                DBLayerWI.CloseMaintainInstance(m_ds, CInt(MaintainRow("INS_ID")), True, Nothing)
              Case "today"
                ' The first eight characters of INS_DATEMT are compared with today in yyyyMMdd
                ' form. The fields are fixed width and start with the year, so the string
                ' comparison under "over" follows date order.
                If MaintainRow("INS_DATEMT").ToString.Substring(0, 8) = Now.ToString("yyyyMMdd") Then
                  DBLayerWI.CloseMaintainInstance(m_ds, CInt(MaintainRow("INS_ID")), True, Nothing)
                End If
              Case "over"
                If MaintainRow("INS_DATEMT").ToString.Substring(0, 8) < Now.ToString("yyyyMMdd") Then
                  DBLayerWI.CloseMaintainInstance(m_ds, CInt(MaintainRow("INS_ID")), True, Nothing)
                End If
            End Select

          End If
        End If
      Next

      ' Reload Treeview
      QueryMaintainNodes()
      ' Command availability is refreshed because the closes change which commands apply.
      RaiseCanExecuteChanged()
    Catch ex As Exception
      LogHandler.ShowError(GetType(MTDefinitionsViewModel), CStr(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.MessageText$ERROR_CLOSE_MT")), ex)
    End Try
  End Sub

  ''' <summary>
  ''' Abort maintain & compleate child
  ''' </summary>
  Private Sub OnAbortMT(param As String)

    ' The instances are aborted only after an explicit Yes. The critical icon marks the question
    ' as destructive.
    If MsgBox(ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.MessageText$QUESTION_ABORT_MT"), MsgBoxStyle.Question Or MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, ISHResourceManager.SR.GetResource("TORRANOR.Modules.WI.DialogHeader$ABORT_MT")) = MsgBoxResult.Yes Then

      For Each MaintainNode As HierachicalDataViewTreeNode In SelectedMaintains
        Dim SelectedMaintain As DataRow = MaintainNode.Row
        ' muss differenziert werden ob der Eintrag von der Gruppierung war oder wirklich eine WI Instanz ist
        If Not IsDBNull(SelectedMaintain("INS_ID")) Then
          ' Each selected row that has an instance is aborted; grouping rows are skipped.
          DBLayerWI.AbortMaintainInstance(m_ds, CInt(SelectedMaintain("INS_ID")))
        End If
      Next

      ' Reload Treeview
      QueryMaintainNodes()
      ' Command availability is refreshed after the reload, since aborted instances change which
      ' commands apply.
      RaiseCanExecuteChanged()
    End If

  End Sub

#End Region

End Class

' Command handlers of the common module. They open report, import, image and configuration
' dialogs, start the property data sync, print element info sheets and run the sign data
' take-over. Before a report window is created, each report handler registers a module tag under
' the name "CallingModule" in the Unity container, and resets it to an empty string once the
' window is shown. The INV, ALLG, RKVI and HW report dialogs send their data refresh requests
' through UpdateReportDataSet to InventarSummaryReport. Every On… handler catches its own
' exceptions and shows them through LogHandler.ShowError, so a failing command never reaches the
' caller.
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Logging
Imports Microsoft.Practices.Unity
Imports ISH.BLL
Imports ISH.BLL.Reporting
Imports System.IO.Path
Imports ISH.DAL
Imports TORRANOR.Framework.Core
Imports TORRANOR.DomainModel.torranor.common
Imports TORRANOR.DomainModel.torranor
Imports System.Windows
Imports TORRANOR.Framework.Core.Dialog
Imports System.Windows.Forms
Imports System.Linq

Partial Public Class CommonModule
    Implements IModule

#Region "Allgemeine Funktionen"
#Region "Berichte"
    Private Sub OnShowIGPReports(ByVal param As Object)
        Try
            ' The tag is registered before the window is built from the container. Registering the
            ' same name again replaces the instance, so the reset afterwards stops later
            ' resolutions from still seeing "IGP".
            m_Container.RegisterInstance(Of String)("CallingModule", "IGP")
            Framework.Core.Reports.ShowReportWindow("Berichte Interne Geräteverwaltung", m_Container)
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Berichte.", ex)
        End Try
    End Sub

    Private Sub OnShowCAMReports(ByVal param As Object)
        Try
            m_Container.RegisterInstance(Of String)("CallingModule", "CAM")
            ' Unlike the INV, ALLG, RKVI and HW handlers, this one hooks no UpdateReportDataSet
            ' handler, so camera reports never reach InventarSummaryReport.
            FDialog.CreateDialog(Of Framework.Core.Reports)("Berichte Kameras", m_Container).Show()
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Berichte.", ex)
        End Try
    End Sub

    Private Sub OnShowINVReports(ByVal param As Object)
        Try
            m_Container.RegisterInstance(Of String)("CallingModule", "INV")
            Dim dlg As FDialog = FDialog.CreateDialog(Of Framework.Core.Reports)("Berichte Inventar", m_Container)
            ' The chain casts UIPart to Reports, its DataContext to ReportsViewModel and its
            ' ReportContent to ucReports. If any of them has another type, the cast throws and the
            ' Catch below reports it. The handler is attached before Show so that refresh requests
            ' from the first display already arrive.
            AddHandler DirectCast(CType(CType(dlg.UIPart, Framework.Core.Reports).DataContext, Framework.Core.ReportsViewModel).ReportContent, ucReports).UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
            dlg.Show()
            ' The tag is cleared only after the dialog has been built and shown. If an exception
            ' occurs earlier, the reset is skipped.
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Berichte.", ex)
        End Try
    End Sub

    Private Sub OnShowALLGReports(ByVal param As Object)
        Try
            m_Container.RegisterInstance(Of String)("CallingModule", "ALLG")
            Dim dlg As FDialog = FDialog.CreateDialog(Of Framework.Core.Reports)("Berichte Allgemein", m_Container)
            AddHandler DirectCast(CType(CType(dlg.UIPart, Framework.Core.Reports).DataContext, Framework.Core.ReportsViewModel).ReportContent, ucReports).UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
            dlg.Show()
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Berichte.", ex)
        End Try
    End Sub

    Private Sub OnShowRKVIReports(ByVal param As Object)
        Try
            m_Container.RegisterInstance(Of String)("CallingModule", "RKVI")
            Dim dlg As FDialog = FDialog.CreateDialog(Of Framework.Core.Reports)("Berichte Teilflächen", m_Container)
            AddHandler DirectCast(CType(CType(dlg.UIPart, Framework.Core.Reports).DataContext, Framework.Core.ReportsViewModel).ReportContent, ucReports).UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
            ' The restriction below is applied after Show and only when the view model and its
            ' content have the expected types. Otherwise the dialog keeps its default state.
            dlg.Show()
            'Set Date Restriction to one month
            If TypeOf dlg.UIPart.ViewModel Is Framework.Core.ReportsViewModel Then
                Dim vm As Framework.Core.ReportsViewModel = dlg.UIPart.ViewModel
                If TypeOf vm.ReportContent Is ucReports Then
                    ' The range runs from the first to the last day of the current month. For
                    ' example, a 30-day month gives day 1 to day 30, because DaysInMonth supplies
                    ' the last day.
                    DirectCast(vm.ReportContent, ucReports).ShowDateControls(New Date(Now.Year, Now.Month, 1), New Date(Now.Year, Now.Month, Date.DaysInMonth(Now.Year, Now.Month)))
                End If
                ' A row of two empty strings and Nothing is appended to the selection table before
                ' the parameters are recomputed, so UpdateReportControlSQLParameter sees this row
                ' together with the date range.
                vm.SelectedEntries.Table.Rows.Add(New Object() {String.Empty, String.Empty, Nothing})
                vm.SelectionListExpanded = False
                ' This call comes last so that it picks up both the date controls and the added
                ' selection row.
                vm.UpdateReportControlSQLParameter()
            End If
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Berichte.", ex)
        End Try
    End Sub

#End Region


#End Region

#Region "Datenexport"
    Private Sub OnImportQRCodeScanData(ByVal param As Object)
        Try
            FDialog.CreateDialog(Of ImportInventoryScanData, ImportInventoryScanDataViewModel)("Import", m_Container, True).Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen des Dialogs.", ex)
        End Try
    End Sub
#End Region

    Private Sub OnSyncMusterliegenschaft(ByVal param As Object)
        Try
            ' Only a Yes answer starts the sync. No returns without touching data.
            If System.Windows.MessageBox.Show("Wollen Sie wirklich Daten der Musterliegenschaft zu den anderen Daten synchronisieren?", "Synchronisieren", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' The progress window is opened here and closed only by RunWorkerCompleted, which
                ' SyncManager reaches through the completion callback.
                Dim prg As New ISH.FProgress With {.Caption = "Liegenschaften werden synchronisiert...", .ShowInTaskbar = True}
                prg.prgMain.Style = ProgressBarStyle.Continuous
                prg.Show()
                ' The lambdas bind the progress bar and the window to the two callbacks, so
                ' ReportProgress and RunWorkerCompleted get the UI objects they update. Errors
                ' that SyncManager reports in its completion args are shown there, not in this
                ' Catch.
                Dim s As New SyncManager(m_ds,
                                                    Sub(sender2, args2) Me.ReportProgress(prg.prgMain, args2),
                                                    Sub(sender2, args3) Me.RunWorkerCompleted(prg, args3))
                s.Start()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Synchronisieren der Liegenschaften.", ex)
        End Try
    End Sub

    Private Sub ReportProgress(ByVal bar As System.Windows.Forms.ProgressBar, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' The percentage is assigned unchecked. A WinForms ProgressBar throws if the value lies
        ' outside Minimum..Maximum, which is 0..100 by default.
        bar.Value = e.ProgressPercentage
    End Sub

    Private Sub RunWorkerCompleted(ByVal prg As ISH.FProgress, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' The window is closed first in every case, then any error carried in the args is shown.
        prg.Close()
        If e.Error IsNot Nothing Then LogHandler.ShowError(GetType(CommonModule), "Fehler beim Synchronisieren der Liegenschaften.", e.Error)
    End Sub

    Private Sub UpdateReportDataSet(ByVal sender As Object, ByVal e As UpdateReportDataSetEventArgs)
        ' Every refresh request from the INV, ALLG, RKVI and HW report dialogs ends here,
        ' whichever report is selected.
        InventarSummaryReport(sender, e)
    End Sub

    ''' <summary>
    ''' Attached to the Closed event of the Hinweispfeiler report dialog. It takes no action.
    ''' </summary>
    Private Sub ReportFormClosing(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub OnPrintElementInfoSheet(ByVal param As Object)
        Try
            Dim printer As New ElementInfoSheetPrinter
            ' Concatenating with "" turns a Nothing param into "", so the comparison yields a
            ' plain Boolean. "EMPTY" gives True; Nothing or any other value gives False.
            printer.PrintElements(m_ds, m_AppSpace, m_Entries, param & "" = "EMPTY")
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Drucken des Elementdatenblatts.", ex)
        End Try
    End Sub

    Private Sub OnShowManageTorranorImages(ByVal param As Object)
        Try
            FDialog.CreateDialog(Of ManageTorranorImages, ManageTorranorImagesViewModel)("Bilder verwalten", m_Container, True).ShowDialog()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Bilderverwaltung.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates view and shows dialog for Rechtsregister assignments
    ''' </summary>
    Private Sub OnShowUwmRegItemsSelector(ByVal param As Object)
        Try
            Dim dlg As FDialog = FDialog.CreateDialog(Of UwmRegItemsSelector)("Rechtsregister Zuweisungen", m_Container)
            ' The view model is resolved from the container and assigned after the dialog is
            ' created but before it is shown.
            dlg.UIPart.ViewModel = m_Container.Resolve(Of UwmRegItemsSelectorViewModel)()
            dlg.Show()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Rechtsregister Zuweisungen.", ex)
        End Try
    End Sub

#Region "Konfiguration"
    Private Sub OnSchildTypConfig(ByVal param As Object)
        Try
            Dim dlg As FDialog = FDialog.CreateDialog(Of ucSchildTypKonfig)("Schildtypkonfiguration", m_Container)
            Dim vm As SchildTypKonfigViewModel = m_Container.Resolve(Of SchildTypKonfigViewModel)()
            dlg.UIPart.ViewModel = vm
            ' Only an Integer param preselects a sign type. Nothing or any other type opens the
            ' dialog with no selection.
            If param IsNot Nothing AndAlso TypeOf param Is Integer Then
                vm.SelectSchildTyp(CInt(param))
            End If
            ' The size is fixed before ShowDialog, as in OnBestandnehmerConfig, which uses 800 by
            ' 600.
            dlg.Width = 600
            dlg.Height = 400
            dlg.ShowDialog()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Schildtypkonfiguration.", ex)
        End Try
    End Sub

    Private Sub OnBestandnehmerConfig(ByVal param As Object)
        Try
            Dim dlg As FDialog = FDialog.CreateDialog(Of ucBestandnehmerKonfig)("Bestandnehmerkonfiguration", m_Container)
            Dim vm As BestandnehmerKonfigViewModel = m_Container.Resolve(Of BestandnehmerKonfigViewModel)()
            dlg.UIPart.ViewModel = vm
            dlg.Width = 800
            dlg.Height = 600
            dlg.ShowDialog()
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Öffnen der Bestandnehmerkonfiguration.", ex)
        End Try
    End Sub
#End Region

    Private Sub OnSchildSync(ByVal param As Object)
        Try
            Dim vm As DatenuebernahmeViewModel = m_Container.Resolve(Of DatenuebernahmeViewModel)()
            ' The take-over command runs straight on a view model resolved from the container,
            ' with no view shown. Its outcome depends entirely on that command.
            vm.CommandUebernehmen.Execute(Nothing)
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim Synchronisieren der Schilder.", ex)
        End Try
    End Sub

#Region "Hinweispfeiler"
    Private Sub OnHinweispfeilerReport(ByVal param As Object)
        Try
            m_Container.RegisterInstance(Of String)("CallingModule", "HW")
            Dim dlg As FDialog = FDialog.CreateDialog(Of Framework.Core.Reports)("Berichte", m_Container)
            Dim report As ucReports = DirectCast(CType(dlg.UIPart, Framework.Core.Reports).DataContext, Framework.Core.ReportsViewModel).ReportContent
            AddHandler report.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
            AddHandler dlg.Closed, AddressOf ReportFormClosing

            Dim year As Integer
            ' The selected year key drives both the SQL parameter and the date range. The key 0 is
            ' handled as a separate case.
            year = m_Verrechnungsliste.ViewModel.SelctedYear.Key
            ' @jahr receives the raw key, including 0.
            report.SQLParameters("@jahr") = year
            Dim datumvon, datumbis As Date?
            ' For key 0 the range spans from 1 January of the year at index 1 to 31 December of
            ' the year at the last index, skipping index 0. For example, keys {0, A, B} give 1 Jan
            ' A to 31 Dec B. With one entry or none, both dates stay Nothing.
            If year = 0 Then
                If m_Verrechnungsliste.ViewModel.Years.Count > 1 Then
                    datumvon = New Date(m_Verrechnungsliste.ViewModel.Years.ElementAt(1).Key, 1, 1)
                    datumbis = New Date(m_Verrechnungsliste.ViewModel.Years.ElementAt(m_Verrechnungsliste.ViewModel.Years.Count - 1).Key, 12, 31)
                End If
            Else
                datumvon = New Date(year, 1, 1)
                datumbis = New Date(year, 12, 31)
            End If
            ' The range is passed on only when both ends are set. Otherwise ShowDateControls is
            ' called without dates and uses its own defaults.
            If datumvon IsNot Nothing AndAlso datumbis IsNot Nothing Then
                report.ShowDateControls(datumvon, datumbis)
            Else
                report.ShowDateControls()
            End If
            dlg.Show()
            ' The "HW" tag is cleared after the dialog is shown, like in the other report
            ' handlers.
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim öffnen der Berichte.", ex)
        End Try
    End Sub
#End Region
End Class

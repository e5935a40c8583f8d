' Opens reports, exports the maintenance list to Excel, and runs commands on the current selection
' in the maintenance tree: extended assignments, jumping to the element, creating an order and
' showing qualification assignments. Each command handler is paired with a "can" predicate that
' checks the template region, command permission and per-element security before the command is
' enabled. The handlers read the current selection (SelectedMaintain or SelectedMaintains) and the
' shared dataset m_ds, and resolve elements through DataElements and DBLayerWI. The Excel export
' loads its data on a background task and writes the workbook when loading ends.
Imports ADECommon
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports TORRANOR.Framework.Core.TreeNodes
Imports ISH
Imports ISH.BLL
Imports ISH.BLL.Localization
Imports ISH.BLL.Report.SQLFilter
Imports ISH.BLL.Reporting
Imports ISH.Localization
Imports ISH.PM.Runtime.ClientInterface
Imports ISH.PlugInLib
Imports ISH.UI
Imports ISH.XMLStructure
Imports GarlaRen
Imports Microsoft.Practices.Unity
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Threading
Imports Microsoft.Reporting.WinForms
Imports System.IO
Imports System.Windows
Imports OfficeOpenXml

Partial Public Class MTTreeViewModel
	Inherits ViewModelBase

#Region "fields"

#End Region

#Region "Command"

	''' <summary>
	''' Anzeigen des Berichts
	''' </summary>
	''' <param name="param">The parameter.</param>
	Private Sub OnShowReport(ByVal param As String)
		Try
			' "CallingModule" is registered before the dialog is created so that components
			' resolved from m_Container can read it. It is reset to empty only after the dialog is
			' shown successfully, so after an exception the "IM_WI" value stays registered.
			m_Container.RegisterInstance(Of String)("CallingModule", "IM_WI")

			Dim DefLst As FDialog = FDialog.CreateDialog(Of Reports)(CStr(CType(ISHResourceManager.SR, ResourceManager).GetResource("TORRANOR.Modules.WI.DialogHeader$REPORTS")),
														 m_Container)

			' Reaches the report control through the dialog: UIPart is a Reports view, its
			' DataContext is a ReportsViewModel, and its ReportContent is the ucReports control
			' that receives the data sources and parameters below.
			Dim rep = CType(CType(CType(DefLst.UIPart, Reports).DataContext, ReportsViewModel).ReportContent, ucReports)

			Dim dt As DataTable
			Dim data As DataTable
			Dim report As PIDXEntry
			Dim fullName As String
			Dim dr As DataRow
			Dim maint As PIDXEntry
			Dim maintFullName As String
			Dim datarow As DataRow
			' param is the report name. Each case feeds the report either a prepared DataTable or
			' SQL and report parameters. A name matched by no case still goes through the filter
			' and the run below, with no extra data.
			Select Case param
				Case "Referenzierte Wartungsübersicht" 'Nur wenn ein filter angewendent wird
					' Returns the maintenance rows for the selected assignment UID and element
					' HID. Each row supplies HID, DEF_NAME, TYPE_NAME, INTERVALL, INTERVALLNAME,
					' HIDPART and GrundName, which are copied into the columns below.
					Dim returnresult = DBLayerWI.SelectMaintainRefFilterResult(m_ds, SelectedMaintain("ASSIGN_UID"), SelectedMaintain("PIDX_HID"))
					data = New DataTable
					report = DataElements.SelectElement(m_ds, New HID(CStr(SelectedMaintain("PIDX_HID"))), "")
					fullName = DataElements.SelectFullElementName(m_ds, report.HID.ToString, " - ", 0)
					' The root columns are set through DefaultValue, so every row made by NewRow
					' carries the selected element's HID, name and full name without setting them
					' per row.
					data.Columns.Add("rootHid")
					data.Columns("rootHid").DefaultValue = report.HID
					data.Columns.Add("rootName")
					data.Columns("rootName").DefaultValue = report.Name
					data.Columns.Add("rootFullName")
					data.Columns("rootFullName").DefaultValue = fullName
					data.Columns.Add("hid")
					data.Columns.Add("fullname")
					data.Columns.Add("ElementName")
					data.Columns.Add("MTName")
					data.Columns.Add("TypeName")
					data.Columns.Add("Intervall")
					data.Columns.Add("IntervallName")
					data.Columns.Add("HIDPART")
					data.Columns.Add("GrundlageName")
					data.Columns.Add("ANLT_HID")
					data.Columns.Add("ANLT_HIDPART")
					data.Columns.Add("ANLT_Name")

					For Each dr In returnresult.Rows
						Dim maint_1 As PIDXEntry = DataElements.SelectElement(m_ds, New HID(CStr(dr.Item("HID"))), "")
						' The parent of each maintained element fills the ANLT_ columns. If the
						' parent HID resolves to no element, reading its HID fails, and the whole
						' report is abandoned through the catch.
						Dim maint_11 As PIDXEntry = DataElements.SelectElement(m_ds, New HID(CStr(maint_1.HID.Parent)), "")
						' The full name joins the element path names with " - ".
						Dim maintFullName_1 As String = DataElements.SelectFullElementName(m_ds, maint_1.HID.ToString, " - ", 0)
						Dim datarow_1 As DataRow = data.NewRow
						datarow_1.Item("hid") = maint_1.HID
						datarow_1.Item("fullname") = maintFullName_1
						datarow_1.Item("ElementName") = maint_1.Name
						datarow_1.Item("MTName") = dr.Item("DEF_NAME")
						datarow_1.Item("TypeName") = dr.Item("TYPE_NAME")
						datarow_1.Item("Intervall") = dr.Item("INTERVALL")
						datarow_1.Item("IntervallName") = dr.Item("INTERVALLNAME")
						datarow_1.Item("HIDPART") = dr.Item("HIDPART")
						datarow_1.Item("GrundlageName") = dr.Item("GrundName")
						datarow_1.Item("ANLT_HID") = maint_11.HID
						datarow_1.Item("ANLT_HIDPART") = maint_11.HID.Part
						datarow_1.Item("ANLT_Name") = maint_11.Name
						data.Rows.Add(datarow_1)
					Next
					' Marks the added rows unchanged before the table is handed to the report
					' under the data source name that the report definition reads.
					data.AcceptChanges()
					rep.DataSources.Add("TORRANOR_WI_MAINTAIN_SUMMARY", data)

				' Builds the same table as the case above, but without the HIDPART, GrundlageName
				' and ANLT_ columns, under the same data source name.
				Case "Referenzierte Wartungen_ORIGINAL" 'Bestehender Bericht
					dt = DBLayerWI.SelectMaintainRefFilterResult(m_ds, SelectedMaintain("ASSIGN_UID"), SelectedMaintain("PIDX_HID"))
					data = New DataTable
					report = DataElements.SelectElement(m_ds, New HID(CStr(SelectedMaintain("PIDX_HID"))), "")
					fullName = DataElements.SelectFullElementName(m_ds, report.HID.ToString, " - ", 0)
					data.Columns.Add("rootHid")
					data.Columns("rootHid").DefaultValue = report.HID
					data.Columns.Add("rootName")
					data.Columns("rootName").DefaultValue = report.Name
					data.Columns.Add("rootFullName")
					data.Columns("rootFullName").DefaultValue = fullName
					data.Columns.Add("hid")
					data.Columns.Add("fullname")
					data.Columns.Add("ElementName")
					data.Columns.Add("MTName")
					data.Columns.Add("TypeName")
					data.Columns.Add("Intervall")
					data.Columns.Add("IntervallName")

					For Each dr In dt.Rows
						maint = DataElements.SelectElement(m_ds, New HID(CStr(dr.Item("HID"))), "")
						maintFullName = DataElements.SelectFullElementName(m_ds, maint.HID.ToString, " - ", 0)
						datarow = data.NewRow
						datarow.Item("hid") = maint.HID
						datarow.Item("fullname") = maintFullName
						datarow.Item("ElementName") = maint.Name
						datarow.Item("MTName") = dr.Item("DEF_NAME")
						datarow.Item("TypeName") = dr.Item("TYPE_NAME")
						datarow.Item("Intervall") = dr.Item("INTERVALL")
						datarow.Item("IntervallName") = dr.Item("INTERVALLNAME")
						data.Rows.Add(datarow)
					Next

					data.AcceptChanges()
					rep.DataSources.Add("TORRANOR_WI_MAINTAIN_SUMMARY", data)

				Case "Wartungsübersicht gruppiert nach Personen"
					'SQL-Parameter für Report festlegen
					rep.SQLParameters("@rootHids") = "(SELECT HID FROM ISH_TORRANOR.PIDX WHERE (HID='" & Replace(CStr(ElementSelection.OriginalHID), "'", "''") & "'))"
					' Extends the root selection with every PIDX element whose HID begins with the
					' selected element's HID, by comparing the leftmost Len characters. For a
					' selected HID of six characters this becomes LEFT(HID,6)= that HID. Single
					' quotes are doubled so the value stays inside the SQL string literal.
					rep.SQLParameters("@selectedHids") = "(SELECT HID FROM ISH_TORRANOR.PIDX WHERE (HID='" & Replace(CStr(ElementSelection.OriginalHID), "'", "''") & "' OR LEFT(HID," & Len(m_SelectedElement.HID.ToString()) & ")='" & Replace(m_SelectedElement.HID.ToString(), "'", "''") & "'))"
					' The dates go to SQL in FMCommon's X14 format, while the report parameters
					' below show the same dates as dd.MM.yyyy.
					rep.SQLParameters("@dateFrom") = FMCommon.ToX14DateNulled(DateFrom)
					rep.SQLParameters("@dateTo") = FMCommon.ToX14DateNulled(DateTo)

					rep.ReportParameters.Add(New ReportParameter("DateFrom", DateFrom.ToString("dd.MM.yyyy")))
					rep.ReportParameters.Add(New ReportParameter("DateTo", DateTo.ToString("dd.MM.yyyy")))
			End Select

			' Hides the report choice, because param already fixes the report, and filters the
			' list to that name before running it.
			CType(DefLst.UIPart, Reports).HideAuswahl()
			rep.FilterReports(param)
			rep.RunReport()
			DefLst.Show()
			m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)

		Catch ex As Exception
			LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Öffnen des Berichts.", ex)
		End Try
	End Sub

	''' <summary>
	''' Enables reports only outside the template region and only for "Referenzierte
	''' Wartungsübersicht" and "Wartungsübersicht gruppiert nach Personen". An empty or any other
	''' name yields False.
	''' </summary>
	Private Function OnCanShowReport(ByVal param As String) As Boolean
		' Report darf nur ausgeführt werden, wenn kein Template ausgewählt ist
		If Me.IsTemplateRegion Then

			Return False
		End If

		Try
			If param <> String.Empty Then
				Select Case param
					Case "Referenzierte Wartungsübersicht"
						Return True
					Case "Wartungsübersicht gruppiert nach Personen"
						Return True
				End Select
			End If
		Catch ex As Exception
			LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Prüfen der Berichte.", ex)
		End Try

		Return False
	End Function

	Private Sub OnExportToExcel(param As String)
		' The progress window opens on the calling thread and is closed in the continuation
		' whether or not loading produced data.
		Dim progress = WProgress.ShowProgress(CStr(CType(ISHResourceManager.SR, ResourceManager).GetResource("TORRANOR.Modules.WI.DialogHeader$EXPORT_MT_LIST_PROGRESS")))
		Dim data As Tuple(Of DataTable, Dictionary(Of String, String)) = Nothing

		' The first function runs LoadData with the cancellation token and stores its result in
		' the captured variable data. The second runs after that task ends and writes the workbook
		' only if data was set, so a Nothing result ends the export without output.
		m_TaskExportToExcel = TaskHelper(Of Object).Create(
			Function(token As CancellationToken)
				data = LoadData(token)
				Return Nothing
			End Function,
			Function(t As Task(Of Object))
				progress.Close()

				If (data Is Nothing) Then
					Return Nothing
				End If

				WriteDataToExcel(data.Item1, data.Item2)
				Return Nothing
			End Function)
	End Sub

	''' <summary>
	''' columns maps data column names to captions. Keys that are missing from data are removed from
	''' the dictionary that was passed in, so the caller's dictionary changes. Every exported column
	''' is typed String.
	''' </summary>
	Private Sub WriteDataToExcel(data As DataTable, columns As Dictionary(Of String, String))
		Dim export = New DataTable
		Dim removeColumns As New List(Of String)

		For Each column In columns.Keys
			If data.Columns.Contains(column) Then
				export.Columns.Add(column, GetType(String))
			Else
				removeColumns.Add(column)
			End If
		Next

		For Each column In removeColumns
			columns.Remove(column)
		Next

		For Each row As DataRow In data.Rows
			Dim rowExport = export.NewRow()

			For Each column In columns.Keys
				rowExport(column) = row(column)
			Next

			export.Rows.Add(rowExport)
		Next

		' Captions are set after filling. LoadFromDataTable writes them as the header row only
		' when newSheet is True.
		For Each column In columns.Keys
			export.Columns(column).Caption = columns(column)
		Next

		Dim template As String = ""

		' A value of "-1" means no template was chosen, and the default template from the
		' application data Templates folder is used. Any other value is treated as a template
		' path, so the package below is always created from a template.
		If (SelectedVorlage <> "-1") Then
			template = SelectedVorlage
		Else
			template = Path.Combine(PlugInManager.AppDataPath, "Templates\Report_Wartungsplan.xltx")
		End If

		' The file name is the timestamp pattern followed by "_Wartungsplanexport.xlsx" in the
		' user's documents folder. Two exports within the same second get the same name.
		Dim exportPath = Path.Combine(Utilites.Info.MyDocuments, Date.Now.ToString("yyyy_MM_dd__HH_mm_ss_") + "_Wartungsplanexport.xlsx")

		Using file As ExcelPackage = If(template <> String.Empty, New ExcelPackage(New FileInfo(exportPath), New FileInfo(template)),
									   New ExcelPackage(New FileInfo(exportPath)))


			' A template sheet named "Grunddaten" is filled from A2 without headers, which keeps
			' the template's row 1. Otherwise the "BASISDATEN" sheet, either existing or added
			' here, is filled from A1 with headers.
			Dim worksheet As ExcelWorksheet = file.Workbook.Worksheets("Grunddaten")
			Dim newSheet As Boolean = False
			Dim cell As String = "A2"

			If worksheet Is Nothing Then
				worksheet = file.Workbook.Worksheets("BASISDATEN")
				newSheet = True
				cell = "A1"
			End If

			If (worksheet Is Nothing) Then
				file.Workbook.Worksheets.Add("BASISDATEN")
				worksheet = file.Workbook.Worksheets("BASISDATEN")
				newSheet = True
				cell = "A1"
			End If

			worksheet.Cells(cell).LoadFromDataTable(export, newSheet)

			file.Save()
		End Using

		' Opens the saved workbook with the application the shell associates with the file.
		System.Diagnostics.Process.Start(exportPath)
	End Sub

	Private Sub OnExtendedAssigns(ByVal param As String)
		Try

			Dim DefLst As FDialog = FDialog.CreateDialog(Of MTExtendedAssigns)("Erweiterte Zuweisungen...", m_Container, False)
			' The view model is resolved from the container and set on the view. The selection is
			' then passed to it as two parallel arrays in the same order: element HIDs and
			' assignment UIDs.
			CType(DefLst.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of MTExtendedAssignsViewModel)()
			Dim Assigns = CType(CType(DefLst.UIPart, IUIPart).ViewModel, MTExtendedAssignsViewModel)

			Assigns.HID = SelectedMaintains.Cast(Of Object).Select(Function(node) node("PIDX_HID").ToString()).ToArray()
			' A node whose ASSIGN_UID is Nothing yields Nothing instead of being cast to Guid.
			Assigns.MTAssignId = SelectedMaintains.Cast(Of Object).Select(Function(node)
																			  Dim uid = node("ASSIGN_UID")

																			  If (uid Is Nothing) Then
																				  Return Nothing
																			  End If

																			  Return CType(uid, Guid)
																		  End Function).ToArray()

			DefLst.SizeToContent = SizeToContent.Height
			DefLst.Width = 600

			' The maintenance nodes are reloaded only when the dialog is confirmed.
			If DefLst.ShowDialog() Then
				'Refresh
				QueryMaintainNodes()
			End If

		Catch ex As Exception
			LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Bearbeiten der erweiterten Zuweisungen.", ex)
		End Try

	End Sub

	''' <summary>
	''' Requires general permission for the command, at least one selected node, and permission for
	''' the command on each node's element HID. One node without permission disables the command.
	''' </summary>
	Private Function OnCanExtendedAssigns(param As String) As Boolean
		If Not m_AppSpace.CanCommandExecute(Commands.WI_ExtendedAssigns, param) Then
			Return False
		End If

		If Not (SelectedMaintains IsNot Nothing AndAlso SelectedMaintains.Count >= 1) Then
			Return False
		End If

		For Each node In SelectedMaintains
			If Not AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_ExtendedAssigns, node?("PIDX_HID").ToString()) Then
				Return False
			End If
		Next

		Return True
	End Function

	Private Sub OnJumpToElement(param As String)
		Try
			' Delegates to the object tree's selection command, passing the element's HID string,
			' its GUID and the entry itself.
			Dim cmdOpen = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
			Dim selectedElement As PIDXEntry = DataElements.SelectElement(m_ds, New HID(CType(SelectedMaintain("PIDX_HID"), String)), "")
			Dim param2 As New SingleEntryCommandParameter(CStr(selectedElement.HID), selectedElement.GUID, selectedElement)
			cmdOpen.Execute(param2)
		Catch ex As Exception
			LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Springen auf das Element.", ex)
		End Try
	End Sub

	Private Sub OnCreateAuftrag(param As String)

		Dim WiLastInterval As Date? = Nothing

		If SelectedMaintain("INS_DATELAST").ToString <> String.Empty Then    'kann leer sein ,wenn es eine ungültige Tag Combination gibt.
			WiLastInterval = BLL.FMCommon.FromX14Date(SelectedMaintain("INS_DATELAST").ToString)
		End If

		' The maintenance is passed with state Opened and the current time.
		Dim Maint As New ISH.BLL.WIMaintain(SelectedMaintain("INS_ID"), SelectedMaintain("ASSIGN_UID"), False, SelectedMaintain("PIDX_HID"), -1, Now, WiLastInterval, BLL.FMCommon.FromX14Date(SelectedMaintain("INS_DATEMT").ToString), BLL.FMCommon.FromX14Date(SelectedMaintain("INS_DATEREMIND").ToString),
						MTStates.Opened, SelectedMaintain("INS_REMINDPNR").ToString, SelectedMaintain("INS_REMINDMAIL").ToString, SelectedMaintain("INS_COMMENT").ToString)

		' The element lookups supply the names set on Maint. mt_row supplies the definition name,
		' type name, interval, interval name and interval type for this assignment and element.
		Dim selectedElement As PIDXEntry = DataElements.SelectElement(m_ds, New HID(CType(SelectedMaintain("PIDX_HID"), String)), "")

		Dim FullElementName As String = DataElements.SelectFullElementName(m_ds, selectedElement.HID.ToString, " - ", 0)

		Dim mt_row As DataRow = DBLayerWI.SelectMaintainDefinitionAndAssign(m_ds, SelectedMaintain("ASSIGN_UID"), CStr(SelectedMaintain("PIDX_HID")))

		Maint.ElementName = selectedElement.Name
		Maint.FullElementName = FullElementName
		Maint.DefinitionName = CStr(mt_row("NAME"))
		Maint.DefinitionTypeName = CStr(mt_row("MTTYPE_TYPENAME"))
		Maint.Intervall = CStr(mt_row("INTERVALL"))
		Maint.IntervallName = CStr(mt_row("ITYPE_INTERVALLNAME"))
		Maint.IntervallTyp = CInt(mt_row("ITYPE_ID"))

		' Hands the filled maintenance to the process client as event "CreateAuftrag" of module
		' "WI", keyed by INS_ID and carrying the current user's ID.
		PMClient.CreateEventAbortExsisting(m_ds, "WI", "CreateAuftrag", CStr(SelectedMaintain("INS_ID")), Maint, DRARALIOSecurityProvider.CurrentUser.ID)

	End Sub

	''' <summary>
	''' Disabled while expired definitions are shown. Otherwise it requires a selection with an
	''' INS_ID, no order already created for that instance, permission for the command in general
	''' and on the element, and instance state Opened. Any exception is logged and yields False.
	''' </summary>
	Private Function OnCanCreateAuftrag(param As String) As Boolean

		If m_ShowExpiredDefinitions Then
			Return False
		End If

		Try
			If SelectedMaintain IsNot Nothing Then
				'keine Instanz in defintion. Wenn INS_ID = null dann liegt eine ausgesetzte Def. vor
				If Not IsDBNull(SelectedMaintain("INS_ID")) Then
					'Keine Instanz in defintion
					If FMAuftragsverwaltung.IsAuftragCreatedForMT(m_ds, CInt(SelectedMaintain("INS_ID"))) = False Then
						If Not m_AppSpace.CanCommandExecute(Commands.WI_Create_Auftrag, param) Then
							Return False
						End If

						If Not AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_Create_Auftrag, SelectedMaintain?("PIDX_HID").ToString()) Then
							Return False
						End If

						' The command is enabled only for instances in state Opened.
						Return SelectedMaintain IsNot Nothing AndAlso Not IsDBNull(SelectedMaintain("INS_ID")) AndAlso CBool(SelectedMaintain("INS_STATE") = MTStates.Opened)
					End If
				End If

			End If
		Catch ex As Exception

			LogHandler.LogError(GetType(MTDefinitionsViewModel), "Fehler in OnCanCloseAbortMT", ex)
		End Try
		Return False
	End Function
#End Region

	Private Sub OnShowQualInfo(param As Object)
		Try
			' Creates the dialog together with its view model. param must be the assignment UID as
			' a Guid; a failed cast is caught and shown as an error.
			Dim DefLst As FDialog = FDialog.CreateDialog(Of WIQualInfo, WIQualInfoViewModel)("Qualifikationen Zuweisungen...", m_Container, True)
			Dim Assigns = CType(CType(DefLst.UIPart, IUIPart).ViewModel, WIQualInfoViewModel)
			Assigns.MTAssignUid = CType(param, Guid)

			' The dialog gets a fixed size of 840 by 400, and ShowDialog blocks until the dialog
			' is closed.
			DefLst.Width = 840
			DefLst.Height = 400

			DefLst.ShowDialog()

		Catch ex As Exception
			LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Anzeigen der Qualifikationszuweisungen.", ex)
		End Try

	End Sub

End Class

' Shows which ADE nodes act as maintenance triggers for one assignment, identified by AssignUID
' and AssignHID, and lets the user add, remove and edit them. LoadAssignedFields reads the nodes
' assigned to the HID and keeps those named TORRANOR_COLUMVALUE_ that have a threshold entry. It
' builds a DataTable whose view the UI binds to. AddRow and DeleteRow write the key/value rows
' directly and then reload the table. AssignHID must be set before AddRow or UpdateFieldsInDB run,
' because its setter resolves PidxUID, which both write and filter on. OnSave first compares the
' latest logged values with the thresholds, then writes every row.
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Forms
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.BLL
Imports ISH.LogHandler
Imports ISH.PlugInLib
Imports ISH.RKVView.CommonUIControls
Imports ISH.XMLStructure
Imports GarlaRen
Imports ISH.Wpf.Controls

''' <summary>
''' Lists the ADE fields linked as maintenance triggers to one assignment, and saves each field's
''' threshold and cycle value. Each field is stored as four key/value rows in
''' ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA whose keys share the suffix "@" plus the node name.
''' </summary>
Public Class ADEFieldTriggerAssignViewModel
	Inherits TORRANOR.Framework.Core.ViewModelBase

#Region "Fields"

	''' <summary>
	''' Names the two security policies below; each is looked up with "_TORRANOR" appended.
	''' </summary>
	Public Const ProvidedName As String = "ProzessDokumente"
	Public Const ProvidedNameShowVersicherung As String = "ProzessDokumenteShowVersicherung"

	''' <summary>
	''' Bound to the grid and replaced by each LoadAssignedFields, so unsaved edits in the old view
	''' are gone after a reload.
	''' </summary>
	Private m_AssignedFieldsView As DataView
	''' <summary>
	''' DeleteRow reads the adenode column of this row to decide which entries to remove, so a row
	''' must be selected before deleting.
	''' </summary>
	Private m_SelectedFieldRow As DataRowView
	Private m_AssignUid As String
	Private m_AssignHID As String
	''' <summary>
	''' Only the AssignHID setter assigns this.
	''' </summary>
	Private m_PidxUID As Guid

	Private m_CommandAssignField As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
	Private m_CommandDeleteAssign As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
	Private m_CommandAssignExistingDoc As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
	Private m_CommandSave As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)

	''' <summary>
	''' Both policies are resolved once per instance, during construction.
	''' </summary>
	Private m_SecPolicy As Secure.Interface.ISecurityPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicy(ProvidedName & "_TORRANOR")
	Private m_SecPolicyShowVersicherung As Secure.Interface.ISecurityPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicy(ProvidedNameShowVersicherung & "_TORRANOR")

	''' <summary>
	''' LoadAssignedFields and OnSave reset this to False after they succeed.
	''' </summary>
	Private m_IsDirty As Boolean
#End Region

#Region "Properties"
	Public Property AssignedFieldsView() As DataView
		Get
			Return Me.m_AssignedFieldsView
		End Get
		Set(ByVal value As DataView)
			Me.m_AssignedFieldsView = value
			Me.OnPropertyChanged("AssignedFieldsView")
		End Set
	End Property

	Public Property SelectedFieldRow() As DataRowView
		Get
			Return Me.m_SelectedFieldRow
		End Get
		Set(ByVal value As DataRowView)
			Me.m_SelectedFieldRow = value
			Me.OnPropertyChanged("SelectedFieldRow")
		End Set
	End Property

	Public Property AssignUID() As String
		Get
			Return Me.m_AssignUid
		End Get
		Set(ByVal value As String)
			Me.m_AssignUid = value
			Me.OnPropertyChanged("AssignUID")
		End Set
	End Property

	Public Property AssignHID() As String
		Get
			Return Me.m_AssignHID
		End Get
		Set(ByVal value As String)
			Me.m_AssignHID = value
			' Looks up the PIDX row for the new HID on every set and gets Nothing when the HID has
			' none; AddRow and UpdateFieldsInDB then use the result as a column value and a
			' filter.
			Me.m_PidxUID = GetPIDXUIDFromHID(m_ds, Me.m_AssignHID)
			Me.OnPropertyChanged("AssignHID")
		End Set
	End Property

	Public Property CommandAssignField As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
		Get
			Return m_CommandAssignField
		End Get
		Set(ByVal value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
			m_CommandAssignField = value
		End Set
	End Property

	Public Property CommandDeleteAssign As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
		Get
			Return m_CommandDeleteAssign
		End Get
		Set(ByVal value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
			m_CommandDeleteAssign = value
		End Set
	End Property

	Public Property CommandAssignExistingDoc As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
		Get
			Return m_CommandAssignExistingDoc
		End Get
		Set(ByVal value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
			m_CommandAssignExistingDoc = value
		End Set
	End Property

	Public Property CommandSave As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
		Get
			Return m_CommandSave
		End Get
		Set(ByVal value As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object))
			m_CommandSave = value
		End Set
	End Property

	Public ReadOnly Property PidxUID() As Guid
		Get
			Return Me.m_PidxUID
		End Get
	End Property

	Public Property IsDirty() As Boolean
		Get
			Return Me.m_IsDirty
		End Get
		Set(ByVal value As Boolean)
			Me.m_IsDirty = value
			Me.OnPropertyChanged("IsDirty")
		End Set
	End Property
#End Region

#Region "ctor"
	Public Sub New(ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer, ByVal ds As ISHDataSource)
		MyBase.New(eventaggregator, appSpace, container, ds)
		' Assign and delete share OnCanAssignField, so both are disabled in a template region;
		' save is built without a can-execute check.
		Me.m_CommandAssignField = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAssignField, AddressOf OnCanAssignField)
		Me.m_CommandDeleteAssign = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnDeleteAssign, AddressOf OnCanAssignField)
		Me.m_CommandAssignExistingDoc = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAssignExistingDoc, AddressOf OnCanAssignExistingDoc)
		Me.m_CommandSave = New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(Sub(x) OnSave())
		' AssignHID and AssignUID are still Nothing here, and VB compares a Nothing string as
		' equal to String.Empty, so this call loads nothing. The table fills only after both are
		' set and LoadAssignedFields runs again.
		LoadAssignedFields()
	End Sub
#End Region

#Region "Methods"
	Public Sub LoadAssignedFields()
		Try
			If AssignHID <> String.Empty AndAlso AssignUID <> String.Empty Then
				Dim assignedNodes As DataTable = ADECommon.DataInterface.GetAssignedNodes(AssignHID)

				Dim resultTable As New DataTable
				resultTable.Columns.Add("fieldname", GetType(String))
				resultTable.Columns.Add("threshold", GetType(Double))
				resultTable.Columns.Add("cyclevalue", GetType(Double))
				resultTable.Columns.Add("setdatetime", GetType(Date))
				resultTable.Columns.Add("setuserid", GetType(Integer))
				resultTable.Columns.Add("setusername", GetType(String))

				resultTable.Columns.Add("adenode", GetType(ADECommon.Node))

				' A node becomes a row only if its name starts with TORRANOR_COLUMVALUE_ and it
				' has a threshold entry; that key is what marks the node as a trigger.
				For Each assignedNode As DataRow In assignedNodes.Rows
					Dim adeNode As ADECommon.Node = ADECommon.DataInterface.GetNodeInfo(CType(assignedNode("sourceid"), Integer), CType(assignedNode("nodeid"), Integer))
					If adeNode.Name.StartsWith("TORRANOR_COLUMVALUE_") = True Then
						' check, if it was assigned for wartung trigger
						Dim threshold = DBLayerWI.SelectErweiterteZuweisung(m_ds, New Guid(AssignUID), AssignHID, "ADE_Field_Threshold@" & adeNode.Name)
						If threshold IsNot Nothing Then
							Dim cycleValue = DBLayerWI.SelectErweiterteZuweisung(m_ds, New Guid(AssignUID), AssignHID, "ADE_Field_CycleValue@" & adeNode.Name)
							Dim setData = DBLayerWI.SelectErweiterteZuweisung(m_ds, New Guid(AssignUID), AssignHID, "ADE_Field_SetDateTime@" & adeNode.Name)
							Dim setUserId = DBLayerWI.SelectErweiterteZuweisung(m_ds, New Guid(AssignUID), AssignHID, "ADE_Field_SetUserId@" & adeNode.Name)

							Dim setUser As String
							' A missing user entry is Nothing, which CInt turns into 0, so it
							' shows as "System" just like a stored 0 or a negative ID.
							If CInt(setUserId) <= 0 Then
								setUser = "System"
							Else
								setUser = FMPerson.GetUserPersonNameFromID(m_ds, CInt(setUserId))
							End If

							Dim newRow As DataRow
							newRow = resultTable.NewRow
							newRow("fieldname") = adeNode.DisplayName
							' threshold cannot be Nothing at this point; the other values fall
							' back to DBNull when their entry is missing.
							newRow("threshold") = If(threshold Is Nothing, DBNull.Value, threshold)
							newRow("cyclevalue") = If(cycleValue Is Nothing, DBNull.Value, cycleValue)
							' AddRow stores this as a 14-character yyyyMMddHHmmss string, and
							' FromX14Date turns it back into a Date.
							newRow("setdatetime") = FMCommon.FromX14Date(CType(setData, String))
							newRow("setuserid") = If(setUserId Is Nothing, DBNull.Value, setUserId)
							newRow("setusername") = If(Not setUser Is Nothing, setUser, DBNull.Value)
							newRow("adenode") = If(adeNode IsNot Nothing, adeNode, DBNull.Value)

							resultTable.Rows.Add(newRow)
						End If
					End If
				Next
				' Setting the property raises change notification, so the bound grid switches to
				' the fresh table.
				AssignedFieldsView = resultTable.DefaultView
				IsDirty = False
			End If

		Catch ex As Exception
			' The error is shown to the user and not rethrown, and the previous view stays in
			' place.
			ShowError(GetType(ADEFieldTriggerAssignViewModel), "Fehler beim Laden der ADE Feldauslöser. " & ex.Message, ex)
		End Try
	End Sub

	Private Function OnCanAssignField(ByVal param As Object) As Boolean
		If Me.IsTemplateRegion Then
			Return False
		End If

		Return True
	End Function

	Private Sub OnAssignField(ByVal parama As Object)
		Try
			Dim vm As New GarlaRen.VertragMain(True, False)
			Using frm As FProzessDocList = New FProzessDocList(vm)
			vm.FromWI = True
			vm.AssignHID = AssignHID
			vm.HideDetails = True

			' Sizes the dialog to 90% of the screen the form is on, e.g. 1728 by 972 on a 1920 by
			' 1080 screen.
			frm.Width = CInt(System.Windows.Forms.Screen.FromControl(frm).Bounds.Width * 0.9)
			frm.Height = CInt(System.Windows.Forms.Screen.FromControl(frm).Bounds.Height * 0.9)

			If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
				' Each selected document is assigned by its VertragsID, and the list reloads once
				' after all of them are assigned.
				For Each row In vm.SelectedDocuments
					FMProzessDokumente.AssignPMDocToHID(m_ds, CInt(row("VertragsID")), AssignHID, AssignUID)
				Next

				LoadAssignedFields()
				MsgBox("Verträge wurden erfolgreich zugewiesen.", MsgBoxStyle.Information, "Zuweisen...")
			End If
			End Using

		Catch ex As Exception
			ShowError(GetType(ADEFieldTriggerAssignViewModel), "Fehler beim laden der Vertragsauswahl.", ex)
		End Try
	End Sub

	Private Sub OnDeleteAssign(ByVal parama As Object)
		Try
			Dim msgResult As MessageBoxResult
			msgResult = System.Windows.MessageBox.Show("Möchten Sie den Eintrag wirklich entfernen?", "Eintrag entfernen", MessageBoxButton.YesNo, MessageBoxImage.Question)

			' Nothing is deleted unless the user answers Yes.
			If msgResult = MessageBoxResult.Yes Then
				DeleteRow()
			End If
		Catch ex As Exception
			ShowError(GetType(ADEFieldTriggerAssignViewModel), "Fehler beim laden der Vertragsauswahl.", ex)
		End Try
	End Sub

	Private Sub OnAssignExistingDoc(ByVal param As Object)
		Try
			' Lists the nodes assigned to AssignHID so the user can pick one to turn into a
			' trigger.
			Dim assignedNodes = ADECommon.DataInterface.GetAssignedNodes(AssignHID)
			Using selectionView As New GenericDataGridView(DataSource, assignedNodes)
			' Runs for a picked grid row: creates the trigger entries for the row's ASSIGN_TYPE
			' and refreshes the list.
			Dim selectedItem = Sub(rowview As DataGridViewRow, e As EventArgs)
								   Dim row As DataRow = CType(rowview.DataBoundItem, DataRowView).Row
								   AddRow(row("ASSIGN_TYPE"))
								   LoadAssignedFields()
							   End Sub

			Dim CheckBoxColumn As New DataGridViewImageColumn
			CheckBoxColumn.Image = My.Resources.verschieben
			CheckBoxColumn.Width = 80
			CheckBoxColumn.Name = "Zuweisen"
			CheckBoxColumn.HeaderText = "Zuweisen"
			CheckBoxColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
			CheckBoxColumn.ReadOnly = True
			CheckBoxColumn.Visible = True

			Dim dgv As DataGridView = selectionView.Datagrid
			' Inserted at index 0 so the click column is leftmost; clicks are recognised by the
			' column's name, not its position.
			dgv.Columns.Insert(0, CheckBoxColumn)
			AddHandler dgv.CellContentClick, Sub(s, e)
												 If dgv.Columns(e.ColumnIndex).Name = "Zuweisen" Then
													 selectedItem(dgv.Rows(e.RowIndex), Nothing)
												 End If
											 End Sub

			selectionView.Header = "Auswahl"
			selectionView.Text = "Auswahl"
			selectionView.Datagrid.MultiSelect = False
			selectionView.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
			selectionView.ShowDialog()
			End Using

		Catch ex As Exception
			ShowError(GetType(ADEFieldTriggerAssignViewModel), "Fehler beim laden der Feldauswahl.", ex)
		End Try
	End Sub

	Private Function OnCanAssignExistingDoc(ByVal param As Object) As Boolean
		Return True
	End Function

	''' <summary>
	''' Returns each distinct assignment type found in ade.NodesHID_Assign once.
	''' </summary>
	Public Function GetADEFields(ByVal ds As ISHDataSource) As DataTable
		Dim sql As String = "select distinct ASSIGN_TYPE from ade.NodesHID_Assign"
		Return ds.RunQuery(sql)
	End Function

	''' <summary>
	''' Creates the four entries with threshold 1, cycle value 1, the current time and the current
	''' user. Each key puts TORRANOR_COLUMVALUE_, the field name and AssignHID after its prefix.
	''' </summary>
	Public Sub AddRow(ByVal fieldname As String)
		Try
			Dim params As New List(Of DbParameter) From {
				m_ds.GetNewParameter("key", "ADE_Field_Threshold@TORRANOR_COLUMVALUE_" & fieldname & "_" & AssignHID),
				m_ds.GetNewParameter("ass", AssignUID),
				m_ds.GetNewParameter("pidx", PidxUID)
			}

			' Only the threshold key decides whether the field is already assigned for this
			' assignment and PIDX. For fieldname Pressure and HID H1 the key is
			' ADE_Field_Threshold@TORRANOR_COLUMVALUE_Pressure_H1, and if it exists nothing is
			' inserted, so repeated calls add no duplicates.
			Dim sql As String = "select VALUE from ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA where [KEY] = @key and ASSIGN_UID = @ass and PIDX_UID = @pidx"
			Dim chekTable As DataTable = m_ds.RunQuery(sql, params.ToArray)
			If chekTable.Rows.Count > 0 Then Return

			' Each entry is a separate insert; an exception partway through stops the remaining
			' inserts, and the catch below reports it.
			Dim insMgr As New InsertUpateManager(m_ds, "ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA")
			insMgr.AddDataParameter("PIDX_UID", PidxUID)
			insMgr.AddDataParameter("ASSIGN_UID", AssignUID)
			insMgr.AddDataParameter("KEY", "ADE_Field_Threshold@TORRANOR_COLUMVALUE_" & fieldname & "_" & AssignHID)
			insMgr.AddDataParameter("VALUE", "1")
			insMgr.PerformInsert()

			Dim insMgr1 As New InsertUpateManager(m_ds, "ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA")
			insMgr1.AddDataParameter("PIDX_UID", PidxUID)
			insMgr1.AddDataParameter("ASSIGN_UID", AssignUID)
			insMgr1.AddDataParameter("KEY", "ADE_Field_CycleValue@TORRANOR_COLUMVALUE_" & fieldname & "_" & AssignHID)
			insMgr1.AddDataParameter("VALUE", "1")
			insMgr1.PerformInsert()

			Dim insMgr2 As New InsertUpateManager(m_ds, "ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA")
			insMgr2.AddDataParameter("PIDX_UID", PidxUID)
			insMgr2.AddDataParameter("ASSIGN_UID", AssignUID)
			insMgr2.AddDataParameter("KEY", "ADE_Field_SetDateTime@TORRANOR_COLUMVALUE_" & fieldname & "_" & AssignHID)
			' Uses local time in the 14-digit format that LoadAssignedFields converts with
			' FromX14Date.
			insMgr2.AddDataParameter("VALUE", System.DateTime.Now.ToString("yyyyMMddHHmmss"))
			insMgr2.PerformInsert()

			Dim insMgr3 As New InsertUpateManager(m_ds, "ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA")
			insMgr3.AddDataParameter("PIDX_UID", PidxUID)
			insMgr3.AddDataParameter("ASSIGN_UID", AssignUID)
			insMgr3.AddDataParameter("KEY", "ADE_Field_SetUserId@TORRANOR_COLUMVALUE_" & fieldname & "_" & AssignHID)
			insMgr3.AddDataParameter("VALUE", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
			insMgr3.PerformInsert()

			' Reloads so the new field appears with its default values of 1.
			LoadAssignedFields()

		Catch ex As Exception
			ShowError(Me.GetType(), "Fehler beim Zuweisen des Feldes", ex)
		End Try
	End Sub

	''' <summary>
	''' Needs a selected row, whose adenode column supplies the node name.
	''' </summary>
	Private Sub DeleteRow()
		' LIKE with '%' before the node name matches every key ending in that name, so all four
		' entries go in one statement, e.g. pattern %TORRANOR_COLUMVALUE_X. The statement filters
		' on ASSIGN_UID only, not on PIDX_UID.
		Dim sql As String = "delete from ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA where [KEY] like @key and ASSIGN_UID = @ass"

		Dim params As New List(Of DbParameter) From {
			m_ds.GetNewParameter("key", "%" + SelectedFieldRow("adenode").Name),
			m_ds.GetNewParameter("ass", AssignUID)
		}

		m_ds.RunQuery(sql, params.ToArray)
		LoadAssignedFields()
	End Sub

	Public Sub OnSave()
		Try
			Dim showWartungMsg As Boolean = False

			' This first pass only checks; nothing is written until every row has been compared,
			' so a single prompt covers all fields.
			For Each row In AssignedFieldsView
				If CheckValueForWartungTrigger(row) Then showWartungMsg = True
			Next

			If showWartungMsg = True Then
				' Cancel ends the save before anything is written and leaves IsDirty unchanged.
				Dim dr = System.Windows.Forms.MessageBox.Show(View, "Durch diesen Wert wird eine Wartung ausgelöst", "Wartung", MessageBoxButtons.OKCancel)

				If dr.Equals(DialogResult.Cancel) Then
					Return
				End If
			End If

			For Each row In AssignedFieldsView
				' Writes under the node Name, the same suffix LoadAssignedFields reads with.
				UpdateFieldsInDB(row("adenode").Name, row("threshold"), row("cyclevalue"))
			Next

			IsDirty = False
		Catch ex As Exception
			ShowError(Me.GetType(), "Fehler beim Speichern der Felder", ex)
		End Try
	End Sub

	''' <summary>
	''' Compares the newest logged ValueInt for the row's node with its threshold: a last value of
	''' 120 against a threshold of 100 returns True. A node with no log entries returns False.
	''' </summary>
	Private Function CheckValueForWartungTrigger(ByVal row As DataRowView) As Boolean
		Dim sql As String
		sql = "select top 1 ValueInt from ade.LogValues where SourceId= @sourceid and NodeId = @nodeid order by LogTime desc"

		Dim params As New List(Of DbParameter)
		params.Add(m_ds.GetNewParameter("sourceid", row("adenode").SourceId))
		params.Add(m_ds.GetNewParameter("nodeid", row("adenode").NodeId))

		Dim dt As DataTable = m_ds.RunQuery(sql, params.ToArray)

		If dt.Rows.Count <= 0 Then
			Return False
		End If

		If dt.Rows(0)("ValueInt") >= row("threshold") Then
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' threshold and cycleValue are Integer, so Double values from the grid are converted at the
	''' call with VB rounding, e.g. 2.5 becomes 2 and 3.5 becomes 4. Only the threshold, cycle value
	''' and user ID entries are updated; the SetDateTime entry keeps its stored value.
	''' </summary>
	Public Sub UpdateFieldsInDB(ByVal fieldname As String, ByVal threshold As Integer, cycleValue As Integer)
		Dim threshMgr = New InsertUpateManager(m_ds, "ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA")
		threshMgr.AddDataParameter("VALUE", threshold)
		threshMgr.AddWhereParameter("PIDX_UID", PidxUID)
		threshMgr.AddWhereParameter("ASSIGN_UID", AssignUID)
		threshMgr.AddWhereParameter("KEY", "ADE_Field_Threshold@" & fieldname)
		threshMgr.PerformUpdate()

		Dim cycleMgr = New InsertUpateManager(m_ds, "ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA")
		cycleMgr.AddDataParameter("VALUE", cycleValue)
		cycleMgr.AddWhereParameter("PIDX_UID", PidxUID)
		cycleMgr.AddWhereParameter("ASSIGN_UID", AssignUID)
		cycleMgr.AddWhereParameter("KEY", "ADE_Field_CycleValue@" & fieldname)
		cycleMgr.PerformUpdate()

		Dim setuserMgr = New InsertUpateManager(m_ds, "ISH_TORRANOR.OT_MT_ASSIGN_ELEMENTDATA")
		setuserMgr.AddDataParameter("VALUE", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
		setuserMgr.AddWhereParameter("PIDX_UID", PidxUID)
		setuserMgr.AddWhereParameter("ASSIGN_UID", AssignUID)
		setuserMgr.AddWhereParameter("KEY", "ADE_Field_SetUserId@" & fieldname)
		setuserMgr.PerformUpdate()
	End Sub

	''' <summary>
	''' Returns the UID of one matching PIDX row, or Nothing when the HID has none; with no ORDER
	''' BY, the database decides which row comes back when several match.
	''' </summary>
	Function GetPIDXUIDFromHID(ByVal ds As ISHDataSource, ByVal hid As String)
		Dim sql As String = "select top 1 UID from ISH_TORRANOR.PIDX where hid = @hid"
		Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("hid", hid))
		If dt.Rows.Count <= 0 Then Return Nothing
		Return dt.Rows(0)("UID")
	End Function
#End Region
End Class

''' <summary>
''' Holds a DataTable of ADE fields behind a plain property that raises no change notification.
''' </summary>
Public Class ADEFieldOverview
	Dim m_ADEFields As DataTable
	Public Property ADEFields As DataTable
		Get
			Return m_ADEFields
		End Get
		Set(ByVal value As DataTable)
			m_ADEFields = value

		End Set
	End Property

	Function GetADEFields(ByVal ds As ISHDataSource) As DataTable
		Dim sql As String = ""
		Return ds.RunQuery(sql)
	End Function
End Class

' Backs a form for creating one or more inventory entries from a chosen template. The constructor
' loads the template and order lists and reads defaults from PropertyService. Bound properties
' collect the input, and picker commands fill Eigentuemer, Firma, Lieferant and Lager from lookups
' or dialogs. OnSave runs ValidateForm first. Then, inside one data source transaction, it writes
' a single inventory header followed by Anzahl entries built by GetEntry, each linked to that
' header. OnEditTemplates creates a new template element and reloads the template list once its
' editing panel saves.
Imports System.Windows
Imports ISH
Imports ISH.XMLStructure
Imports ISH.BLL
Imports CAL
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.UI
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports ISH.PlugInLib


Public Class VELDALIXCreateInventarViewModel
	Inherits ViewModelBase


#Region "private members"
	Private _Anzahl As Integer
	Private _BANummer As String
	''' <summary>
	''' Defaults to the moment the view model is created; RechnungAndPosExists only runs its
	''' duplicate query while this has a value.
	''' </summary>
	Private _Datum As Date? = Now
	Private _Eigentuemer As String
	Private _Firma As String
	Private _Lager As Guid
	Private _LagerName As String
	Private _Lieferant As String
	Private _Positionsnummer As String
	Private _Rechnungsnummer As String
	Private _KostenstelleId As String
	Private _HerstellerId As Integer?
	Private _LieferantId As Integer?
	Private _RefTemplateUID As Guid
	Private _Room As String
	Private _TemplateTable As DataTable
	Private _BATable As DataTable
	Private _ShowCompanySelectors As Boolean
	''' <summary>
	''' Read from configuration in the constructor; it changes both the header comment in Save and
	''' the Rechnungsnummer/Positionsnummer rule in ValidateForm.
	''' </summary>
	Private _RechnungsnummerMandatory As Boolean
	''' <summary>
	''' The CanExecute delegates for clear, save and select Lager all return True, so these commands
	''' are always enabled; the three below have no CanExecute.
	''' </summary>
	Private _CommandClearLager As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf OnClearLager, AddressOf OnCanClearLager)
	Private _CommandSave As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf OnSave, AddressOf OnCanSave)
	Private _CommandSelectLager As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf OnSelectLager, AddressOf OnCanSelectLager)
	Private _CommandSelectEigentuemer As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf OnSelectEigentuemer)
	Private _CommandSelectHersteller As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf OnSelectHersteller)
	Private _CommandSelectLieferant As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf OnSelectLieferant)
	''' <summary>
	''' Set only by OnSelectLager; Save takes its first six characters for the header when no Room
	''' is given.
	''' </summary>
	Private _LagerRkvId As String
	''' <summary>
	''' Shared between OnEditTemplates and the save/cancel handlers it attaches to the editing
	''' panel; they refer to the template dialog currently open.
	''' </summary>
	Private m_NewOEP As ObjectEditingPanel = Nothing
	Private m_NewInvTemplDlg As FDialog
#End Region  'private members

#Region "Konstruktor"
	Public Sub New(ByVal eventaggregator As IEventAggregator, appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
		MyBase.New(eventaggregator, appSpace, container, ds)
		' Templates must be loaded before RefTemplateUID is set, because its setter and GetEntry
		' look up rows in TemplateTable.
		Me.GetTemplates()
		Me.GetBAs()
		' Configured defaults prefill the form; an empty string means no preset Kostenstelle or
		' Eigentuemer.
		Me.KostenstelleId = PropertyService.Get("RKVView.Inventar.NewDefaultKostenstelle", "")
		Me.Eigentuemer = PropertyService.Get("RKVView.Inventar.NewDefaultEigentuemer", "")
		Me.ShowCompanySelectors = PropertyService.Get("RKVView.Inventar.NewShowCompanySelectors", True)
		Me._RechnungsnummerMandatory = PropertyService.Get("RKVView.Inventar.RechnungsnummerMandatory", False)
		' The EditTemplates command starts the two-dialog template creation in OnEditTemplates.
		RegisterCommand(Of Object)("EditTemplates", AddressOf OnEditTemplates)


	End Sub

#End Region  'Konstruktor

#Region "public Properties"
	Public Property Anzahl As Integer
		Get
			Return Me._Anzahl
		End Get
		Set(ByVal value As Integer)
			Me._Anzahl = value
			Me.OnPropertyChanged("Anzahl")
		End Set
	End Property

	Public Property BANummer As String
		Get
			Return Me._BANummer
		End Get
		Set(ByVal value As String)
			Me._BANummer = value
			Me.OnPropertyChanged("BANummer")
		End Set
	End Property

	Public ReadOnly Property CommandClearLager As DelegateCommand(Of String)
		Get
			Return _CommandClearLager
		End Get
	End Property


	Public ReadOnly Property CommandSave As DelegateCommand(Of String)
		Get
			Return _CommandSave
		End Get
	End Property

	Public ReadOnly Property CommandSelectLager As DelegateCommand(Of String)
		Get
			Return _CommandSelectLager
		End Get
	End Property

	Public ReadOnly Property CommandSelectEigentuemer As DelegateCommand(Of String)
		Get
			Return _CommandSelectEigentuemer
		End Get
	End Property


	Public ReadOnly Property CommandSelectHersteller As DelegateCommand(Of String)
		Get
			Return _CommandSelectHersteller
		End Get
	End Property


	Public ReadOnly Property CommandSelectLieferant As DelegateCommand(Of String)
		Get
			Return _CommandSelectLieferant
		End Get
	End Property


	Public Property Datum As Date?
		Get
			Return Me._Datum
		End Get
		Set(ByVal value As Date?)
			Me._Datum = value
			Me.OnPropertyChanged("Datum")
		End Set
	End Property

	Public Property Eigentuemer As String
		Get
			Return Me._Eigentuemer
		End Get
		Set(ByVal value As String)
			Me._Eigentuemer = value
			Me.OnPropertyChanged("Eigentuemer")
		End Set
	End Property

	Public Property Firma As String
		Get
			Return Me._Firma
		End Get
		Set(ByVal value As String)
			Me._Firma = value
			Me.OnPropertyChanged("Firma")
		End Set
	End Property

	Public Property Lager As Guid
		Get
			Return Me._Lager
		End Get
		Set(ByVal value As Guid)
			Me._Lager = value
			Me.OnPropertyChanged("Lager")
		End Set
	End Property

	Public Property LagerName As String
		Get
			Return Me._LagerName
		End Get
		Set(ByVal value As String)
			Me._LagerName = value
			Me.OnPropertyChanged("LagerName")
		End Set
	End Property

	''' <summary>
	''' Raises no change notification; only OnSelectLager sets it and only Save reads it.
	''' </summary>
	Public Property LagerRkvId As String
		Get
			Return _LagerRkvId
		End Get
		Set(value As String)
			_LagerRkvId = value
		End Set
	End Property

	Public Property Lieferant As String
		Get
			Return Me._Lieferant
		End Get
		Set(ByVal value As String)
			Me._Lieferant = value
			Me.OnPropertyChanged("Lieferant")
		End Set
	End Property

	Public Property Positionsnummer As String
		Get
			Return Me._Positionsnummer
		End Get
		Set(ByVal value As String)
			Me._Positionsnummer = value
			Me.OnPropertyChanged("Positionsnummer")
		End Set
	End Property

	Public Property Rechnungsnummer As String
		Get
			Return Me._Rechnungsnummer
		End Get
		Set(ByVal value As String)
			Me._Rechnungsnummer = value
			Me.OnPropertyChanged("Rechnungsnummer")
		End Set
	End Property

	Public Property KostenstelleId As String
		Get
			Return Me._KostenstelleId
		End Get
		Set(ByVal value As String)
			Me._KostenstelleId = value
			Me.OnPropertyChanged("KostenstelleId")
		End Set
	End Property


	Public Property LieferantId As Integer?
		Get
			Return Me._LieferantId
		End Get
		Set(ByVal value As Integer?)
			Me._LieferantId = value
			Me.OnPropertyChanged("LieferantId")
		End Set
	End Property


	Public Property HerstellerId As Integer?
		Get
			Return Me._HerstellerId
		End Get
		Set(ByVal value As Integer?)
			Me._HerstellerId = value
			Me.OnPropertyChanged("HerstellerId")
		End Set
	End Property

	Public Property ShowCompanySelectors As Boolean
		Get
			Return Me._ShowCompanySelectors
		End Get
		Set(ByVal value As Boolean)
			Me._ShowCompanySelectors = value
			Me.OnPropertyChanged("ShowCompanySelectors")
		End Set
	End Property

	''' <summary>
	''' Always the opposite of ShowCompanySelectors, computed on each read.
	''' </summary>
	Public ReadOnly Property ShowLookupSelectors As Boolean
		Get
			Return Not Me.ShowCompanySelectors
		End Get
	End Property

	Public Property RefTemplateUID As Guid
		Get
			Return Me._RefTemplateUID
		End Get
		Set(ByVal value As Guid)
			Me._RefTemplateUID = value
			'load inventar entry
			Dim tdr As DataRow = Me.TemplateTable.Select(String.Format("uid = '{0}'", Me.RefTemplateUID)).First
			Dim template As New Template(tdr.Item("uid"), tdr.Item("name").ToString)
			template.GetDetails(m_ds)
			HerstellerId = template.InventarEntry.HerstellerId
			LieferantId = template.InventarEntry.LieferantId


		End Set
	End Property

	Public Property Room As String
		Get
			Return Me._Room
		End Get
		Set(ByVal value As String)
			Me._Room = value
			Me.OnPropertyChanged("Room")
		End Set
	End Property

	Public Property TemplateTable As DataTable
		Get
			Return _TemplateTable
		End Get
		Set(value As DataTable)
			_TemplateTable = value
			OnPropertyChanged("TemplateTable")
		End Set
	End Property

	Public Property BATable As DataTable
		Get
			Return _BATable
		End Get
		Set(value As DataTable)
			_BATable = value
			OnPropertyChanged("BATable")
		End Set
	End Property


	''' <summary>
	''' Pairs a template's uid and name from a TemplateTable row; InventarEntry stays Nothing until
	''' GetDetails loads the full entry from the data source.
	''' </summary>
	Public Class Template
		Private _InventarEntry As InventarEntry
		Private _Name As String
		Private _UID As Guid


		Public Sub New(ByVal UID As Guid, ByVal name As String)
			Me.UID = UID
			Me.Name = name
		End Sub

		Public Property InventarEntry As InventarEntry
			Get
				Return _InventarEntry
			End Get
			Set(value As InventarEntry)
				_InventarEntry = value
			End Set
		End Property

		Public Property Name As String
			Get
				Return _Name
			End Get
			Set(value As String)
				_Name = value
			End Set
		End Property

		Public Property UID As Guid
			Get
				Return _UID
			End Get
			Set(value As Guid)
				_UID = value
			End Set
		End Property

		Public Sub GetDetails(ds As ISHDataSource)
			InventarEntry = InventarEntry.Load(ds, UID)
		End Sub

	End Class


#End Region  'public Properties

#Region "public methods"
	''' <summary>
	''' Relies on the transaction OnSave opens, so the header and all entries are committed or
	''' rolled back together.
	''' </summary>
	Public Sub Save()
		Dim comment As String
		' With Rechnungsnummer "R1" and Positionsnummer "2" the comment becomes "Re.Nr.: R1,
		' Pos.Nr.: 2"; otherwise it records the creation timestamp.
		If _RechnungsnummerMandatory Then
			comment = "Re.Nr.: " & Rechnungsnummer & ", Pos.Nr.: " & Positionsnummer
		Else
			comment = "Neues Inventar vom: " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss")
		End If
		Dim rkvIds As String
		Dim userId As Integer = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
		' In VB a Nothing string compares equal to String.Empty, so an unset Room also takes this
		' branch. Room wins over LagerRkvId, and only the first six characters are stored, e.g.
		' Room "123456-01" gives "123456".
		If Room = String.Empty Then
			If LagerRkvId <> String.Empty Then
				rkvIds = LagerRkvId.Substring(0, 6)
			Else
				rkvIds = ""
			End If
		Else
			rkvIds = Room.Substring(0, 6)
		End If
		' One header per save; its uid links every element inserted in the loop.
		Dim invUid As Guid = Me.InsertInventoryHeader(m_ds, m_AppSpace.Id, comment, rkvIds, userId)
		' Anzahl 3 gives three separate entries, each with its own HID and inventory number, plus
		' three element rows under the one header; ValidateForm has already required Anzahl to be
		' at least 1.
		For n As Integer = 1 To Me.Anzahl
			Dim entry As InventarEntry = Me.GetEntry
			entry.WriteToDB(m_ds, InsertUpateManager.Mode.Insert)

			'Raumzuordnung
			If Not String.IsNullOrEmpty(Room) Then
				' Only entries with a Room are assigned here; an entry placed in a Lager carries
				' LagerID from GetEntry instead.
				entry.AssignToRoom(m_ds, Room)
			End If

			Me.InsertInventoryElement(Me.m_ds, invUid, entry.UID, userId)
		Next
	End Sub
#End Region  'public methods

#Region "private methods"
	''' <summary>
	''' Builds one unsaved entry from a fresh HID, Amount 1, the form values and the template's
	''' descriptive fields. Several form values go into differently named columns: Firma to
	''' Ticketnummer, Lieferant to MAC, Rechnungsnummer to Anforderungsnummer and Positionsnummer to
	''' BANFE. The selector queries and RechnungAndPosExists read those same columns.
	''' </summary>
	Private Function GetEntry() As InventarEntry
		Dim hid As String = DBLayerInventar.GetNextInventarHID(m_ds)
		Dim INVENTORY_ID = New Guid("506734CF-2D9B-4F49-BE3D-65DE3ED46521")
		' If GetNextInventarHID returns "123", the entry's HID is "INV-123" and its Inventarnummer
		' is the bare "123".
		Dim entryHid As String = String.Format("INV-{0}", hid)
		Dim entry = New InventarEntry(Guid.NewGuid(), entryHid, INVENTORY_ID, RefTemplateUID, "")
		entry.Amount = 1
		entry.Anforderungsnummer = Rechnungsnummer
		entry.AnschaffDatum = Datum
		entry.BANFB = BANummer
		entry.Abteilung = Eigentuemer
		entry.Ticketnummer = Firma
		entry.MAC = Lieferant
		entry.BANFE = Positionsnummer
		entry.Kostenstelle = KostenstelleId
		entry.Inventarnummer = hid
		entry.LagerID = Lager
		entry.LagerName = LagerName
		entry.HerstellerId = HerstellerId
		entry.LieferantId = LieferantId

		'load template
		Dim tdr As DataRow = Me.TemplateTable.Select(String.Format("uid = '{0}'", Me.RefTemplateUID)).First
		Dim template As New Template(tdr.Item("uid"), tdr.Item("name").ToString)
		template.GetDetails(m_ds)
		entry.Bezeichnung = template.InventarEntry.Bezeichnung
		entry.Description = template.InventarEntry.Description
		entry.Laenge = template.InventarEntry.Laenge
		entry.Breite = template.InventarEntry.Breite
		entry.Hoehe = template.InventarEntry.Hoehe
		entry.Durchmesser = template.InventarEntry.Durchmesser
		entry.Name = template.InventarEntry.Name
		entry.Model = template.InventarEntry.Model
		entry.Typ = template.InventarEntry.Typ
		entry.Anlagennummer = template.InventarEntry.Anlagennummer
		entry.Anlagenklasse = template.InventarEntry.Anlagenklasse
		entry.Anlagenklasse_Unter = template.InventarEntry.Anlagenklasse_Unter


		Return entry
	End Function

	Private Sub GetTemplates()
		Try
			Dim sql = "SELECT isnull(inv.anlagennummer + ' - ','') + pidx.name AS displayname
								,inv.anlagennummer 'Prod-ID'
								,pidx.Name
								,inv.laenge Länge
								,inv.breite Breite
								,inv.hoehe Höhe
								,pidx.uid UID
							FROM ish_torranor.pidx
							INNER JOIN ish_torranor.ot_inventar inv ON inv.uid = pidx.uid
							WHERE pidx.hid LIKE '@inv-%'
							ORDER BY displayname"
			Me.TemplateTable = m_ds.RunQuery(sql)
		Catch ex As Exception
			LogHandler.LogError(Me.GetType(), String.Format("Fehler beim Abfragen der Vorlagen: {0}", ex))
		End Try
	End Sub

	''' <summary>
	''' Lists top-level orders (ParentID null) of the configured Bereich, default 0, whose StatusNum
	''' is not 70, sorted by Auftragsnummer descending.
	''' </summary>
	Private Sub GetBAs()
		Try

			Dim sql = "select Auftragsnummer,Kurztitel, Auftragsnummer + ' ' + Kurztitel as DisplayName from ATV_Auftrag a where Bereich = @bereich and a.ParentID is null and a.StatusNum <> 70 order by Auftragsnummer desc"
			Dim bereich As Integer = PropertyService.Get("RKVView.Inventar.BABereich", 0)
			Dim tbl = m_ds.RunQuery(sql, {m_ds.GetNewParameter("@bereich", bereich)})
			Dim row As DataRow
			' A blank row at index 0 gives the list an empty choice; AcceptChanges marks it
			' unchanged so the table has no pending additions.
			row = tbl.NewRow()
			row.Item("Auftragsnummer") = ""
			row.Item("Kurztitel") = ""
			row.Item("DisplayName") = ""
			tbl.Rows.InsertAt(row, 0)
			tbl.AcceptChanges()

			Me.BATable = tbl
		Catch ex As Exception
			LogHandler.LogError(Me.GetType(), String.Format("Fehler beim Abfragen der BA-Anträge: {0}", ex))
		End Try
	End Sub

	''' <summary>
	''' The header starts in the open state, with begin and end both set to now and IS_PLANNED True;
	''' the returned uid is what InsertInventoryElement needs.
	''' </summary>
	Private Function InsertInventoryHeader(ByVal ds As ISHDataSource, ByVal appSpaceId As Guid, ByVal comment As String, ByVal assignedRkvIds As String, ByVal userId As Integer) As Guid
		Dim invUid = Guid.NewGuid()
		Dim insertUpdateMgr = New InsertUpateManager(ds, "ISH_TORRANOR.PIDX_INVENTORY_HEADER")
		insertUpdateMgr.AddDataParameter("INVENTORY_UID", invUid)
		insertUpdateMgr.AddDataParameter("APPSPACE_UID", appSpaceId)
		insertUpdateMgr.AddDataParameter("STATE", DBLayerInventar.InventurOpen)
		insertUpdateMgr.AddDataParameter("COMMENT", comment)
		insertUpdateMgr.AddDataParameter("DATE_BEGINN", DateTime.Now)
		insertUpdateMgr.AddDataParameter("DATE_END", DateTime.Now)
		insertUpdateMgr.AddDataParameter("CRUID", userId)
		insertUpdateMgr.AddDataParameter("CRDAT", DateTime.Now)
		insertUpdateMgr.AddDataParameter("CHUID", userId)
		insertUpdateMgr.AddDataParameter("CHDAT", DateTime.Now)
		insertUpdateMgr.AddDataParameter("IS_PLANNED", True) 'VELDALIX extension
		insertUpdateMgr.AddDataParameter("ASSIGNED_RKVIDS", assignedRkvIds)
		insertUpdateMgr.PerformInsert()
		Return invUid
	End Function

	''' <summary>
	''' Links one saved entry, by its PIDX uid, to the header; Save does not use the returned
	''' element uid.
	''' </summary>
	Private Function InsertInventoryElement(ByVal ds As ISHDataSource, ByVal inventoryUid As Guid, ByVal pidxUid As Guid, ByVal userId As Integer) As Guid
		Dim elmUid = Guid.NewGuid()
		Dim insertUpdateMgr = New InsertUpateManager(ds, "ISH_TORRANOR.PIDX_INVENTORY_ELEMENTS")
		insertUpdateMgr.AddDataParameter("INVENTORY_ELEMENT_UID", elmUid)
		insertUpdateMgr.AddDataParameter("INVENTORY_UID", inventoryUid)
		insertUpdateMgr.AddDataParameter("PIDX_UID", pidxUid)
		insertUpdateMgr.AddDataParameter("IS_PLANNED", True) 'VELDALIX extension
		insertUpdateMgr.AddDataParameter("CRUID", userId)
		insertUpdateMgr.AddDataParameter("CRDAT", DateTime.Now)
		insertUpdateMgr.AddDataParameter("CHUID", userId)
		insertUpdateMgr.AddDataParameter("CHDAT", DateTime.Now)
		insertUpdateMgr.PerformInsert()
		Return elmUid
	End Function

	Private Function OnCanClearLager(ByVal param As String) As Boolean
		Return True
	End Function

	Private Function OnCanSave(ByVal param As String) As Boolean
		Return True
	End Function


	Private Function OnCanSelectLager(ByVal param As String) As Boolean
		Return True
	End Function

	''' <summary>
	''' Clears the Lager selection so a Room can be used instead, since ValidateForm rejects having
	''' both.
	''' </summary>
	Private Sub OnClearLager(ByVal param As String)
		Try
			Me.Lager = Guid.Empty
			Me.LagerName = Nothing
		Catch ex As Exception
			LogHandler.LogError(Me.GetType(), String.Format("Fehler beim Anlegen des Elements: {0}", ex))
		End Try
	End Sub

	''' <summary>
	''' A new ComboBox is handed to FilterWindow as its selection target. After the modal window
	''' closes, SelectedItem is a row of the distinct non-empty Abteilung values, and column 0 holds
	''' the pick. If nothing was selected, Eigentuemer is left unchanged.
	''' </summary>
	Private Sub OnSelectEigentuemer(ByVal param As String)
		Dim combo As New System.Windows.Controls.ComboBox
		Dim tbl As DataTable = m_ds.RunQuery("select distinct abteilung from ISH_TORRANOR.OT_INVENTAR inv
where ISNULL(abteilung,'') <> ''
order by Abteilung")
		combo.ItemsSource = tbl.DefaultView
		Dim fw As New ISH.BLL.FilterWindow(tbl.DefaultView, combo, "")
		fw.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
		fw.ShowDialog()
		If combo.SelectedItem IsNot Nothing Then
			Me._Eigentuemer = combo.SelectedItem(0)
			Me.OnPropertyChanged("Eigentuemer")
		End If
	End Sub


	''' <summary>
	''' Same pattern as OnSelectEigentuemer, offering existing Ticketnummer values and storing the
	''' pick in Firma, which GetEntry writes back to Ticketnummer.
	''' </summary>
	Private Sub OnSelectHersteller(ByVal param As String)
		Dim combo As New System.Windows.Controls.ComboBox
		Dim tbl As DataTable = m_ds.RunQuery("select distinct Ticketnummer from ISH_TORRANOR.OT_INVENTAR inv
where ISNULL(Ticketnummer,'') <> ''
order by Ticketnummer")
		combo.ItemsSource = tbl.DefaultView
		Dim fw As New ISH.BLL.FilterWindow(tbl.DefaultView, combo, "")
		fw.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
		fw.ShowDialog()
		If combo.SelectedItem IsNot Nothing Then
			Me._Firma = combo.SelectedItem(0)
			Me.OnPropertyChanged("Firma")
		End If
	End Sub


	''' <summary>
	''' Same pattern, offering existing MAC values and storing the pick in Lieferant, which GetEntry
	''' writes back to MAC.
	''' </summary>
	Private Sub OnSelectLieferant(ByVal param As String)
		Dim combo As New System.Windows.Controls.ComboBox
		Dim tbl As DataTable = m_ds.RunQuery("select distinct MAC from ISH_TORRANOR.OT_INVENTAR inv
where ISNULL(MAC,'') <> ''
order by MAC")
		combo.ItemsSource = tbl.DefaultView
		Dim fw As New ISH.BLL.FilterWindow(tbl.DefaultView, combo, "")
		fw.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
		fw.ShowDialog()
		If combo.SelectedItem IsNot Nothing Then
			Me._Lieferant = combo.SelectedItem(0)
			Me.OnPropertyChanged("Lieferant")
		End If
	End Sub

	''' <summary>
	''' Nothing is written unless ValidateForm passes. Any exception in Save rolls back the header
	''' and every entry, then shows the error, and the view stays open.
	''' </summary>
	Private Sub OnSave(ByVal param As String)
		If ValidateForm() Then
			m_ds.BeginTransaction()
			Try
				Me.Save()
				m_ds.CommitTransaction()
				MsgBox("Inventar wurde erfolgreich angelegt.", MsgBoxStyle.Information, "Inventar anlegen...")

				' The cast assumes View is a VELDALIXCreateInventar.
				If param = String.Empty Then CType(View, VELDALIXCreateInventar).Close()
			Catch ex As Exception
				LogHandler.ShowError(Me.GetType(), String.Format("Fehler beim Anlegen des Elements: {0}", ex.Message), ex)
				m_ds.RollbackTransaction()
			End Try
		End If
	End Sub
	''' <summary>
	''' Collects every failed rule into one message rather than stopping at the first; it shows them
	''' together and returns False, or returns True when nothing was collected.
	''' </summary>
	Private Function ValidateForm() As Boolean

		Dim caption = "Eingabeprüfung..."
		Dim msg As String = ""
		If Me.RefTemplateUID = Guid.Empty Then
			msg &= "Es muss eine gültige Produkt-Id gewählt werden." & vbNewLine
		End If
		If Anzahl <= 0 Then
			msg &= "Es muss eine Anzahl > 0 angegeben werden." & vbNewLine
		End If
		' Exactly one of Lager and Room must be set: having both gives the first message, having
		' neither gives the second.
		If Lager <> Guid.Empty AndAlso FMCommon.IsSomething(Room) Then
			msg &= "Das Element kann nicht gleichzeitig einem Raum und einem Lager zugewiesen sein. Bitte entfernen Sie eine der Zuweisungen." & vbNewLine
		End If
		If Lager = Guid.Empty AndAlso Not FMCommon.IsSomething(Room) Then
			msg &= "Es muss ein Raum oder Lager gewählt werden." & vbNewLine
		End If
		If _RechnungsnummerMandatory Then
			' Nothing compares equal to String.Empty here, so unset values also fail this rule.
			If Rechnungsnummer = String.Empty OrElse Positionsnummer = String.Empty Then
				msg &= "Es muss eine Rechnungsnummer und Position angegeben werden." & vbNewLine
			End If
		End If
		If Me.KostenstelleId = String.Empty Then
			msg &= "Es muss eine Kostenstelle gewählt werden." & vbNewLine
		End If
		' The duplicate question appears even when earlier rules already failed. Yes accepts the
		' duplicate, while No adds a message and blocks the save.
		If RechnungAndPosExists() Then
			If MsgBox("Rechnung und Position ist bereits vorhanden." & vbNewLine & "Wollen Sie dennoch diese Rechnung und Position verwenden?", CType(MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), "Eingabeprüfung...") = MsgBoxResult.No Then msg &= "Rechnung und Position ist bereits vorhanden." & vbNewLine
		End If

		If msg <> String.Empty Then
			MessageBox.Show(msg, caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Counts existing entries with the same Anforderungsnummer, BANFE and AnschaffDatum, which are
	''' the columns GetEntry fills from Rechnungsnummer, Positionsnummer and Datum. It returns False
	''' without querying when either number is empty or Datum has no value.
	''' </summary>
	Private Function RechnungAndPosExists() As Boolean
		If Rechnungsnummer = String.Empty OrElse Positionsnummer = String.Empty Then Return False

		If Datum IsNot Nothing Then
			Dim sql = "select isnull(COUNT(*),0) from ISH_TORRANOR.OT_INVENTAR inv
where Anforderungsnummer = @renr and BANFE = @posnr and AnschaffDatum = @redat"
			Dim params As New List(Of System.Data.Common.DbParameter)
			params.Add(m_ds.GetNewParameter("@renr", Rechnungsnummer))
			params.Add(m_ds.GetNewParameter("@posnr", Positionsnummer))
			params.Add(m_ds.GetNewParameter("@redat", Datum))
			Dim recCount = m_ds.GetValue(sql, params.ToArray)
			Return recCount IsNot Nothing AndAlso recCount > 0
		Else
			Return False
		End If
	End Function


	''' <summary>
	''' Opens LagerSelector modally over the process's main window. Only a true DialogResult copies
	''' the selected row's ID, name and RKV_ID into Lager, LagerName and LagerRkvId, and any
	''' exception is only logged.
	''' </summary>
	Private Sub OnSelectLager(ByVal param As String)

		Dim myResult As Object = Nothing
		Try

			Dim dialog = FDialog.CreateDialog(Of LagerSelector)("Lager auswählen", m_Container)
			dialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
			dialog.SizeToContent = SizeToContent.WidthAndHeight
			dialog.ShowDialog(System.Diagnostics.Process.GetCurrentProcess.MainWindowHandle)
			If dialog.UIPart.DialogResult Then
				myResult = CType(dialog.UIPart, LagerSelector).SelectedLager
				Me.Lager = myResult("ID")
				Me.LagerName = myResult("name")
				Me.LagerRkvId = myResult("RKV_ID").ToString
			End If

		Catch ex As Exception
			LogHandler.LogError(Me.GetType(), String.Format("Fehler beim Anlegen des Elements: {0}", ex))
		End Try

	End Sub


	''' <summary>
	''' Runs two dialogs in sequence: the first collects ProdId and ProdName with this view model as
	''' DataContext, and the second is an ObjectEditingPanel for the new template. The element is
	''' inserted before the panel opens, so it is removed again on cancel or when anything throws.
	''' </summary>
	Private Sub OnEditTemplates(param As Object)

		Try
			m_NewOEP = Nothing
			Dim dialog = FDialog.CreateDialog(Of ucNewInventarTemplate)("Neue Inventar Vorlage",
																						m_AppSpace.UnityContainer, True)
			dialog.DataContext = Me
			dialog.Width = 370
			dialog.Height = 140
			If dialog.ShowDialog() Then
				Dim prodId = CType(dialog.UIPart, ucNewInventarTemplate).ProdId
				Dim prodName = CType(dialog.UIPart, ucNewInventarTemplate).ProdName

				m_NewInvTemplDlg = FDialog.CreateDialog(Of ObjectEditingPanel)("Neue Inventar Vorlage",
																						m_AppSpace.UnityContainer, True)
				m_NewOEP = CType(m_NewInvTemplDlg.Content, ObjectEditingPanel)

				m_NewInvTemplDlg.Width = 660
				m_NewInvTemplDlg.Height = 660
				m_NewOEP.Width = Double.NaN
				m_NewOEP.Height = Double.NaN
				m_NewOEP.RegisterUICommands = False

				m_NewOEP.ShowInfoOnSave = False
				' The panel's own save and cancel are replaced by these handlers; the dialog
				' result they set decides below whether the new element is kept.
				m_NewOEP.SaveCommand = New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnSaveNewMDGElement)
				m_NewOEP.CancelCommand = New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnCancelNewMDGElement)

				If m_AppSpace.ObjectTypes.ContainsKey(FixedGUIDs.INV_InventarTypeUID) Then
					Dim createTemplate As Integer = 1
					Dim otUid As Guid = TORRANOR.Framework.Core.FixedGUIDs.INV_InventarTypeUID
					If createTemplate <> 0 Then
						' The "@INV-" prefix is what GetTemplates and TemplateProdExists look for,
						' so prodId "4711" creates HID "@INV-4711".
						Dim hid As String = "@INV-" & prodId
						Dim ot = m_AppSpace.ObjectTypes(otUid)
						Dim uids = DataElements.InsertElement(m_ds, hid, ot.TypeId, prodName, ot.TableName, m_AppSpace.SecurityProvider.UID)
						Dim newPIDX As PIDXEntry = DataElements.SelectElement(m_ds, uids.ElementAtOrDefault(0), "")
						Dim myRow = DataElements.SelectFullElement(m_ds, newPIDX)
						If myRow IsNot Nothing Then
							' Anlagennummer is set to prodId so the template list shows it in
							' displayname and Prod-ID.
							If myRow.Table.Columns.Contains("Anlagennummer") Then myRow.Item("Anlagennummer") = prodId
						End If

						DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer(), myRow.Table, False, m_AppSpace.SecurityProvider.UID)


						m_NewOEP.UseNewEdit = True
						m_NewOEP.Entry = newPIDX

						' ShowDialog is True only after OnSaveNewMDGElement; OnCancelNewMDGElement
						' sets False, which removes the element inserted above.
						If Not m_NewInvTemplDlg.ShowDialog() Then
							'Remove Temp Entry
							DataElements.RemoveElement(m_ds, m_NewOEP.Entry.GUID, m_AppSpace)

						End If
						m_NewInvTemplDlg.Dispose()
						m_NewInvTemplDlg = Nothing


					End If
				Else
					MsgBox("Inventarvoralge wurde leider nicht gefunden!", MsgBoxStyle.Exclamation)
				End If
			End If

		Catch ex As Exception
			' Removing the inserted element is best effort. m_NewOEP is reset to Nothing at the
			' start, so when the failure came before the panel got an Entry, the inner Catch
			' discards the resulting error.
			Try
				DataElements.RemoveElement(m_ds, m_NewOEP.Entry.GUID, m_AppSpace)
			Catch exa As Exception
			End Try
			LogHandler.ShowError(GetType(VELDALIXCreateInventarViewModel), "Fehler beim anlegen der neuen Inventarvorlage." & vbNewLine & ex.Message, ex)
		End Try
	End Sub

	''' <summary>
	''' Saves through the panel using its view model's entry parameter, then closes with
	''' DialogResult True so that OnEditTemplates keeps the element.
	''' </summary>
	Private Sub OnSaveNewMDGElement(ByVal param As SingleEntryCommandParameter)
		Dim oem = CType(m_NewOEP.DataContext, ObjectEditingPanelViewModel)
		CType(m_NewInvTemplDlg.Content, ObjectEditingPanel).OnSave(oem.EntryParam)
		m_NewInvTemplDlg.DialogResult = True
		m_NewInvTemplDlg.Close()

		'reload of templates nach create
		GetTemplates()

	End Sub

	''' <summary>
	''' DialogResult False makes OnEditTemplates remove the element it already inserted.
	''' </summary>
	Private Sub OnCancelNewMDGElement(ByVal param As SingleEntryCommandParameter)
		m_NewInvTemplDlg.DialogResult = False
		m_NewInvTemplDlg.Close()
	End Sub

	Public Function TemplateProdExists(prodId As String) As Boolean
		Dim el = DataElements.SelectElement(m_ds, New HID("@INV-" & prodId), "")

		If el IsNot Nothing Then
			Return True
		Else
			Return False
		End If

	End Function


#End Region  'private methods

End Class

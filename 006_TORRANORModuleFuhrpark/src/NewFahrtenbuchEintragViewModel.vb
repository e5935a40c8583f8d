' View model for a dialog that creates or edits one entry for the element given by HID and, after
' saving, may open a Service event in PM. Setting EntryId loads that row into the bound fields,
' and OK reads the current kilometre reading, inserts when EntryId is -1 or updates otherwise,
' then checks the KM_PRUEF threshold. A failed load disables OK through m_LoadFailed, and
' DialogResult turns true only after a successful save.
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Threading
Imports System.Data
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows.Controls
Imports ISH.XMLStructure
Imports ISH.DataGrid
Imports TORRANOR.Framework.Core.ExtensionMethods
Imports System.Windows.Controls.Primitives
Imports System.Data.SqlClient
Imports ISH.PM.Runtime.ClientInterface
Imports ISH.BLL

Public Class NewFahrtenbuchEintragViewModel
	Inherits ViewModelBase
	Implements IDialogViewModel

	Private m_HID As String
	''' <summary>
	''' -1 marks a new entry; OnOK inserts for -1 and updates any other id.
	''' </summary>
	Private m_EntryId As Integer = -1
	Private m_Anlass As String
	Private m_DatumVon As Date
	Private m_DatumBis As Date
	Private m_Kilometer As Integer
	Private m_CommandOK As DelegateCommand(Of String)
	Private m_DialogResult As Boolean = False
	Private m_LoadFailed As Boolean = False

	Public Property HID As String
		Get
			Return m_HID
		End Get
		Set(ByVal Value As String)
			m_HID = Value
		End Set
	End Property

	Public Property EntryId As Integer
		Get
			Return m_EntryId
		End Get
		Set(ByVal Value As Integer)
			m_EntryId = Value
			' The load runs at once on every assignment, so m_ds must already be set, which the
			' constructor does; a setter call therefore replaces any values typed before it.
			LoadEintrag()
		End Set
	End Property

	Public Property Anlass As String
		Get
			Return m_Anlass
		End Get
		Set(ByVal Value As String)
			m_Anlass = Value
			OnPropertyChanged("Anlass")
		End Set
	End Property

	Public Property DatumVon As Date
		Get
			Return m_DatumVon
		End Get
		Set(ByVal Value As Date)
			m_DatumVon = Value
			OnPropertyChanged("DatumVon")
		End Set
	End Property

	Public Property DatumBis As Date
		Get
			Return m_DatumBis
		End Get
		Set(ByVal Value As Date)
			m_DatumBis = Value
			OnPropertyChanged("DatumBis")
		End Set
	End Property

	Public Property Kilometer As Integer
		Get
			Return m_Kilometer
		End Get
		Set(ByVal Value As Integer)
			m_Kilometer = Value
			OnPropertyChanged("Kilometer")
		End Set
	End Property


	Public ReadOnly Property CommandOK As DelegateCommand(Of String)
		Get
			Return m_CommandOK
		End Get
	End Property

	Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
		m_Id = System.Guid.NewGuid.ToString
		m_ds = ds
		m_Container = container
		m_AppSpace = appSpace
		m_Eventaggregator = eventaggregator
		' Defaults for a new entry: the period starts now and lasts two hours, e.g. 09:00 to
		' 11:00.
		m_Anlass = "Neuer Eintrag"
		m_DatumVon = Now
		m_DatumBis = Now.AddHours(2)
		m_CommandOK = New DelegateCommand(Of String)(AddressOf OnOK, AddressOf OnCanOK)
	End Sub

	''' <summary>
	''' A load error is shown and disables OK. If no row is found, the fields keep their current values.
	''' </summary>
	Private Sub LoadEintrag()
		m_LoadFailed = False
		Try
			Dim dt As DataTable = DBLayer.SelectFahrtenbuchEintrag(m_ds, m_EntryId)
			If Not dt Is Nothing Then
				If dt.Rows.Count > 0 Then
					Dim r As DataRow = dt.Rows(0)
					Anlass = r.Item("ANLASS").ToString()
					DatumVon = ISH.BLL.FMCommon.FromX14Date(r.Item("DATUM_VON").ToString)
					DatumBis = ISH.BLL.FMCommon.FromX14Date(r.Item("DATUM_BIS").ToString)
					' If this column is DBNull, Kilometer stays
					' unchanged.
					If Not IsDBNull(r.Item("Kilometer")) Then Kilometer = CInt(r.Item("Kilometer"))
				End If
			End If

		Catch ex As Exception
			m_LoadFailed = True
			ISH.LogHandler.ShowError(GetType(NewFahrtenbuchEintragViewModel), "Fehler beim Laden.", ex)
		End Try
		' Runs after both success and failure so the OK button picks up the new m_LoadFailed
		' value.
		m_CommandOK.RaiseCanExecuteChanged()
	End Sub

	Private Sub OnOK(ByVal param As String)
		Try
			' Read before the insert or update, so it holds the stored reading as it was before
			' this entry.
			Dim aktKMStand As Integer = DBLayer.SelectKMStand(m_ds, HID)
			If EntryId = -1 Then
				Call DBLayer.InsertFahrtenbuchEintrag(m_ds, HID, Anlass, DatumVon, DatumBis, Kilometer)
			Else
				Call DBLayer.UpdateFahrtenbuchEintrag(m_ds, EntryId, Anlass, DatumVon, DatumBis, Kilometer)
			End If
			' A failure creating the Service event is only shown; the save has already happened
			' and the dialog still reports success.
			Try
			' A Service event is created only when PM has none yet for this HID.
			If PMClient.GetEventId(m_ds, "Fuhrparkmanagement", "Service", HID) = String.Empty Then
				'Wenn km_pruef überschritten --> PM-Event created.
				Dim pruf_km = TORRANOR.Framework.Core.DataElements.SelectFullElement(m_ds, m_AppSpace, TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New TORRANOR.Framework.Core.HID(HID), ""))("KM_PRUEF")
				If Not IsDBNull(pruf_km) Then
					' The threshold must be crossed by this entry: with a stored reading of
					' 14,800, KM_PRUEF 15,000 and Kilometer 15,200 an event is created; with a
					' stored reading of 15,100 it is not.
					If aktKMStand < pruf_km AndAlso Kilometer > pruf_km Then
						'Create Event "Service" in PM
						Call PMClient.CreateEvent(m_ds, "Fuhrparkmanagement", "Service", HID, Nothing, m_AppSpace.SecurityProvider.UID)
					End If
				End If
			End If
			Catch ex As Exception
				ISH.LogHandler.ShowError(GetType(NewFahrtenbuchEintragViewModel), "Fehler beim Anlegen des Service-Ereignisses.", ex)
			End Try

			' This is reached only if saving succeeds. An exception while saving shows the
			' error and leaves DialogResult false.
			m_DialogResult = True
			RaiseEvent Ok(Me, New EventArgs)
		Catch ex As Exception
			ISH.LogHandler.ShowError(GetType(NewFahrtenbuchEintragViewModel), "Fehler beim Speichern.", ex)
		End Try
	End Sub

	Private Function OnCanOK(ByVal param As String) As Boolean
		' No field is validated here; OK is disabled only if loading the entry failed.
		Return Not m_LoadFailed
	End Function

	Public Event Cancel(sender As Object, e As System.EventArgs) Implements IDialogViewModel.Cancel

	ReadOnly Property CloseOnOK As Boolean Implements IDialogViewModel.CloseOnOK
		Get
			Return True
		End Get
	End Property

	ReadOnly Property DialogResult As Boolean Implements IDialogViewModel.DialogResult
		Get
			Return m_DialogResult
		End Get
	End Property
	''' <summary>
	''' Raised by OnOK only after the entry is saved.
	''' </summary>
	Public Event Ok(sender As Object, e As System.EventArgs) Implements IDialogViewModel.Ok

End Class

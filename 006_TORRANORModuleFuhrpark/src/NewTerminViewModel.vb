' View model for a dialog that always inserts a new Termin row for HID with a person number and a
' from/to period. The person is chosen through CommandSelectPerson, which opens a PersonSelector
' seeded with the current PNR; OK stays disabled until PNR is non-empty, and DialogResult turns
' true only after the insert succeeds.
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Threading
Imports GanttPlanner
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism
Imports ELDATIAView.Controls.WPF.Utils
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows.Controls
Imports ISH.XMLStructure
Imports ISH.BLL
Imports ISH.DataGrid
Imports TORRANOR.Framework.Core.ExtensionMethods
Imports System.Windows.Controls.Primitives
Imports System.Data.SqlClient

Public Class NewTerminViewModel
	Inherits ViewModelBase
	Implements IDialogViewModel

	Private m_HID As String
	Private m_EntryId As Integer = -1
	Private m_PNR As String
	Private m_DatumVon As Date
	Private m_DatumBis As Date
	Private m_CommandOK As DelegateCommand(Of String)
	Private m_DialogResult As Boolean = False

	Public Property HID As String
		Get
			Return m_HID
		End Get
		Set(ByVal Value As String)
			m_HID = Value
		End Set
	End Property

	Public Property PNR As String
		Get
			Return m_PNR
		End Get
		Set(ByVal Value As String)
			m_PNR = Value
			OnPropertyChanged("PNR")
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


		' Nothing in the constructor sets PNR or the dates, so PNR starts as Nothing and the dates
		' hold the default Date value until bindings set them.
		m_CommandOK = New DelegateCommand(Of String)(AddressOf OnOK, AddressOf OnCanOK)
		m_CommandSelectPerson = New DelegateCommand(Of Object)(AddressOf OnSelectPerson)
	End Sub

	Private Sub OnOK(ByVal param As String)
		Try
			' Each OK inserts; a failure shows the error and leaves DialogResult false.
			Call DBLayer.InsertTermin(m_ds, HID, PNR, DatumVon, DatumBis)
			m_DialogResult = True
			RaiseEvent Ok(Me, New EventArgs)
		Catch ex As Exception
			ISH.LogHandler.ShowError(GetType(NewTerminViewModel), "Fehler beim Speichern.", ex)
		End Try
	End Sub

	Private Function OnCanOK(ByVal param As String) As Boolean
		' VB string equality treats Nothing as equal to an empty string, so OK is disabled both
		' before any person is chosen and after the selector returns no numbers.
		Return Not (PNR = String.Empty)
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
	Public Event Ok(sender As Object, e As System.EventArgs) Implements IDialogViewModel.Ok

	Private m_CommandSelectPerson As DelegateCommand(Of Object)
	Public ReadOnly Property CommandSelectPerson As DelegateCommand(Of Object)
		Get
			Return m_CommandSelectPerson
		End Get
	End Property

	Private Sub OnSelectPerson(ByVal param As Object)

		' The current number is passed so the selector starts with it.
		Dim l_PNR As String = PNR
		Dim selector As New ISH.BLL.Persons.PersonSelector( _
		  l_PNR,
		  1, _
		  m_ds, _
		  ISH.BLL.Persons.PersonSelector.FormContent.Ressource,
		  ISH.BLL.Persons.PersonSelector.FormInitialState.Search,
		  ISH.BLL.Persons.PersonSelector.ExternalActions.None,
		  Nothing)

		' Cancelling the selector leaves PNR unchanged.
		If selector.ShowSelector(Nothing) = System.Windows.Forms.DialogResult.OK Then
			If Not (selector.PNRs = String.Empty) Then
				' Trailing ';' characters are removed, e.g. "P1;" becomes "P1" and "P1;P2;"
				' becomes "P1;P2".
				PNR = selector.PNRs.TrimEnd(";")
			Else
				PNR = ""
			End If
		End If
		' The PNR setter does not requery OK, so this refresh lets the button follow the new
		' number.
		CommandOK.RaiseCanExecuteChanged()
	End Sub
End Class

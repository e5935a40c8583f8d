' View model for a list of component confirmations. On construction it registers a Reload and a
' Resend command and loads the list from DBLayerITDoc into PersonenListe. Resend works on the rows
' bound to SelectedRows: for each one it searches the row's maintain list for the
' device-confirmation definition, aborts any running instance and inserts a new manual one. All of
' this runs in a single transaction, and the list is re-queried afterwards. Changing the selection
' and finishing any command both refresh the commands' can-execute state.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports ISH.XMLStructure
Imports ISH.LogHandler
Imports Microsoft.Practices.Prism.Events
Imports System.Reflection
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Regions
Imports ISH.IO
Imports ISH.IO.DirectoryEx
Imports ISH.Interop
Imports ISH.Windows
Imports System.Data.OleDb
Imports TORRANOR.Framework.Core.ModuleLayers
Imports System.Data.SqlClient
Imports ISH.IO.FileInfoEx
Imports ISH.Windows.ProgressDialogEx
Imports TORRANOR.Framework.Core.Helper
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports ISH.DB
Imports System.Security.Cryptography

Public Class PersonenListeViewModel : Inherits ViewModelBase

#Region "Constructor"

	Public Sub New(container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator, ds As ISHDataSource)
		MyBase.New(eventaggregator, appSpace, container, ds)

		'Registrierung der Commands 
		RegisterCommand(Of Object)("CommandReload", AddressOf OnReload, AddressOf OnCanReload)
		RegisterCommand(Of Object)("CommandResend", AddressOf OnResend, AddressOf OnCanResend)


		' Loads the list during construction, so the view has data as soon as it binds.
		QueryPersonenListe()


	End Sub

#End Region

#Region "Commands"


	''' <summary>
	''' Aktualisiert die Ausführbarkeit der Commands nach Ausführung eines Commands
	''' </summary>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
		MyBase.OnCommandExecuted(e)
		' Re-evaluates every command after each execution, so Resend reflects the current
		' selection state.
		RaiseCanExecuteChanged()
	End Sub

#End Region

#Region "Properties"


	Private m_PersonenListe As DataView
	Public Property PersonenListe() As DataView
		Get
			Return m_PersonenListe
		End Get
		Set(value As DataView)
			m_PersonenListe = value
			OnPropertyChanged("PersonenListe")
		End Set
	End Property


	Private m_SelectedRows As Object
	Public Property SelectedRows() As Object
		Get
			Return m_SelectedRows
		End Get
		Set(value As Object)
			m_SelectedRows = value
			OnPropertyChanged("SelectedRows")
			' A new selection enables Resend immediately, without waiting for a command to run.
			RaiseCanExecuteChanged()
		End Set
	End Property

#End Region

#Region "Methods"

	Private Sub QueryPersonenListe()
		Try
			' The bound list is the DefaultView of a fresh table; if the query fails, the error is
			' shown and the previous list stays bound.
			PersonenListe = DBLayerITDoc.SelectComponentConfirmations(m_ds).DefaultView
		Catch exp As Exception
			LogHandler.ShowError(GetType(PersonenListeViewModel), "Fehler beim Abfragen der Personenliste.", exp)
		End Try
	End Sub

	''' <summary>
	''' Konfirmationsliste aktualisieren
	''' </summary>
	''' <param name="param"></param>
	''' <remarks></remarks>
	Private Sub OnReload(ByVal param As Object)
		QueryPersonenListe()
	End Sub

	Private Function OnCanReload(ByVal param As Object) As Boolean
		Return True
	End Function

	''' <summary>
	''' WI erneut versenden
	''' </summary>
	''' <param name="param"></param>
	''' <remarks></remarks>
	Private Sub OnResend(ByVal param As Object)
		Try
			If Not SelectedRows Is Nothing AndAlso SelectedRows.Count > 0 Then
				' A single transaction covers every selected row, so a failure on any row rolls
				' back the changes for all of them.
				m_ds.BeginTransaction()
				For Each row In SelectedRows
					Dim dt As DataTable = DBLayerWI.SelectMaintainList(m_ds, row("TYPE_UID"), row("HID"), False, False, True, False, False)
					For Each row2 As DataRow In dt.Rows
						' Compares the GUID strings case-insensitively; Exit For limits each
						' selected row to the first matching entry.
						If row2("DEF_UID").ToString.ToLower = FixedGUIDs.ITDoc_Geraetebestaetigung_DEF_UID.ToString.ToLower Then
							' A DBNull INS_ID means no instance exists, so nothing is aborted and
							' only the insert runs.
							If Not IsDBNull(row2("INS_ID")) Then
								DBLayerWI.AbortMaintainInstance(m_ds, row2("INS_ID"))
							End If
							DBLayerWI.InsertMaintainInstance(m_ds, row2("ASSIGN_UID"), row("HID"), Now, Now(), Now, row("Anwender_PNR").ToString, String.Empty, String.Empty, 0, "MAN", CStr(0), 0)
							Exit For
						End If
					Next
				Next
				m_ds.CommitTransaction()
				' Re-queries after the commit so the list shows the newly inserted instances.
				QueryPersonenListe()
			End If
		Catch exp As Exception
			m_ds.RollbackTransaction()
			LogHandler.ShowError(GetType(PersonenListeViewModel), "Fehler beim erneuten Senden.", exp)
		End Try
	End Sub


	Private Function OnCanResend(ByVal param As Object) As Boolean
		' Mirrors the guard in OnResend: there must be a selection with at least one row.
		Return SelectedRows IsNot Nothing AndAlso (SelectedRows.Count > 0)
	End Function


#End Region

End Class

' View model for the water-data dialog, holding two DataViews loaded through DBLayerWasserdaten
' from the data source given to the constructor. The constructor stores the source before the
' first load because both queries need it. Setting ShowAlle reloads both views, and the new-plant
' query receives that flag. Each save command walks its view and, for every row whose "uebernahme"
' flag matches "True", calls a stored procedure only if it exists in the database. A success
' message is shown only if at least one row was sent.
Imports TORRANOR.Framework.Core
Imports Microsoft.Practices.Prism.Commands
Imports ISH.XMLStructure
Imports ISH.LogHandler

Public Class WasserdatenViewModel
	Inherits ViewModelBase

	Private m_WasserdatenView As DataView
	Private m_WasserdatenViewNeueAnlage As DataView
	Public Property WasserdatenView As DataView
		Get
			Return m_WasserdatenView
		End Get
		Set(value As DataView)
			m_WasserdatenView = value
			OnPropertyChanged("WasserdatenView")
		End Set
	End Property
	Public Property WasserdatenViewNeueAnlage() As DataView
		Get
			Return m_WasserdatenViewNeueAnlage
		End Get
		Set(ByVal value As DataView)
			m_WasserdatenViewNeueAnlage = value
			OnPropertyChanged("WasserdatenViewNeueAnlage")
		End Set
	End Property


	Private m_CommandCancel As New DelegateCommand(Of Object)(AddressOf OnCancel)
	Public ReadOnly Property CancelCommand As DelegateCommand(Of Object)
		Get
			Return m_CommandCancel
		End Get
	End Property
	Private Sub OnCancel(ByVal param As Object)
	End Sub
	Private Function OnCanCancel(ByVal param As Object) As Boolean
		Return True
	End Function


	Private m_ShowAlle As Boolean
	Public Property ShowAlle As Boolean
		Get
			Return m_ShowAlle
		End Get
		Set(value As Boolean)
			m_ShowAlle = value
			OnPropertyChanged("ShowAlle")
			' Every assignment reloads, even if the value did not change, and replaces both views
			' with those returned by the new load.
			LoadDaten()
		End Set
	End Property




	Public Sub New(ds As ISHDataSource)
		Try
			' Must come before LoadDaten, which passes m_ds to both queries.
			m_ds = ds
			LoadDaten()

			' LoadDaten handles its own errors, so a failed load still leaves both save commands
			' created.
			m_SaveCommand = New DelegateCommand(Of Object)(AddressOf OnSave, AddressOf OnCanSave)
			m_SaveCommandNeueAnlage = New DelegateCommand(Of Object)(AddressOf OnSaveNeueAnlage, AddressOf OnCanSaveNeueAnlage)
		Catch ex As Exception
			ShowError(GetType(WasserdatenViewModel), "Fehler im New " & vbNewLine & ex.Message, ex)
		End Try
	End Sub

	Private Sub LoadDaten()
		Try
			' Each setter raises PropertyChanged, so the grids and the tab-dependent Filterbox
			' binding pick up the new views.
			WasserdatenView = DBLayerWasserdaten.GetWasserdaten(m_ds).DefaultView
			WasserdatenViewNeueAnlage = DBLayerWasserdaten.GetWasserdatenNeueAnalgen(m_ds, ShowAlle).DefaultView
		Catch ex As Exception
			ShowError(GetType(WasserdatenViewModel), "Fehler beim Laden der Daten " & vbNewLine & ex.Message, ex)
		End Try
	End Sub

	Private m_SaveCommand As DelegateCommand(Of Object)
	Public ReadOnly Property SaveCommand() As DelegateCommand(Of Object)
		Get
			Return m_SaveCommand
		End Get
	End Property
	Private Sub OnSave(ByVal param As Object)
		Try
			Dim OK As Boolean = False
			'alte
			For Each dr As DataRowView In WasserdatenView
				If dr("uebernahme") = "True" Then
					' Assigning a column to a String throws InvalidCastException on DBNull. The
					' Catch then stops the loop, and rows already sent stay sent.
					Dim wanr As String = dr("wanr")
					Dim ganr As String = dr("ganr")
					Dim watnr As String = dr("watnr")
					Dim sql As String
					' The existence check makes the batch a no-op when the procedure is missing,
					' yet the row still counts toward OK. For example, three checked rows give
					' three separate calls and one message.
					sql = "if exists (select * from sys.procedures where name='spWasserdaten')" & vbNewLine
					sql += "begin" & vbNewLine
					sql += vbTab & "EXEC" & vbTab & "[dbo].[spWasserdaten]" & vbNewLine
					sql += vbTab & vbTab & vbTab & "@GANR," & vbNewLine
					sql += vbTab & vbTab & vbTab & "@WANR," & vbNewLine
					sql += vbTab & vbTab & vbTab & "@WATNR" & vbNewLine
					sql += "end" & vbNewLine

					' The key values travel as parameters, not as text inside the SQL string.
					m_ds.ExcecuteNonQuery(sql, m_ds.GetNewParameter("@GANR", ganr),
													  m_ds.GetNewParameter("@WANR", wanr),
													  m_ds.GetNewParameter("@WATNR", watnr))

					OK = True
				End If
			Next
			' After an exception part-way through, only the error is shown, even though earlier
			' rows were already executed.
			If OK Then
				MsgBox("Übernahme erfolgreich", MsgBoxStyle.Information)
			End If
		Catch ex As Exception
			ShowError(GetType(WasserdatenViewModel), "Fehler bei der Übernahme " & vbNewLine & ex.Message, ex)
		End Try

	End Sub
	''' <summary>
	''' Always True, so the save button is never disabled.
	''' </summary>
	Private Function OnCanSave(ByVal param As Object) As Boolean
		Return True

	End Function

	Private m_SaveCommandNeueAnlage As DelegateCommand(Of Object)
	Public ReadOnly Property SaveCommandNeueAnlage() As DelegateCommand(Of Object)
		Get
			Return m_SaveCommandNeueAnlage
		End Get
	End Property
	Private Sub OnSaveNeueAnlage(ByVal param As Object)
		Try
			Dim OK As Boolean = False
			'neue
			For Each dr As DataRowView In WasserdatenViewNeueAnlage
				' Checked rows without a liegid are skipped silently. A DBNull liegid also gives
				' an empty string and is skipped.
				If dr("uebernahme") = "True" AndAlso dr("liegid").ToString <> String.Empty Then
					Dim wanr As String = dr("wanr")
					Dim ganr As String = dr("ganr")
					Dim watnr As String = dr("watnr")
					Dim liegid As String = dr("liegid")
					Dim sql As String
					sql = "if exists (select * from sys.procedures where name='spWasserdatenNeueAnlagen')" & vbNewLine
					sql += "begin" & vbNewLine
					sql += vbTab & "EXEC" & vbTab & "[dbo].[spWasserdatenNeueAnlagen]" & vbNewLine
					sql += vbTab & vbTab & vbTab & "@GANR," & vbNewLine
					sql += vbTab & vbTab & vbTab & "@WANR," & vbNewLine
					sql += vbTab & vbTab & vbTab & "@WATNR," & vbNewLine
					sql += vbTab & vbTab & vbTab & "@liegid" & vbNewLine
					sql += "end" & vbNewLine

					m_ds.ExcecuteNonQuery(sql, m_ds.GetNewParameter("@GANR", ganr),
													  m_ds.GetNewParameter("@WANR", wanr),
													  m_ds.GetNewParameter("@WATNR", watnr),
													  m_ds.GetNewParameter("@liegid", liegid))
					OK = True
				End If


			Next
			' Same rule as OnSave: the message appears only if at least one row passed both
			' conditions.
			If OK Then
				MsgBox("Übernahme erfolgreich", MsgBoxStyle.Information)
			End If
		Catch ex As Exception
			ShowError(GetType(WasserdatenViewModel), "Fehler bei der Übernahme " & vbNewLine & ex.Message, ex)
		End Try

	End Sub
	Private Function OnCanSaveNeueAnlage(ByVal param As Object) As Boolean
		' Always True, so the command is always enabled, even when no row is checked.
		Return True

	End Function


End Class

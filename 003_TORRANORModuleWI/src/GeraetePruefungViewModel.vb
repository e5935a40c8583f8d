' Handles the periodic check of an already released device. Viewing or editing any element loads
' its full row, and QueryMaintain asks WI_Get_LastDateProcessed for the last processed date to
' show as text. CommandPruefen is enabled only for an active, not decommissioned, accepted device
' whose maintenance close command reports no error. Running it pre-fills the FEPruef dialog's
' examiner from the newest stored record or the current user. It then stores the record, closes
' the maintenance step with dates five years ahead and refreshes the text.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports ISH.LogHandler
Imports System.Data
Imports ISH.BLL.FMCommon
Imports ISH.PlugInLib

Public Class GeraetePruefungViewModel
	Inherits ViewModelBase
	''' <summary>
	''' Full row of the selected element, read only by OnCanPruefen.
	''' </summary>
	Private m_ElementRow As DataRow

	Private _Definition_UID As String = ""
	Public Property Definition_UID() As String
		Get
			Return Me._Definition_UID
		End Get
		Set(ByVal value As String)
			Me._Definition_UID = value
		End Set
	End Property

	Private m_Text As String = ""
	Public Property Text() As String
		Get
			Return m_Text
		End Get
		Set(ByVal value As String)
			m_Text = value
			OnPropertyChanged("Text")
		End Set
	End Property

	Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
		MyBase.New(eventaggregator, appSpace, container, ds)
		RegisterCommand(Of Object)("CommandPruefen", AddressOf OnPruefen, AddressOf OnCanPruefen)
	End Sub

	Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
		Try
			Select Case e.Command.Name
				' There is no type filter here, so any viewed or edited element is loaded.
				Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
					Dim GUID As String = CType(e.Param, SingleEntryCommandParameter).GUID
					m_SelectedElement = DataElements.SelectElement(m_ds, GUID, "")
					Me.m_ElementRow = DataElements.SelectFullElement(m_ds, m_SelectedElement)
					QueryMaintain()
					RaiseCanExecuteChanged()

			End Select
		Catch ex As Exception
			LogError(GetType(GeraetePruefungViewModel), ex.Message, ex)
		End Try
	End Sub

	Private Sub QueryMaintain()
		Try
			Text = ""
			' Only the element and definition UID are filled. After Execute, the result is read
			' from DateProcessed on this same parameter object.
			Dim MTParam As New MTCommandParameter(0, Me.m_SelectedElement, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, Nothing, Nothing, Nothing, Nothing, False)
			m_AppSpace.GetCommand("WI_Get_LastDateProcessed").Execute(MTParam)
			If MTParam.DateProcessed.HasValue Then
				Text = ToReadableDate(MTParam.DateProcessed.Value)
			Else
				Text = "Wartung nicht gestartet"
			End If
		Catch ex As Exception
			LogError(GetType(GeraetePruefungViewModel), ex.Message, ex)
		End Try
	End Sub

	Private Sub OnPruefen(ByVal param As Object)
		Try
			Dim EPr As New FEPruef
			Dim GerateHID As String = Me.m_SelectedElement.HID.ToString

			Dim tbl As DataTable = DBlayerGEPruef.SelectEPruef(m_ds, GerateHID)
			If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
				'Datensatz mit dem neusten Datum
				Dim r() As DataRow = tbl.Select("", "PRUEF_DAT DESC")
				EPr.PNR = r(0)("PRUEFER").ToString
				' The free-text examiner is taken only when PRUEFER is empty.
				If EPr.PNR = String.Empty Then EPr.PrueferText = r(0)("PRUEFER_TEXT").ToString
			Else
				' With no earlier record, the current user's PNR is the default.
				EPr.PNR = PlugInManager.Instance.SecurityProvider.CurrentUser.PNR
			End If

			EPr.DurchgefuehrtAm = Now
			If EPr.ShowDialog = True Then

				EPr.InsertUpdateEPruef(m_ds, GerateHID)
				' Both processed dates are the performed time, and both later dates are five years
				' after it.
				m_AppSpace.GetCommand("WI_Request_Close_MT").Execute(New MTCommandParameter(0, Me.m_SelectedElement, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, EPr.DurchgefuehrtAm, EPr.DurchgefuehrtAm, EPr.DurchgefuehrtAm.AddYears(5), EPr.DurchgefuehrtAm.AddYears(5), False))
				' Re-reads the last processed date so Text shows the check just recorded.
				QueryMaintain()
			End If

		Catch ex As Exception
			ShowError(GetType(GeraetePruefungViewModel), "Fehler beim Prüfen des Gerätes.", ex)
		End Try
	End Sub

	Private Function OnCanPruefen(ByVal param As Object) As Object
		Try
			If Me.m_ElementRow.Table.Columns.Contains("GE_AUSDAT") Then
				If Me.m_ElementRow IsNot Nothing AndAlso _
				   Me.m_ElementRow("STATE") = PIDXEntryState.None AndAlso Me.m_ElementRow("GE_AUSDAT").ToString = String.Empty AndAlso _
				  CBool(Me.m_ElementRow("GE_BETRIEB_JA")) Then
					If Me.m_SelectedElement IsNot Nothing Then
						' The CanExecute return value is ignored; the decision comes from
						' LastError being empty after this call.
						m_AppSpace.GetCommand("WI_Request_Close_MT").CanExecute(New MTCommandParameter(0, Me.m_SelectedElement, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, Nothing, Nothing, Nothing, Nothing, False))
						Return m_AppSpace.GetCommand("WI_Request_Close_MT").LastError = String.Empty
					End If
				End If
			End If
			Return False
		Catch
			' Any exception yields False, disabling the command.
			Return False
		End Try
	End Function

End Class

' Shows and records the release decision for a device. A view or edit command for a Hausgeraet or
' Internes_Geraet element loads its full row and entry, and SetText turns the GE_BETRIEB flags
' into a green Yes background or a red No background with the reason. CommandYes and CommandNo
' share one enable rule: open only while neither flag is set and STATE is None. Each command opens
' the FEPruef dialog, stores its record and writes the decision through GeraetPruefen. Afterwards
' every ObjectTree reloads and the display is refreshed. m_ElementRow must be loaded by
' OnCommandExecuted before either command can run.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports System.Data
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core.ModuleLayers
Imports System.Windows.Media
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.UI
Imports ISH.PM.Runtime.ClientInterface
Imports ISH.PlugInLib
Imports ISH.BLL
Imports ISH.LogHandler
Imports GarlaRen

Public Class GeraeteFreigabeViewModel
	Inherits ViewModelBase
	''' <summary>
	''' Full row of the selected device, set in OnCommandExecuted and re-read at the end of
	''' GeraetPruefen; while it is Nothing both commands stay disabled.
	''' </summary>
	Private m_ElementRow As DataRow
	''' <summary>
	''' Entry found by the row's HID; OnNo takes its HID from here, and GeraetPruefen reloads
	''' m_ElementRow from it.
	''' </summary>
	Private m_SelectedGeraetEntry As PIDXEntry

	''' <summary>
	''' Set by SetText to green when GE_BETRIEB_JA is true, otherwise Nothing.
	''' </summary>
	Private m_YesBackColor As Brush
	Public Property YesBackColor() As Brush
		Get
			Return m_YesBackColor
		End Get
		Set(ByVal value As Brush)
			m_YesBackColor = value
			OnPropertyChanged("YesBackColor")
		End Set
	End Property

	''' <summary>
	''' Set by SetText to red when the device is marked GE_BETRIEB_NEIN, otherwise Nothing.
	''' </summary>
	Private m_NoBackColor As Brush
	Public Property NoBackColor() As Brush
		Get
			Return m_NoBackColor
		End Get
		Set(ByVal value As Brush)
			m_NoBackColor = value
			OnPropertyChanged("NoBackColor")
		End Set
	End Property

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
		' OnCanNo delegates to OnCanYes, so the two buttons always enable and disable together.
		RegisterCommand(Of Object)("CommandYes", AddressOf OnYes, AddressOf OnCanYes)
		RegisterCommand(Of Object)("CommandNo", AddressOf OnNo, AddressOf OnCanNo)
	End Sub

	Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
		Try
			Select Case e.Command.Name
				Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
					Dim GUID As String = CType(e.Param, SingleEntryCommandParameter).GUID
					m_SelectedElement = DataElements.SelectElement(m_ds, GUID, "")
					Dim dt As ObjectType = m_AppSpace.ObjectTypes(m_SelectedElement.TypeId)
					' For any other type the row, entry and text keep the values from the previous
					' selection.
					If m_SelectedElement.TypeId = FixedGUIDs.IGP_Hausgeraet OrElse _
			m_SelectedElement.TypeId = FixedGUIDs.IGP_Internes_Geraet Then
						m_ElementRow = DataElements.SelectFullElement(m_ds, m_SelectedElement)
						m_SelectedGeraetEntry = DataElements.SelectElement(m_ds, New HID(m_ElementRow("HID").ToString), "")
						SetText()
						' Re-evaluates both enable rules now that m_ElementRow has changed.
						RaiseCanExecuteChanged()
					End If

			End Select
		Catch ex As Exception
			' Errors here, such as a Param that is not a SingleEntryCommandParameter, are only
			' logged and not shown to the user.
			LogError(GetType(GeraeteFreigabeViewModel), ex.Message, ex)
		End Try
	End Sub

	Private Sub SetText()
		' Clears everything first so a previous device's state does not linger.
		Text = ""
		YesBackColor = Nothing
		NoBackColor = Nothing
		If Me.m_ElementRow IsNot Nothing Then
			' JA is tested before NEIN, so a row with both flags true shows only green. For
			' example, JA false, NEIN true and GRUND "defekt" give the text "Grund: defekt" and a
			' red No background.
			If CBool(Me.m_ElementRow("GE_BETRIEB_JA")) = True Then
				YesBackColor = Brushes.Green
			ElseIf CBool(Me.m_ElementRow("GE_BETRIEB_NEIN")) = True Then
				Text = "Grund: " & Me.m_ElementRow("GE_BETRIEB_GRUND").ToString
				NoBackColor = Brushes.Red
			End If
		End If
	End Sub

	Private Sub OnYes(ByVal param As Object)
		Try

			Dim EPr As New FEPruef
			Dim GerateHID As String = Me.m_ElementRow("HID").ToString

			' The dialog starts at the current time. Its DurchgefuehrtAm after closing feeds both
			' the stored record and the start command.
			EPr.DurchgefuehrtAm = Now
			' Only a dialog closed with True records anything; on cancel the trees are still
			' reloaded and the text refreshed.
			If EPr.ShowDialog = True Then

				EPr.InsertUpdateEPruef(m_ds, GerateHID)

				' The decision is written before WI_Request_Start_MT runs, and that command gets a
				' due value five years after the performed time, e.g. performed at 10:00 on day D
				' gives D plus five years at 10:00.
				GeraetPruefen(True)
				Dim cmd As UICommand
				cmd = m_AppSpace.GetCommand("WI_Request_Start_MT")
				cmd.Execute(New MTCommandParameter(0, Me.m_SelectedGeraetEntry, FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID, EPr.DurchgefuehrtAm, Nothing, Nothing, EPr.DurchgefuehrtAm.AddYears(5), False))
			End If

			' Each ObjectTree of this application space reloads so the changed state shows in
			' every open tree.
			For Each ot As ObjectTree In ObjectTree.Instances(m_AppSpace).Values
				ot.ViewModel.CommandReloadElements.Execute(Nothing)
			Next
			SetText()

		Catch ex As Exception
			ShowError(GetType(GeraeteFreigabeViewModel), "Fehler beim Prüfen des Gerätes.", ex)
		End Try
	End Sub

	Private Function OnCanYes(ByVal param As Object) As Object
		Try
			If Me.m_ElementRow IsNot Nothing Then
				' Requires all three GE_BETRIEB columns, neither flag set and STATE None. Once a
				' decision is written, the reloaded row fails this test.
				If Me.m_ElementRow.Table.Columns.Contains("GE_BETRIEB_JA") AndAlso _
					Me.m_ElementRow.Table.Columns.Contains("GE_BETRIEB_NEIN") AndAlso _
					Me.m_ElementRow.Table.Columns.Contains("GE_BETRIEB_GRUND") AndAlso _
					Not Me.m_ElementRow("GE_BETRIEB_JA") AndAlso Not Me.m_ElementRow("GE_BETRIEB_NEIN") AndAlso _
					Me.m_ElementRow("STATE") = PIDXEntryState.None Then

					Return True
				End If
			End If
			Return False
		Catch
			' Any exception while reading the row yields False, disabling both commands.
			Return False
		End Try
	End Function

	Private Sub OnNo(ByVal param As Object)
		Try
			Dim EPr As New FEPruef
			Dim GerateHID As String = m_SelectedGeraetEntry.HID.ToString

			EPr.DurchgefuehrtAm = Now
			If EPr.ShowDialog = True Then

				EPr.InsertUpdateEPruef(m_ds, GerateHID)

				' A rejection starts no follow-up command.
				GeraetPruefen(False)
			End If

			For Each ot As ObjectTree In ObjectTree.Instances(m_AppSpace).Values
				ot.ViewModel.CommandReloadElements.Execute(Nothing)
			Next
			SetText()

		Catch ex As Exception
			ShowError(GetType(GeraeteFreigabeViewModel), "Fehler beim Prüfen des Gerätes.", ex)
		End Try
	End Sub

	Private Function OnCanNo(ByVal param As Object) As Object
		Try
			Return Me.OnCanYes(param)
		Catch
			Return False
		End Try
	End Function


	''' <summary>
	''' Erfasst die Erstprüfung des Gerätes.
	''' </summary>
	''' <param name="Accept">true: Gerät wird angenommen; false: Gerät wird abgelehnt. Der Benutzer wird nach dem Ablehngrund gefragt.</param>
	Private Sub GeraetPruefen(ByVal Accept As Boolean)

		' Re-reads the entry and full row from the data source, so the update works on a fresh
		' table rather than the cached m_ElementRow.
		Dim GE As PIDXEntry = DataElements.SelectElement(m_ds, New HID(m_ElementRow("HID")), "")
		Dim GeRow As DataRow = DataElements.SelectFullElement(m_ds, GE)

		'--------------------
		'Daten für das Gerät eintragen
		GeRow("GE_BETRIEB_JA") = Accept
		' The flags are always written as opposites, so after this call exactly one of JA and NEIN
		' is true.
		GeRow("GE_BETRIEB_NEIN") = Not Accept
		If Accept = False Then
			Dim Grund As String
			' InputBox returns an empty string when cancelled, and that empty string is then
			' stored as the reason.
			Grund = InputBox("Geben Sie bitte einen Grund für die Ablehnung ein.", "Gerät ablehnen...")
			GeRow("GE_BETRIEB_GRUND") = Grund
		End If
		'--------------------

		GeRow("GE_STATE") = PIDXEntryState.None
		' Only a rejection sets STATE to Inactive; an accepted device keeps the loaded STATE.
		If Accept = False Then
			'Gerät abgelehnt - Prozess abschliessen
			GeRow("STATE") = PIDXEntryState.Inactive
		End If
		' Writes the whole table back under the security provider's UID.
		DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, GeRow.Table, False, m_AppSpace.SecurityProvider.UID)

		' Ticket and process event still use the HID from the row held before the reload below;
		' the event also receives Accept.
		FMTicketLayer.UpdateTicketStatus(m_ds, FixedGUIDs.IGP_Internes_Geraet_TicketType.ToString, m_ElementRow("HID").ToString, "Abgeschlossen")
		PMClient.CreateEventAbortExsisting(m_ds, "IGP", "Geraet_Erstpruefung", m_ElementRow("HID").ToString, Accept, DRARALIOSecurityProvider.CurrentUser.ID)
		' Refreshes the cached row so OnCanYes sees the new flags and disables both commands.
		m_ElementRow = DataElements.SelectFullElement(m_ds, m_SelectedGeraetEntry)
		RaiseCanExecuteChanged()

	End Sub


End Class

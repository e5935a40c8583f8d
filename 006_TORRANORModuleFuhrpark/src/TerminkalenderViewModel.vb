' Shows a GanttPlanner with one row group per entry that DataElements.SelectElements returns for
' the selected element, and each group holds the appointments DBLayer.SelectTermine finds for that
' entry. A history replay or a CommandExecutedEvent sets m_SelectedElement, then QueryFahrzeuge
' rebuilds m_AppointmentGroups, which the planner pulls through its ResolveAppointments event. The
' commands create and delete appointments and move the visible time window. Planner selection
' changes refresh their enabled state, and moved appointments are written back through
' DBLayer.UpdateTermin.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices
Imports Microsoft.Practices.Unity
Imports CarolLib
Imports ISH
Imports ISH.BLL
Imports System.Drawing


Public Class TerminkalenderViewModel
    Inherits ViewModelBase

#Region "Private Member"

    Private WithEvents m_Gantt As GanttPlanner

    ''' <summary>
    ''' Starts as an empty list, so Clear works even before the first query.
    ''' </summary>
    Private m_Fahrzeuge As New List(Of PIDXEntry)
    Private m_AppointmentGroups As List(Of AppointmentGroup)

    Private m_Eventtoken As Prism.Events.SubscriptionToken

    Private m_CommandNewTermin As Prism.Commands.DelegateCommand(Of Object)
    Private m_CommandDeleteTermin As Prism.Commands.DelegateCommand(Of Object)
    Private m_CommandChangeStartTime As Prism.Commands.DelegateCommand(Of String)

#End Region

#Region "Punlic Member"


    Public Property Gantt() As GanttPlanner
        Get
            Return m_Gantt
        End Get
        Set(value As GanttPlanner)
            m_Gantt = value

            OnPropertyChanged("Gantt")
        End Set
    End Property
#End Region

#Region "Constructor"

    Public Sub New(ByVal eventaggregator As Prism.Events.IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        m_ds = ds
        m_Container = container
        m_AppSpace = appSpace

        m_Eventaggregator = eventaggregator
        ' The True argument keeps a strong reference to this handler for the lifetime of the
        ' subscription.
        m_Eventtoken = m_Eventaggregator.GetEvent(Of Events.CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted, True)

        InitializeCommands()
        ' Runs before the planner exists. A replayed selection builds the appointment groups, and
        ' the null check in OnCommandExecuted skips the redraw.
        CheckCommandHistory(m_AppSpace)

        ' Assigned to the field directly, so the Gantt property raises no change notification at
        ' construction.
        m_Gantt = New GanttPlanner

        Gantt.LeftWidth = 100
        ' The visible window starts two hours before the current time.
        Gantt.StartTime = Now.AddHours(-2)
        Gantt.AllowInplaceEditing = False
        Gantt.AllowDragStatus = GanttPlanner.DragType.All
        Gantt.AllowResizeStatus = GanttPlanner.ResizeType.All
        Gantt.AppointmentParallel = 2

        Gantt.RowPageSize = 5
    End Sub




#End Region

#Region "Overrides"

    Protected Overrides Sub CheckCommandHistory(ByVal appSpace As ApplicationSpace)
        For i = 0 To appSpace.CommandHistory.Count - 1
            If appSpace.CommandHistory(i).Key = "TORRANOR_Object_View" Or appSpace.CommandHistory(i).Key = "TORRANOR_Object_Edit" Then

                Dim param = TryCast(appSpace.CommandHistory(i).Value, SingleEntryCommandParameter)
                If param Is Nothing Then Exit For

                ' Only the first View or Edit entry in the history is considered. It is always
                ' replayed as a View command.
                OnCommandExecuted(New CommandExecutedEventArgs(param, appSpace.GetCommand("TORRANOR_Object_View")))

                Exit For
            End If
        Next
    End Sub

    Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        Try
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
                    Dim GUID = DirectCast(e.Param, SingleEntryCommandParameter).GUID
                    m_SelectedElement = DataElements.SelectElement(m_ds, GUID, "")

                    QueryFahrzeuge()
                    ' Guards the replay from the constructor, which happens before m_Gantt is
                    ' created.
                    If m_Gantt IsNot Nothing Then m_Gantt.Invalidate()
            End Select
        Catch ex As Exception
            LogHandler.ShowError(GetType(TerminkalenderViewModel), "Fehler beim Laden.", ex)
        End Try
    End Sub

#End Region

#Region "Private Funktionen"

    Private Sub QueryFahrzeuge()
        If Not m_SelectedElement Is Nothing Then
            ' Replaces the list with the query result. Without a selection, the existing list is
            ' emptied so no groups remain.
            m_Fahrzeuge = DataElements.SelectElements(m_ds, m_AppSpace, m_SelectedElement)
        Else
            m_Fahrzeuge.Clear()
        End If

        GetAppointmentGroups()

        OnPropertyChanged("Gantt")
    End Sub

    Private Sub GetAppointmentGroups()
        ' Builds a new list on every call rather than changing the one the planner last received.
        m_AppointmentGroups = New List(Of AppointmentGroup)

        For Each f In m_Fahrzeuge
            Dim group As New AppointmentGroup()
            ' Group ids run from 1 upward in list order. Three entries give ids 1, 2 and 3, and
            ' each appointment carries its group's id.
            group.GroupId = m_AppointmentGroups.Count + 1
            group.GroupTitle = f.Name
            group.GroupHID = f.HID.ToString

            ' One appointment query runs per entry, keyed by the entry's HID as a string.
            Dim Termine = DBLayer.SelectTermine(m_ds, group.GroupHID, Nothing)
            For Each dr As DataRow In Termine.Rows
                ' The ID column becomes the appointment Id. Delete and move later use it to
                ' address the database row.
                Dim app As New Appointment(CInt(dr("ID")))
                app.Title = New PNRNameConverter().Convert(dr("PNR"), GetType(String), Nothing, System.Globalization.CultureInfo.CurrentCulture)
                app.StartTime = FMCommon.FromX14Date(CStr(dr("DATUM_VON")))
                app.EndTime = FMCommon.FromX14Date(CStr(dr("DATUM_BIS")))
                app.BorderColor = Color.Blue
                app.GroupId = group.GroupId
                group.Add(app)
            Next

            m_AppointmentGroups.Add(group)
        Next
    End Sub

    Private Sub m_Gantt_ResolveAppointments(ByVal sender As Object, ByVal e As ResolveAppointmentsEventArgs) Handles m_Gantt.ResolveAppointments
        ' Hands the planner the list from the most recent GetAppointmentGroups call.
        e.AppointmentGroups = m_AppointmentGroups
    End Sub

#End Region

#Region "Commands"
    Public ReadOnly Property CommandNewTermin As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandNewTermin
        End Get
    End Property

    Private Sub OnNewTermin(ByVal param As Object)
        Try

            Dim dlg = FDialog.CreateDialog(Of NewTermin)("Neuer Termin...", m_Container, False)
            dlg.UIPart.ViewModel = m_Container.Resolve(Of NewTerminViewModel)()
            ' The dialog's target HID and time range come from the planner's selected group and
            ' selection.
            DirectCast(dlg.UIPart.ViewModel, NewTerminViewModel).HID = m_Gantt.SelectedAppointmentGroup.GroupHID
            DirectCast(dlg.UIPart.ViewModel, NewTerminViewModel).DatumVon = m_Gantt.SelectionStart
            DirectCast(dlg.UIPart.ViewModel, NewTerminViewModel).DatumBis = m_Gantt.SelectionEnd

            If dlg.ShowDialog Then
                ' After confirmation, the groups are reloaded and redrawn directly.
                QueryFahrzeuge()
                m_Gantt.Invalidate()
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FahrtenbuchViewModel), "Fehler beim Öffnen.", ex)
        End Try
    End Sub

    Private Function OnCanNewTermin(ByVal param As Object) As Boolean
        ' New appointments are disabled while SelectedGroupId is -1 or lower.
        If m_Gantt.SelectedGroupId <= -1 Then Return False


        Return True
    End Function

    Public ReadOnly Property CommandDeleteTermin As Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteTermin
        End Get
    End Property

    Private Sub OnDeleteTermin(ByVal param As Object)
        ' Deletes only after the user answers Yes. This method has no error handling of its own.
        If MsgBox("Wollen Sie den ausgewählten Termin wirklich löschen?", vbQuestion + vbYesNo, "Termin löschen...") = vbYes Then

            DBLayer.DeleteTermin(m_ds, Gantt.SelectedAppointment.Id)

            QueryFahrzeuge()
            Gantt.Invalidate()
            ' Clearing the selection and re-evaluating CanExecute disables the delete command
            ' until another appointment is picked.
            Gantt.SelectedAppointment = Nothing
            CommandDeleteTermin.RaiseCanExecuteChanged()
        End If
    End Sub

    Private Function OnCanDeleteTermin(ByVal param As Object) As Boolean
        If Gantt.SelectedAppointment Is Nothing Then Return False

        Return True
    End Function

    Public ReadOnly Property CommandChangeStartTime As Prism.Commands.DelegateCommand(Of String)
        Get
            Return m_CommandChangeStartTime
        End Get
    End Property

    Private Sub OnChangeStartTime(ByVal param As String)

        ' "+" moves the window three hours later and "-" three hours earlier, so 08:00 becomes
        ' 11:00 or 05:00. Any other value only redraws.
        If param = "+" Then
            Gantt.StartTime = Gantt.StartTime.AddHours(3)
        ElseIf param = "-" Then
            Gantt.StartTime = Gantt.StartTime.AddHours(-3)
        End If
        Gantt.Invalidate()
    End Sub

    Private Sub InitializeCommands()
        m_CommandNewTermin = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnNewTermin, AddressOf OnCanNewTermin)
        m_CommandDeleteTermin = New Prism.Commands.DelegateCommand(Of Object)(AddressOf OnDeleteTermin, AddressOf OnCanDeleteTermin)
        ' Has no CanExecute delegate, so this command is always enabled.
        m_CommandChangeStartTime = New Prism.Commands.DelegateCommand(Of String)(AddressOf OnChangeStartTime)

    End Sub

    Private Sub m_Gantt_SelectionChanged(sender As Object, e As EventArgs) Handles m_Gantt.SelectionChanged
        ' Both commands depend on the planner selection, so they are re-evaluated on every change.
        CommandNewTermin.RaiseCanExecuteChanged()
        CommandDeleteTermin.RaiseCanExecuteChanged()
    End Sub

    Private Sub m_Gantt_AppoinmentMove(sender As Object, e As AppointmentEventArgs) Handles m_Gantt.AppoinmentMove
        ' Saves the moved times under the HID of the planner's currently selected group. The
        ' appointment's own GroupId is not used here.
        DBLayer.UpdateTermin(m_ds, e.Appointment.Id, Gantt.SelectedAppointmentGroup.GroupHID, e.Appointment.StartTime, e.Appointment.EndTime)
    End Sub

#End Region

End Class

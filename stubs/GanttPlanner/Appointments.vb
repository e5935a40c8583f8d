' Stand-in for the Gantt planner (GanttPlanner / CarolLib): the appointments, their groups (one
' row of the chart each) and the arguments of the chart's events.
Imports System.Drawing

Namespace CarolLib

    Public Class Appointment

        Public Sub New(ByVal id As Integer)
            Me.Id = id
        End Sub

        Public ReadOnly Property Id As Integer
        Public Property Title As String
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property BorderColor As Color = Color.Black
        Public Property GroupId As Integer

    End Class

    Public Class AppointmentGroup
        Inherits List(Of Appointment)

        Public Property GroupId As Integer
        Public Property GroupTitle As String
        Public Property GroupHID As String

    End Class

    Public Class AppointmentEventArgs
        Inherits EventArgs

        Public Sub New(ByVal appointment As Appointment)
            Me.Appointment = appointment
        End Sub

        Public ReadOnly Property Appointment As Appointment

    End Class

    ''' <summary>
    ''' The chart asks its owner for the rows to show by this event.
    ''' </summary>
    Public Class ResolveAppointmentsEventArgs
        Inherits EventArgs

        Public Property AppointmentGroups As List(Of AppointmentGroup)

    End Class

End Namespace

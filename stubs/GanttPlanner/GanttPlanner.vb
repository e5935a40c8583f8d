' Stand-in for the Gantt planner (GanttPlanner / CarolLib): the planning chart, a Windows Forms
' control. It shows one row a group, with the group's title in a left column of LeftWidth, and
' the appointments as bars on an hour scale from StartTime; RowPageSize rows fill its height, and
' each row holds AppointmentParallel lanes. A click selects a row and the appointment under the
' pointer; dragging over free space selects a time span; dragging a bar moves it (into another
' row as well), dragging its right edge changes its end, and both raise AppoinmentMove.
Imports System.Drawing
Imports System.Windows.Forms

Namespace CarolLib

    Public Class GanttPlanner
        Inherits Control

        Public Enum DragType
            None
            All
        End Enum

        Public Enum ResizeType
            None
            All
        End Enum

        Private Const HeaderHeight As Integer = 20
        Private Const HourWidth As Integer = 40
        Private Const EdgeWidth As Integer = 4

        Private m_StartTime As Date = Date.Today
        Private m_SelectedAppointment As Appointment
        Private m_Dragged As Appointment
        Private m_DragOffset As TimeSpan
        Private m_Resizing As Boolean
        Private m_Selecting As Boolean
        Private m_Moved As Boolean

        Public Event ResolveAppointments(ByVal sender As Object, ByVal e As ResolveAppointmentsEventArgs)
        Public Event SelectionChanged As EventHandler
        Public Event AppoinmentMove(ByVal sender As Object, ByVal e As AppointmentEventArgs)

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        Public Property LeftWidth As Integer = 100
        Public Property AllowInplaceEditing As Boolean
        Public Property AllowDragStatus As DragType = DragType.None
        Public Property AllowResizeStatus As ResizeType = ResizeType.None
        Public Property AppointmentParallel As Integer = 1
        Public Property RowPageSize As Integer = 5
        Public ReadOnly Property SelectedAppointmentGroup As AppointmentGroup
        Public ReadOnly Property SelectionStart As Date
        Public ReadOnly Property SelectionEnd As Date

        Public Property StartTime As Date
            Get
                Return m_StartTime
            End Get
            Set(value As Date)
                m_StartTime = value
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Selecting an appointment selects its row as well.
        ''' </summary>
        Public Property SelectedAppointment As Appointment
            Get
                Return m_SelectedAppointment
            End Get
            Set(value As Appointment)
                m_SelectedAppointment = value
                If value IsNot Nothing Then _SelectedAppointmentGroup = Groups().FirstOrDefault(Function(g) g.Contains(value))
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' The GroupId of the selected row, -1 while none is selected.
        ''' </summary>
        Public ReadOnly Property SelectedGroupId As Integer
            Get
                Return If(SelectedAppointmentGroup Is Nothing, -1, SelectedAppointmentGroup.GroupId)
            End Get
        End Property

#Region "Layout"

        Private Function Groups() As List(Of AppointmentGroup)
            Dim e As New ResolveAppointmentsEventArgs
            RaiseEvent ResolveAppointments(Me, e)
            Return If(e.AppointmentGroups, New List(Of AppointmentGroup))
        End Function

        Private ReadOnly Property RowHeight As Integer
            Get
                Return Math.Max(1, (ClientSize.Height - HeaderHeight) \ Math.Max(1, RowPageSize))
            End Get
        End Property

        Private Function TimeAt(ByVal x As Integer) As Date
            Return StartTime.AddHours((x - LeftWidth) / HourWidth)
        End Function

        Private Function XOf(ByVal time As Date) As Single
            Return CSng(LeftWidth + (time - StartTime).TotalHours * HourWidth)
        End Function

        Private Function GroupAt(ByVal groups As List(Of AppointmentGroup), ByVal y As Integer) As AppointmentGroup
            Dim row = (y - HeaderHeight) \ RowHeight
            Return If(y >= HeaderHeight AndAlso row < groups.Count, groups(row), Nothing)
        End Function

        Private Function BarBounds(ByVal row As Integer, ByVal group As AppointmentGroup, ByVal app As Appointment) As RectangleF
            Dim lanes = Math.Max(1, AppointmentParallel)
            Dim laneHeight = CSng(RowHeight / lanes)
            Dim left = XOf(app.StartTime)
            Return New RectangleF(left, HeaderHeight + row * RowHeight + (group.IndexOf(app) Mod lanes) * laneHeight + 1, Math.Max(2, XOf(app.EndTime) - left), laneHeight - 2)
        End Function

#End Region

#Region "Mouse"

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim groups = Me.Groups()
            Dim group = GroupAt(groups, e.Y)
            Dim app = If(group Is Nothing, Nothing, group.LastOrDefault(Function(a) BarBounds(groups.IndexOf(group), group, a).Contains(e.X, e.Y)))
            _SelectedAppointmentGroup = group
            m_SelectedAppointment = app
            m_Moved = False
            If app IsNot Nothing Then
                m_Resizing = AllowResizeStatus <> ResizeType.None AndAlso e.X >= BarBounds(groups.IndexOf(group), group, app).Right - EdgeWidth
                m_Dragged = If(m_Resizing OrElse AllowDragStatus <> DragType.None, app, Nothing)
                m_DragOffset = TimeAt(e.X) - app.StartTime
            ElseIf group IsNot Nothing AndAlso e.X > LeftWidth Then
                _SelectionStart = TimeAt(e.X)
                _SelectionEnd = _SelectionStart
                m_Selecting = True
            End If
            Invalidate()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If m_Dragged IsNot Nothing Then
                If m_Resizing Then
                    m_Dragged.EndTime = New Date(Math.Max(m_Dragged.StartTime.Ticks, TimeAt(e.X).Ticks))
                Else
                    Dim duration = m_Dragged.EndTime - m_Dragged.StartTime
                    m_Dragged.StartTime = TimeAt(e.X) - m_DragOffset
                    m_Dragged.EndTime = m_Dragged.StartTime + duration
                End If
                m_Moved = True
                Invalidate()
            ElseIf m_Selecting Then
                _SelectionEnd = TimeAt(e.X)
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If m_Dragged IsNot Nothing AndAlso m_Moved Then
                Dim groups = Me.Groups()
                Dim target = GroupAt(groups, e.Y)
                If target IsNot Nothing AndAlso Not m_Resizing AndAlso Not target.Contains(m_Dragged) Then
                    groups.First(Function(g) g.Contains(m_Dragged)).Remove(m_Dragged)
                    target.Add(m_Dragged)
                End If
                If target IsNot Nothing AndAlso Not m_Resizing Then
                    _SelectedAppointmentGroup = target
                    m_Dragged.GroupId = target.GroupId
                End If
                RaiseEvent AppoinmentMove(Me, New AppointmentEventArgs(m_Dragged))
            ElseIf m_Selecting Then
                If SelectionEnd < SelectionStart Then
                    Dim first = SelectionEnd
                    _SelectionEnd = SelectionStart
                    _SelectionStart = first
                End If
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
            m_Dragged = Nothing
            m_Selecting = False
            Invalidate()
        End Sub

#End Region

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            Dim groups = Me.Groups()
            Dim hours = CInt(Math.Ceiling((ClientSize.Width - LeftWidth) / HourWidth))
            Dim firstHour = New Date(StartTime.Year, StartTime.Month, StartTime.Day, StartTime.Hour, 0, 0)
            For h = 0 To hours
                Dim x = XOf(firstHour.AddHours(h))
                If x < LeftWidth Then Continue For
                g.DrawLine(Pens.LightGray, x, 0, x, ClientSize.Height)
                g.DrawString(firstHour.AddHours(h).ToString(If(firstHour.AddHours(h).Hour = 0, "dd.MM.", "HH:mm")), Font, Brushes.Black, x + 1, 2)
            Next
            For row = 0 To groups.Count - 1
                Dim group = groups(row)
                Dim top = HeaderHeight + row * RowHeight
                If group Is SelectedAppointmentGroup Then
                    g.FillRectangle(Brushes.AliceBlue, 0, top, ClientSize.Width, RowHeight)
                    If SelectionEnd <> SelectionStart Then
                        Dim x1 = XOf(If(SelectionStart < SelectionEnd, SelectionStart, SelectionEnd))
                        g.FillRectangle(Brushes.LightSteelBlue, x1, top, Math.Abs(XOf(SelectionEnd) - XOf(SelectionStart)), RowHeight)
                    End If
                End If
                g.DrawString(group.GroupTitle, Font, Brushes.Black, New RectangleF(2, top + 2, LeftWidth - 4, RowHeight - 4))
                g.DrawLine(Pens.Gray, 0, top + RowHeight, ClientSize.Width, top + RowHeight)
                g.SetClip(New Rectangle(LeftWidth, HeaderHeight, ClientSize.Width, ClientSize.Height))
                For Each app In group
                    Dim r = BarBounds(row, group, app)
                    g.FillRectangle(If(app Is SelectedAppointment, Brushes.Khaki, Brushes.LightYellow), r)
                    Using border As New Pen(app.BorderColor, If(app Is SelectedAppointment, 2, 1))
                        g.DrawRectangle(border, r.X, r.Y, r.Width, r.Height)
                    End Using
                    g.DrawString(app.Title, Font, Brushes.Black, r)
                Next
                g.ResetClip()
            Next
            g.DrawLine(Pens.Gray, LeftWidth, 0, LeftWidth, ClientSize.Height)
        End Sub

    End Class

End Namespace

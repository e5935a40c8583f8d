' A WPF control for choosing a reference date. Two date pickers set a range, and a slider picks a
' day offset inside that range. A checkbox switches between the current time and the slider's
' date. Every change recomputes m_CurrentTime, shows it in the text box, and raises SysDateChanged
' and PropertyChanged for CurrentTime. DateFrom and DateTo copy the picker selections and act as
' the fallback when a picker is empty.
Imports System.ComponentModel
Imports System.Windows
Partial Public Class SysTime
    Implements INotifyPropertyChanged

    Private m_CurrentTime As Date

    ''' <summary>
    ''' Abfrage-Typ
    ''' </summary>
    ''' <remarks></remarks>
    Private m_UseNow As Boolean

    Public Event SysDateChanged As EventHandler
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property CurrentTime As Date
        Get
            If (m_UseNow) Then
                Return Now
            Else
                Return m_CurrentTime
            End If

        End Get
    End Property


    ''' <summary>
    ''' Registered with no metadata, so it holds the default DateTime until the From picker first
    ''' gets a value.
    ''' </summary>
    Public Shared DateFromProperty As DependencyProperty = DependencyProperty.Register("DateFrom", GetType(System.DateTime), GetType(SysTime))
    Public Property DateFrom As DateTime

        Get
            Return GetValue(DateFromProperty)
        End Get
        Set(ByVal value As DateTime)
            SetValue(DateFromProperty, value)
        End Set
    End Property

    Public Shared DateToProperty As DependencyProperty = DependencyProperty.Register("DateTo", GetType(System.DateTime), GetType(SysTime))
    Public Property DateTo As DateTime

        Get
            Return GetValue(DateToProperty)
        End Get
        Set(ByVal value As DateTime)
            SetValue(DateToProperty, value)
        End Set
    End Property

    Private Sub SysTime_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Aktuelles Datum übernehmen
        chkUseNow.IsChecked = True

        'Zeitraum 
        Dim lnx As Integer = 365 \ 2

        ' 365 \ 2 is integer division and gives 182, so the range spans about 182 days on each
        ' side of today. Setting SelectedDate raises datVon_SelectedDateChanged, which fills
        ' DateFrom and DateTo.
        datVon.DisplayDate = Now.Subtract(New TimeSpan(lnx, 0, 0, 0))
        datVon.SelectedDate = Now.Subtract(New TimeSpan(lnx, 0, 0, 0))
        datBis.DisplayDate = Now.AddDays(lnx)
        datBis.SelectedDate = Now.AddDays(lnx)

        m_CurrentTime = Now
        sldTime.Minimum = 0.0
        ' The maximum is the range length in days, about 364 here, so a slider value means a day
        ' offset from the From date.
        sldTime.Maximum = (datBis.SelectedDate - datVon.SelectedDate).Value.TotalDays
        ' Moving the value from 0 to about 182 raises sldTime_ValueChanged. That handler replaces
        ' m_CurrentTime with From plus 182 days, which is roughly now.
        sldTime.Value = sldTime.Maximum / 2

        DisplayDateAndNotify()
    End Sub

    Private Sub sldTime_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTime.ValueChanged
        ' The slider value is a day offset from the From date, and a fractional value adds part of
        ' a day. An empty From picker uses the last From date picked.
        m_CurrentTime = datVon.SelectedDate.GetValueOrDefault(DateFrom).AddDays(sldTime.Value)
        DisplayDateAndNotify()
    End Sub

    ''' <summary>
    ''' Datum der Zeitleiste geändert
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub datVon_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles datVon.SelectedDateChanged, datBis.SelectedDateChanged
        If (sender Is datVon) Then
            If datVon.SelectedDate.HasValue Then DateFrom = datVon.SelectedDate.Value
        ElseIf (sender Is datBis) Then
            If datBis.SelectedDate.HasValue Then DateTo = datBis.SelectedDate.Value
        End If

        If datBis.SelectedDate Is Nothing Then Return
        If datVon.SelectedDate Is Nothing Then Return
        ' The slider range is only reset when both pickers have a date.
        sldTime.Maximum = (datBis.SelectedDate - datVon.SelectedDate).Value.TotalDays
    End Sub

    Private Sub chkUseNow_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkUseNow.Click
        'Alle Controls an/aus
        sldTime.IsEnabled = Not chkUseNow.IsChecked

        If (chkUseNow.IsChecked) Then
            m_CurrentTime = Now
        Else
            ' Uses the same formula as the slider handler, so unchecking brings back the date at
            ' the slider's position.
            m_CurrentTime = datVon.SelectedDate.GetValueOrDefault(DateFrom).AddDays(sldTime.Value)
        End If

        DisplayDateAndNotify()
    End Sub

    Private Sub DisplayDateAndNotify()
        ' Shows only the day, month, year and short weekday name, even though m_CurrentTime can
        ' include a time of day.
        txtCurrentDate.Text = m_CurrentTime.ToString("dd.MM.yyyy, ddd")

        ' Both events are raised on every call, even when the date has not changed.
        RaiseEvent SysDateChanged(Me, EventArgs.Empty)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CurrentTime"))
    End Sub

End Class

Public Class TestContol
End Class

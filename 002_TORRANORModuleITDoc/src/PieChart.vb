''' <summary>
''' Pie chart of the summary: one Pie slice per DataPoint of ItemsSource, each slice's angle in
''' proportion to its point's Value; a point without a Brush keeps the slice's default fill.
''' </summary>
Public Class PieChart
    Inherits Grid

    Private m_ItemsSource As IEnumerable(Of DataPoint)
    Public Property ItemsSource As IEnumerable(Of DataPoint)
        Get
            Return m_ItemsSource
        End Get
        Set(value As IEnumerable(Of DataPoint))
            m_ItemsSource = value
            Children.Clear()
            If value Is Nothing Then Return
            Dim total As Double = value.Sum(Function(p) p.Value)
            Dim rotation As Double = 0
            For Each point In value
                Dim angle As Double = If(total = 0, 0, point.Value / total * 360)
                Dim slice As New Pie With {.Rotation = rotation, .Angle = angle, .ToolTip = point.Name}
                If point.Brush IsNot Nothing Then slice.Fill = point.Brush
                point.ActualBrush = slice.Fill
                Children.Add(slice)
                rotation += angle
            Next
        End Set
    End Property
End Class

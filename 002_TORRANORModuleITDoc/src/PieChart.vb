''' <summary>
''' Pie chart of the summary: one Pie slice per row of ItemsSource (a summary's rows with their count
''' "Anzahl" and caption "Anzeige"), each slice's angle in proportion to its count.
''' </summary>
Public Class PieChart
    Inherits Grid

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(System.Collections.IEnumerable), GetType(PieChart), New PropertyMetadata(Nothing, AddressOf OnItemsSourceChanged))

    Public Property ItemsSource As System.Collections.IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), System.Collections.IEnumerable)
        End Get
        Set(value As System.Collections.IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Private Shared Sub OnItemsSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim chart = DirectCast(d, PieChart)
        chart.Children.Clear()
        If e.NewValue Is Nothing Then Return
        Dim points = CType(e.NewValue, System.Collections.IEnumerable).Cast(Of DataRowView).Select(Function(row) New DataPoint(CDbl(row("Anzahl")), "", row("Anzeige").ToString)).ToList
        Dim total As Double = points.Sum(Function(p) p.Value)
        Dim rotation As Double = 0
        For Each point In points
            Dim angle As Double = If(total = 0, 0, point.Value / total * 360)
            Dim slice As New Pie With {.Rotation = rotation, .Angle = angle, .ToolTip = point.Name}
            chart.Children.Add(slice)
            rotation += angle
        Next
    End Sub
End Class

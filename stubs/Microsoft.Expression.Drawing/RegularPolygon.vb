' Stand-in for Expression drawing (Microsoft.Expression.Drawing): the regular polygon shape. It
' fills its box with PointCount corners; an InnerRadius below 1 (of the outer radius) puts an
' inner corner between each two, which makes a star.
Namespace Microsoft.Expression.Shapes

    Public Class RegularPolygon
        Inherits Shape

        Public Shared ReadOnly PointCountProperty As DependencyProperty = DependencyProperty.Register("PointCount", GetType(Double), GetType(RegularPolygon),
            New FrameworkPropertyMetadata(6.0, FrameworkPropertyMetadataOptions.AffectsRender))
        Public Shared ReadOnly InnerRadiusProperty As DependencyProperty = DependencyProperty.Register("InnerRadius", GetType(Double), GetType(RegularPolygon),
            New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsRender))

        Public Property PointCount As Double
            Get
                Return CDbl(GetValue(PointCountProperty))
            End Get
            Set(value As Double)
                SetValue(PointCountProperty, value)
            End Set
        End Property

        Public Property InnerRadius As Double
            Get
                Return CDbl(GetValue(InnerRadiusProperty))
            End Get
            Set(value As Double)
                SetValue(InnerRadiusProperty, value)
            End Set
        End Property

        Protected Overrides ReadOnly Property DefiningGeometry As Geometry
            Get
                Dim corners = Math.Max(3, CInt(PointCount))
                Dim rx = Math.Max(0, ActualWidth - StrokeThickness) / 2
                Dim ry = Math.Max(0, ActualHeight - StrokeThickness) / 2
                Dim star = InnerRadius < 1
                Dim steps = If(star, corners * 2, corners)
                Dim points As New List(Of Point)
                For i = 0 To steps - 1
                    Dim radius = If(star AndAlso i Mod 2 = 1, InnerRadius, 1.0)
                    Dim angle = 2 * Math.PI * i / steps - Math.PI / 2
                    points.Add(New Point(ActualWidth / 2 + radius * rx * Math.Cos(angle), ActualHeight / 2 + radius * ry * Math.Sin(angle)))
                Next
                Dim figure As New PathFigure(points(0), points.Skip(1).Select(Function(p) CType(New LineSegment(p, True), PathSegment)), True)
                Return New PathGeometry({figure})
            End Get
        End Property

    End Class

End Namespace

' Stand-in for the host's drawing geometry (ISH.ISH2DEngine.Math.Math): angles, distances, points in and lines through polygons.
Imports ISH.ISHGeometrics

Namespace ISH.ISH2DEngine.Math

    Public Class Math

        Public Shared Function RadToDegree(rad As Double) As Double
            Return rad * 180 / System.Math.PI
        End Function

        Public Shared Function GetDist2d(a As ISHPoint, b As ISHPoint) As Double
            Return System.Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
        End Function

        ''' <summary>The middle of two points, or Nothing when one is missing.</summary>
        Public Shared Function GetMidPoint(a As ISHPoint, b As ISHPoint) As ISHPoint
            If a Is Nothing OrElse b Is Nothing Then Return Nothing
            Return New ISHPoint((a.X + b.X) / 2, (a.Y + b.Y) / 2, (a.Z + b.Z) / 2)
        End Function

        ''' <summary>The angle (radians) of the line a-b against the x axis.</summary>
        Public Shared Function AngleFromXAxis(a As ISHPoint, b As ISHPoint) As Double
            Return System.Math.Atan2(b.Y - a.Y, b.X - a.X)
        End Function

        ''' <summary>The point at a distance from p, at right angles to a line of the given angle.</summary>
        Public Shared Function PointNormalDist(p As ISHPoint, angle As Double, distance As Double) As ISHPoint
            Return New ISHPoint(p.X - distance * System.Math.Sin(angle), p.Y + distance * System.Math.Cos(angle))
        End Function

        ''' <summary>The lower left and upper right corner of the points.</summary>
        Public Shared Function Extends(points As ISHPoint()) As ISHPoint()
            Return {New ISHPoint(points.Min(Function(p) p.X), points.Min(Function(p) p.Y)), New ISHPoint(points.Max(Function(p) p.X), points.Max(Function(p) p.Y))}
        End Function

        ''' <summary>1 when the point lies inside the polygon, 0 outside (even-odd rule).</summary>
        Public Shared Function PointInArea(p As ISHPoint, area As ISHPoint()) As Integer
            Dim inside = False
            For i = 0 To area.Length - 1
                Dim a = area(i), b = area((i + 1) Mod area.Length)
                If (a.Y > p.Y) <> (b.Y > p.Y) AndAlso p.X < (b.X - a.X) * (p.Y - a.Y) / (b.Y - a.Y) + a.X Then inside = Not inside
            Next
            Return If(inside, 1, 0)
        End Function

        ''' <summary>The crossing point of the segments a1-a2 and b1-b2, or Nothing.</summary>
        Public Shared Function IntersectionOfLines(a1 As ISHPoint, a2 As ISHPoint, b1 As ISHPoint, b2 As ISHPoint) As ISHPoint
            Dim d = (a2.X - a1.X) * (b2.Y - b1.Y) - (a2.Y - a1.Y) * (b2.X - b1.X)
            If d = 0 Then Return Nothing
            Dim t = ((b1.X - a1.X) * (b2.Y - b1.Y) - (b1.Y - a1.Y) * (b2.X - b1.X)) / d
            Dim u = ((b1.X - a1.X) * (a2.Y - a1.Y) - (b1.Y - a1.Y) * (a2.X - a1.X)) / d
            If t < 0 OrElse t > 1 OrElse u < 0 OrElse u > 1 Then Return Nothing
            Return New ISHPoint(a1.X + t * (a2.X - a1.X), a1.Y + t * (a2.Y - a1.Y))
        End Function

        ''' <summary>The crossing of the line (two points) with the polygon's edges nearest to the line's start, or Nothing.</summary>
        Public Shared Function IntersectionWithArea(line As ISHPoint(), area As ISHPoint()) As ISHPoint
            Return Edges(area).Select(Function(e) IntersectionOfLines(line(0), line(1), e.Item1, e.Item2)).Where(Function(p) p IsNot Nothing) _
                              .OrderBy(Function(p) GetDist2d(line(0), p)).FirstOrDefault
        End Function

        ''' <summary>All crossings of the edges of two polygons.</summary>
        Public Shared Function IntersectionAreaWithArea(area As ISHPoint(), other As ISHPoint()) As List(Of ISHPoint)
            Return (From e In Edges(area), f In Edges(other) Let p = IntersectionOfLines(e.Item1, e.Item2, f.Item1, f.Item2) Where p IsNot Nothing Select p).ToList
        End Function

        ''' <summary>How well a point suits a label: its distance to the nearest edge inside the polygon, 0 outside.</summary>
        Public Shared Function GetPntBewertung(p As ISHPoint, area As ISHPoint()) As Double
            If PointInArea(p, area) = 0 Then Return 0
            Return Edges(area).Min(Function(e) DistanceToSegment(p, e.Item1, e.Item2))
        End Function

        ''' <summary>Like GetPntBewertung, measured along rays in the given number of directions: the shortest way out.</summary>
        Public Shared Function GetPntBewertung3(p As ISHPoint, area As ISHPoint(), directions As Integer) As Double
            If PointInArea(p, area) = 0 Then Return 0
            Dim reach = GetDist2d(Extends(area)(0), Extends(area)(1))
            Return Enumerable.Range(0, directions).Select(Function(i) IntersectionWithArea({p, New ISHPoint(p.X + reach * System.Math.Cos(2 * System.Math.PI * i / directions), p.Y + reach * System.Math.Sin(2 * System.Math.PI * i / directions))}, area)) _
                             .Where(Function(x) x IsNot Nothing).Select(Function(x) GetDist2d(p, x)).DefaultIfEmpty(0).Min
        End Function

        Private Shared Function DistanceToSegment(p As ISHPoint, a As ISHPoint, b As ISHPoint) As Double
            Dim lengthSquared = (b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2
            If lengthSquared = 0 Then Return GetDist2d(p, a)
            Dim t = System.Math.Max(0, System.Math.Min(1, ((p.X - a.X) * (b.X - a.X) + (p.Y - a.Y) * (b.Y - a.Y)) / lengthSquared))
            Return GetDist2d(p, New ISHPoint(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y)))
        End Function

        Private Shared Function Edges(area As ISHPoint()) As IEnumerable(Of Tuple(Of ISHPoint, ISHPoint))
            Return Enumerable.Range(0, area.Length).Select(Function(i) Tuple.Create(area(i), area((i + 1) Mod area.Length)))
        End Function

    End Class

End Namespace

Namespace ISH.ISHGeometrics

    Public Module RectangleExtensions

        ''' <summary>The rectangle's corners as a polygon.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ToPointArray(rect As System.Drawing.RectangleF) As ISHPoint()
            Return {New ISHPoint(rect.Left, rect.Top), New ISHPoint(rect.Right, rect.Top), New ISHPoint(rect.Right, rect.Bottom), New ISHPoint(rect.Left, rect.Bottom)}
        End Function

    End Module

End Namespace

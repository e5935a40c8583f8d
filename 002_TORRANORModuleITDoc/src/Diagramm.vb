' Draws one pie-chart wedge as a WPF shape, holds the data for one chart entry, and computes the
' pop-out transform for a wedge. Each time WPF asks Pie for its geometry, DrawGeometry recomputes
' CentreX, CentreY and Radius from the laid-out size. It then traces a closed wedge from the
' centre using Rotation and Angle in degrees. TransformConverter reads those same values from a
' Pie, so its offset matches the wedge as last drawn. DataPoint is a plain holder for a value,
' key, name, brushes and a selection flag.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Shapes
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Media.Animation

Public Class Pie
    Inherits Shape
    ''' <summary>
    ''' IsSelected is the only dependency property here, so it is the only one that can be bound or
    ''' styled; its change callback is empty, so setting it neither redraws nor moves the wedge.
    ''' </summary>
    Public Shared ReadOnly IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(Pie), New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsSelectedChanged)))
    Public Property IsSelected() As Boolean
        Get
            Return CBool(GetValue(Pie.IsSelectedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(Pie.IsSelectedProperty, value)
        End Set
    End Property
    Private Shared Sub OnIsSelectedChanged(ByVal Sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
    ''' <summary>
    ''' CentreX, CentreY and Radius are overwritten on every geometry pass, so a value set from
    ''' outside lasts only until the next redraw.
    ''' </summary>
    Private m_CentreX As Double
    Public Property CentreX() As Double
        Get
            Return m_CentreX
        End Get
        Set(value As Double)
            m_CentreX = value
        End Set
    End Property
    Private m_CentreY As Double
    Public Property CentreY() As Double
        Get
            Return m_CentreY
        End Get
        Set(value As Double)
            m_CentreY = value
        End Set
    End Property
    Private m_Radius As Double
    Public Property Radius() As Double
        Get
            Return m_Radius
        End Get
        Set(value As Double)
            m_Radius = value
        End Set
    End Property
    ''' <summary>
    ''' Rotation is where the wedge starts, in degrees clockwise from straight up, and Angle is its
    ''' sweep in degrees; both are plain fields read when the geometry is built.
    ''' </summary>
    Private m_Rotation As Double
    Public Property Rotation() As Double
        Get
            Return m_Rotation
        End Get
        Set(value As Double)
            m_Rotation = value
        End Set
    End Property
    Private m_Angle As Double
    Public Property Angle() As Double
        Get
            Return m_Angle
        End Get
        Set(value As Double)
            m_Angle = value
        End Set
    End Property

    Public Sub New()
        ' The default fill is parsed from a hex colour string, and a one-pixel white stroke
        ' outlines each wedge.
        Fill = CType(New BrushConverter().ConvertFrom("#4386D8"), SolidColorBrush)
        Stroke = Brushes.White
        StrokeThickness = 1
    End Sub

    ''' <summary>
    ''' Subtracting 90 makes angle 0 point straight up, and because screen y grows downward larger
    ''' angles turn clockwise: angle 90 with radius 50 gives about (50, 0), and angle 180 gives
    ''' about (0, 50). The point is relative to the centre, so callers must offset it.
    ''' </summary>
    Shared Function ComputeCartesianCoordinate(ByVal angle As Double, ByVal radius As Double) As Point
        ' convert to radians
        Dim angleRad As Double = (Math.PI / 180.0) * (angle - 90)

        Dim x As Double = radius * Math.Cos(angleRad)
        Dim y As Double = radius * Math.Sin(angleRad)

        Return New Point(x, y)
    End Function

    Protected Overrides ReadOnly Property DefiningGeometry() As Geometry
        Get
            ' Create a StreamGeometry for describing the shape
            Dim geometry As New StreamGeometry()
            geometry.FillRule = FillRule.EvenOdd

            ' Disposing the context commits the figure to the geometry, which has to happen before
            ' Freeze.
            Using context As StreamGeometryContext = geometry.Open()
                DrawGeometry(context)
            End Using

            ' Freeze the geometry for performance benefits
            geometry.Freeze()

            Return geometry
        End Get
    End Property
    Private Sub DrawGeometry(ByVal context As StreamGeometryContext)
        ' The centre is the middle of the laid-out area and the radius is the shorter side divided
        ' by 2.2, leaving a margin: a 220 by 110 area gives centre (110, 55) and radius 50.
        CentreX = ActualWidth / 2
        CentreY = ActualHeight / 2

        If ActualWidth > ActualHeight Then
            Radius = ActualHeight / 2.2
        Else
            Radius = ActualWidth / 2.2
        End If

        Dim innerStartPoint As New Point(CentreX, CentreY)
        Dim outerStartPoint As Point = ComputeCartesianCoordinate(Rotation, Radius)
        outerStartPoint.Offset(CentreX, CentreY)

        Dim outerEndPoint As Point = ComputeCartesianCoordinate(Rotation + Angle, Radius)
        outerEndPoint.Offset(CentreX, CentreY)

        ' Sweeps over 180 degrees need the large-arc flag, since ArcTo otherwise takes the shorter
        ' way between the same two endpoints.
        Dim isLargeArc As Boolean = (Angle > 180.0)
        Dim outerArcSize As New Size(Radius, Radius)

        ' The figure is filled and closed, so after the arc an implicit line back to the centre
        ' completes the wedge.
        context.BeginFigure(innerStartPoint, True, True)
        context.LineTo(outerStartPoint, True, True)
        ' At exactly 360 degrees the start and end points coincide, and an arc between identical
        ' points draws nothing. So the circle is split into two arcs through the point opposite
        ' the start (Rotation + 180).
        If Angle = 360.0 Then
            Dim center As Point = ComputeCartesianCoordinate(Rotation + 180.0, Radius)
            center.Offset(CentreX, CentreY)
            context.ArcTo(center, outerArcSize, 0, isLargeArc, SweepDirection.Clockwise, True, True)
        End If
        context.ArcTo(outerEndPoint, outerArcSize, 0, isLargeArc, SweepDirection.Clockwise, True, True)
    End Sub
    ''' <summary>
    ''' The shape claims all the finite space it is offered, and that space determines the radius.
    ''' </summary>
    Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
        ' An unbounded dimension reports 0, so in that direction the shape requests nothing and
        ' its size comes only from arrangement.
        Return New Size(If(Double.IsInfinity(constraint.Width), 0.0, constraint.Width), If(Double.IsInfinity(constraint.Height), 0.0, constraint.Height))
    End Function

    Private Sub Pie_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
    End Sub

    ''' <summary>
    ''' A redraw is needed here because DrawGeometry takes the centre and radius from ActualWidth
    ''' and ActualHeight.
    ''' </summary>
    Private Sub Pie_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged
        InvalidateVisual()
    End Sub
End Class

Public Class DataPoint
    ''' <summary>
    ''' Value, Key and Brush are public fields rather than properties, so WPF data binding cannot
    ''' reach them by path.
    ''' </summary>
    Public Value As Double
    Public Key As String
    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    Public Brush As Brush
    Private _ActualBrush As Brush
    Public Property ActualBrush() As Brush
        Get
            Return _ActualBrush
        End Get
        Set(value As Brush)
            _ActualBrush = value
        End Set
    End Property
    Private _IsSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            _IsSelected = value
        End Set
    End Property

    Public Sub New(ByVal value As Double, ByVal key As String, ByVal name As String)
        IsSelected = False
        Me.Value = value
        Me.Key = key
        Me.Name = name
    End Sub
End Class
Public Class TransformConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim pie As Pie = TryCast(value, Pie)
        If pie IsNot Nothing Then
            ' The result nudges a wedge outward along the line that bisects it: halfAngle is the
            ' middle of its sweep, and the offset is one fifteenth of the radius.
            Dim transformGroup As New TransformGroup()

            ' Calculate half angle.
            Dim halfAngle As Double = pie.Rotation + (pie.Angle / 2)

            ' Create vector.
            Dim v As New Vector(0, -(pie.Radius / 15))

            ' Transform vector using rotation.
            Dim m As Matrix = Matrix.Identity
            ' Matrix.Rotate turns clockwise on screen, matching ComputeCartesianCoordinate. With
            ' Radius 60, Rotation 0 and Angle 180, the vector (0, -4) rotated by 90 becomes (4,
            ' 0), so the wedge moves right.
            m.Rotate(halfAngle)
            v = m.Transform(v)

            ' Scale pie.
            Dim scale As New ScaleTransform(1.05, 1.05, pie.CentreX, pie.CentreY)
            ' The 5% enlargement is centred on the pie's centre, so the wedge grows in place
            ' before the translation is applied.
            transformGroup.Children.Add(scale)

            ' Translate pie using vector.
            Dim T As New TranslateTransform(v.X, v.Y)
            transformGroup.Children.Add(T)

            Return transformGroup
        End If
        ' Any value that is not a Pie yields no transform, and ConvertBack likewise returns
        ' Nothing.
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class

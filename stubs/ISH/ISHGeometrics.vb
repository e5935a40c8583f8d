' Stand-in for the host's geometry types (ISH.ISHGeometrics): a point of the drawing. As in the host, a point is itself
' a graphic object, and the objects placed at one point (icons, script icons, grip points) are points.
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects

Namespace ISH.ISHGeometrics

    Public Class ISHPoint
        Inherits ISHGBase

        Public Sub New()
            Me.New(0, 0)
        End Sub

        Public Sub New(x As Double, y As Double, Optional z As Double = 0)
            Me.New(Nothing, Guid.NewGuid.ToString, x, y, z)
        End Sub

        Protected Sub New(document As ISHGDocument, id As String, x As Double, y As Double, z As Double)
            MyBase.New(document, id)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Name = id
        End Sub

        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property Rotation As Double
        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1
        Public Property Scaled As Boolean
        Public Property FixedScreen As Boolean
        Public Property BasePointAlign As System.Drawing.ContentAlignment

        ''' <summary>The point in screen pixels: the model at its document's scale.</summary>
        Public ReadOnly Property ScreenPoint As System.Drawing.PointF
            Get
                Dim scale = If(Document Is Nothing, 1, Document.Scale)
                Return New System.Drawing.PointF(CSng(X / scale), CSng(Y / scale))
            End Get
        End Property

        Public Shared Function FromPointF(p As System.Drawing.PointF) As ISHPoint
            Return New ISHPoint(p.X, p.Y)
        End Function

        Public Shared Widening Operator CType(p As ISHPoint) As System.Drawing.PointF
            Return New System.Drawing.PointF(CSng(p.X), CSng(p.Y))
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0};{1};{2}", X, Y, Z)
        End Function

    End Class

End Namespace

Namespace ISH.ISHGeometrics

    ''' <summary>An axis-parallel rectangle of the drawing (y grows upward: Top lies above Bottom).</summary>
    Public Class ISHRectangle

        Public Sub New(x As Double, y As Double, width As Double, height As Double)
            Left = x
            Bottom = y
            Right = x + width
            Top = y + height
        End Sub

        Public Property Left As Double
        Public Property Bottom As Double
        Public Property Right As Double
        Public Property Top As Double

        ''' <summary>The corners as a polygon.</summary>
        Public Function ToPointArray() As ISHPoint()
            Return {New ISHPoint(Left, Bottom), New ISHPoint(Right, Bottom), New ISHPoint(Right, Top), New ISHPoint(Left, Top)}
        End Function

    End Class

End Namespace

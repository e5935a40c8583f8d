' Stand-in for the host's geometry types (ISH.ISHGeometrics): a point in drawing coordinates.
Namespace ISH.ISHGeometrics

    Public Class ISHPoint

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, Optional z As Double = 0)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property Rotation As Double

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0};{1};{2}", X, Y, Z)
        End Function

    End Class

End Namespace

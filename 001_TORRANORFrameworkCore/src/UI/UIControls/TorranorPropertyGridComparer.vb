Namespace UI.UIControls

    ''' <summary>
    ''' Orders the rows of a property grid by their display text, ignoring case.
    ''' </summary>
    Public Class TorranorPropertyGridComparer
        Implements IComparer

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Return String.Compare(If(x Is Nothing, String.Empty, x.ToString()), If(y Is Nothing, String.Empty, y.ToString()), StringComparison.CurrentCultureIgnoreCase)
        End Function

    End Class

End Namespace

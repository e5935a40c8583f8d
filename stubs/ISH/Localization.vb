' Stand-in for the host's text store (ISH.Localization.ResourceManager): texts by key; GetResource answers Nothing for an unknown key.
Namespace ISH.Localization

    Public Class ResourceManager

        Public ReadOnly Property Resources As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function GetResource(key As String) As String
            Dim text As String = Nothing
            Resources.TryGetValue(key, text)
            Return text
        End Function

    End Class

End Namespace

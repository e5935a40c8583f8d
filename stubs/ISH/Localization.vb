' Stand-in for the host's text store (ISH.Localization): texts by key (loaded by ISH.BLL.Localization.ISHResourceManager);
' GetResource answers Nothing for an unknown key and fills {0}, {1} ... with the given values.
Namespace ISH.Localization

    Public Class ResourceManager

        Public ReadOnly Property Resources As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function GetResource(key As String, ParamArray args As Object()) As String
            Dim text As String = Nothing
            If Not Resources.TryGetValue(key, text) Then Return Nothing
            Return If(args Is Nothing OrElse args.Length = 0, text, String.Format(text, args))
        End Function

    End Class

    ''' <summary>The host's texts: the one store that ISHResourceManager.SR loads.</summary>
    Public Class SR

        Public Shared ReadOnly Property Manager As New ResourceManager

        Public Shared Function GetResource(key As String, ParamArray args As Object()) As String
            Return Manager.GetResource(key, args)
        End Function

    End Class

End Namespace

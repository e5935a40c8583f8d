' Stand-in for a host member that the framework core (001) calls and that the host stand-in does
' not hold yet: the language switch of the localisation.
Namespace ISH.BLL.Localization

    Partial Public Class ISHResourceManager

        ''' <summary>The language the host's texts are in.</summary>
        Public Shared Property Language As String

        ''' <summary>Switches to the language; the host then loads that language's texts into SR.</summary>
        Public Shared Sub Initialize(ds As ISH.XMLStructure.ISHDataSource, language As String, owner As Object)
            ISHResourceManager.Language = language
        End Sub
    End Class

End Namespace

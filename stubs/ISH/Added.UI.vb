' Stand-in for the host's project (ISH.XMLStructure.XMLProject): the open project and its data
' sources, as far as the host's UI stand-ins use them.
Namespace ISH.XMLStructure

    Public Class XMLProject

        ''' <summary>The project that the host has open.</summary>
        Public Shared Property ActiveProject As XMLProject

        Public ReadOnly Property DataSources As New List(Of ISHDataSource)

        ''' <summary>The first data source of the project.</summary>
        Public ReadOnly Property DefaultDataSource As ISHDataSource
            Get
                Return DataSources.FirstOrDefault()
            End Get
        End Property
    End Class

End Namespace

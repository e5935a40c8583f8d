' Stand-in for the host's project (ISH.XMLStructure.XMLProject): the open project and its named data sources.
Namespace ISH.XMLStructure

    Public Class XMLProject

        ''' <summary>The project the host has open.</summary>
        Public Shared Property ActiveProject As XMLProject

        ''' <summary>Opens a project with the given data sources and makes it the active one; the first is the default.</summary>
        Public Shared Function Open(ParamArray dataSources As ISHDataSource()) As XMLProject
            ActiveProject = New XMLProject
            ActiveProject.DataSources.AddRange(dataSources)
            Return ActiveProject
        End Function

        Public ReadOnly Property DataSources As New List(Of ISHDataSource)

        Public ReadOnly Property DefaultDataSource As ISHDataSource
            Get
                Return DataSources.FirstOrDefault
            End Get
        End Property

        ''' <summary>The data source of that name, or Nothing.</summary>
        Public Function GetDataSource(name As String) As ISHDataSource
            Return DataSources.FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace

Imports System.IO
Imports System.Reflection
Imports ISH.XMLStructure

''' <summary>The database of a test: a new in-memory data source with every shipped schema script run on it.</summary>
Public Module TestData

    Private ReadOnly ScriptAssemblies As String() = {"ISH", "Markup.Core", "TORRANOR.Framework.Core", "TORRANOR.Module.ITDoc", "TORRANOR.Module.WI",
                                                     "TORRANOR.Module.Bestattung", "TORRANOR.Module.Common", "TORRANOR.Module.Fuhrpark", "GarlaRen"}

    Public Function Open(Optional dataSourceName As String = "TestData") As ISHDataSource
        Dim ds As New ISHDataSource(dataSourceName, ":memory:")
        For Each asm In ScriptAssemblies.Select(Function(name) Assembly.Load(name))
            For Each resource In asm.GetManifestResourceNames.Where(Function(n) n.StartsWith("Schema.") AndAlso n.EndsWith(".sql")).OrderBy(Function(n) n)
                Using reader As New StreamReader(asm.GetManifestResourceStream(resource))
                    ds.ExcecuteNonQuery(reader.ReadToEnd)
                End Using
            Next
        Next
        Return ds
    End Function

End Module

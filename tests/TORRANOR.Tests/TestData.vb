Imports System.IO
Imports System.Reflection
Imports ISH.XMLStructure

''' <summary>The database of a test: a new in-memory data source with every shipped schema script run on it.</summary>
Public Module TestData

    Private ReadOnly ScriptAssemblies As String() = {"ISH", "Markup.Core", "TORRANOR.Framework.Core", "TORRANOR.Module.ITDoc", "TORRANOR.Module.WI",
                                                     "TORRANOR.Module.Bestattung", "TORRANOR.Module.Common", "TORRANOR.Module.Fuhrpark", "GarlaRen"}

    ''' <summary>The scripts, read once: tests run in parallel, and Mono loads assemblies unreliably from several threads at once.</summary>
    Private ReadOnly Scripts As New Lazy(Of List(Of String))(Function() ReadScripts("Schema."))
    Private ReadOnly StartData As New Lazy(Of List(Of String))(Function() ReadScripts("Data."))

    ''' <param name="withStartData">Runs the shipped start data after the schemas too, as the start program does on a new database.</param>
    Public Function Open(Optional dataSourceName As String = "TestData", Optional withStartData As Boolean = False) As ISHDataSource
        Dim ds As New ISHDataSource(dataSourceName, ":memory:")
        For Each script In Scripts.Value.Concat(If(withStartData, StartData.Value, New List(Of String)))
            ds.ExcecuteNonQuery(script)
        Next
        Return ds
    End Function

    Private Function ReadScripts(prefix As String) As List(Of String)
        Dim result As New List(Of String)
        For Each asm In ScriptAssemblies.Select(Function(name) Assembly.Load(name))
            For Each resource In asm.GetManifestResourceNames.Where(Function(n) n.StartsWith(prefix) AndAlso n.EndsWith(".sql")).OrderBy(Function(n) n)
                Using reader As New StreamReader(asm.GetManifestResourceStream(resource))
                    result.Add(reader.ReadToEnd)
                End Using
            Next
        Next
        Return result
    End Function

End Module

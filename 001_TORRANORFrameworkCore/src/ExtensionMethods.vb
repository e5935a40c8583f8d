Public Module ExtensionMethods

    ''' <summary>
    ''' Uses the Guid constructor, which throws FormatException on malformed text and
    ''' ArgumentNullException on Nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToGuid(ByVal value As String) As System.Guid
        Return New System.Guid(value)
    End Function

    ''' <summary>
    ''' Each item followed by all items below it, depth first; the selector gives an item's
    ''' children, or Nothing for none.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function IterH(Of T)(items As IEnumerable(Of T), children As Func(Of T, IEnumerable(Of T))) As IEnumerable(Of T)
        Dim result As New List(Of T)
        For Each item In items
            result.Add(item)
            Dim below = children(item)
            If below IsNot Nothing Then result.AddRange(below.IterH(children))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The entries with a value, as "key: value" joined by ", ".
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToStringWithoutEmptyValues(values As Dictionary(Of String, String)) As String
        Return String.Join(", ", values.Where(Function(pair) Not String.IsNullOrEmpty(pair.Value)).Select(Function(pair) pair.Key & ": " & pair.Value))
    End Function

End Module

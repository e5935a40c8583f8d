Module ExtensionMethods

    ''' <summary>
    ''' Uses the Guid constructor, which throws FormatException on malformed text and
    ''' ArgumentNullException on Nothing.
    ''' </summary>
    Public Function ToGuid(ByVal value As String) As System.Guid
        Return New System.Guid(value)
    End Function

End Module

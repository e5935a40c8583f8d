' Stand-in for the host's business library (ISH.BLL): the dictionary extension of WI's area-version
' filters (the company converters stand in Business/FMOrders.vb).
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Module DictionaryExtensions

        ''' <summary>Adds the entry unless the key is there already; True when it was added.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function TryAdd(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
            If dictionary.ContainsKey(key) Then Return False
            dictionary.Add(key, value)
            Return True
        End Function

    End Module

End Namespace

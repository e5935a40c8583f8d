' Stand-in for the host's business library (ISH.BLL): the property list of WI's area versions, the dictionary extension
' of their filters and the text source WI's dialogs read (the company converters stand in Business/FMOrders.vb).
Imports ISH.XMLStructure

Namespace ISH.BLL

    Partial Public Class FMLiegenschaftsLayer

        ''' <summary>
        ''' The properties of the register (LIEGID, WIRTSCHAFTSKOERPER) by id; the host narrows them to the user's rights,
        ''' which this stand-in does not keep.
        ''' </summary>
        Public Shared Function SelectLiegList(ds As ISHDataSource, valid As Boolean, security As Secure.Interface.ISecurityProvider) As DataTable
            Return ds.RunQuery("SELECT LIEGID, WIRTSCHAFTSKOERPER FROM T_LIEGENSCHAFT ORDER BY LIEGID")
        End Function

    End Class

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

Namespace ISH.Localization

    ''' <summary>The host's texts by key, as WI's dialogs read them through ISHResourceManager.SR.</summary>
    Public MustInherit Class ResourceManager

        Public Function GetResource(key As String) As String
            Return Text(key)
        End Function

        Protected MustOverride Function Text(key As String) As String

    End Class

End Namespace

Namespace ISH.BLL.Localization

    Partial Public Class ISHResourceManager
        Inherits ISH.Localization.ResourceManager

        Protected Overrides Function Text(key As String) As String
            Return GetResource(key)
        End Function

    End Class

End Namespace

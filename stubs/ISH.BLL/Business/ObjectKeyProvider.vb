' Stand-in for the host's key provider (ISH.BLL.Common.ObjectKeyProvider): the area ids (RKV ids) of the objects selected
' in the current drawing, as SQL IN lists or arrays. A floor's id is the first 14 characters of a room's id.
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure.XMLDocument

Namespace ISH.BLL.Common

    Public Class ObjectKeyProvider

        ''' <summary>The selected objects' area ids on the given layer ("*": every layer), as "'a','b'".</summary>
        Public Shared Function GetRKVIds_FromCurrentSel_SQLIn(layerName As String) As String
            Return SqlIn(SelectedRKVIds(layerName))
        End Function

        Public Shared Function GetFloorIds_FromROOMs_Arr() As String()
            Return SelectedRKVIds("*").Where(Function(id) id.Length >= 14).Select(Function(id) id.Substring(0, 14)).Distinct.ToArray
        End Function

        Public Shared Function GetFloorIds_FromROOMs_SQLIn() As String
            Return SqlIn(GetFloorIds_FromROOMs_Arr())
        End Function

        Private Shared Function SelectedRKVIds(layerName As String) As IEnumerable(Of String)
            Dim selected = XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects
            If selected Is Nothing Then Return Enumerable.Empty(Of String)
            Return selected.Cast(Of ISHGBase).Where(Function(g) Not String.IsNullOrEmpty(g.RKVId) AndAlso (layerName = "*" OrElse String.Equals(g.LayerName, layerName, StringComparison.OrdinalIgnoreCase))) _
                           .Select(Function(g) g.RKVId).Distinct.ToList
        End Function

        Private Shared Function SqlIn(ids As IEnumerable(Of String)) As String
            Return String.Join(",", ids.Select(Function(id) "'" & id.Replace("'", "''") & "'"))
        End Function

    End Class

End Namespace

Namespace ISH.BLL.Localization

    ''' <summary>The host's texts by key (ISHResourceManager.SR), loaded from the host table T_FM_RESOURCES; GetResource answers Nothing for an unknown key.</summary>
    Public Class ISHResourceManager

        Public Shared ReadOnly Property SR As ISH.Localization.ResourceManager = ISH.Localization.SR.Manager

        ''' <summary>Loads the texts of a language, over those of the fallback language when one is given.</summary>
        Public Shared Sub Initialize(ds As XMLStructure.ISHDataSource, language As String, fallbackLanguage As String)
            SR.Resources.Clear()
            For Each culture In {fallbackLanguage, language}.Where(Function(c) Not String.IsNullOrEmpty(c))
                For Each row As DataRow In ds.RunQuery("SELECT RESKEY, RESVALUE FROM T_FM_RESOURCES WHERE CULTURE=@culture", ds.GetNewParameter("@culture", culture)).Rows
                    SR.Resources(row("RESKEY").ToString) = row("RESVALUE").ToString
                Next
            Next
        End Sub

    End Class

End Namespace

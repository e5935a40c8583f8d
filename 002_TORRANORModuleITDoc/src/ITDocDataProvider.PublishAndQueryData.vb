Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument

Partial Public Class ITDocDataProvider

    ''' <summary>Nothing is published per document: SupportsPublishDataByDoc is False.</summary>
    Public Function PublishData(Doc As XMLDoc) As Integer Implements IElementsDataProvider.PublishData
        Return 0
    End Function

    ''' <summary>Nothing is published per data list: SupportsPublishDataByData is False.</summary>
    Public Function PublishData(data As IList) As Integer Implements IElementsDataProvider.PublishData
        Return 0
    End Function

    Public Function QueryData(Doc As XMLDoc) As Object Implements IElementsDataProvider.QueryData
        Return 0
    End Function

End Class

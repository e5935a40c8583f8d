' Reads lookup values for one category and computes the next free lookup id. Lookup ids are
' derived from the current maximum in the table.
Imports ISH.XMLStructure
Imports System.Data.Common

Public Class DataLookup
    Inherits Data

    Public Shared Function SelectLookupValues(ByVal ds As ISHDataSource, ByVal berId As String, ByVal appSpaceId As Guid?) As DataTable

        ' Rows with a null APPSPACE_UID are shared by every app space, so they are returned
        ' alongside the rows for the given app space.
        Dim sql As String = "SELECT * FROM @schema.LOOKUP_VALUES WHERE LOOKUP_BERID=@berid and (APPSPACE_UID=@appid OR APPSPACE_UID is Null) ORDER BY VALUE"

        ' With no app space, DBNull is bound, and APPSPACE_UID=NULL never matches, so only the
        ' shared rows come back.
        Return ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@berid", berId), ds.GetNewParameter("@appid", If(appSpaceId.HasValue, CObj(appSpaceId), DBNull.Value))})

    End Function

    Public Shared Function GetNextLookupId(ByVal ds As ISHDataSource, ByVal Table As String, ByVal Field As String) As Integer

        Dim id As Object = ds.GetValue(Data.PrepareSql("SELECT Max(LOOKUPID) FROM @schema.LOOKUP_VALUES"))

        ' An empty table yields 1; a current maximum of 41 yields 42.
        If IsDBNull(id) OrElse id Is Nothing Then
            id = 1
        Else
            id = id + 1
        End If

        Return CInt(id)

    End Function

End Class

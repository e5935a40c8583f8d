' Reads the rows of the SCRIPTS table whose Enabled column is non-zero.
Imports ISH.XMLStructure

Public Class DataScripts
    Inherits Data

    Public Shared Function SelectScripts(ByVal ds As ISHDataSource) As DataTable
        Return ds.RunQuery(PrepareSql("SELECT * FROM @schema.SCRIPTS WHERE Enabled <> 0"))
    End Function

End Class

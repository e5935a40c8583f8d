' Stand-in for members of the host's business layers that only the IT documentation (002) calls: companies with
' their contact, cost-centre ids and personnel numbers for checking an import, the column names of a report data
' set, and the Word report helper. Look-ups run on the host tables of stubs/ISH/Schema/ISH.sql; the
' Word renderer itself is not rebuilt.
Imports ISH.XMLStructure

Namespace ISH.BLL

    Partial Public Class FMFirmen

        ''' <summary>The companies of that name and trade with the named contact: FirmaID and AnsprechID (NULL without contact).</summary>
        Public Shared Function GetFirma(ds As ISHDataSource, firma As String, gewerk As String, ansprechperson As String) As DataTable
            Return ds.RunQuery("SELECT f.AUTOID AS FirmaID, a.AUTOID AS AnsprechID FROM T_FIRMENVERWALTUNG f " &
                               "LEFT JOIN T_FIRMENVERWALTUNG_ANSPRECHPARTNER a ON a.FIRMENID = f.AUTOID AND a.ANSPRECHPERSON = @ansprech " &
                               "WHERE f.FIRMA = @firma AND (@gewerk = '' OR f.GEWERK = @gewerk)",
                               ds.GetNewParameter("@firma", firma), ds.GetNewParameter("@gewerk", If(gewerk, "")), ds.GetNewParameter("@ansprech", ansprechperson))
        End Function

    End Class

    Partial Public Class FMKostenLayer

        Public Shared Function GetKostenIDs(ds As ISHDataSource) As List(Of String)
            Return ds.RunQuery("SELECT ID FROM T_KOSTEN").Rows.Cast(Of DataRow).Select(Function(r) r("ID").ToString).ToList
        End Function

    End Class

    Partial Public Class FMPerson

        Public Shared Function GetPNRs(ds As ISHDataSource) As List(Of String)
            Return ds.RunQuery("SELECT PNR FROM T_FMS_PERSON").Rows.Cast(Of DataRow).Select(Function(r) r("PNR").ToString).ToList
        End Function

    End Class

    Public Class UniversHelper

        ''' <summary>Removes the named columns from the named table, or from every table when no table is named.</summary>
        Public Shared Sub RemoveTabColumnsFromTable(data As DataSet, tableName As String, columnNames As String())
            If columnNames Is Nothing Then Return
            For Each table In data.Tables.Cast(Of DataTable).Where(Function(t) tableName Is Nothing OrElse t.TableName = tableName)
                For Each name In columnNames.Where(Function(n) table.Columns.Contains(n))
                    table.Columns.Remove(name)
                Next
            Next
        End Sub

    End Class

End Namespace

Namespace ISH.BLL.Report

    Public Class Word

        ''' <summary>Writes the report document from its template; the stand-in has no Word renderer and copies the template.</summary>
        Public Shared Sub NewWordFromTemplate(ds As ISHDataSource, templatePath As String, outputPath As String, data As DataTable)
            IO.File.Copy(templatePath, outputPath, True)
        End Sub

        ''' <summary>The display names of a report data set's columns; the stand-in keeps none, so columns keep their captions.</summary>
        Public Shared Function GetColumnDisplayNames(ds As ISHDataSource, reportId As Integer, dataSetName As String) As Dictionary(Of String, String)
            Return New Dictionary(Of String, String)
        End Function

    End Class

End Namespace

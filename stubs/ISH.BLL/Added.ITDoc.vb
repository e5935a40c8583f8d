' Stand-in for members of the host's business layers that the IT documentation (002) calls: companies with
' their contact, cost-centre ids and personnel numbers for checking an import, the column names of a report data
' set, and the Word and Excel report helpers. Look-ups run on the host tables of stubs/ISH/Schema/ISH.sql; Excel
' reports are written as SpreadsheetML workbooks; the Word renderer itself is not rebuilt.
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

    ''' <summary>An Excel report: its name and the file it is written to; the stand-in writes no template.</summary>
    Partial Public Class ExcelReportConfig

        Public Sub New(reportName As String, Optional templatePath As String = Nothing)
            Me.ReportName = reportName
            OutPutPath = IO.Path.Combine(IO.Path.GetTempPath, reportName & ".xml")
        End Sub

        Public ReadOnly Property ReportName As String
        Public Property OutPutPath As String

    End Class

    ''' <summary>Excel reports: a data set is written as a SpreadsheetML workbook, one worksheet a table.</summary>
    Public Class Excel

        ''' <summary>The worksheet names of an .xlsx template.</summary>
        Public Shared Function GetWorksheetNames(path As String) As List(Of String)
            Using package = IO.Packaging.Package.Open(path, IO.FileMode.Open, IO.FileAccess.Read)
                Dim workbook = XDocument.Load(package.GetPart(New Uri("/xl/workbook.xml", UriKind.Relative)).GetStream)
                Return workbook.Descendants.Where(Function(e) e.Name.LocalName = "sheet").Select(Function(e) e.Attribute("name").Value).ToList
            End Using
        End Function

        ''' <param name="useCaptions">True: the columns' captions head the columns, else their names.</param>
        Public Shared Sub WriteExcel(ds As ISHDataSource, data As DataSet, config As ExcelReportConfig, useCaptions As Boolean)
            Dim ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim cell = Function(value As Object) New XElement(ss + "Cell", New XElement(ss + "Data", New XAttribute(ss + "Type", "String"), value.ToString))
            Dim sheets = data.Tables.Cast(Of DataTable).Select(Function(t) New XElement(ss + "Worksheet", New XAttribute(ss + "Name", t.TableName),
                New XElement(ss + "Table", If(config.WriteHeaders, New XElement(ss + "Row", t.Columns.Cast(Of DataColumn).Select(Function(c) cell(If(useCaptions, c.Caption, c.ColumnName)))), Nothing),
                                           t.Rows.Cast(Of DataRow).Select(Function(r) New XElement(ss + "Row", r.ItemArray.Select(cell))))))
            Call New XDocument(New XProcessingInstruction("mso-application", "progid=""Excel.Sheet"""), New XElement(ss + "Workbook", sheets)).Save(config.OutPutPath)
        End Sub

    End Class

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

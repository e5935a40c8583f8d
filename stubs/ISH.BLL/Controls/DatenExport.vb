' Stand-in for the host's data export ISH.BLL.DatenExport.ExcelExport: writes a DataTable, every
' column under its own name, into an Excel file that the user chooses, and opens it (through the
' Excel writer of Auftrag.Core).
Namespace ISH.BLL.DatenExport

    Public Class ExcelExport

        Private ReadOnly m_Data As DataTable

        Public Sub New(data As DataTable)
            m_Data = data
        End Sub

        Public Sub ExportData()
            Dim headers = m_Data.Columns.Cast(Of DataColumn)().ToDictionary(Function(c) c.ColumnName, Function(c) c.ColumnName)
            Auftrag.Core.ExcelExporter.ExportToExcel(m_Data, headers, Nothing, True)
        End Sub
    End Class

End Namespace

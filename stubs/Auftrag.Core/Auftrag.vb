' Stand-in for the host's order library Auftrag.Core: the order view Main (a plain WPF user
' control that takes the caller's view model) and ExcelExporter, which writes a DataTable into an
' Excel file with EPPlus.
Imports System.IO
Imports OfficeOpenXml

Namespace Auftrag.Core

    Public Class Main
        Inherits UserControl
    End Class

    Public Class ExcelExporter

        ''' <summary>
        ''' Writes the columns named in columnHeaders (column name to header text, in that order)
        ''' of every row into a new worksheet. Without a file name the user chooses one; openFile
        ''' opens the written file. Returns the file written, or Nothing when the user cancels.
        ''' </summary>
        Public Shared Function ExportToExcel(data As DataTable, columnHeaders As Dictionary(Of String, String), fileName As String, openFile As Boolean) As String
            If String.IsNullOrEmpty(fileName) Then
                Using dlg As New System.Windows.Forms.SaveFileDialog() With {.Filter = "Excel (*.xlsx)|*.xlsx", .DefaultExt = "xlsx"}
                    If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return Nothing
                    fileName = dlg.FileName
                End Using
            End If
            Using package As New ExcelPackage()
                Dim sheet = package.Workbook.Worksheets.Add(If(String.IsNullOrEmpty(data.TableName), "Export", data.TableName))
                Dim columns = columnHeaders.Keys.Where(Function(c) data.Columns.Contains(c)).ToList()
                For c = 0 To columns.Count - 1
                    sheet.Cells(1, c + 1).Value = columnHeaders(columns(c))
                    For r = 0 To data.Rows.Count - 1
                        Dim value = data.Rows(r)(columns(c))
                        sheet.Cells(r + 2, c + 1).Value = If(IsDBNull(value), Nothing, value)
                    Next
                Next
                package.SaveAs(New FileInfo(fileName))
            End Using
            If openFile Then Process.Start(fileName)
            Return fileName
        End Function
    End Class

End Namespace

' Stand-in for Spire.DataExport: the text export of a data table. It writes the table as a
' CSV file: a header line with the column names, then one line a row, the values formatted by
' their type with the formats and culture of DataFormats, fields apart by the culture's list
' separator and quoted where they hold it, a quote or a line break.
Imports System.Globalization
Imports System.IO
Imports Spire.DataExport.Common

Namespace Spire.DataExport.Common

    Public Enum ActionType
        None
    End Enum

    Public Enum ExportSource
        DataTable
    End Enum

    ''' <summary>
    ''' How values are written: the culture by name, the formats by value type, and the text for
    ''' a null value.
    ''' </summary>
    Public Class DataFormats
        Public Property CultureName As String = String.Empty
        Public Property Currency As String = String.Empty
        Public Property DateTime As String = String.Empty
        Public Property Float As String = String.Empty
        Public Property [Integer] As String = String.Empty
        Public Property Time As String = String.Empty
        Public Property NullString As String = String.Empty
    End Class

End Namespace

Namespace Spire.DataExport.TXT

    Public Enum TextExportType
        CSV
    End Enum

    Public Class TXTExport

        Public Property ActionAfterExport As ActionType = ActionType.None
        Public Property ExportType As TextExportType = TextExportType.CSV
        Public Property DataSource As ExportSource = ExportSource.DataTable
        Public Property DataTable As DataTable
        Public Property FileName As String
        Public ReadOnly Property DataFormats As New DataFormats

        Public Sub SaveToFile(ByVal fileName As String)
            Dim culture = If(DataFormats.CultureName = String.Empty, CultureInfo.CurrentCulture, New CultureInfo(DataFormats.CultureName))
            Dim separator = culture.TextInfo.ListSeparator
            Using writer As New StreamWriter(fileName, False, Text.Encoding.Default)
                writer.WriteLine(String.Join(separator, From c As DataColumn In DataTable.Columns Select Quote(c.ColumnName, separator)))
                For Each row As DataRow In DataTable.Rows
                    writer.WriteLine(String.Join(separator, From c As DataColumn In DataTable.Columns Select Quote(Format(row(c), culture), separator)))
                Next
            End Using
        End Sub

        Private Function Format(ByVal value As Object, ByVal culture As CultureInfo) As String
            Select Case True
                Case IsDBNull(value) OrElse value Is Nothing
                    Return DataFormats.NullString
                Case TypeOf value Is Date
                    Return CDate(value).ToString(DataFormats.DateTime, culture)
                Case TypeOf value Is TimeSpan
                    Return Date.MinValue.Add(CType(value, TimeSpan)).ToString(DataFormats.Time, culture)
                Case TypeOf value Is Decimal
                    Return CDec(value).ToString(DataFormats.Currency, culture)
                Case TypeOf value Is Double OrElse TypeOf value Is Single
                    Return CDbl(value).ToString(DataFormats.Float, culture)
                Case TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse TypeOf value Is Byte
                    Return CLng(value).ToString(DataFormats.Integer, culture)
                Case Else
                    Return Convert.ToString(value, culture)
            End Select
        End Function

        Private Shared Function Quote(ByVal field As String, ByVal separator As String) As String
            If field.Contains(separator) OrElse field.Contains("""") OrElse field.Contains(vbCr) OrElse field.Contains(vbLf) Then
                Return """" & field.Replace("""", """""") & """"
            End If
            Return field
        End Function

    End Class

End Namespace

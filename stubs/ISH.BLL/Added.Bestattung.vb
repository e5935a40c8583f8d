' Stand-in for members of the host's business layers that only the cemetery module (004) calls: the details of a
' cemetery person (OT_BEST_PERSONS), and a text column of a WinForms grid bound to a field of its data source.
Imports System.Windows.Forms
Imports ISH.XMLStructure

Namespace ISH.BLL

    Partial Public Class FMPerson

        ''' <summary>Writes the person row's columns that OT_BEST_PERSONS holds: an UPDATE of its UID, or an INSERT when there is none.</summary>
        Private Shared Sub SaveBestattungPersonDetails(ds As ISHDataSource, person As DataRow)
            Dim columns = ds.RunQuery("SELECT name FROM [ISH_TORRANOR].pragma_table_info('OT_BEST_PERSONS')").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).Where(Function(c) person.Table.Columns.Contains(c) AndAlso c <> "ID" AndAlso c <> "UID")
            SavePersonRow(ds, "ISH_TORRANOR.OT_BEST_PERSONS", "UID", person, columns.ToArray)
        End Sub

    End Class

    Partial Public Class FMCommon

        ''' <summary>Adds a text column bound to a field of the grid's data source.</summary>
        Public Shared Sub AddTextboxColumnToDG(dg As DataGridView, name As String, dataPropertyName As String, headerText As String, minimumWidth As Integer, width As Integer, autoSizeMode As DataGridViewAutoSizeColumnsMode, [readOnly] As Boolean, visible As Boolean, format As String, alignment As DataGridViewContentAlignment, cellStyle As DataGridViewCellStyle)
            Dim column As New DataGridViewTextBoxColumn With {.Name = name, .DataPropertyName = dataPropertyName, .HeaderText = headerText, .MinimumWidth = minimumWidth, .Width = width, .ReadOnly = [readOnly], .Visible = visible}
            If cellStyle IsNot Nothing Then column.DefaultCellStyle = cellStyle
            column.DefaultCellStyle.Format = format
            column.DefaultCellStyle.Alignment = alignment
            If autoSizeMode <> DataGridViewAutoSizeColumnsMode.None Then column.AutoSizeMode = CType(autoSizeMode, DataGridViewAutoSizeColumnMode)
            dg.AutoGenerateColumns = False
            dg.Columns.Add(column)
        End Sub

    End Class

End Namespace

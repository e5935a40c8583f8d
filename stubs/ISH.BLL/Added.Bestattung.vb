' Stand-in for a member of the host's business layers that only the cemetery module (004) calls: a text column of a
' WinForms grid bound to a field of its data source.
Imports System.Windows.Forms

Namespace ISH.BLL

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

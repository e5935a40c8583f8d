' Stand-in for members of the host's business layers that only the cemetery module (004) calls: its persons in the
' host tables (OT_BEST_PERSONS, T_FMS_PERSON_BESTATTUNG, T_FMS_PERSON), their next number, the list of properties and
' a text column of a WinForms grid. Look-ups run on the tables of the schema scripts.
Imports System.Windows.Forms
Imports ISH.XMLStructure

Namespace ISH.BLL

    Partial Public Class FMPerson

        ''' <summary>The next personnel number of a prefix: the prefix and six digits, one above the highest stored ("b000001" ...).</summary>
        Public Shared Function GetBestattungNextPNR(ds As ISHDataSource, prefix As String) As String
            Dim highest = ds.GetValue("SELECT MAX(CAST(SUBSTR(PNR, LENGTH(@prefix) + 1) AS INTEGER)) FROM T_FMS_PERSON_BESTATTUNG WHERE PNR LIKE @prefix || '%'", ds.GetNewParameter("@prefix", prefix))
            Return prefix & (If(FMCommon.IsSomething(highest), CInt(highest), 0) + 1).ToString("000000")
        End Function

        ''' <summary>Writes the columns of a person row that OT_BEST_PERSONS holds: an UPDATE by UID, or an INSERT when there is none.</summary>
        Public Shared Sub SaveBestattungPerson(ds As ISHDataSource, person As DataRow)
            Dim columns = ds.RunQuery("SELECT name FROM [ISH_TORRANOR].pragma_table_info('OT_BEST_PERSONS')").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).Where(Function(c) person.Table.Columns.Contains(c) AndAlso c <> "ID").ToList
            Dim params = columns.Select(Function(c) ds.GetNewParameter("@" & c, person(c))).ToArray
            Dim exists = ds.GetValue("SELECT COUNT(*) FROM ISH_TORRANOR.OT_BEST_PERSONS WHERE UID=@UID", params)
            If CInt(exists) > 0 Then
                ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.OT_BEST_PERSONS SET " & String.Join(",", columns.Select(Function(c) "[" & c & "]=@" & c)) & " WHERE UID=@UID", params)
            Else
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_BEST_PERSONS ([" & String.Join("],[", columns) & "]) VALUES (@" & String.Join(",@", columns) & ")", params)
            End If
        End Sub

        ''' <summary>Writes the person's number and names into the host's list of cemetery persons.</summary>
        Public Shared Sub SaveBestattungFMSPerson(ds As ISHDataSource, person As DataRow)
            DeleteBestattungFMSPerson(ds, person("PNR").ToString)
            ds.ExcecuteNonQuery("INSERT INTO T_FMS_PERSON_BESTATTUNG (PNR, FNAM, VNAM) VALUES (@pnr, @fnam, @vnam)", ds.GetNewParameter("@pnr", person("PNR")), ds.GetNewParameter("@fnam", person("FNAM")), ds.GetNewParameter("@vnam", person("VNAM")))
        End Sub

        Public Shared Sub DeletePerson(ds As ISHDataSource, pnr As String)
            ds.ExcecuteNonQuery("DELETE FROM ISH_TORRANOR.OT_BEST_PERSONS WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
            ds.ExcecuteNonQuery("DELETE FROM T_FMS_PERSON WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
        End Sub

        Public Shared Sub DeleteBestattungFMSPerson(ds As ISHDataSource, pnr As String)
            ds.ExcecuteNonQuery("DELETE FROM T_FMS_PERSON_BESTATTUNG WHERE PNR=@pnr", ds.GetNewParameter("@pnr", pnr))
        End Sub

    End Class

    Partial Public Class FMLiegenschaftsLayer

        ''' <summary>All properties, ordered by the named column.</summary>
        Public Shared Function GetAlleLiegenschaften(ds As ISHDataSource, orderBy As String) As DataTable
            Return ds.RunQuery("SELECT * FROM T_LIEGENSCHAFT ORDER BY [" & orderBy & "]")
        End Function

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

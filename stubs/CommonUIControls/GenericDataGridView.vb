' Stand-in for the host's table editor ISH.RKVView.CommonUIControls.GenericDataGridView: a window
' with a grid over a database table (or a given DataTable). An editable table is saved back row
' by row through the key columns, after the caller's PreSaveAction.
Imports System.Data.Common
Imports System.Windows.Forms
Imports ISH.XMLStructure

Namespace ISH.RKVView.CommonUIControls

    Public Class GenericDataGridView
        Inherits Form

        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_TableName As String
        Private ReadOnly m_KeyColumns As String()
        Private ReadOnly m_Data As DataTable
        Private ReadOnly lblHeader As New Label() With {.Dock = DockStyle.Top, .AutoSize = True}
        Private ReadOnly mnuStrip As New MenuStrip() With {.Dock = DockStyle.Top}
        Private ReadOnly cmnuGrid As New ContextMenuStrip()

        ''' <summary>Shows the rows of a table or view, read only.</summary>
        Public Sub New(ds As ISHDataSource, tableName As String)
            Me.New(ds, tableName, True, New String() {}, "*")
        End Sub

        ''' <summary>Shows the given columns (comma separated, or *) of a table; editable unless gridReadOnly.</summary>
        Public Sub New(ds As ISHDataSource, tableName As String, gridReadOnly As Boolean, keyColumns As String(), columns As String)
            Me.New(ds, ds.RunQuery("SELECT " & columns & " FROM " & tableName), gridReadOnly)
            m_TableName = tableName
            m_KeyColumns = keyColumns
            If Not gridReadOnly Then
                Dim mnuSave As New ToolStripMenuItem("Speichern")
                AddHandler mnuSave.Click, Sub() Save()
                mnuStrip.Items.Insert(0, mnuSave)
            End If
        End Sub

        ''' <summary>Shows the given data, read only.</summary>
        Public Sub New(ds As ISHDataSource, data As DataTable)
            Me.New(ds, data, True)
        End Sub

        Private Sub New(ds As ISHDataSource, data As DataTable, gridReadOnly As Boolean)
            m_ds = ds
            m_Data = data
            Datagrid = New DataGridView() With {.Dock = DockStyle.Fill, .DataSource = data, .ReadOnly = gridReadOnly,
                                                .AllowUserToAddRows = Not gridReadOnly, .AllowUserToDeleteRows = Not gridReadOnly,
                                                .ContextMenuStrip = cmnuGrid}
            Controls.Add(Datagrid)
            Controls.Add(lblHeader)
            Controls.Add(mnuStrip)
            MainMenuStrip = mnuStrip
        End Sub

        Public ReadOnly Property Datagrid As DataGridView

        Public Property Header As String
            Get
                Return lblHeader.Text
            End Get
            Set(value As String)
                lblHeader.Text = value
            End Set
        End Property

        ''' <summary>Runs before the changes are written; False stops the saving.</summary>
        Public Property PreSaveAction As Func(Of ISHDataSource, DataTable, Boolean)

        Public Sub AddActionToMenuStrip(text As String, action As EventHandler)
            mnuStrip.Items.Add(text, Nothing, action)
        End Sub

        Public Sub AddActionToContextMenu(text As String, action As EventHandler)
            cmnuGrid.Items.Add(text, Nothing, action)
        End Sub

        ''' <summary>Writes the added, changed and deleted rows into the table, found by the key columns.</summary>
        Public Sub Save()
            Datagrid.EndEdit()
            If PreSaveAction IsNot Nothing AndAlso Not PreSaveAction(m_ds, m_Data) Then Return
            For Each row As DataRow In m_Data.Rows
                Select Case row.RowState
                    Case DataRowState.Added
                        Dim cols = m_Data.Columns.Cast(Of DataColumn)().Where(Function(c) Not IsDBNull(row(c))).ToList()
                        m_ds.ExcecuteNonQuery("INSERT INTO " & m_TableName & " (" & String.Join(", ", cols.Select(Function(c) "[" & c.ColumnName & "]")) &
                                              ") VALUES (" & String.Join(", ", cols.Select(Function(c, i) "@p" & i)) & ")",
                                              cols.Select(Function(c, i) m_ds.GetNewParameter("p" & i, row(c))).ToArray())
                    Case DataRowState.Modified
                        Dim cols = m_Data.Columns.Cast(Of DataColumn)().Where(Function(c) Not m_KeyColumns.Contains(c.ColumnName)).ToList()
                        Dim params = cols.Select(Function(c, i) m_ds.GetNewParameter("p" & i, row(c))).Concat(KeyParameters(row, DataRowVersion.Original)).ToArray()
                        m_ds.ExcecuteNonQuery("UPDATE " & m_TableName & " SET " & String.Join(", ", cols.Select(Function(c, i) "[" & c.ColumnName & "] = @p" & i)) &
                                              " WHERE " & KeyCondition(), params)
                    Case DataRowState.Deleted
                        m_ds.ExcecuteNonQuery("DELETE FROM " & m_TableName & " WHERE " & KeyCondition(), KeyParameters(row, DataRowVersion.Original).ToArray())
                End Select
            Next
            m_Data.AcceptChanges()
        End Sub

        Private Function KeyCondition() As String
            Return String.Join(" AND ", m_KeyColumns.Select(Function(k, i) "[" & k & "] = @k" & i))
        End Function

        Private Function KeyParameters(row As DataRow, version As DataRowVersion) As IEnumerable(Of DbParameter)
            Return m_KeyColumns.Select(Function(k, i) m_ds.GetNewParameter("k" & i, row(k, version)))
        End Function
    End Class

End Namespace

' Stand-in for the host's table viewer (ISH.DataVisualizer): a WinForms grid of a data source with a context menu and a
' column tree whose check boxes show or hide the columns; its layout is the list of visible columns.
Imports System.Windows.Forms

Namespace ISH

    Public Class DataVisualizer
        Inherits UserControl

        Private m_DataSource As Object

        Public Sub New()
            MainGrid.Dock = DockStyle.Fill
            MainGrid.ContextMenuStrip = MainGridMenu
            CategoryTree.Dock = DockStyle.Left
            CategoryTree.CheckBoxes = True
            Controls.Add(MainGrid)
            Controls.Add(CategoryTree)
            AddHandler CategoryTree.AfterCheck, Sub(sender, e) If MainGrid.Columns.Contains(e.Node.Name) Then MainGrid.Columns(e.Node.Name).Visible = e.Node.Checked
        End Sub

        Public ReadOnly Property MainGrid As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True}
        Public ReadOnly Property MainGridMenu As New ContextMenuStrip
        Public ReadOnly Property CategoryTree As New TreeView
        ''' <summary>Whether columns without any value are shown.</summary>
        Public Property ShowEmptyColumns As Boolean = True
        ''' <summary>Whether a column that no loaded layout names is shown.</summary>
        Public Property NewColumnVisibility As Boolean = True
        Public ReadOnly Property ChangingSelection As Boolean

        ''' <summary>Shows a table (or view); one tree node per column.</summary>
        Public Property DataSource As Object
            Get
                Return m_DataSource
            End Get
            Set(value As Object)
                m_DataSource = value
                MainGrid.DataSource = value
                CategoryTree.Nodes.Clear()
                Dim table = If(TypeOf value Is DataView, DirectCast(value, DataView).Table, TryCast(value, DataTable))
                If table Is Nothing Then Return
                For Each column As DataColumn In table.Columns
                    Dim visible = ShowEmptyColumns OrElse table.Rows.Cast(Of DataRow).Any(Function(r) Not IsDBNull(r(column)) AndAlso r(column).ToString <> "")
                    CategoryTree.Nodes.Add(New TreeNode(column.ColumnName) With {.Name = column.ColumnName, .Checked = visible})
                Next
            End Set
        End Property

        ''' <summary>The layout: the visible columns, separated by ";".</summary>
        Public Function GetSerializeableDVString() As String
            Return String.Join(";", CategoryTree.Nodes.Cast(Of TreeNode).Where(Function(n) n.Checked).Select(Function(n) n.Name))
        End Function

        Public Sub LoadNewLayoutFromString(layout As String)
            Dim visible = layout.Split(";"c)
            For Each node As TreeNode In CategoryTree.Nodes
                node.Checked = visible.Contains(node.Name) OrElse (NewColumnVisibility AndAlso Not visible.Contains(node.Name) AndAlso layout = "")
            Next
        End Sub

    End Class

End Namespace

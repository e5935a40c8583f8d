' Stand-in for the host's table viewer (ISH.DataVisualizer): a WinForms grid of a data source with a context menu and a
' column tree whose check boxes show or hide the columns; its layout is SerializeableDataVisualizer XML naming each column
' and whether it shows.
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
            ' The grid makes its columns when it is bound, perhaps only once it is placed: each shows as its node says.
            AddHandler MainGrid.ColumnAdded, Sub(sender, e) If CategoryTree.Nodes.ContainsKey(e.Column.Name) Then e.Column.Visible = CategoryTree.Nodes(e.Column.Name).Checked
        End Sub

        Public ReadOnly Property MainGrid As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True}
        Public ReadOnly Property MainGridMenu As New ContextMenuStrip
        Public ReadOnly Property CategoryTree As New TreeView
        ''' <summary>Whether columns without any value are shown.</summary>
        Public Property ShowEmptyColumns As Boolean = True
        ''' <summary>Whether a column that no loaded layout names is shown.</summary>
        Public Property NewColumnVisibility As Boolean = True
        Public ReadOnly Property ChangingSelection As Boolean

        ''' <summary>Shows a table (or view); one tree node per column, unchecked for an empty column unless ShowEmptyColumns.</summary>
        Public Property DataSource As Object
            Get
                Return m_DataSource
            End Get
            Set(value As Object)
                m_DataSource = value
                CategoryTree.Nodes.Clear()
                Dim table = If(TypeOf value Is DataView, DirectCast(value, DataView).Table, TryCast(value, DataTable))
                If table IsNot Nothing Then
                    For Each column As DataColumn In table.Columns
                        Dim visible = ShowEmptyColumns OrElse table.Rows.Cast(Of DataRow).Any(Function(r) Not IsDBNull(r(column)) AndAlso r(column).ToString <> "")
                        CategoryTree.Nodes.Add(New TreeNode(column.ColumnName) With {.Name = column.ColumnName, .Checked = visible})
                    Next
                End If
                MainGrid.DataSource = value
            End Set
        End Property

        ''' <summary>The layout: each column and whether it shows.</summary>
        Public Function GetSerializeableDVString() As String
            Return New XElement("SerializeableDataVisualizer", CategoryTree.Nodes.Cast(Of TreeNode).Select(Function(n) New XElement("Column", New XAttribute("Name", n.Name), New XAttribute("Visible", n.Checked)))).ToString
        End Function

        ''' <summary>Shows the columns as the layout says; a column that it doesn't name shows as NewColumnVisibility says.</summary>
        Public Sub LoadNewLayoutFromString(layout As String)
            Dim columns = XElement.Parse(layout).Elements("Column").ToDictionary(Function(c) c.Attribute("Name").Value, Function(c) CBool(c.Attribute("Visible")))
            For Each node As TreeNode In CategoryTree.Nodes
                node.Checked = If(columns.ContainsKey(node.Name), columns(node.Name), NewColumnVisibility)
            Next
        End Sub

    End Class

End Namespace

' Stand-in for the host's WPF layer ISH.BLL.FMWPFLayer: keeps each user's column layout of a list
' (width and position per column header) in dbo.T_FM_LISTENANSICHT and puts it back on a grid.
Imports System.Globalization
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class FMWPFLayer

        ''' <summary>Stores one value (Width or Index) of a column of the user's list.</summary>
        Public Shared Sub SaveListenansicht(ds As ISHDataSource, viewName As String, listName As String, userId As Integer,
                                            columnHeader As String, propertyName As String, value As Object)
            Dim keys = {ds.GetNewParameter("view", viewName), ds.GetNewParameter("list", listName), ds.GetNewParameter("user", userId),
                        ds.GetNewParameter("header", columnHeader), ds.GetNewParameter("property", propertyName)}
            ds.ExcecuteNonQuery("DELETE FROM dbo.T_FM_LISTENANSICHT WHERE VIEWNAME = @view AND LISTNAME = @list AND USERID = @user AND COLUMNHEADER = @header AND PROPERTY = @property", keys)
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_FM_LISTENANSICHT (VIEWNAME, LISTNAME, USERID, COLUMNHEADER, PROPERTY, VALUE) VALUES (@view, @list, @user, @header, @property, @value)",
                                keys.Concat({ds.GetNewParameter("value", Convert.ToString(value, CultureInfo.InvariantCulture))}).ToArray())
        End Sub

        Public Shared Sub ApplyListenansicht(ds As ISHDataSource, viewName As String, listName As String, userId As Integer, grid As DataGrid)
            For Each setting In Load(ds, viewName, listName, userId)
                Dim column = grid.Columns.FirstOrDefault(Function(c) Convert.ToString(c.Header) = setting.Key)
                If column Is Nothing Then Continue For
                If setting.Value.ContainsKey("Width") Then column.Width = New DataGridLength(setting.Value("Width"))
                If setting.Value.ContainsKey("Index") Then column.DisplayIndex = Math.Min(CInt(setting.Value("Index")), grid.Columns.Count - 1)
            Next
        End Sub

        Public Shared Sub ApplyListenansicht(ds As ISHDataSource, viewName As String, listName As String, userId As Integer, view As GridView)
            For Each setting In Load(ds, viewName, listName, userId)
                Dim column = view.Columns.FirstOrDefault(Function(c) Convert.ToString(c.Header) = setting.Key)
                If column Is Nothing Then Continue For
                If setting.Value.ContainsKey("Width") Then column.Width = setting.Value("Width")
                If setting.Value.ContainsKey("Index") Then view.Columns.Move(view.Columns.IndexOf(column), Math.Min(CInt(setting.Value("Index")), view.Columns.Count - 1))
            Next
        End Sub

        ''' <summary>The stored values by column header and property.</summary>
        Private Shared Function Load(ds As ISHDataSource, viewName As String, listName As String, userId As Integer) As Dictionary(Of String, Dictionary(Of String, Double))
            Dim settings As New Dictionary(Of String, Dictionary(Of String, Double))
            For Each row As DataRow In ds.RunQuery("SELECT COLUMNHEADER, PROPERTY, VALUE FROM dbo.T_FM_LISTENANSICHT WHERE VIEWNAME = @view AND LISTNAME = @list AND USERID = @user",
                                                   ds.GetNewParameter("view", viewName), ds.GetNewParameter("list", listName), ds.GetNewParameter("user", userId)).Rows
                Dim header = row("COLUMNHEADER").ToString()
                If Not settings.ContainsKey(header) Then settings(header) = New Dictionary(Of String, Double)
                settings(header)(row("PROPERTY").ToString()) = Double.Parse(row("VALUE").ToString(), CultureInfo.InvariantCulture)
            Next
            Return settings
        End Function
    End Class

End Namespace

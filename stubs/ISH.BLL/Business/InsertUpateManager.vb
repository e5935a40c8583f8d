' Stand-in for the host's INSERT / UPDATE builder (ISH.BLL.InsertUpateManager): collects column values and conditions
' for one table and runs the parameterised statement on the data source.
Imports System.Data.Common
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public Class InsertUpateManager

        Public Enum Mode
            Insert
            Update
        End Enum

        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_Table As String

        Public Sub New(ds As ISHDataSource, table As String)
            m_ds = ds
            m_Table = table
        End Sub

        ''' <summary>The values to write, by column.</summary>
        Public ReadOnly Property DataParameters As New Dictionary(Of String, DbParameter)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The conditions of an update, by column.</summary>
        Private ReadOnly Property WhereParameters As New Dictionary(Of String, DbParameter)(StringComparer.OrdinalIgnoreCase)

        Public Sub AddDataParameter(column As String, value As Object)
            DataParameters(column) = m_ds.GetNewParameter(column, value)
        End Sub

        Public Sub AddWhereParameter(column As String, value As Object)
            WhereParameters(column) = m_ds.GetNewParameter(column, value)
        End Sub

        ''' <summary>A value on insert, a condition on update.</summary>
        Public Sub AddConditionalParameter(column As String, value As Object, mode As Mode)
            If mode = Mode.Insert Then AddDataParameter(column, value) Else AddWhereParameter(column, value)
        End Sub

        ''' <summary>Inserts a row of the data columns and the where columns (a key set with AddWhereParameter).</summary>
        Public Function PerformInsert() As Boolean
            Dim params As New List(Of DbParameter)
            Dim columns = DataParameters.Concat(WhereParameters.Where(Function(w) Not DataParameters.ContainsKey(w.Key))).ToList
            Dim values = columns.Select(Function(c) AddParameter(params, c.Value.Value)).ToList
            Return m_ds.ExcecuteNonQuery("INSERT INTO " & m_Table & " (" & String.Join(",", columns.Select(Function(c) "[" & c.Key & "]")) & ") VALUES (" & String.Join(",", values) & ")", params.ToArray)
        End Function

        ''' <summary>Updates the data columns of the rows that match all where parameters (all rows without any).</summary>
        Public Function PerformUpdate() As Boolean
            Dim params As New List(Of DbParameter)
            Dim sets = DataParameters.Select(Function(d) "[" & d.Key & "]=" & AddParameter(params, d.Value.Value)).ToList
            Dim conditions = WhereParameters.Select(Function(w) "[" & w.Key & "]" & If(IsDBNull(w.Value.Value), " IS NULL", "=" & AddParameter(params, w.Value.Value))).ToList
            Return m_ds.ExcecuteNonQuery("UPDATE " & m_Table & " SET " & String.Join(",", sets) & If(conditions.Count > 0, " WHERE " & String.Join(" AND ", conditions), ""), params.ToArray)
        End Function

        ''' <param name="logChanges">Whether the host's change log is written as well; the stand-in keeps no change log.</param>
        ''' <param name="userId">The user the change log names.</param>
        Public Function PerformMode(mode As Mode, Optional logChanges As Boolean = False, Optional userId As Integer = 0) As Boolean
            Return If(mode = Mode.Insert, PerformInsert(), PerformUpdate())
        End Function

        Private Function AddParameter(params As List(Of DbParameter), value As Object) As String
            Dim name = "@p" & params.Count
            params.Add(m_ds.GetNewParameter(name, value))
            Return name
        End Function

    End Class

End Namespace

' Stand-in for the host's data source (ISH.XMLStructure.ISHDataSource), which runs the project's SQL on SQL Server.
' This one runs it on SQLite (Microsoft.Data.Sqlite): the schemas that the SQL names are attached databases,
' and a DataTable's columns take the .NET types of the columns' declared SQL Server types.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite

Namespace ISH.XMLStructure

    Public Class ISHDataSource

        ''' <summary>The schema names that the project's SQL uses; each is an attached database.</summary>
        Public Shared ReadOnly Schemas As String() = {"ISH_TORRANOR", "dbo", "rkv", "ade", "di"}

        Private m_Connection As SqliteConnection
        Private m_Transaction As SqliteTransaction
        Private m_TransactionDepth As Integer

        Shared Sub New()
            SQLitePCL.Batteries.Init()
        End Sub

        ''' <param name="name">The data source's name in the project.</param>
        ''' <param name="file">The connection setting: the database file, or ":memory:".</param>
        Public Sub New(name As String, file As String)
            Me.Name = name
            Me.File = file
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property File As String

        Public ReadOnly Property Connection As DbConnection
            Get
                OpenConnection()
                Return m_Connection
            End Get
        End Property

        Public ReadOnly Property HasTransaction As Boolean
            Get
                Return m_Transaction IsNot Nothing
            End Get
        End Property

        Private ReadOnly Property IsInMemory As Boolean
            Get
                Return File = ":memory:"
            End Get
        End Property

        ''' <summary>Opens the connection and attaches one database per schema (beside the file, or in memory).</summary>
        Public Sub OpenConnection()
            If m_Connection IsNot Nothing AndAlso m_Connection.State = ConnectionState.Open Then Return
            m_Connection = New ISHConnection(New SqliteConnectionStringBuilder With {.DataSource = File}.ToString)
            m_Connection.Open()
            For Each schema In Schemas
                Using cmd = m_Connection.CreateCommand()
                    cmd.CommandText = "ATTACH DATABASE @file AS [" & schema & "]"
                    cmd.Parameters.AddWithValue("@file", If(IsInMemory, File, Path.Combine(Path.GetDirectoryName(Path.GetFullPath(File)), Path.GetFileNameWithoutExtension(File) & "." & schema & Path.GetExtension(File))))
                    cmd.ExecuteNonQuery()
                End Using
            Next
            TSqlDialect.RegisterFunctions(m_Connection)
            DatabaseObjects.Register(m_Connection)
            CreateCatalogue()
        End Sub

        ''' <summary>Closes a file database's connection; an in-memory database lives as long as its connection, so it stays open.</summary>
        Public Sub CloseConnection()
            If m_Connection Is Nothing OrElse IsInMemory OrElse HasTransaction Then Return
            m_Connection.Close()
            m_Connection = Nothing
        End Sub

        ''' <summary>Begins a transaction; while one is open, the caller joins it (one level deeper).</summary>
        Public Function BeginTransaction() As DbTransaction
            If m_Transaction Is Nothing Then m_Transaction = DirectCast(Connection, SqliteConnection).BeginTransaction()
            m_TransactionDepth += 1
            Return m_Transaction
        End Function

        ''' <summary>Only the outermost commit commits; an inner one ends its level.</summary>
        Public Sub CommitTransaction()
            If m_Transaction Is Nothing Then Return
            m_TransactionDepth -= 1
            If m_TransactionDepth > 0 Then Return
            m_Transaction.Commit()
            m_Transaction = Nothing
        End Sub

        ''' <summary>A rollback at any level rolls back all and ends the transaction.</summary>
        Public Sub RollbackTransaction()
            If m_Transaction Is Nothing Then Return
            m_Transaction.Rollback()
            m_Transaction = Nothing
            m_TransactionDepth = 0
        End Sub

        ''' <summary>A parameter holding the caller's value; a command gets it in SQLite's form (Guid as text, Decimal as Double).</summary>
        Public Function GetNewParameter(name As String, value As Object) As DbParameter
            Return New ProcedureParameter(name, If(value, DBNull.Value))
        End Function

        Friend Shared Function ToSqlite(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Guid Then Return value.ToString
            If TypeOf value Is Decimal Then Return CDbl(value)
            Return value
        End Function

        Public Function RunQuery(sql As String, ParamArray params As DbParameter()) As DataTable
            Return RunQueryTimeOut(sql, 30, params)
        End Function

        Public Function RunQueryTimeOut(sql As String, timeOut As Integer, ParamArray params As DbParameter()) As DataTable
            If IsBatch(sql) Then Return RunBatch(sql, timeOut, params)
            SyncLock Me
                Using cmd = CreateCommand(sql, timeOut, params), reader = cmd.ExecuteReader()
                    Return Fill(reader, DirectCast(cmd, ISHCommand).DeclaredTypes)
                End Using
            End SyncLock
        End Function

        ''' <summary>The first value of the first row, or Nothing when there is no row.</summary>
        Public Function GetValue(sql As String, ParamArray params As DbParameter()) As Object
            Dim dt = RunQuery(sql, params)
            Return If(dt.Rows.Count = 0 OrElse dt.Columns.Count = 0, Nothing, dt.Rows(0)(0))
        End Function

        Public Function ExcecuteNonQuery(sql As String, ParamArray params As DbParameter()) As Boolean
            If IsBatch(sql) Then Return RunBatch(sql, 30, params) IsNot Nothing
            SyncLock Me
                Using cmd = CreateCommand(sql, 30, params)
                    cmd.ExecuteNonQuery()
                End Using
                If Text.RegularExpressions.Regex.IsMatch(sql, "\bCREATE\s+TABLE\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then StoreBitsAsSqlServer()
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' SQL Server stores any value but 0 as 1 in a BIT column (CInt(True) = -1 too); SQLite keeps what it gets.
        ''' Each BIT column of the tables gets triggers that store such a value as 1.
        ''' </summary>
        Private Sub StoreBitsAsSqlServer()
            Dim bits As New List(Of String())
            Using cmd As New SqliteCommand("", DirectCast(Connection, SqliteConnection), m_Transaction)
                For Each schema In {"main"}.Concat(Schemas)
                    cmd.CommandText = "SELECT m.name, c.name FROM [" & schema & "].sqlite_master AS m, pragma_table_info(m.name, '" & schema & "') AS c WHERE m.type = 'table' AND upper(c.type) = 'BIT'"
                    Using reader = cmd.ExecuteReader()
                        Do While reader.Read()
                            bits.Add({schema, reader.GetString(0), reader.GetString(1)})
                        Loop
                    End Using
                Next
                For Each bit In bits
                    For Each change In {"INSERT", "UPDATE OF [" & bit(2) & "]"}
                        cmd.CommandText = "CREATE TRIGGER IF NOT EXISTS [" & bit(0) & "].[" & bit(1) & "_" & bit(2) & "_" & change.Split(" "c)(0) & "_BIT] AFTER " & change & " ON [" & bit(1) & "]" &
                                          " WHEN NEW.[" & bit(2) & "] <> 0 AND NEW.[" & bit(2) & "] <> 1 BEGIN UPDATE [" & bit(1) & "] SET [" & bit(2) & "] = 1 WHERE rowid = NEW.rowid; END"
                        cmd.ExecuteNonQuery()
                    Next
                Next
            End Using
        End Sub

        Public Sub ExcecuteProcedure(name As String, ParamArray params As DbParameter())
            DatabaseObjects.RunProcedure(Me, name, params)
        End Sub

        Public Function ExcecuteProcedureQuery(name As String, ParamArray params As DbParameter()) As DataTable
            Dim result = DatabaseObjects.RunProcedure(Me, name, params)
            Return If(result.Tables.Count = 0, Nothing, result.Tables(0))
        End Function

        Public Function ExcecuteProcedureQuerySet(name As String, ParamArray params As DbParameter()) As DataSet
            Return DatabaseObjects.RunProcedure(Me, name, params)
        End Function

        Private Function CreateCommand(sql As String, timeOut As Integer, params As DbParameter()) As SqliteCommand
            ' The command (an ISHCommand) translates the SQL and matches the parameters' names when it runs.
            Dim cmd = DirectCast(Connection, SqliteConnection).CreateCommand()
            cmd.CommandText = sql
            cmd.CommandTimeout = timeOut
            cmd.Transaction = m_Transaction
            If params IsNot Nothing Then
                For Each p In params
                    If p IsNot Nothing Then cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' Reads the rows, then types each column from its declared type (UNIQUEIDENTIFIER, DATETIME, BIT, INT ...),
        ''' or, for an expression, from the type that its CONVERT or CAST gives, else from its values. A repeated column
        ''' name gets a number, as SQL Server's adapter does.
        ''' </summary>
        Private Shared Function Fill(reader As SqliteDataReader, Optional declaredTypes As Dictionary(Of String, String) = Nothing) As DataTable
            Dim rows As New List(Of Object())
            Dim declared(reader.FieldCount - 1) As String
            For i = 0 To reader.FieldCount - 1
                declared(i) = DeclaredType(reader, i, declaredTypes)
            Next
            Do While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                rows.Add(values)
            Loop
            Dim dt As New DataTable
            For i = 0 To reader.FieldCount - 1
                Dim name = reader.GetName(i), n = 1
                Do While dt.Columns.Contains(name)
                    name = reader.GetName(i) & n
                    n += 1
                Loop
                Dim column = dt.Columns.Add(name, ColumnType(declared(i), rows.Select(Function(r) r(i))))
                For Each r In rows
                    r(i) = ToColumnType(r(i), column.DataType)
                Next
            Next
            dt.BeginLoadData()
            For Each r In rows
                dt.Rows.Add(r)
            Next
            dt.EndLoadData()
            dt.AcceptChanges()
            Return dt
        End Function

        ''' <summary>
        ''' A result column's declared type: SQLite's, or for an expression, which SQLite gives only its storage class
        ''' (INTEGER, REAL, TEXT, BLOB), the SQL Server type that the statement's text gives it (<see cref="TSqlDialect.ColumnTypes"/>).
        ''' </summary>
        Friend Shared Function DeclaredType(reader As SqliteDataReader, ordinal As Integer, declaredTypes As Dictionary(Of String, String)) As String
            Dim declared = reader.GetDataTypeName(ordinal), fromText As String = Nothing
            If declaredTypes IsNot Nothing AndAlso {"", "INTEGER", "REAL", "TEXT", "BLOB"}.Contains(declared.ToUpperInvariant) AndAlso declaredTypes.TryGetValue(reader.GetName(ordinal), fromText) Then Return fromText
            Return declared
        End Function

        Friend Shared Function ColumnType(declared As String, values As IEnumerable(Of Object)) As Type
            Dim decl = declared.ToUpperInvariant
            If decl.Contains("UNIQUEIDENTIFIER") Then Return GetType(Guid)
            If decl.Contains("DATE") OrElse decl.Contains("TIME") Then Return GetType(Date)
            If decl = "BIT" Then Return GetType(Boolean)
            If decl.Contains("BIGINT") Then Return GetType(Long)
            If decl.Contains("INT") AndAlso decl <> "INTEGER" Then Return GetType(Integer)
            If decl.Contains("DECIMAL") OrElse decl.Contains("NUMERIC") OrElse decl.Contains("MONEY") Then Return GetType(Decimal)
            If decl.Contains("FLOAT") OrElse decl.Contains("DOUBLE") Then Return GetType(Double)
            If decl.Contains("CHAR") OrElse decl.Contains("XML") Then Return GetType(String)
            If decl.Contains("BINARY") OrElse decl = "IMAGE" Then Return GetType(Byte())
            ' INTEGER, REAL, TEXT, BLOB or nothing: SQLite's own storage classes, so the values decide; with no values
            ' (no rows, or only NULLs) the declared class does, so that two results of one query merge.
            If values Is Nothing Then Return GetType(Object)
            Dim types = values.Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType).Distinct.ToList
            If types.Count = 0 Then Return If(decl = "INTEGER", GetType(Integer), If(decl = "REAL", GetType(Double), If(decl = "TEXT", GetType(String), GetType(Object))))
            If types.Count > 1 Then Return GetType(Object)
            If types(0) Is GetType(Long) AndAlso values.All(Function(v) IsDBNull(v) OrElse (CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue)) Then Return GetType(Integer)
            Return types(0)
        End Function

        Friend Shared Function ToColumnType(value As Object, type As Type) As Object
            If IsDBNull(value) OrElse type Is GetType(Object) OrElse value.GetType Is type Then Return value
            If type Is GetType(Guid) Then Return If(TypeOf value Is Byte(), New Guid(DirectCast(value, Byte())), New Guid(value.ToString))
            If type Is GetType(Date) Then Return Date.Parse(value.ToString, CultureInfo.InvariantCulture)
            If type Is GetType(Byte()) Then Return value
            Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace

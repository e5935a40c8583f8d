' Stand-in for SQL Server's batches, the data source stand-in's part (ISH.XMLStructure.ISHDataSource): SQLite runs one
' statement at a time and knows no variables, so a T-SQL batch (declare @x type [= expr], declare @t table (...),
' select @a = expr ..., set @x = expr, if (cond) [begin ... end] [else ...], exec, and the statements between) runs
' here statement by statement. Scalar variables become parameters of the statements that follow, a table variable
' is a temp table for the batch, and the batch's result is its first result set, as SQL Server's adapter fills it.
' A #table (create table #t, select ... into #t) is a temp table of the connection: it lives as long as the transaction
' that it was made in, else as long as the batch, as in the host's session.
' Also SQL Server's catalogue views that the project's SQL asks (sys.objects, sys.procedures): temp views over each
' attached database's own catalogue (sqlite_master) and the database's functions and procedures (DatabaseObjects).
Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace ISH.XMLStructure

    Partial Public Class ISHDataSource

        ''' <summary>Whether the SQL is a batch (it declares a variable, begins with an if block or uses a #table) or asks the catalogue.</summary>
        Private Shared Function IsBatch(sql As String) As Boolean
            Return Regex.IsMatch(sql, "^\s*if\b|\bdeclare\s+@|\b(into|from|join|table)\s+#\w|\bsys\.(objects|procedures)\b", RegexOptions.IgnoreCase) OrElse TSqlBatch.HoldsSeveralStatements(sql)
        End Function

        ''' <summary>
        ''' The catalogue views of the connection: sys_objects (name, type U / V / TR / P / FN, schema_name; a function or
        ''' procedure stands in every schema) and sys_procedures (name, type), names compared ignoring case as SQL Server does.
        ''' </summary>
        Private Sub CreateCatalogue()
            Using cmd = m_Connection.CreateCommand()
                cmd.CommandText = "CREATE TEMP TABLE sys_modules (name NVARCHAR(128) COLLATE NOCASE, type NVARCHAR(2))"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT INTO temp.sys_modules (name, type) VALUES (@name, @type)"
                For Each entry In DatabaseObjects.ProcedureNames.Select(Function(n) {n, "P"}).Concat(DatabaseObjects.FunctionNames.Select(Function(n) {n, "FN"}))
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@name", entry(0))
                    cmd.Parameters.AddWithValue("@type", entry(1))
                    cmd.ExecuteNonQuery()
                Next
                cmd.Parameters.Clear()
                cmd.CommandText = "CREATE TEMP VIEW sys_procedures AS SELECT name, type FROM temp.sys_modules WHERE type = 'P'"
                cmd.ExecuteNonQuery()
                ' GetFullElementName_<view> reads that view of the project's schema, so it stands where the view does.
                cmd.CommandText = "CREATE TEMP VIEW sys_objects AS " & String.Join(" UNION ALL ", {"main"}.Concat(Schemas).Select(Function(schema) "SELECT name COLLATE NOCASE AS name, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'TR' END AS type, '" & schema & "' COLLATE NOCASE AS schema_name FROM [" & schema & "].sqlite_master WHERE type <> 'index'")) &
                                  " UNION ALL SELECT name, type, NULL FROM temp.sys_modules UNION ALL SELECT ('GetFullElementName_' || name) COLLATE NOCASE, 'FN', 'ISH_TORRANOR' COLLATE NOCASE FROM [ISH_TORRANOR].sqlite_master WHERE type = 'view'"
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Runs a batch; its result is its first result set (an empty table when it has none).</summary>
        Private Function RunBatch(sql As String, timeOut As Integer, params As DbParameter()) As DataTable
            SyncLock Me
                Return New TSqlBatch(Me, timeOut, params).Run(sql)
            End SyncLock
        End Function

        ''' <summary>One run of a batch: its variables, table variables and the rows the last statement touched.</summary>
        Private Class TSqlBatch

            Private Shared ReadOnly Tokens As New Regex("'(?:[^']|'')*'|\[[^\]]*\]|""[^""]*""|--[^\r\n]*|/\*[\s\S]*?\*/|@@?\w+|[#\w]+|\s+|.")
            Private Shared ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"DECLARE", "SET", "SELECT", "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "BEGIN", "END", "EXEC", "EXECUTE", "CREATE", "DROP"}

            Private ReadOnly m_ds As ISHDataSource
            Private ReadOnly m_TimeOut As Integer
            ''' <summary>The values by name ("@x"): the caller's parameters and the declared variables.</summary>
            Private ReadOnly m_Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Private ReadOnly m_Types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ''' <summary>The temp table of each table variable.</summary>
            Private ReadOnly m_Tables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ''' <summary>The #tables that the batch made.</summary>
            Private ReadOnly m_TempTables As New List(Of String)
            Private m_RowCount As Integer
            Private m_Result As DataTable

            Public Sub New(ds As ISHDataSource, timeOut As Integer, params As DbParameter())
                m_ds = ds
                m_TimeOut = timeOut
                For Each p In If(params, {}).Where(Function(x) x IsNot Nothing)
                    m_Values("@" & p.ParameterName.TrimStart("@"c, ":"c, "$"c)) = p.Value
                Next
            End Sub

            Public Function Run(sql As String) As DataTable
                Dim statements = Split(Lex(sql))
                Try
                    Dim i = 0
                    Do While i < statements.Count
                        i = RunStatement(statements, i, True)
                    Loop
                Finally
                    For Each table In m_Tables.Values.Select(Function(t) "temp." & t).Concat(If(m_ds.HasTransaction, {}, m_TempTables.Select(Function(t) Text({t}))))
                        Query("DROP TABLE IF EXISTS " & table)
                    Next
                End Try
                Return If(m_Result, New DataTable)
            End Function

            ''' <summary>
            ''' True for several INSERT / UPDATE / DELETE / SELECT statements parted by white space alone, as T-SQL runs them
            ''' (SQLite wants a ';' between them).
            ''' </summary>
            Public Shared Function HoldsSeveralStatements(sql As String) As Boolean
                Dim tokenList = Lex(sql)
                If tokenList.Contains(";") Then Return False
                Dim statements = Split(tokenList)
                Return statements.Count > 1 AndAlso statements.All(Function(st) {"INSERT", "UPDATE", "DELETE", "SELECT"}.Contains(FirstWord(st)))
            End Function

            ''' <summary>The batch's tokens, a comment as one blank.</summary>
            Private Shared Function Lex(sql As String) As List(Of String)
                Return Tokens.Matches(sql).Cast(Of Match).Select(Function(m) If(m.Value.StartsWith("--") OrElse m.Value.StartsWith("/*"), " ", m.Value)).ToList
            End Function

            Private Shared Function IsCode(token As String) As Boolean
                Return Not String.IsNullOrWhiteSpace(token)
            End Function

            Private Shared Function Code(tokens As IEnumerable(Of String)) As List(Of String)
                Return tokens.Where(AddressOf IsCode).ToList
            End Function

            ''' <summary>The tokens after the n-th code token (counted from 0), white space kept.</summary>
            Private Shared Function After(tokens As IEnumerable(Of String), n As Integer) As IEnumerable(Of String)
                Dim seen = 0
                Return tokens.SkipWhile(Function(t)
                                            If seen > n Then Return False
                                            If IsCode(t) Then seen += 1
                                            Return True
                                        End Function).ToList
            End Function

            Private Shared Function IsVariable(token As String) As Boolean
                Return token.StartsWith("@") AndAlso Not token.StartsWith("@@")
            End Function

            ''' <summary>
            ''' Splits the tokens into statements: at depth 0 a statement begins with one of the starters, except for END / ELSE
            ''' of a CASE, the SET of an UPDATE, a SELECT after UNION / EXCEPT / INTERSECT and the SELECT of an INSERT.
            ''' </summary>
            Private Shared Function Split(tokens As List(Of String)) As List(Of List(Of String))
                Dim statements As New List(Of List(Of String))
                Dim current As List(Of String) = Nothing
                Dim depth = 0, caseDepth = 0, kind = "", previous = "", hasSet = False, hasSelect = False
                For Each token In tokens
                    Dim word = token.ToUpperInvariant
                    If IsCode(token) AndAlso depth = 0 AndAlso Starters.Contains(word) Then
                        Dim continues = (caseDepth > 0 AndAlso (word = "END" OrElse word = "ELSE")) OrElse
                                        (word = "SET" AndAlso kind = "UPDATE" AndAlso Not hasSet) OrElse
                                        (word = "SELECT" AndAlso ({"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(previous) OrElse (kind = "INSERT" AndAlso Not hasSelect)))
                        If word = "SET" Then hasSet = True
                        If word = "SELECT" Then hasSelect = True
                        If Not continues Then
                            current = New List(Of String)
                            statements.Add(current)
                            kind = word
                            hasSet = False
                            hasSelect = False
                        End If
                    End If
                    If current Is Nothing Then
                        current = New List(Of String)
                        statements.Add(current)
                    End If
                    current.Add(token)
                    If Not IsCode(token) Then Continue For
                    If token = "(" Then depth += 1
                    If token = ")" Then depth -= 1
                    If word = "CASE" Then caseDepth += 1
                    If word = "END" AndAlso caseDepth > 0 Then caseDepth -= 1
                    If word = "VALUES" Then hasSelect = True
                    previous = word
                Next
                Return statements
            End Function

            Private Shared Function FirstWord(statement As List(Of String)) As String
                Return Code(statement).Select(Function(t) t.ToUpperInvariant).FirstOrDefault
            End Function

            ''' <summary>Runs (or, where run is False, only steps over) the statement at i with its block; gives the index after it.</summary>
            Private Function RunStatement(statements As List(Of List(Of String)), i As Integer, run As Boolean) As Integer
                Dim statement = statements(i)
                Select Case FirstWord(statement)
                    Case "IF"
                        Dim condition = run AndAlso CLng(Value("CASE WHEN " & Text(After(statement, 0)) & " THEN 1 ELSE 0 END")) = 1
                        i = RunStatement(statements, i + 1, condition)
                        If i < statements.Count AndAlso FirstWord(statements(i)) = "ELSE" Then i = RunStatement(statements, i + 1, run AndAlso Not condition)
                        Return i
                    Case "BEGIN"
                        i += 1
                        Do While FirstWord(statements(i)) <> "END"
                            i = RunStatement(statements, i, run)
                        Loop
                        Return i + 1
                    Case Nothing
                        Return i + 1
                End Select
                If run Then Execute(statement)
                Return i + 1
            End Function

            Private Sub Execute(statement As List(Of String))
                Dim words = Code(statement)
                Select Case words(0).ToUpperInvariant
                    Case "DECLARE"
                        For Each part In SplitList(After(statement, 0))
                            DeclareVariable(part)
                        Next
                    Case "SET"
                        ' SET NOCOUNT ON and the like are options of SQL Server's session, which SQLite doesn't have.
                        If IsVariable(words(1)) Then Assign({words(1)}, "SELECT " & Text(After(statement, 2)))
                    Case "SELECT"
                        Dim listStart = If(words(1).Equals("TOP", StringComparison.OrdinalIgnoreCase), 3, 1)
                        Dim into = words.FindIndex(Function(w) w.Equals("INTO", StringComparison.OrdinalIgnoreCase))
                        If IsVariable(words(listStart)) AndAlso words(listStart + 1) = "=" Then
                            SelectInto(statement, words, listStart)
                        ElseIf into > 0 AndAlso words(into + 1).StartsWith("#") Then
                            SelectIntoTable(statement, into)
                        ElseIf m_Result Is Nothing Then
                            m_Result = Query(Text(statement))
                        Else
                            Query(Text(statement))
                        End If
                    Case "EXEC", "EXECUTE"
                        Dim args = SplitList(After(statement, 1)).Select(Function(a, k)
                                                                             Dim c = Code(a)
                                                                             If c.Count > 2 AndAlso c(1) = "=" Then Return m_ds.GetNewParameter(c(0), Value(Text(After(a, 1))))
                                                                             Return m_ds.GetNewParameter(If(c.Count = 1 AndAlso IsVariable(c(0)), c(0), "@p" & k), Value(Text(a)))
                                                                         End Function).ToArray
                        Dim result = m_ds.ExcecuteProcedureQuery(words(1).Replace("[", "").Replace("]", ""), args)
                        If m_Result Is Nothing Then m_Result = result
                    Case "CREATE"
                        If words(2).StartsWith("#") Then m_TempTables.Add(words(2))
                        Query(Regex.Replace(Text(statement), "\(\s*max\s*\)", "", RegexOptions.IgnoreCase))
                    Case Else
                        Query(Text(statement))
                End Select
            End Sub

            ''' <summary>select ... into #t from ...: creates #t with the declared types of the select's columns and fills it.</summary>
            Private Sub SelectIntoTable(statement As List(Of String), into As Integer)
                Dim words = Code(statement)
                Dim table = words(into + 1)
                Dim rest = statement.ToList
                rest.RemoveRange(rest.IndexOf(words(into)), rest.IndexOf(table) - rest.IndexOf(words(into)) + 1)
                Dim columns As New List(Of String)
                Using cmd = m_ds.CreateCommand("SELECT * FROM (" & Text(rest) & ") LIMIT 0", m_TimeOut, Parameters), reader = cmd.ExecuteReader()
                    For i = 0 To reader.FieldCount - 1
                        columns.Add("[" & reader.GetName(i) & "] " & reader.GetDataTypeName(i))
                    Next
                End Using
                Query("CREATE TEMP TABLE " & Text({table}) & " (" & String.Join(", ", columns) & ")")
                m_TempTables.Add(table)
                Query("INSERT INTO " & Text({table}) & " " & Text(rest))
            End Sub

            ''' <summary>select @a = expr, @b = expr [from ...]: the last row sets the variables, no row leaves them as they are.</summary>
            Private Sub SelectInto(statement As List(Of String), words As List(Of String), listStart As Integer)
                Dim targets As New List(Of String)
                Dim rest As New List(Of String)
                Dim depth = 0, n = -1
                Dim skipTo = -1
                For Each token In statement
                    If IsCode(token) Then
                        n += 1
                        If token = "(" Then depth += 1
                        If token = ")" Then depth -= 1
                        If depth = 0 AndAlso IsVariable(token) AndAlso n + 1 < words.Count AndAlso words(n + 1) = "=" AndAlso (n = listStart OrElse words(n - 1) = ",") Then
                            targets.Add(token)
                            skipTo = n + 1
                        End If
                    End If
                    If n > skipTo Then rest.Add(token)
                Next
                Assign(targets, Text(rest))
            End Sub

            ''' <summary>The items of a comma list at depth 0.</summary>
            Private Shared Function SplitList(tokens As IEnumerable(Of String)) As List(Of List(Of String))
                Dim parts As New List(Of List(Of String)) From {New List(Of String)}
                Dim depth = 0
                For Each token In tokens
                    If token = "(" Then depth += 1
                    If token = ")" Then depth -= 1
                    If token = "," AndAlso depth = 0 Then
                        parts.Add(New List(Of String))
                    Else
                        parts.Last.Add(token)
                    End If
                Next
                Return parts.Where(Function(p) Code(p).Count > 0).ToList
            End Function

            ''' <summary>@x [as] type [= expr], or @t [as] table (columns): a temp table for the batch, an index in the column list left out.</summary>
            Private Sub DeclareVariable(part As List(Of String))
                Dim words = Code(part)
                Dim name = words(0)
                Dim typeStart = If(words(1).Equals("AS", StringComparison.OrdinalIgnoreCase), 2, 1)
                If words(typeStart).Equals("TABLE", StringComparison.OrdinalIgnoreCase) Then
                    m_Tables(name) = "[TableVariable_" & name.Substring(1) & "]"
                    Dim columns = Regex.Replace(Text(After(part, typeStart)), "\bindex\s+\w+|\(\s*max\s*\)", "", RegexOptions.IgnoreCase)
                    Query("CREATE TEMP TABLE " & m_Tables(name) & " " & columns)
                    Return
                End If
                Dim equals = words.IndexOf("=")
                m_Types(name) = String.Join(" ", words.Skip(typeStart).Take(If(equals < 0, words.Count, equals) - typeStart))
                m_Values(name) = DBNull.Value
                If equals >= 0 Then Assign({name}, "SELECT " & Text(After(part, equals)))
            End Sub

            ''' <summary>Runs the select and sets the variables from the columns of its last row, each in its declared type.</summary>
            Private Sub Assign(names As IList(Of String), sql As String)
                Dim rows = Query(sql).Rows
                If rows.Count = 0 Then Return
                For k = 0 To names.Count - 1
                    Dim value = rows(rows.Count - 1)(k)
                    Dim type = If(m_Types.ContainsKey(names(k)), ColumnType(m_Types(names(k)), {value}), GetType(Object))
                    m_Values(names(k)) = ToColumnType(value, type)
                Next
            End Sub

            Private Function Value(expression As String) As Object
                Dim rows = Query("SELECT " & expression).Rows
                Return If(rows.Count = 0, DBNull.Value, rows(0)(0))
            End Function

            ''' <summary>
            ''' The statement's text: a variable as a parameter spelled in lower case, a table variable or #table as its temp table,
            ''' @@ROWCOUNT as a parameter.
            ''' </summary>
            Private Function Text(tokens As IEnumerable(Of String)) As String
                Return String.Concat(tokens.Select(Function(t)
                                                       If m_Tables.ContainsKey(t) Then Return "temp." & m_Tables(t)
                                                       If t.StartsWith("#") AndAlso t.Length > 1 Then Return "temp.[" & t & "]"
                                                       If t.Equals("@@ROWCOUNT", StringComparison.OrdinalIgnoreCase) Then Return "@batch_rowcount"
                                                       Return If(IsVariable(t), t.ToLowerInvariant, t)
                                                   End Function))
            End Function

            ''' <summary>The caller's parameters, the variables (named in lower case) and @@ROWCOUNT.</summary>
            Private Function Parameters() As DbParameter()
                Return m_Values.Select(Function(v) m_ds.GetNewParameter(v.Key.ToLowerInvariant, v.Value)).Append(m_ds.GetNewParameter("@batch_rowcount", m_RowCount)).ToArray
            End Function

            ''' <summary>Runs one statement; @@ROWCOUNT becomes the rows it read or changed.</summary>
            Private Function Query(sql As String) As DataTable
                sql = Regex.Replace(sql, "\bsys\.(objects|procedures)\b", "temp.sys_$1", RegexOptions.IgnoreCase)
                Using cmd = m_ds.CreateCommand(sql, m_TimeOut, Parameters), reader = cmd.ExecuteReader()
                    Dim result = Fill(reader, DirectCast(cmd, ISHCommand).DeclaredTypes)
                    m_RowCount = If(reader.FieldCount > 0, result.Rows.Count, reader.RecordsAffected)
                    Return result
                End Using
            End Function

        End Class

    End Class

End Namespace

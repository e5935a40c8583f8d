' Stand-in for SQL Server's name scope and result typing in T-SQL: the part of the data source stand-in's translation
' (ISH.XMLStructure.TSqlDialect) that reads the attached databases' schema. SQL Server resolves an unqualified column
' in JOIN ... ON against the tables joined so far (SQLite against all tables of the FROM clause), and gives a COALESCE,
' ISNULL or CASE the type of its branch with the highest precedence (datetime, uniqueidentifier before text), and
' binds the target of UPDATE ... FROM to its source in the FROM clause.
Imports Microsoft.Data.Sqlite

Namespace ISH.XMLStructure

    Partial Friend NotInheritable Class TSqlDialect

        ''' <summary>Words that end a table source, its alias or a JOIN's ON condition.</summary>
        Private Shared ReadOnly ClauseWords As New HashSet(Of String)({"INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "JOIN", "ON", "WHERE", "GROUP", "ORDER",
            "HAVING", "UNION", "EXCEPT", "INTERSECT", "OPTION", "WITH", "LIMIT", "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE", "IF", "ELSE",
            "BEGIN", "END", "EXEC", "EXECUTE", "RETURN", "WHILE", "PRINT", "VALUES", "OUTPUT", "INTO", "FOR", "APPLY"}, StringComparer.OrdinalIgnoreCase)

        ''' <summary>The columns and declared types of the tables that a statement names, each read once.</summary>
        Private Class Schema
            Private ReadOnly m_Connection As SqliteConnection
            Private ReadOnly m_Tables As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

            Public Sub New(connection As SqliteConnection)
                m_Connection = connection
            End Sub

            ''' <summary>Column name to declared type; Nothing when there is no such table or view.</summary>
            Public Function Columns(schemaName As String, table As String) As Dictionary(Of String, String)
                Dim key = schemaName & "." & table, found As Dictionary(Of String, String) = Nothing
                If m_Tables.TryGetValue(key, found) Then Return found
                Using cmd = m_Connection.CreateCommand()
                    cmd.CommandText = "SELECT name, type FROM pragma_table_info(@table" & If(schemaName Is Nothing, ")", ", @schema)")
                    cmd.Parameters.AddWithValue("@table", table)
                    If schemaName IsNot Nothing Then cmd.Parameters.AddWithValue("@schema", schemaName)
                    Using reader = cmd.ExecuteReader()
                        Do While reader.Read()
                            If found Is Nothing Then found = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            found(reader.GetString(0)) = reader.GetString(1)
                        Loop
                    End Using
                End Using
                m_Tables(key) = found
                Return found
            End Function
        End Class

        ''' <summary>A table source of a FROM clause: the name that qualifies its columns (its alias, or its name), and its columns when it is a table.</summary>
        Private Class Source
            Public Qualifier As List(Of Token)
            ''' <summary>The table's name as written (schema.table); Nothing for a derived table or a table function.</summary>
            Public Table As List(Of Token)
            Public Columns As Lazy(Of Dictionary(Of String, String))

            Public Function Holds(column As String) As Boolean
                Return Columns IsNot Nothing AndAlso Columns.Value IsNot Nothing AndAlso Columns.Value.ContainsKey(column)
            End Function
        End Class

        Private Shared Function IsClauseWord(t As Token) As Boolean
            Return t.Kind = TokenKind.Word AndAlso (Keywords.Contains(t.Text) OrElse ClauseWords.Contains(t.Text))
        End Function

        ''' <summary>A name without its brackets or quotes.</summary>
        Private Shared Function Unquote(t As Token) As String
            If t.Kind <> TokenKind.Name Then Return t.Text
            Return t.Text.Substring(1, t.Text.Length - 2).Replace(If(t.Text.StartsWith("["), "]]", """"""), If(t.Text.StartsWith("["), "]", """"))
        End Function

        ''' <summary>An unqualified column in the ON condition of each JOIN gets the name of the one table joined so far that holds it.</summary>
        Private Shared Sub QualifyJoinNames(tokens As List(Of Token), schema As Schema)
            Dim i = 0
            Do While i < tokens.Count
                If tokens(i).IsWord("FROM") Then ReadSources(tokens, i, schema, True)
                i += 1
            Loop
        End Sub

        ''' <summary>The table sources of the FROM clause at fromAt, in their order; with qualify, their ON conditions are qualified on the way.</summary>
        Private Shared Function ReadSources(tokens As List(Of Token), fromAt As Integer, schema As Schema, qualify As Boolean, Optional ByRef endAt As Integer = 0) As List(Of Source)
            Dim sources As New List(Of Source)
            Dim p = fromAt + 1
            Do While p < tokens.Count
                Dim source As New Source, first = p
                If tokens(p).IsSymbol("(") Then
                    ' A derived table: its columns stay unknown.
                    p = Matching(tokens, p) + 1
                    If p = 0 Then Exit Do
                ElseIf tokens(p).Kind = TokenKind.Name OrElse (tokens(p).Kind = TokenKind.Word AndAlso Not IsClauseWord(tokens(p))) Then
                    Dim parts As New List(Of String) From {Unquote(tokens(p))}
                    Do While p + 2 < tokens.Count AndAlso tokens(p + 1).IsSymbol(".") AndAlso (tokens(p + 2).Kind = TokenKind.Word OrElse tokens(p + 2).Kind = TokenKind.Name)
                        p += 2
                        parts.Add(Unquote(tokens(p)))
                    Loop
                    p += 1
                    If p < tokens.Count AndAlso tokens(p).IsSymbol("(") Then
                        ' A table function.
                        p = Matching(tokens, p) + 1
                        If p = 0 Then Exit Do
                    Else
                        Dim table = parts(parts.Count - 1), schemaName = If(parts.Count > 1, parts(parts.Count - 2), Nothing)
                        source.Table = tokens.GetRange(first, p - first)
                        source.Columns = New Lazy(Of Dictionary(Of String, String))(Function() schema.Columns(schemaName, table))
                    End If
                Else
                    Exit Do
                End If
                source.Qualifier = tokens.GetRange(first, p - first)
                If p < tokens.Count AndAlso tokens(p).IsWord("AS") Then p += 1
                If p < tokens.Count AndAlso (tokens(p).Kind = TokenKind.Name OrElse (tokens(p).Kind = TokenKind.Word AndAlso Not IsClauseWord(tokens(p)))) Then
                    source.Qualifier = tokens.GetRange(p, 1)
                    p += 1
                End If
                sources.Add(source)
                If p + 1 < tokens.Count AndAlso tokens(p).IsWord("WITH") AndAlso tokens(p + 1).IsSymbol("(") Then p = Matching(tokens, p + 1) + 1
                If p < tokens.Count AndAlso tokens(p).IsWord("ON") Then
                    Dim e = ConditionEnd(tokens, p + 1)
                    p = If(qualify, QualifyCondition(tokens, p + 1, e, sources), e)
                End If
                If p < tokens.Count AndAlso tokens(p).IsSymbol(",") Then
                    p += 1
                    Continue Do
                End If
                Dim k = p
                Do While k < tokens.Count AndAlso tokens(k).IsWord("INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS")
                    k += 1
                Loop
                If k >= tokens.Count OrElse Not tokens(k).IsWord("JOIN") Then Exit Do
                p = k + 1
            Loop
            endAt = p
            Return sources
        End Function

        ''' <summary>
        ''' UPDATE target SET col = expr, ... FROM sources [WHERE ...]: SQL Server updates the rows of the source that the target
        ''' names (by its alias or its table) as the FROM clause and WHERE join and filter them; SQLite's UPDATE ... FROM joins
        ''' its own target to the FROM clause. So the sources go into a sub-select that gives each row's rowid and new values:
        ''' UPDATE table AS __target SET col = __u.v0, ... FROM (SELECT alias.rowid AS __rowid, expr AS v0, ... FROM ...) AS __u
        ''' WHERE __target.rowid = __u.__rowid.
        ''' </summary>
        Private Shared Sub RewriteUpdateFrom(tokens As List(Of Token))
            Dim i = -1
            Do While i + 1 < tokens.Count
                i += 1
                If Not tokens(i).IsWord("UPDATE") OrElse (i > 0 AndAlso tokens(i - 1).IsWord("ON", "FOR")) Then Continue Do
                Dim setAt = i + 1
                Do While setAt < tokens.Count AndAlso Not tokens(setAt).IsWord("SET") AndAlso (tokens(setAt).Kind = TokenKind.Word OrElse tokens(setAt).Kind = TokenKind.Name OrElse tokens(setAt).IsSymbol("."))
                    setAt += 1
                Loop
                If setAt >= tokens.Count OrElse setAt = i + 1 OrElse Not tokens(setAt).IsWord("SET") Then Continue Do
                ' The assignments, up to the FROM at depth 0 (none: no rewrite).
                Dim assignments As New List(Of Integer()), start = setAt + 1, k = setAt + 1, fromAt = -1
                Do While k < tokens.Count - 1
                    If tokens(k).IsSymbol("(") Then k = Matching(tokens, k)
                    If k < 0 Then Exit Do
                    If tokens(k).IsWord("CASE") Then k = MatchingCase(tokens, k, 1)
                    If k < 0 OrElse tokens(k).IsSymbol(";") OrElse (tokens(k).Kind = TokenKind.Word AndAlso ClauseWords.Contains(tokens(k).Text) AndAlso Not tokens(k).IsWord("LEFT", "RIGHT")) Then Exit Do
                    If tokens(k).IsSymbol(",") OrElse tokens(k).IsWord("FROM") Then
                        assignments.Add({start, k - 1})
                        start = k + 1
                    End If
                    If tokens(k).IsWord("FROM") Then
                        fromAt = k
                        Exit Do
                    End If
                    k += 1
                Loop
                If fromAt < 0 Then Continue Do
                Dim endAt = 0
                Dim sources = ReadSources(tokens, fromAt, Nothing, False, endAt)
                If endAt < tokens.Count AndAlso tokens(endAt).IsWord("WHERE") Then endAt = ConditionEnd(tokens, endAt + 1)
                Dim target = Unquote(tokens(setAt - 1))
                Dim bound = sources.FirstOrDefault(Function(source) source.Table IsNot Nothing AndAlso String.Equals(Unquote(source.Qualifier.Last), target, StringComparison.OrdinalIgnoreCase))
                If bound Is Nothing Then bound = sources.FirstOrDefault(Function(source) source.Table IsNot Nothing AndAlso String.Equals(Unquote(source.Table.Last), target, StringComparison.OrdinalIgnoreCase))
                If bound Is Nothing Then Continue Do
                Dim sets As New List(Of String), values As New List(Of String)
                For Each a In assignments
                    Dim eq = tokens.FindIndex(a(0), a(1) - a(0) + 1, Function(t) t.IsSymbol("="))
                    If eq < 0 Then Continue For
                    sets.Add("[" & Unquote(tokens(eq - 1)) & "] = __u.v" & sets.Count)
                    values.Add(Join(tokens.GetRange(eq + 1, a(1) - eq)) & " AS v" & values.Count)
                Next
                Dim sql = tokens(i).Before & "UPDATE " & Join(bound.Table).Trim & " AS __target SET " & String.Join(", ", sets) &
                          " FROM (SELECT " & Join(bound.Qualifier).Trim & ".rowid AS __rowid, " & String.Join(", ", values) &
                          " FROM" & Join(tokens.GetRange(fromAt + 1, endAt - fromAt - 1)) & ") AS __u WHERE __target.rowid = __u.__rowid"
                Dim rewritten = Tokenize(sql)
                tokens.RemoveRange(i, endAt - i)
                tokens.InsertRange(i, rewritten.Take(rewritten.Count - 1))
            Loop
        End Sub

        ''' <summary>The index after the ON condition that begins at s: the next JOIN or clause, or the end of its bracket or statement.</summary>
        Private Shared Function ConditionEnd(tokens As List(Of Token), s As Integer) As Integer
            Dim depth = 0, cases = 0
            For k = s To tokens.Count - 1
                Dim t = tokens(k)
                If t.IsSymbol("(") Then depth += 1
                If t.IsSymbol(")") Then depth -= 1
                If depth < 0 OrElse (depth = 0 AndAlso t.IsSymbol(";")) Then Return k
                If depth > 0 Then Continue For
                If t.IsWord("CASE") Then cases += 1
                If t.IsWord("END") AndAlso cases > 0 Then
                    cases -= 1
                ElseIf cases = 0 AndAlso ClauseWords.Contains(t.Text) AndAlso t.Kind = TokenKind.Word AndAlso
                        Not (t.IsWord("LEFT", "RIGHT") AndAlso k + 1 < tokens.Count AndAlso tokens(k + 1).IsSymbol("(")) Then
                    Return k
                End If
            Next
            Return tokens.Count - 1
        End Function

        ''' <summary>Qualifies the unqualified columns between s and e that exactly one of the sources holds; the condition's new end.</summary>
        Private Shared Function QualifyCondition(tokens As List(Of Token), s As Integer, e As Integer, sources As List(Of Source)) As Integer
            Dim k = s
            Do While k < e
                Dim t = tokens(k)
                If t.IsSymbol("(") AndAlso tokens(k + 1).IsWord("SELECT") Then
                    ' A sub-select resolves its own names.
                    k = Matching(tokens, k)
                ElseIf (t.Kind = TokenKind.Name OrElse (t.Kind = TokenKind.Word AndAlso Not IsClauseWord(t))) AndAlso Not tokens(k - 1).IsSymbol(".") AndAlso Not tokens(k + 1).IsSymbol(".", "(") Then
                    Dim name = Unquote(t)
                    Dim holders = sources.Where(Function(source) source.Holds(name)).ToList
                    If holders.Count = 1 Then
                        Dim qualifier = holders(0).Qualifier.Select(Function(q) New Token(q.Kind, q.Text, "")).ToList
                        qualifier.Add(New Token(TokenKind.Symbol, ".", ""))
                        qualifier(0).Before = t.Before
                        t.Before = ""
                        tokens.InsertRange(k, qualifier)
                        k += qualifier.Count
                        e += qualifier.Count
                    End If
                End If
                If k < 0 Then Return e
                k += 1
            Loop
            Return e
        End Function

        ''' <summary>
        ''' The SQL Server types of the select items (expression start, end and alias) whose value is a COALESCE, ISNULL,
        ''' CASE or FromX14Date: datetime when a branch is a date, else uniqueidentifier when a branch is one.
        ''' </summary>
        Private Shared Sub AddBranchTypes(tokens As List(Of Token), items As List(Of Integer()), listEnd As Integer, result As Dictionary(Of String, String), schema As Schema)
            Dim sources = If(listEnd >= 0 AndAlso tokens(listEnd).IsWord("FROM"), ReadSources(tokens, listEnd, schema, False), New List(Of Source))
            For Each item In items
                Dim name = Unquote(tokens(item(2)))
                If result.ContainsKey(name) Then Continue For
                Dim type = ExpressionType(tokens, item(0), item(1), sources)
                If type IsNot Nothing Then result(name) = type
            Next
        End Sub

        ''' <summary>The type of the expression from a to b when it is a date or a uniqueidentifier; Nothing else.</summary>
        Private Shared Function ExpressionType(tokens As List(Of Token), a As Integer, b As Integer, sources As List(Of Source)) As String
            If b < a Then Return Nothing
            Dim isCall = a + 1 < b AndAlso tokens(a + 1).IsSymbol("(") AndAlso Matching(tokens, a + 1) = b
            Dim branches As New List(Of Integer())
            If tokens(a).IsWord("CASE") AndAlso MatchingCase(tokens, a, 1) = b Then
                ' The values after THEN and ELSE of this CASE.
                Dim depth = 0, start = -1
                For k = a + 1 To b
                    If tokens(k).IsSymbol("(") OrElse tokens(k).IsWord("CASE") Then
                        depth += 1
                        Continue For
                    ElseIf tokens(k).IsSymbol(")") OrElse (tokens(k).IsWord("END") AndAlso k < b) Then
                        depth -= 1
                        Continue For
                    End If
                    If depth = 0 AndAlso tokens(k).IsWord("WHEN", "ELSE", "END") AndAlso start >= 0 Then
                        branches.Add({start, k - 1})
                        start = -1
                    End If
                    If depth = 0 AndAlso tokens(k).IsWord("THEN", "ELSE") Then start = k + 1
                Next
            ElseIf isCall AndAlso tokens(a).IsWord("COALESCE", "IFNULL") Then
                Dim start = a + 2, k = a + 2
                Do While k < b
                    If tokens(k).IsSymbol("(") Then k = Matching(tokens, k)
                    If tokens(k).IsWord("CASE") Then k = MatchingCase(tokens, k, 1)
                    If tokens(k).IsSymbol(",") Then
                        branches.Add({start, k - 1})
                        start = k + 1
                    End If
                    k += 1
                Loop
                branches.Add({start, b - 1})
            ElseIf isCall AndAlso tokens(a).IsWord("FromX14Date") Then
                Return "datetime"
            ElseIf tokens(a).IsSymbol("(") AndAlso Matching(tokens, a) = b Then
                Return ExpressionType(tokens, a + 1, b - 1, sources)
            ElseIf a = b OrElse (b = a + 2 AndAlso tokens(a + 1).IsSymbol(".")) Then
                ' A column, qualified or held by one source.
                Dim column = Unquote(tokens(b))
                Dim holders = sources.Where(Function(source) source.Holds(column) AndAlso
                                                (a = b OrElse String.Equals(Unquote(source.Qualifier(source.Qualifier.Count - 1)), Unquote(tokens(a)), StringComparison.OrdinalIgnoreCase))).ToList
                If holders.Count <> 1 Then Return Nothing
                Dim declared = holders(0).Columns.Value(column).ToLowerInvariant
                Return If(declared.Contains("date") OrElse declared.Contains("time"), "datetime", If(declared = "uniqueidentifier", declared, Nothing))
            End If
            Dim types = branches.Select(Function(br) ExpressionType(tokens, br(0), br(1), sources)).ToList
            Return If(types.Contains("datetime"), "datetime", If(types.Contains("uniqueidentifier"), "uniqueidentifier", Nothing))
        End Function

    End Class

End Namespace

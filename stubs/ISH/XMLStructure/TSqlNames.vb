' Stand-in for SQL Server's name scope in T-SQL: the part of the data source stand-in's translation
' (ISH.XMLStructure.TSqlDialect) that reads the attached databases' schema. SQL Server resolves an unqualified column
' in JOIN ... ON against the tables joined so far; SQLite against all tables of the FROM clause.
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
                If tokens(i).IsWord("FROM") Then ReadSources(tokens, i, schema)
                i += 1
            Loop
        End Sub

        ''' <summary>The table sources of the FROM clause at fromAt, in their order; their ON conditions are qualified on the way.</summary>
        Private Shared Function ReadSources(tokens As List(Of Token), fromAt As Integer, schema As Schema) As List(Of Source)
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
                    p = QualifyCondition(tokens, p + 1, e, sources)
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
            Return sources
        End Function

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

    End Class

End Namespace

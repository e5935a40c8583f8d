' Stand-in for SQL Server's T-SQL dialect behind the host's data source (ISH.XMLStructure.ISHDataSource).
' SQL Server runs the project's T-SQL as it is written; the data source stand-in runs it on SQLite, so each
' statement is rewritten into SQLite's SQL before it runs, token by token (string literals, [names] and
' comments stay as written), and the built-in functions of SQL Server that SQLite lacks are registered on
' the connection, computing SQL Server's result from their inputs.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace ISH.XMLStructure

    Partial Public Class ISHDataSource

        ''' <summary>One statement of T-SQL in SQLite's dialect (see <see cref="TSqlDialect"/>); a text already translated stays as it is.</summary>
        Friend Shared Function ToSqliteDialect(sql As String, Optional connection As SqliteConnection = Nothing) As String
            Return TSqlDialect.Translate(DatabaseObjects.RewriteCalls(sql, connection), connection)
        End Function

    End Class

    ''' <summary>
    ''' Rewrites one T-SQL statement into SQLite's SQL: SET options are dropped (CONCAT_NULL_YIELDS_NULL OFF
    ''' holds for the rest of the text), UPDATE ... FROM updates the target's rows that its FROM gives, TOP n
    ''' becomes LIMIT n of its SELECT, DELETE without FROM gets it,
    ''' a number written against a keyword is parted from it, N'text' is 'text', a Guid written as text is
    ''' lower-case as the data source stores Guids, @@IDENTITY is last_insert_rowid(), IDENT_CURRENT('table')
    ''' the table's highest key; LEFT( RIGHT( ISNULL( CONVERT( TRY_CONVERT( and the date parts of DATEADD,
    ''' DATEDIFF and DATEPART call the functions that <see cref="RegisterFunctions"/> puts on the connection,
    ''' and a + b is TSQL_ADD(a, b), which decides by the values as SQL Server does by the operand types.
    ''' </summary>
    Friend NotInheritable Class TSqlDialect

        Private Enum TokenKind
            Literal
            Name
            Word
            Param
            Number
            Symbol
        End Enum

        ''' <summary>A token of the statement, with the white space and comments written before it.</summary>
        Private Class Token
            Public Kind As TokenKind
            Public Text As String
            Public Before As String

            Public Sub New(kind As TokenKind, text As String, Optional before As String = " ")
                Me.Kind = kind
                Me.Text = text
                Me.Before = before
            End Sub

            Public Function IsWord(ParamArray words As String()) As Boolean
                Return Kind = TokenKind.Word AndAlso words.Any(Function(w) String.Equals(w, Text, StringComparison.OrdinalIgnoreCase))
            End Function

            Public Function IsSymbol(ParamArray symbols As String()) As Boolean
                Return Kind = TokenKind.Symbol AndAlso symbols.Contains(Text)
            End Function
        End Class

        ''' <summary>Words that end no operand: an operand to the left of + stops before them.</summary>
        Private Shared ReadOnly Keywords As New HashSet(Of String)({"SELECT", "WHERE", "AND", "OR", "NOT", "LIKE", "IN", "IS", "THEN", "WHEN", "ELSE",
            "AS", "ON", "BY", "SET", "RETURN", "CASE", "BETWEEN", "VALUES", "FROM", "TOP", "DISTINCT", "EXISTS", "HAVING", "UNION", "ALL", "INTO",
            "JOIN", "PRINT", "IF", "WHILE", "DECLARE", "BEGIN", "ESCAPE", "ORDER", "GROUP", "LIMIT", "EXCEPT", "INTERSECT", "ANY", "SOME"}, StringComparer.OrdinalIgnoreCase)

        Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.FFFFFFF"

        Public Shared Function Translate(sql As String, Optional connection As SqliteConnection = Nothing) As String
            If String.IsNullOrEmpty(sql) Then Return sql
            Dim tokens = Tokenize(sql)
            CollateTextColumns(tokens)
            Dim concatNullYieldsNull = DropSetOptions(tokens)
            tokens = UpdateFrom(tokens)
            If connection IsNot Nothing Then QualifyJoinNames(tokens, New Schema(connection))
            Dim i = 0
            Do While i < tokens.Count
                RewriteAt(tokens, i)
                i += 1
            Loop
            For i = tokens.Count - 1 To 1 Step -1
                If tokens(i).IsWord("TOP") AndAlso (tokens(i - 1).IsWord("SELECT") OrElse (tokens(i - 1).IsWord("DISTINCT", "ALL") AndAlso i > 1 AndAlso tokens(i - 2).IsWord("SELECT"))) Then TopToLimit(tokens, i)
            Next
            RewritePlus(tokens, concatNullYieldsNull)
            CollateOrderBy(tokens)
            Return Join(tokens)
        End Function

        ''' <summary>The names of the parameters that the SQL text holds, each spelling once.</summary>
        Public Shared Function ParameterNames(sql As String) As IEnumerable(Of String)
            Return Tokenize(sql).Where(Function(t) t.Kind = TokenKind.Param AndAlso Not t.Text.StartsWith("@@")).Select(Function(t) t.Text).Distinct(StringComparer.Ordinal)
        End Function

        ''' <summary>
        ''' The SQL Server types of the translated statement's result columns that SQLite declares no type for, by
        ''' column name: an expression under an alias whose type the text shows (<see cref="ExpressionType"/>).
        ''' So a result without rows has its columns typed as one with rows, and the two merge.
        ''' </summary>
        ''' <param name="parameterType">The type of a parameter's value.</param>
        ''' <param name="columnType">The declared type of the one column of a query (SELECT t.col FROM ... LIMIT 0).</param>
        Public Shared Function ColumnTypes(sql As String, parameterType As Func(Of String, String), columnType As Func(Of String, String)) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim tokens = Tokenize(sql)
            Dim i = tokens.FindIndex(Function(t) t.IsWord("SELECT"))
            If i < 0 OrElse i + 1 >= tokens.Count Then Return result
            ' The select list's items (first and last token of the expression, the alias) and the FROM clause after it.
            Dim items As New List(Of Integer())
            Dim e = i
            Do
                Dim start = If(tokens(e + 1).IsWord("DISTINCT", "ALL"), e + 2, e + 1)
                e = start
                Do While e < tokens.Count - 1 AndAlso Not tokens(e).IsSymbol(",", ";", ")") AndAlso Not tokens(e).IsWord("FROM", "INTO", "UNION")
                    e = If(tokens(e).IsSymbol("(") OrElse tokens(e).IsWord("CASE"), Matching(tokens, e), e) + 1
                    If e = 0 Then Return result
                Loop
                Dim aliasAt = e - 1, last = If(e - 2 > start AndAlso tokens(e - 2).IsWord("AS"), e - 3, e - 2)
                If last >= start AndAlso (tokens(aliasAt).Kind = TokenKind.Word OrElse tokens(aliasAt).Kind = TokenKind.Name) Then items.Add({start, last, aliasAt})
            Loop While tokens(e).IsSymbol(",")
            Dim from As String = Nothing
            If tokens(e).IsWord("FROM") Then
                Dim fromEnd = e + 1, depth = 0
                Do While fromEnd < tokens.Count - 1 AndAlso Not (depth = 0 AndAlso (tokens(fromEnd).IsSymbol(";", ")") OrElse
                        tokens(fromEnd).IsWord("WHERE", "GROUP", "HAVING", "ORDER", "UNION", "EXCEPT", "INTERSECT", "LIMIT")))
                    If tokens(fromEnd).IsSymbol("(") Then depth += 1
                    If tokens(fromEnd).IsSymbol(")") Then depth -= 1
                    fromEnd += 1
                Loop
                from = String.Concat(tokens.Skip(e + 1).Take(fromEnd - e - 1).Select(Function(t) t.Before & t.Text))
            End If
            Dim columnOf = Function(column As String) If(from Is Nothing, Nothing, columnType("SELECT " & column & " FROM" & from & " LIMIT 0"))
            For Each item In items.Where(Function(x) Not IsColumn(tokens, x(0), x(1)))
                Dim type = ExpressionType(tokens, item(0), item(1), parameterType, columnOf)
                Dim name = tokens(item(2)).Text
                If type IsNot Nothing Then result(If(tokens(item(2)).Kind = TokenKind.Name, name.Substring(1, name.Length - 2), name)) = type
            Next
            Return result
        End Function

        ''' <summary>
        ''' The SQL Server type of the expression from index first to last, where the text shows it: a CONVERT, TRY_CONVERT
        ''' or CAST (convert(bit, 0)), a constant ('text', 0, 1.5, NULL, which SQL Server types int), a parameter, a CASE
        ''' whose first THEN gives a type, a + that joins written text (a.NAME + ' (' + b.NAME + ')'), COUNT (int),
        ''' MIN, MAX, SUM or AVG, which keep their argument's type, and there a column's declared type; Nothing where it doesn't.
        ''' </summary>
        Private Shared Function ExpressionType(tokens As List(Of Token), first As Integer, last As Integer, parameterType As Func(Of String, String), columnOf As Func(Of String, String)) As String
            If IsColumn(tokens, first, last) Then Return columnOf(String.Concat(tokens.Skip(first).Take(last - first + 1).Select(Function(t) t.Text)))
            If first = last Then Return If(tokens(first).Kind = TokenKind.Param, parameterType(tokens(first).Text), ConstantType(tokens(first)))
            If tokens(first).IsSymbol("(") AndAlso Matching(tokens, first) = last Then Return ExpressionType(tokens, first + 1, last - 1, parameterType, columnOf)
            If tokens(first).IsWord("CASE") AndAlso Matching(tokens, first) = last Then
                ' The branches after THEN and ELSE: the first that isn't NULL gives the type; all NULL is int.
                Dim k = first + 1, allNull = True
                Do While k < last
                    If tokens(k).IsWord("THEN", "ELSE") Then
                        Dim branchEnd = k + 1
                        Do While branchEnd < last AndAlso Not tokens(branchEnd).IsWord("WHEN", "ELSE", "END")
                            branchEnd = If(tokens(branchEnd).IsSymbol("(") OrElse tokens(branchEnd).IsWord("CASE"), Matching(tokens, branchEnd), branchEnd) + 1
                            If branchEnd = 0 Then Return Nothing
                        Loop
                        If Not (branchEnd = k + 2 AndAlso tokens(k + 1).IsWord("NULL")) Then
                            allNull = False
                            Dim type = ExpressionType(tokens, k + 1, branchEnd - 1, parameterType, columnOf)
                            If type IsNot Nothing Then Return type
                        End If
                        k = branchEnd
                    Else
                        k = If(tokens(k).IsSymbol("(") OrElse tokens(k).IsWord("CASE"), Matching(tokens, k), k) + 1
                        If k = 0 Then Return Nothing
                    End If
                Loop
                Return If(allNull, "int", Nothing)
            End If
            If last > first + 1 AndAlso tokens(last).IsSymbol(")") AndAlso tokens(first + 1).IsSymbol("(") AndAlso Matching(tokens, first + 1) = last Then
                Dim fn = tokens(first)
                If fn.IsWord("TSQL_CONVERT", "TSQL_TRY_CONVERT") AndAlso tokens(first + 2).Kind = TokenKind.Literal Then Return tokens(first + 2).Text.Trim("'"c)
                If fn.IsWord("COUNT") Then Return "int"
                If fn.IsWord("FromX14Date") Then Return "datetime"
                If fn.IsWord("COALESCE", "IFNULL") Then
                    ' The type of highest precedence among the arguments that aren't NULL: a date before the others.
                    Dim types As New List(Of String)
                    Dim k = first + 2, start = first + 2
                    Do While k <= last
                        If k = last OrElse tokens(k).IsSymbol(",") Then
                            If Not (k = start + 1 AndAlso tokens(start).IsWord("NULL")) Then types.Add(ExpressionType(tokens, start, k - 1, parameterType, columnOf))
                            start = k + 1
                        ElseIf tokens(k).IsSymbol("(") OrElse tokens(k).IsWord("CASE") Then
                            k = Matching(tokens, k)
                        End If
                        If k < 0 Then Return Nothing
                        k += 1
                    Loop
                    Return If(types.FirstOrDefault(Function(t) t IsNot Nothing AndAlso (t.Contains("date") OrElse t.Contains("time"))), types.FirstOrDefault(Function(t) t IsNot Nothing))
                End If
                If fn.IsWord("CAST") Then
                    Dim asAt = tokens.FindLastIndex(last, last - first, Function(t) t.IsWord("AS"))
                    Return If(asAt > first + 2 AndAlso asAt + 1 < last, tokens(asAt + 1).Text, Nothing)
                End If
                ' a + 'text': SQL Server joins text (with a number or date beside it the statement fails).
                If fn.IsWord("TSQL_ADD", "TSQL_ADD_NN") AndAlso Enumerable.Range(first + 2, last - first - 2).Any(Function(k) tokens(k).Kind = TokenKind.Literal AndAlso
                        ((tokens(k - 1).IsSymbol("(") AndAlso tokens(k - 2).IsWord("TSQL_ADD", "TSQL_ADD_NN")) OrElse
                         (tokens(k - 1).IsSymbol(",") AndAlso tokens(k + 1).IsSymbol(")") AndAlso tokens(Matching(tokens, k + 1, -1) - 1).IsWord("TSQL_ADD", "TSQL_ADD_NN")))) Then Return "nvarchar"
                If fn.IsWord("MIN", "MAX", "SUM", "AVG") Then
                    Return ExpressionType(tokens, If(tokens(first + 2).IsWord("DISTINCT", "ALL"), first + 3, first + 2), last - 1, parameterType, columnOf)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>Whether the tokens from first to last name a column ([t].col), whose declared type SQLite knows.</summary>
        Private Shared Function IsColumn(tokens As List(Of Token), first As Integer, last As Integer) As Boolean
            Return Not tokens(first).IsWord("NULL") AndAlso tokens.Skip(first).Take(last - first + 1).All(Function(t) t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Name OrElse t.IsSymbol("."))
        End Function

        ''' <summary>The SQL Server type of a constant: nvarchar, int, decimal, float, or int for NULL; Nothing for any other token.</summary>
        Private Shared Function ConstantType(t As Token) As String
            If t.Kind = TokenKind.Literal Then Return "nvarchar"
            If t.Kind = TokenKind.Number Then Return If(t.Text.ToUpperInvariant.Contains("E"), "float", If(t.Text.Contains("."), "decimal", "int"))
            If t.IsWord("NULL") Then Return "int"
            Return Nothing
        End Function

#Region "Tokens"

        Private Shared Function Tokenize(sql As String) As List(Of Token)
            Dim tokens As New List(Of Token)
            Dim i = 0, n = sql.Length, before = 0
            Dim at = Function(k As Integer) If(k < n, sql(k), ChrW(0))
            Do While i < n
                Dim c = sql(i), start = i, first = i
                Dim kind As TokenKind
                If Char.IsWhiteSpace(c) Then
                    i += 1
                    Continue Do
                ElseIf c = "-"c AndAlso at(i + 1) = "-"c Then
                    Do While i < n AndAlso sql(i) <> vbLf
                        i += 1
                    Loop
                    Continue Do
                ElseIf c = "/"c AndAlso at(i + 1) = "*"c Then
                    Dim close = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(close < 0, n, close + 2)
                    Continue Do
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso at(i + 1) = "'"c) Then
                    If c <> "'"c Then start += 1
                    i = start + 1
                    Do While i < n AndAlso Not (sql(i) = "'"c AndAlso at(i + 1) <> "'"c)
                        i += If(sql(i) = "'"c, 2, 1)
                    Loop
                    i += 1
                    kind = TokenKind.Literal
                ElseIf c = "["c OrElse c = """"c Then
                    Dim close = If(c = "["c, "]"c, """"c)
                    i += 1
                    Do While i < n AndAlso Not (sql(i) = close AndAlso at(i + 1) <> close)
                        i += If(sql(i) = close, 2, 1)
                    Loop
                    i += 1
                    kind = TokenKind.Name
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(at(i + 1))) Then
                    i += 1
                    Do While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                        i += 1
                    Loop
                    If (at(i) = "e"c OrElse at(i) = "E"c) AndAlso (Char.IsDigit(at(i + 1)) OrElse ((at(i + 1) = "+"c OrElse at(i + 1) = "-"c) AndAlso Char.IsDigit(at(i + 2)))) Then
                        i += 2
                        Do While i < n AndAlso Char.IsDigit(sql(i))
                            i += 1
                        Loop
                    End If
                    kind = TokenKind.Number
                ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                    i += 1
                    Do While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c OrElse sql(i) = "@"c)
                        i += 1
                    Loop
                    kind = If(c = "@"c, TokenKind.Param, TokenKind.Word)
                Else
                    i += If({"<=", ">=", "<>", "!=", "!<", "!>", "||"}.Contains(sql.Substring(i, Math.Min(2, n - i))), 2, 1)
                    kind = TokenKind.Symbol
                End If
                tokens.Add(New Token(kind, sql.Substring(start, i - start), sql.Substring(before, first - before)))
                before = i
            Loop
            ' The white space and comments after the last token, before which a LIMIT goes.
            tokens.Add(New Token(TokenKind.Symbol, "", sql.Substring(before)))
            Return tokens
        End Function

        Private Shared Function Join(tokens As List(Of Token)) As String
            Dim sb As New StringBuilder
            For i = 0 To tokens.Count - 1
                sb.Append(tokens(i).Before)
                ' 1ORDER BY: T-SQL reads a number and a keyword, SQLite one unknown token.
                If i > 0 AndAlso tokens(i).Before = "" AndAlso tokens(i - 1).Kind = TokenKind.Number AndAlso tokens(i).Kind = TokenKind.Word Then sb.Append(" "c)
                sb.Append(tokens(i).Text)
            Next
            Return sb.ToString
        End Function

        ''' <summary>The index of the bracket that closes (step 1) or opens (step -1) the one at index i; of the END or CASE where that is a CASE or END.</summary>
        Private Shared Function Matching(tokens As List(Of Token), i As Integer, Optional stepBy As Integer = 1) As Integer
            Dim isCase = tokens(i).IsWord("CASE", "END")
            Dim depth = 0
            Do While i >= 0 AndAlso i < tokens.Count
                If If(isCase, tokens(i).IsWord("CASE"), tokens(i).IsSymbol("(")) Then depth += stepBy
                If If(isCase, tokens(i).IsWord("END"), tokens(i).IsSymbol(")")) Then depth -= stepBy
                If depth = 0 Then Return i
                i += stepBy
            Loop
            Return -1
        End Function

#End Region

#Region "Statements"

        ''' <summary>
        ''' UPDATE target SET col = expr, ... FROM table [AS] alias joins [WHERE cond], the target being the table or its alias:
        ''' SQL Server updates the target's rows that the FROM gives, each with its values of one joined row. SQLite's
        ''' UPDATE FROM would join the target a second time, so here each value is a subquery on the same FROM and the
        ''' rows are those whose rowid the FROM gives: UPDATE table AS __target SET col = (SELECT expr FROM ... WHERE
        ''' alias.rowid = __target.rowid AND (cond) LIMIT 1), ... WHERE rowid IN (SELECT alias.rowid FROM ... WHERE cond).
        ''' </summary>
        Private Shared Function UpdateFrom(tokens As List(Of Token)) As List(Of Token)
            If tokens.Count < 2 OrElse Not tokens(0).IsWord("UPDATE") Then Return tokens
            Dim ends = Function(word As String, first As Integer) As Integer
                           Dim level = 0
                           For k = first To tokens.Count - 1
                               If tokens(k).IsSymbol("(") Then level += 1
                               If tokens(k).IsSymbol(")") Then level -= 1
                               If level = 0 AndAlso (tokens(k).IsWord(word) OrElse tokens(k).IsSymbol(";")) Then Return k
                           Next
                           Return tokens.Count - 1
                       End Function
            Dim setAt = ends("SET", 1), fromAt = ends("FROM", setAt), whereAt = ends("WHERE", fromAt), last = ends(";", whereAt)
            If Not tokens(setAt).IsWord("SET") OrElse Not tokens(fromAt).IsWord("FROM") Then Return tokens
            Dim text = Function(first As Integer, afterLast As Integer) String.Concat(tokens.Skip(first).Take(afterLast - first).Select(Function(t) t.Before & t.Text))
            Dim plain = Function(first As Integer, afterLast As Integer) String.Concat(tokens.Skip(first).Take(afterLast - first).Select(Function(t) t.Text.Trim("["c, "]"c))).ToLowerInvariant
            Dim target = plain(1, setAt)
            ' The FROM's table references: after FROM or JOIN, a name [AS] alias.
            Dim table As String = Nothing, targetAlias As String = Nothing
            For k = fromAt To whereAt - 1
                If Not (k = fromAt OrElse tokens(k).IsWord("JOIN")) Then Continue For
                Dim nameEnd = k + 1
                Do While nameEnd + 1 < whereAt AndAlso tokens(nameEnd + 1).IsSymbol(".")
                    nameEnd += 2
                Loop
                Dim aliasAt = If(nameEnd + 1 < whereAt AndAlso tokens(nameEnd + 1).IsWord("AS"), nameEnd + 2, nameEnd + 1)
                Dim hasAlias = aliasAt < whereAt AndAlso (tokens(aliasAt).Kind = TokenKind.Name OrElse (tokens(aliasAt).Kind = TokenKind.Word AndAlso
                    Not tokens(aliasAt).IsWord("ON", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "JOIN", "WHERE")))
                Dim name = If(hasAlias, plain(aliasAt, aliasAt + 1), plain(k + 1, nameEnd + 1))
                If name = target OrElse plain(k + 1, nameEnd + 1) = target Then
                    table = text(k + 1, nameEnd + 1)
                    targetAlias = If(hasAlias, tokens(aliasAt).Text, table)
                    Exit For
                End If
            Next
            If table Is Nothing Then Return tokens
            Dim from = text(fromAt + 1, whereAt), condition = If(whereAt < last, text(whereAt + 1, last), Nothing)
            Dim assignments As New List(Of String)
            Dim start = setAt + 1, depth = 0
            For k = setAt + 1 To fromAt
                If tokens(k).IsSymbol("(") Then depth += 1
                If tokens(k).IsSymbol(")") Then depth -= 1
                If k = fromAt OrElse (depth = 0 AndAlso tokens(k).IsSymbol(",")) Then
                    ' col = expr, the column perhaps written with its table (pidx.NAME).
                    Dim equals = tokens.FindIndex(start, Function(t) t.IsSymbol("="))
                    assignments.Add(" " & tokens(equals - 1).Text & " = (SELECT" & text(equals + 1, k) & " FROM" & from & " WHERE " & targetAlias & ".rowid = __target.rowid" &
                                    If(condition Is Nothing, "", " AND (" & condition & ")") & " LIMIT 1)")
                    start = k + 1
                End If
            Next
            Dim sql = "UPDATE " & table.Trim & " AS __target SET" & String.Join(",", assignments) & " WHERE rowid IN (SELECT " & targetAlias & ".rowid FROM" & from &
                      If(condition Is Nothing, "", " WHERE " & condition) & ")" & text(last, tokens.Count)
            Return Tokenize(sql)
        End Function

        ''' <summary>
        ''' CREATE TABLE name (...): each text column (char, varchar, nchar, nvarchar, text, ntext, sysname) compares by SQL Server's
        ''' collation (COLLATE TSQL, see <see cref="RegisterFunctions"/>), so that =, IN, DISTINCT, GROUP BY and keys ignore case as there.
        ''' </summary>
        Private Shared Sub CollateTextColumns(tokens As List(Of Token))
            Dim i = 0
            Do While i < tokens.Count
                Dim create = i
                i += 1
                If Not tokens(create).IsWord("CREATE") Then Continue Do
                Dim open = tokens.FindIndex(create, Function(t) t.IsSymbol("(", ";") OrElse t.IsWord("AS"))
                If open < create + 3 OrElse Not tokens(open).IsSymbol("(") OrElse Not tokens.Skip(create + 1).Take(2).Any(Function(t) t.IsWord("TABLE")) OrElse
                   Not tokens.Skip(create + 1).Take(open - create - 1).All(Function(t) t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Name OrElse t.IsSymbol(".")) Then Continue Do
                Dim close = Matching(tokens, open), k = open + 1
                Do While k > 0 AndAlso k + 1 < close
                    ' A column definition: its name, its type, perhaps its size.
                    If tokens(k + 1).IsWord("char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname") Then
                        Dim typeEnd = If(tokens(k + 2).IsSymbol("("), Matching(tokens, k + 2), k + 1)
                        If Not tokens(typeEnd + 1).IsWord("COLLATE") Then
                            tokens.InsertRange(typeEnd + 1, {New Token(TokenKind.Word, "COLLATE"), New Token(TokenKind.Word, "TSQL")})
                            close += 2
                        End If
                    End If
                    ' On to the next definition, after the comma at the table's level.
                    Do While k > 0 AndAlso k < close AndAlso Not tokens(k).IsSymbol(",")
                        k = If(tokens(k).IsSymbol("("), Matching(tokens, k), k) + 1
                    Loop
                    k += 1
                Loop
                i = Math.Max(i, close)
            Loop
        End Sub

        ''' <summary>Drops SET option [, option] ON|OFF; False when CONCAT_NULL_YIELDS_NULL is set OFF.</summary>
        Private Shared Function DropSetOptions(tokens As List(Of Token)) As Boolean
            Dim concatNullYieldsNull = True
            Dim i = 0
            Do While i < tokens.Count
                Dim k = i + 1
                Do While tokens(i).IsWord("SET") AndAlso k + 1 < tokens.Count AndAlso tokens(k).Kind = TokenKind.Word AndAlso Not tokens(k).IsWord("ON", "OFF") AndAlso tokens(k + 1).IsSymbol(",")
                    k += 2
                Loop
                If tokens(i).IsWord("SET") AndAlso k + 1 < tokens.Count AndAlso tokens(k).Kind = TokenKind.Word AndAlso tokens(k + 1).IsWord("ON", "OFF") Then
                    If tokens.Skip(i + 1).Take(k - i).Any(Function(t) t.IsWord("CONCAT_NULL_YIELDS_NULL")) Then concatNullYieldsNull = tokens(k + 1).IsWord("ON")
                    Dim last = If(k + 2 < tokens.Count AndAlso tokens(k + 2).IsSymbol(";"), k + 2, k + 1)
                    If last + 1 < tokens.Count Then tokens(last + 1).Before = tokens(i).Before & tokens(last + 1).Before
                    tokens.RemoveRange(i, last - i + 1)
                Else
                    i += 1
                End If
            Loop
            Return concatNullYieldsNull
        End Function

        ''' <summary>SELECT TOP n / TOP (n) at index i: the count goes as LIMIT to the end of its SELECT (its bracket, or the statement's end).</summary>
        Private Shared Sub TopToLimit(tokens As List(Of Token), i As Integer)
            If i + 1 >= tokens.Count Then Return
            Dim last = If(tokens(i + 1).IsSymbol("("), Matching(tokens, i + 1), i + 1)
            Dim count = tokens.GetRange(i + 1, last - i)
            tokens.RemoveRange(i, last - i + 1)
            Dim e = i, depth = 0
            Do While e < tokens.Count
                If tokens(e).IsSymbol("(") Then depth += 1
                If tokens(e).IsSymbol(")") Then depth -= 1
                If depth < 0 OrElse e = tokens.Count - 1 OrElse (depth = 0 AndAlso tokens(e).IsSymbol(";")) Then Exit Do
                e += 1
            Loop
            count(0).Before = " "
            count.Insert(0, New Token(TokenKind.Word, "LIMIT"))
            tokens.InsertRange(e, count)
        End Sub

        ''' <summary>Each term of ORDER BY sorts text as SQL Server's collation does (COLLATE TSQL, see <see cref="RegisterFunctions"/>).</summary>
        Private Shared Sub CollateOrderBy(tokens As List(Of Token))
            Dim i = -1
            Do While i + 2 < tokens.Count
                i += 1
                If Not (tokens(i).IsWord("ORDER") AndAlso tokens(i + 1).IsWord("BY")) Then Continue Do
                Dim k = i + 2, depth = 0
                Do While k < tokens.Count
                    Dim t = tokens(k)
                    If t.IsSymbol("(") Then depth += 1
                    If t.IsSymbol(")") Then depth -= 1
                    Dim ends = k = tokens.Count - 1 OrElse depth < 0 OrElse (depth = 0 AndAlso (t.IsSymbol(",", ";") OrElse t.IsWord("LIMIT", "UNION", "EXCEPT", "INTERSECT", "OFFSET", "FOR", "OPTION") OrElse
                               (t.Kind = TokenKind.Word AndAlso {"SELECT", "INSERT", "UPDATE", "DELETE", "IF", "DECLARE", "SET", "EXEC", "END", "ELSE", "BEGIN"}.Contains(t.Text.ToUpperInvariant) AndAlso Not MatchingCaseOpen(tokens, i + 2, k))))
                    If ends Then
                        Dim at = If(tokens(k - 1).IsWord("ASC", "DESC"), k - 1, k)
                        tokens.InsertRange(at, {New Token(TokenKind.Word, "COLLATE"), New Token(TokenKind.Word, "TSQL")})
                        k += 2
                        If Not (depth = 0 AndAlso tokens(k).IsSymbol(",")) Then Exit Do
                    End If
                    k += 1
                Loop
            Loop
        End Sub

        ''' <summary>Whether a CASE opened between from and k is still open at k (an END or ELSE at k belongs to it).</summary>
        Private Shared Function MatchingCaseOpen(tokens As List(Of Token), from As Integer, k As Integer) As Boolean
            Dim cases = 0
            For j = from To k - 1
                If tokens(j).IsWord("CASE") Then cases += 1
                If tokens(j).IsWord("END") Then cases -= 1
            Next
            Return cases > 0
        End Function

#End Region

#Region "Functions"

        ''' <summary>The rewrites of single tokens and function calls at index i.</summary>
        Private Shared Sub RewriteAt(tokens As List(Of Token), i As Integer)
            Dim t = tokens(i)
            Dim nextIsBracket = i + 1 < tokens.Count AndAlso tokens(i + 1).IsSymbol("(")
            If t.Kind = TokenKind.Literal AndAlso Regex.IsMatch(t.Text, "^'[0-9a-f]{8}-([0-9a-f]{4}-){3}[0-9a-f]{12}'$", RegexOptions.IgnoreCase) Then
                ' SQL Server compares a Guid with its text ignoring case; the data source stores Guids as lower-case text.
                t.Text = t.Text.ToLowerInvariant
            ElseIf t.Kind = TokenKind.Param AndAlso String.Equals(t.Text, "@@IDENTITY", StringComparison.OrdinalIgnoreCase) Then
                t.Kind = TokenKind.Word
                t.Text = "last_insert_rowid()"
            ElseIf t.IsWord("SCOPE_IDENTITY") AndAlso nextIsBracket Then
                t.Text = "last_insert_rowid"
            ElseIf t.IsWord("DELETE") AndAlso i + 1 < tokens.Count AndAlso (i = 0 OrElse Not (tokens(i - 1).IsWord("ON", "FOR", "AFTER", "BEFORE", "OF") OrElse tokens(i - 1).IsSymbol(","))) AndAlso
                    Not tokens(i + 1).IsWord("FROM") AndAlso tokens(i + 1).Kind <> TokenKind.Symbol Then
                tokens.Insert(i + 1, New Token(TokenKind.Word, "FROM"))
            ElseIf t.Kind = TokenKind.Param AndAlso i > 0 AndAlso i + 2 < tokens.Count AndAlso (tokens(i - 1).IsWord("WHERE", "AND", "OR", "ON", "WHEN", "NOT") OrElse tokens(i - 1).IsSymbol("(")) AndAlso
                    tokens(i + 1).IsSymbol("=", "<>", "!=", "<", ">", "<=", ">=") AndAlso (tokens(i + 2).Kind = TokenKind.Number OrElse (tokens(i + 2).IsSymbol("-") AndAlso tokens(i + 3).Kind = TokenKind.Number)) Then
                ' SQL Server compares a text parameter with a number as a number (@kat = -1 with '-1'); SQLite puts every text after every number.
                t.Text = "CAST(" & t.Text & " AS NUMERIC)"
            ElseIf Not nextIsBracket OrElse (i > 0 AndAlso tokens(i - 1).IsSymbol(".")) Then
                Return
            ElseIf t.IsWord("LEFT") Then
                ' LEFT is a keyword in SQLite; LEFT JOIN has no bracket after it.
                t.Text = "LEFT_STRING"
            ElseIf t.IsWord("RIGHT") Then
                t.Text = "RIGHT_STRING"
            ElseIf t.IsWord("ISNULL") Then
                ' ISNULL is an operator in SQLite and can't be a function.
                t.Text = "IFNULL"
            ElseIf t.IsWord("CONVERT", "TRY_CONVERT") AndAlso i + 2 < tokens.Count AndAlso tokens(i + 2).Kind = TokenKind.Word Then
                ' CONVERT(type[(n)], value[, style]) is TSQL_CONVERT('type[(n)]', value[, style]).
                Dim typeEnd = If(i + 3 < tokens.Count AndAlso tokens(i + 3).IsSymbol("("), Matching(tokens, i + 3), i + 2)
                Dim type = String.Concat(tokens.Skip(i + 2).Take(typeEnd - i - 1).Select(Function(x) x.Text))
                t.Text = If(t.IsWord("CONVERT"), "TSQL_CONVERT", "TSQL_TRY_CONVERT")
                tokens.RemoveRange(i + 2, typeEnd - i - 1)
                tokens.Insert(i + 2, New Token(TokenKind.Literal, "'" & type.ToLowerInvariant & "'", ""))
            ElseIf t.IsWord("IDENT_CURRENT") AndAlso i + 3 < tokens.Count AndAlso tokens(i + 3).IsSymbol(")") AndAlso Regex.IsMatch(tokens(i + 2).Text, "^'[\w.\[\]]+'$") Then
                ' IDENT_CURRENT('table'): the last key that the table's identity gave, 1 (its seed) while it has none.
                Dim query = Tokenize("(SELECT IFNULL(MAX(rowid), 1) FROM " & tokens(i + 2).Text.Trim("'"c) & ")")
                query(0).Before = t.Before
                tokens.RemoveRange(i, 4)
                tokens.InsertRange(i, query.Take(query.Count - 1))
            ElseIf t.IsWord("DATEADD", "DATEDIFF", "DATEPART") AndAlso i + 2 < tokens.Count AndAlso tokens(i + 2).Kind = TokenKind.Word Then
                ' The date part is a bare word in T-SQL.
                tokens(i + 2).Kind = TokenKind.Literal
                tokens(i + 2).Text = "'" & tokens(i + 2).Text.ToLowerInvariant & "'"
            End If
        End Sub

        ''' <summary>Registers the functions of SQL Server that the translated statements call.</summary>
        Public Shared Sub RegisterFunctions(connection As SqliteConnection)
            connection.CreateFunction("TSQL_ADD", Function(a As Object, b As Object) Add(a, b, True))
            connection.CreateFunction("TSQL_ADD_NN", Function(a As Object, b As Object) Add(a, b, False))
            connection.CreateFunction("TSQL_CONVERT", Function(type As String, value As Object) Convert(type, value, Nothing, False))
            connection.CreateFunction("TSQL_CONVERT", Function(type As String, value As Object, style As Object) Convert(type, value, style, False))
            connection.CreateFunction("TSQL_TRY_CONVERT", Function(type As String, value As Object) Convert(type, value, Nothing, True))
            connection.CreateFunction("TSQL_TRY_CONVERT", Function(type As String, value As Object, style As Object) Convert(type, value, style, True))
            connection.CreateFunction("GETDATE", Function() Date.Now)
            connection.CreateFunction("LEN", Function(text As String) If(text Is Nothing, New Integer?, text.TrimEnd(" "c).Length))
            connection.CreateFunction("NEWID", Function() Guid.NewGuid.ToString)
            connection.CreateFunction("LEFT_STRING", Function(text As String, length As Long) If(text Is Nothing, Nothing, text.Substring(0, CInt(Math.Min(Math.Max(length, 0), text.Length)))))
            connection.CreateFunction("RIGHT_STRING", Function(text As String, length As Long) If(text Is Nothing, Nothing, text.Substring(text.Length - CInt(Math.Min(Math.Max(length, 0), text.Length)))))
            connection.CreateFunction("REVERSE", Function(text As String) If(text Is Nothing, Nothing, New String(text.Reverse.ToArray)))
            ' SQL Server's collation ignores case, and its LOWER and UPPER know every letter, not SQLite's ASCII alone.
            connection.CreateFunction("REPLACE", Function(text As String, find As String, replacement As String) If(text Is Nothing OrElse find Is Nothing OrElse replacement Is Nothing, Nothing,
                If(find = "", text, Regex.Replace(text, Regex.Escape(find), replacement.Replace("$", "$$"), RegexOptions.IgnoreCase))))
            connection.CreateFunction("LOWER", Function(text As String) text?.ToLowerInvariant)
            connection.CreateFunction("UPPER", Function(text As String) text?.ToUpperInvariant)
            connection.CreateFunction("CHARINDEX", Function(find As String, text As String) CharIndex(find, text, 1))
            connection.CreateFunction("CHARINDEX", Function(find As String, text As String, start As Long) CharIndex(find, text, start))
            connection.CreateFunction("ISDATE", Function(value As Object) If(TypeOf value Is String AndAlso ToDate(value, Nothing).HasValue, 1, 0))
            connection.CreateFunction("ISNUMERIC", Function(value As Object) If(IsNumber(value) OrElse (TypeOf value Is String AndAlso Double.TryParse(CStr(value).Trim, NumberStyles.Any, CultureInfo.InvariantCulture, Nothing)), 1, 0))
            connection.CreateFunction("YEAR", Function(value As Object) DatePart("year", value))
            connection.CreateFunction("MONTH", Function(value As Object) DatePart("month", value))
            connection.CreateFunction("DAY", Function(value As Object) DatePart("day", value))
            connection.CreateFunction("DATEPART", Function(part As String, value As Object) DatePart(part, value))
            connection.CreateFunction("DATEADD", Function(part As String, number As Object, value As Object) DateAdd(part, number, value))
            connection.CreateFunction("DATEDIFF", Function(part As String, first As Object, second As Object) DateDiff(part, first, second))
            ' SQL Server's default collation: case is ignored, accents count, letters sort by the language (Ä beside A).
            ' Texts that the language sorts as one are equal only where they differ in case alone (SQL Server's default is accent-sensitive).
            connection.CreateCollation("TSQL", Function(a As String, b As String) CompareText(a, b))
            connection.CreateFunction("like", Function(pattern As String, value As String) SqlLike(pattern, value, Nothing))
            connection.CreateFunction("like", Function(pattern As String, value As String, escape As String) SqlLike(pattern, value, escape))
        End Sub

        Private Shared Function CompareText(a As String, b As String) As Integer
            Dim byLanguage = CultureInfo.InvariantCulture.CompareInfo.Compare(a, b, CompareOptions.IgnoreCase Or CompareOptions.IgnoreKanaType Or CompareOptions.IgnoreWidth)
            Return If(byLanguage <> 0, byLanguage, String.Compare(a, b, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' value LIKE pattern as SQL Server compares it: ignoring case, also of letters beyond ASCII (ä, Ä), with % _ [abc] [a-z]
        ''' [^abc] and the ESCAPE character (SQLite's own LIKE ignores the case of ASCII letters only and has no [...]).
        ''' </summary>
        Private Shared Function SqlLike(pattern As String, value As String, escape As String) As Object
            If pattern Is Nothing OrElse value Is Nothing Then Return Nothing
            Dim rx As New StringBuilder("^")
            Dim i = 0
            Do While i < pattern.Length
                Dim c = pattern(i), close = If(c = "["c, pattern.IndexOf("]"c, i + 2), -1)
                If Not String.IsNullOrEmpty(escape) AndAlso c = escape(0) AndAlso i + 1 < pattern.Length Then
                    i += 1
                    rx.Append(Regex.Escape(pattern(i)))
                ElseIf c = "%"c Then
                    rx.Append(".*")
                ElseIf c = "_"c Then
                    rx.Append(".")
                ElseIf close > 0 Then
                    rx.Append("[" & pattern.Substring(i + 1, close - i - 1).Replace("\", "\\").Replace("[", "\[") & "]")
                    i = close
                Else
                    rx.Append(Regex.Escape(c))
                End If
                i += 1
            Loop
            Return If(Regex.IsMatch(value, rx.Append("$").ToString, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant), 1L, 0L)
        End Function

        Private Shared Function IsNull(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

        Private Shared Function IsNumber(value As Object) As Boolean
            Return TypeOf value Is Long OrElse TypeOf value Is Double OrElse TypeOf value Is Integer
        End Function

        ''' <summary>
        ''' a + b as SQL Server computes it: text and text are joined, numbers added, a date and a number
        ''' give the date that many days on, and text beside a number is read as the number. NULL gives
        ''' NULL, unless CONCAT_NULL_YIELDS_NULL is OFF and the other value is text.
        ''' </summary>
        Private Shared Function Add(a As Object, b As Object, nullYieldsNull As Boolean) As Object
            If IsNull(a) OrElse IsNull(b) Then
                Dim other = If(IsNull(a), b, a)
                Return If(Not nullYieldsNull AndAlso TypeOf other Is String, other, Nothing)
            End If
            If Not IsNumber(a) AndAlso Not IsNumber(b) Then Return a.ToString & b.ToString
            Dim text = If(IsNumber(a), If(IsNumber(b), Nothing, b.ToString), a.ToString)
            Dim number = If(IsNumber(a), a, b)
            If text IsNot Nothing Then
                Dim d As Double
                If Not Double.TryParse(text.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                    Dim day = ToDate(text, Nothing)
                    If day.HasValue Then Return day.Value.AddDays(CDbl(number)).ToString(DateFormat, CultureInfo.InvariantCulture)
                    Return a.ToString & b.ToString
                End If
                If TypeOf number Is Long AndAlso d = Math.Truncate(d) AndAlso Not text.Contains(".") Then Return CLng(d) + CLng(number)
                Return d + CDbl(number)
            End If
            If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
            Return CDbl(a) + CDbl(b)
        End Function

        ''' <summary>A date from the stored text (ISO, as the data source writes dates), or, with a style, the text in that style.</summary>
        Private Shared Function ToDate(value As Object, style As Object) As Date?
            If IsNull(value) Then Return Nothing
            If IsNumber(value) Then Return New Date(1900, 1, 1).AddDays(CDbl(value))
            Dim text = value.ToString.Trim, result As Date
            Dim formats As String()
            Select Case If(IsNull(style), 0, CInt(style))
                Case 101 : formats = {"MM/dd/yyyy"}
                Case 102 : formats = {"yyyy.MM.dd"}
                Case 103 : formats = {"dd/MM/yyyy"}
                Case 104 : formats = {"dd.MM.yyyy", "dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy HH:mm"}
                Case 105 : formats = {"dd-MM-yyyy"}
                Case 112 : formats = {"yyyyMMdd"}
                Case Else : formats = Nothing
            End Select
            If formats IsNot Nothing AndAlso Date.TryParseExact(text, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result
            If Regex.IsMatch(text, "^\d{4}-\d{2}-\d{2}") AndAlso Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result
            If Date.TryParseExact(text, {"dd.MM.yyyy", "dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy HH:mm", "yyyyMMdd", "MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result
            Return Nothing
        End Function

        ''' <summary>A date as text in a CONVERT style (104 dd.mm.yyyy ...), or as the data source stores dates.</summary>
        Private Shared Function DateText(value As Date, style As Integer) As String
            Select Case style
                Case 101 : Return value.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
                Case 102 : Return value.ToString("yyyy.MM.dd", CultureInfo.InvariantCulture)
                Case 103 : Return value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                Case 104 : Return value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
                Case 105 : Return value.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture)
                Case 108 : Return value.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
                Case 112 : Return value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                Case 23 : Return value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                Case 20, 120 : Return value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                Case 21, 121 : Return value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                Case 126 : Return value.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture)
                Case Else : Return value.ToString("MMM ", CultureInfo.InvariantCulture) & value.Day.ToString.PadLeft(2) & value.ToString(" yyyy ", CultureInfo.InvariantCulture) & value.ToString("%h", CultureInfo.InvariantCulture).PadLeft(2) & value.ToString(":mmtt", CultureInfo.InvariantCulture)
            End Select
        End Function

        ''' <summary>
        ''' CONVERT(type, value[, style]) and TRY_CONVERT: text (cut to its length), whole and other numbers,
        ''' bit, dates (read and written in the style), uniqueidentifier as lower-case text. A value that
        ''' can't be converted is an error, or NULL for TRY_CONVERT.
        ''' </summary>
        Private Shared Function Convert(type As String, value As Object, style As Object, tryOnly As Boolean) As Object
            If IsNull(value) Then Return Nothing
            Dim bracket = type.IndexOf("("c)
            Dim name = If(bracket < 0, type, type.Substring(0, bracket)).Trim
            Dim size = If(bracket < 0, "", type.Substring(bracket + 1).TrimEnd(")"c).Split(","c)(0).Trim)
            Dim text = If(TypeOf value Is Double, CDbl(value).ToString("R", CultureInfo.InvariantCulture), value.ToString)
            Dim d As Double, day As Date?
            Select Case name
                Case "varchar", "nvarchar", "char", "nchar", "text", "ntext", "xml", "sysname"
                    If Not IsNull(style) AndAlso TypeOf value Is String Then
                        day = ToDate(value, Nothing)
                        If day.HasValue AndAlso Regex.IsMatch(text, "^\d{4}-\d{2}-\d{2}") Then text = DateText(day.Value, CInt(style))
                    End If
                    Dim length = If(size = "", If(name.EndsWith("char"), 30, Integer.MaxValue), If(size = "max", Integer.MaxValue, CInt(size)))
                    Return If(text.Length > length, text.Substring(0, length), text)
                Case "int", "bigint", "smallint", "tinyint"
                    If IsNumber(value) Then Return CLng(Math.Truncate(CDbl(value)))
                    Dim whole As Long
                    If Long.TryParse(text.Trim, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, whole) Then Return whole
                Case "bit"
                    If IsNumber(value) Then Return If(CDbl(value) <> 0, 1L, 0L)
                    If text.Trim.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
                    If text.Trim.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
                    If Double.TryParse(text.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return If(d <> 0, 1L, 0L)
                Case "float", "real", "decimal", "numeric", "money", "smallmoney"
                    If Double.TryParse(text.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                        Dim parts = If(bracket < 0, {}, type.Substring(bracket + 1).TrimEnd(")"c).Split(","c))
                        Return If(parts.Length = 2, Math.Round(d, CInt(parts(1).Trim), MidpointRounding.AwayFromZero), If(name.StartsWith("decimal") OrElse name = "numeric", Math.Round(d, MidpointRounding.AwayFromZero), d))
                    End If
                Case "datetime", "datetime2", "smalldatetime", "date", "datetimeoffset"
                    day = ToDate(value, style)
                    If day.HasValue Then Return If(name = "date", day.Value.Date, day.Value).ToString(DateFormat, CultureInfo.InvariantCulture)
                Case "uniqueidentifier"
                    ' The data source stores Guids as lower-case text; other text stays text (SQL Server fails only on the
                    ' rows that it converts, where the project's subqueries on SEC_ASSIGN filter first).
                    Return text.ToLowerInvariant
                Case Else
                    Return value
            End Select
            If tryOnly Then Return Nothing
            Throw New InvalidCastException("Conversion failed when converting '" & text & "' to data type " & name & ".")
        End Function

        Private Shared Function CharIndex(find As String, text As String, start As Long) As Object
            If find Is Nothing OrElse text Is Nothing Then Return Nothing
            Dim from = CInt(Math.Min(Math.Max(start, 1), text.Length + 1)) - 1
            Return CLng(text.IndexOf(find, from, StringComparison.OrdinalIgnoreCase) + 1)
        End Function

        Private Shared Function DatePart(part As String, value As Object) As Object
            Dim day = ToDate(value, Nothing)
            If Not day.HasValue Then Return Nothing
            Dim d = day.Value
            Select Case part.ToLowerInvariant
                Case "year", "yy", "yyyy" : Return CLng(d.Year)
                Case "quarter", "qq", "q" : Return CLng((d.Month + 2) \ 3)
                Case "month", "mm", "m" : Return CLng(d.Month)
                Case "dayofyear", "dy", "y" : Return CLng(d.DayOfYear)
                Case "day", "dd", "d" : Return CLng(d.Day)
                Case "week", "wk", "ww" : Return CLng((d.DayOfYear + CInt(New Date(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1)
                Case "weekday", "dw", "w" : Return CLng(d.DayOfWeek) + 1
                Case "hour", "hh" : Return CLng(d.Hour)
                Case "minute", "mi", "n" : Return CLng(d.Minute)
                Case "second", "ss", "s" : Return CLng(d.Second)
                Case "millisecond", "ms" : Return CLng(d.Millisecond)
                Case Else : Throw New ArgumentException("DATEPART: unknown date part " & part)
            End Select
        End Function

        Private Shared Function DateAdd(part As String, number As Object, value As Object) As Object
            Dim day = ToDate(value, Nothing)
            If Not day.HasValue OrElse IsNull(number) Then Return Nothing
            Dim n = CInt(Math.Truncate(CDbl(number)))
            Dim d = day.Value
            Select Case part.ToLowerInvariant
                Case "year", "yy", "yyyy" : d = d.AddYears(n)
                Case "quarter", "qq", "q" : d = d.AddMonths(3 * n)
                Case "month", "mm", "m" : d = d.AddMonths(n)
                Case "day", "dd", "d", "dayofyear", "dy", "y", "weekday", "dw", "w" : d = d.AddDays(n)
                Case "week", "wk", "ww" : d = d.AddDays(7 * n)
                Case "hour", "hh" : d = d.AddHours(n)
                Case "minute", "mi", "n" : d = d.AddMinutes(n)
                Case "second", "ss", "s" : d = d.AddSeconds(n)
                Case "millisecond", "ms" : d = d.AddMilliseconds(n)
                Case Else : Throw New ArgumentException("DATEADD: unknown date part " & part)
            End Select
            Return d.ToString(DateFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>DATEDIFF counts the boundaries of the part crossed between the two dates, as SQL Server does.</summary>
        Private Shared Function DateDiff(part As String, first As Object, second As Object) As Object
            Dim a = ToDate(first, Nothing), b = ToDate(second, Nothing)
            If Not a.HasValue OrElse Not b.HasValue Then Return Nothing
            Select Case part.ToLowerInvariant
                Case "year", "yy", "yyyy" : Return CLng(b.Value.Year - a.Value.Year)
                Case "quarter", "qq", "q" : Return CLng((b.Value.Year - a.Value.Year) * 4 + (b.Value.Month - 1) \ 3 - (a.Value.Month - 1) \ 3)
                Case "month", "mm", "m" : Return CLng((b.Value.Year - a.Value.Year) * 12 + b.Value.Month - a.Value.Month)
                Case "day", "dd", "d", "dayofyear", "dy", "y" : Return CLng((b.Value.Date - a.Value.Date).TotalDays)
                Case "week", "wk", "ww" : Return CLng((b.Value.Date.AddDays(-CInt(b.Value.DayOfWeek)) - a.Value.Date.AddDays(-CInt(a.Value.DayOfWeek))).TotalDays / 7)
                Case "hour", "hh" : Return CLng((Trunc(b.Value, TimeSpan.TicksPerHour) - Trunc(a.Value, TimeSpan.TicksPerHour)) / TimeSpan.TicksPerHour)
                Case "minute", "mi", "n" : Return CLng((Trunc(b.Value, TimeSpan.TicksPerMinute) - Trunc(a.Value, TimeSpan.TicksPerMinute)) / TimeSpan.TicksPerMinute)
                Case "second", "ss", "s" : Return CLng((Trunc(b.Value, TimeSpan.TicksPerSecond) - Trunc(a.Value, TimeSpan.TicksPerSecond)) / TimeSpan.TicksPerSecond)
                Case Else : Throw New ArgumentException("DATEDIFF: unknown date part " & part)
            End Select
        End Function

        Private Shared Function Trunc(value As Date, ticks As Long) As Long
            Return value.Ticks - value.Ticks Mod ticks
        End Function

#End Region

#Region "Plus"

        ''' <summary>Rewrites each binary a + b, left to right, into TSQL_ADD(a, b) (TSQL_ADD_NN when CONCAT_NULL_YIELDS_NULL is OFF).</summary>
        Private Shared Sub RewritePlus(tokens As List(Of Token), concatNullYieldsNull As Boolean)
            Dim i = 1
            Do While i < tokens.Count
                If tokens(i).IsSymbol("+") AndAlso EndsOperand(tokens(i - 1)) AndAlso Not (i + 1 < tokens.Count AndAlso tokens(i + 1).IsSymbol("=")) Then
                    Dim first = LeftOperandStart(tokens, i - 1), last = RightOperandEnd(tokens, i + 1)
                    If first >= 0 AndAlso last > i Then
                        tokens.Insert(last + 1, New Token(TokenKind.Symbol, ")", ""))
                        tokens(i) = New Token(TokenKind.Symbol, ",", "")
                        tokens.Insert(first, New Token(TokenKind.Symbol, "(", ""))
                        tokens.Insert(first, New Token(TokenKind.Word, If(concatNullYieldsNull, "TSQL_ADD", "TSQL_ADD_NN"), tokens(first + 1).Before))
                        tokens(first + 2).Before = ""
                        i += 2
                    End If
                End If
                i += 1
            Loop
        End Sub

        Private Shared Function EndsOperand(t As Token) As Boolean
            Return t.IsSymbol(")") OrElse t.Kind = TokenKind.Literal OrElse t.Kind = TokenKind.Name OrElse t.Kind = TokenKind.Param OrElse t.Kind = TokenKind.Number OrElse
                (t.Kind = TokenKind.Word AndAlso Not Keywords.Contains(t.Text))
        End Function

        ''' <summary>The first token of the operand left of a + whose last token is at index j: terms joined by * / % + - and their signs.</summary>
        Private Shared Function LeftOperandStart(tokens As List(Of Token), j As Integer) As Integer
            Do
                j = PrimaryStart(tokens, j)
                If j < 0 Then Return -1
                Do While j > 0 AndAlso tokens(j - 1).IsSymbol("-", "+", "~") AndAlso (j = 1 OrElse Not EndsOperand(tokens(j - 2)))
                    j -= 1
                Loop
                If j > 1 AndAlso tokens(j - 1).IsSymbol("*", "/", "%", "+", "-", "&", "|", "^") AndAlso EndsOperand(tokens(j - 2)) Then
                    j -= 2
                Else
                    Return j
                End If
            Loop
        End Function

        Private Shared Function PrimaryStart(tokens As List(Of Token), j As Integer) As Integer
            Dim t = tokens(j)
            If t.IsSymbol(")") Then
                j = Matching(tokens, j, -1)
                If j > 0 AndAlso (tokens(j - 1).Kind = TokenKind.Name OrElse (tokens(j - 1).Kind = TokenKind.Word AndAlso Not Keywords.Contains(tokens(j - 1).Text))) Then j -= 1
            ElseIf t.IsWord("END") Then
                Return Matching(tokens, j, -1)
            ElseIf Not EndsOperand(t) Then
                Return -1
            End If
            Do While j > 1 AndAlso tokens(j - 1).IsSymbol(".") AndAlso (tokens(j - 2).Kind = TokenKind.Word OrElse tokens(j - 2).Kind = TokenKind.Name)
                j -= 2
            Loop
            Return j
        End Function

        ''' <summary>The last token of the operand right of a + that begins at index j: one term, its factors joined by * / %.</summary>
        Private Shared Function RightOperandEnd(tokens As List(Of Token), j As Integer) As Integer
            Do
                Do While j < tokens.Count AndAlso tokens(j).IsSymbol("-", "+", "~")
                    j += 1
                Loop
                If j >= tokens.Count Then Return -1
                Dim t = tokens(j)
                If t.IsSymbol("(") Then
                    j = Matching(tokens, j)
                ElseIf t.IsWord("CASE") Then
                    j = Matching(tokens, j)
                ElseIf t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Name Then
                    If t.Kind = TokenKind.Word AndAlso Keywords.Contains(t.Text) Then Return -1
                    Do While j + 2 < tokens.Count AndAlso tokens(j + 1).IsSymbol(".") AndAlso (tokens(j + 2).Kind = TokenKind.Word OrElse tokens(j + 2).Kind = TokenKind.Name)
                        j += 2
                    Loop
                    If j + 1 < tokens.Count AndAlso tokens(j + 1).IsSymbol("(") Then j = Matching(tokens, j + 1)
                ElseIf t.Kind = TokenKind.Symbol Then
                    Return -1
                End If
                If j < 0 Then Return -1
                If j + 2 < tokens.Count AndAlso tokens(j + 1).IsSymbol("*", "/", "%") Then
                    j += 2
                Else
                    Return j
                End If
            Loop
        End Function

#End Region

    End Class

End Namespace

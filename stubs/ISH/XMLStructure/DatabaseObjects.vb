' Stand-in for the project database's own functions, its table function and its stored procedures
' (schemas ISH_TORRANOR and dbo on SQL Server), written from their callers and the tables they read:
' the scalar functions are registered on the SQLite connection, calls of them lose their schema, the
' table functions spSplitString and fnGet_MTList_Continued become subqueries, and the procedures run here under
' their names.
Imports System.Data.Common
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace ISH.XMLStructure

    Friend Module DatabaseObjects

        ''' <summary>The database's stored procedures that <see cref="RunProcedure"/> runs.</summary>
        Friend ReadOnly ProcedureNames As String() = {"spSearchInTables", "spInsertUpdateMatrixData", "spFillRkviVersion", "spImportRkviVersion", "spCopyRkviVersion", "spGetCategoryPerElement"}

        ''' <summary>The database's scalar functions, as registered on the connection (the first also as GetFullElementName_&lt;view&gt;).</summary>
        Friend ReadOnly FunctionNames As String() = {"GetFullElementName", "GetHIDParent", "GetHIDPart", "GetNextKomponentNr", "fnGetFileName", "PnrsToNames", "ResolvePNRs", "FromX14Date", "ToX14Date", "CalculateNextDate"}

        ' A string literal (left as it is), or a call of one of the functions with its optional schema.
        Private ReadOnly FunctionCall As New Regex("'(?:[^']|'')*'|(?:(?:\[?(?:ISH_TORRANOR|dbo)\]?|@schema)\s*\.\s*)?\[?\b(GetFullElementName(?:_(\w+))?|" & String.Join("|", FunctionNames.Skip(1)) & ")\]?\s*\(", RegexOptions.IgnoreCase)
        Private ReadOnly SplitStringCall As New Regex("'(?:[^']|'')*'|(?:\[?dbo\]?\s*\.\s*)?\[?\bspSplitString\]?\s*\(", RegexOptions.IgnoreCase)
        Private ReadOnly MTListCall As New Regex("'(?:[^']|'')*'|(?:\[?ISH_TORRANOR\]?\s*\.\s*)?\[?\bfnGet_MTList_Continued\]?\s*\(", RegexOptions.IgnoreCase)

        ''' <summary>Registers the database's scalar functions on the connection; those reading tables query it.</summary>
        Friend Sub Register(connection As SqliteConnection)
            connection.CreateFunction("GetFullElementName", Function(hid As Object, delimiter As Object, depth As Object) FullElementName(connection, "PIDX", hid, delimiter, depth))
            connection.CreateFunction("GetFullElementNameInView", Function(view As Object, hid As Object, delimiter As Object, depth As Object) FullElementName(connection, CStr(view), hid, delimiter, depth))
            connection.CreateFunction("GetHIDParent", Function(hid As Object) HIDParent(hid))
            connection.CreateFunction("GetHIDPart", Function(hid As Object, level As Object, onlyPart As Object) HIDPart(hid, level, onlyPart))
            connection.CreateFunction("GetNextKomponentNr", Function(typeUid As Object, prefix As Object) NextKomponentNr(connection, prefix))
            connection.CreateFunction("fnGetFileName", Function(path As Object, delimiter As Object) FileName(path, delimiter))
            connection.CreateFunction("PnrsToNames", Function(pnrs As Object, delimiter As Object, nameDelimiter As Object, unknown As Object) PnrsToNames(connection, pnrs, delimiter, nameDelimiter, unknown))
            connection.CreateFunction("ResolvePNRs", Function(pnrs As Object, delimiter As Object) If(IsNull(pnrs), Nothing, String.Join(CStr(delimiter), SplitList(pnrs, delimiter).Distinct(StringComparer.OrdinalIgnoreCase))))
            connection.CreateFunction("FromX14Date", Function(value As Object) If(IsNull(value) OrElse CStr(value) = String.Empty, Nothing, CObj(FromX14Date(CStr(value)))))
            connection.CreateFunction("ToX14Date", Function(value As Object) If(IsNull(value), Nothing, ToX14Date(Date.Parse(value.ToString, CultureInfo.InvariantCulture))))
            connection.CreateFunction("OBJECT_ID", Function(name As Object) ObjectId(connection, name))
            connection.CreateFunction("CalculateNextDate", Function(value As Object, interval As Object, typeId As Object, last As Object) NextDate(connection, value, interval, typeId))
        End Sub

        ''' <summary>X14, the host's date text: yyyyMMddHHmmss.</summary>
        Friend Function ToX14Date(value As Date) As String
            Return value.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Reads yyyyMMdd[HH[mm[ss]]]; missing time parts are zero, an empty value gives Date.MinValue.</summary>
        Friend Function FromX14Date(value As String) As Date
            If String.IsNullOrEmpty(value) Then Return Date.MinValue
            Return Date.ParseExact(value.PadRight(14, "0"c).Substring(0, 14), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Calls of the database's functions lose their schema (ISH_TORRANOR., dbo., in any case or brackets),
        ''' GetFullElementName_&lt;view&gt; reads that view, dbo.spSplitString(list, delimiter) becomes a
        ''' subquery with its one column PNR, and ISH_TORRANOR.fnGet_MTList_Continued(from, to, hid) one over
        ''' MT_INSLIST (its columns read on the connection). String literals stay as they are.
        ''' </summary>
        Friend Function RewriteCalls(sql As String, Optional connection As SqliteConnection = Nothing) As String
            If sql Is Nothing Then Return sql
            sql = FunctionCall.Replace(sql, Function(m)
                                                If Not m.Groups(1).Success Then Return m.Value
                                                If m.Groups(2).Success Then Return "GetFullElementNameInView('" & m.Groups(2).Value & "', "
                                                Return m.Groups(1).Value & "("
                                            End Function)
            Dim position = 0
            Do
                Dim m = SplitStringCall.Match(sql, position)
                If Not m.Success Then Exit Do
                position = m.Index + m.Length
                If m.Value.StartsWith("'") Then Continue Do
                Dim arguments = CallArguments(sql, position)
                If arguments Is Nothing Then Exit Do
                Dim subquery = "(SELECT trim(value) AS PNR FROM json_each('[""' || replace(replace(replace(" & arguments(0) & ", '\', '\\'), '""', '\""'), " & arguments(1) & ", '"",""') || '""]') WHERE trim(value) <> '')"
                sql = sql.Substring(0, m.Index) & subquery & sql.Substring(CInt(arguments(2)))
                position = m.Index + subquery.Length
            Loop
            position = 0
            Do While connection IsNot Nothing
                Dim m = MTListCall.Match(sql, position)
                If Not m.Success Then Exit Do
                position = m.Index + m.Length
                If m.Value.StartsWith("'") Then Continue Do
                Dim arguments = CallArguments(sql, position)
                If arguments Is Nothing OrElse arguments.Length < 4 Then Exit Do
                Dim subquery = MTListContinued(connection, CStr(arguments(0)), CStr(arguments(1)), CStr(arguments(2)))
                sql = sql.Substring(0, m.Index) & subquery & sql.Substring(CInt(arguments(3)))
                position = m.Index + subquery.Length
            Loop
            Return sql
        End Function

        ''' <summary>The arguments of a call whose "(" ends before start, then the position after its ")"; Nothing when it doesn't close.</summary>
        Private Function CallArguments(sql As String, start As Integer) As Object()
            Dim depth = 0, inString = False, from = start
            Dim result As New List(Of Object)
            For i = start To sql.Length - 1
                Dim c = sql(i)
                If c = "'"c Then
                    inString = Not inString
                ElseIf inString Then
                    Continue For
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ","c AndAlso depth = 0 Then
                    result.Add(sql.Substring(from, i - from).Trim)
                    from = i + 1
                ElseIf c = ")"c Then
                    If depth = 0 Then
                        result.Add(sql.Substring(from, i - from).Trim)
                        result.Add(i + 1)
                        Return result.ToArray
                    End If
                    depth -= 1
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' fnGet_MTList_Continued(from, to, hid): the rows of MT_INSLIST of the open instances (INS_STATE 10) whose element's
        ''' HID is like hid, one per due date between from and to: the instance's INS_DATEMT, continued by CalculateNextDate
        ''' with the maintenance's interval; INS_DATEMT holds that date (X14).
        ''' </summary>
        Private Function MTListContinued(connection As SqliteConnection, dateFrom As String, dateTo As String, hid As String) As String
            Dim columns = Query(connection, "SELECT name FROM pragma_table_info('MT_INSLIST', 'ISH_TORRANOR')").Select(Function(r) "[" & CStr(r(0)) & "]").ToList
            Dim items = String.Join(", ", columns.Select(Function(c) If(c.Equals("[INS_DATEMT]", StringComparison.OrdinalIgnoreCase), "d.DUE AS INS_DATEMT", "l." & c)))
            Dim nextDue = "CalculateNextDate(DUE, INTERVALL, INTERVALL_TYPE_ID, 0)"
            Return "(WITH RECURSIVE MT_DUE(INS_ID, DUE, INTERVALL, INTERVALL_TYPE_ID) AS (" &
                   "SELECT INS_ID, INS_DATEMT, INTERVALL, INTERVALL_TYPE_ID FROM ISH_TORRANOR.MT_INSLIST WHERE INS_STATE = 10 AND PIDX_HID LIKE " & hid & " AND IFNULL(INS_DATEMT, '') <> ''" &
                   " UNION ALL SELECT INS_ID, " & nextDue & ", INTERVALL, INTERVALL_TYPE_ID FROM MT_DUE WHERE DUE <= ToX14Date(" & dateTo & ") AND " & nextDue & " > DUE)" &
                   " SELECT " & items & " FROM MT_DUE AS d INNER JOIN ISH_TORRANOR.MT_INSLIST AS l ON l.INS_ID = d.INS_ID WHERE d.DUE BETWEEN ToX14Date(" & dateFrom & ") AND ToX14Date(" & dateTo & "))"
        End Function

#Region "Functions"

        Private Function IsNull(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

        ''' <summary>The rows of a query on the connection (inside the statement that calls the function); values are @p0, @p1 ...</summary>
        Private Function Query(connection As SqliteConnection, sql As String, ParamArray values As Object()) As List(Of Object())
            Dim rows As New List(Of Object())
            Using cmd = connection.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                Next
                Using reader = cmd.ExecuteReader()
                    Do While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    Loop
                End Using
            End Using
            Return rows
        End Function

        ''' <summary>
        ''' The names of the element and its ancestors from level depth down (0: from the root), joined by
        ''' the delimiter; the HID's parts (A, A-B, A-B-C) find them in the table (PIDX or a tree view).
        ''' NULL when none of them is there.
        ''' </summary>
        Private Function FullElementName(connection As SqliteConnection, table As String, hid As Object, delimiter As Object, depth As Object) As String
            If IsNull(hid) Then Return Nothing
            Dim parts = CStr(hid).Split("-"c)
            Dim fromLevel = Math.Min(Math.Max(If(IsNull(depth), 0, CInt(depth)), 0), parts.Length - 1)
            Dim hids As New List(Of Object)
            For level = fromLevel To parts.Length - 1
                hids.Add(String.Join("-", parts, 0, level + 1))
            Next
            Dim names = Query(connection, "SELECT HID, NAME FROM ISH_TORRANOR.[" & table.Replace("]", "]]") & "] WHERE HID IN (" & String.Join(", ", hids.Select(Function(h, i) "@p" & i)) & ")", hids.ToArray).
                Where(Function(r) Not IsNull(r(1))).ToDictionary(Function(r) CStr(r(0)).ToLowerInvariant, Function(r) CStr(r(1)))
            Dim found = hids.Select(Function(h) CStr(h).ToLowerInvariant).Where(Function(h) names.ContainsKey(h)).Select(Function(h) names(h)).ToList
            Return If(found.Count = 0, Nothing, String.Join(If(IsNull(delimiter), "", CStr(delimiter)), found))
        End Function

        ''' <summary>
        ''' The next due date (X14) after the date (X14) of a maintenance with the interval and interval type, as the
        ''' project's rule computes it (DBLayerWI.CalculateNextDate, without a start and end time): the type's period
        ''' divided by the interval, or, for the types 100-103, the interval times days, weeks, months or years;
        ''' the end of the month for the types 20 and 21; working days by the type's Config (default Mon-Fri) for 8.
        ''' NULL for no interval, no type and type 7 (on demand). The fourth argument is 0 in every call.
        ''' </summary>
        Private Function NextDate(connection As SqliteConnection, value As Object, interval As Object, typeId As Object) As String
            If IsNull(value) OrElse CStr(value) = String.Empty OrElse IsNull(interval) OrElse IsNull(typeId) Then Return Nothing
            Dim n = CSng(interval), type = CInt(typeId)
            If n = 0 OrElse type = 0 OrElse type = 7 Then Return Nothing
            Dim last = FromX14Date(CStr(value)), period As TimeSpan
            Dim months As New Dictionary(Of Integer, Integer) From {{3, 3}, {4, 1}, {13, 2}, {5, 6}, {6, 12}, {17, 4}, {19, 30}, {9, 24}, {10, 36}, {11, 60}, {12, 120}, {14, 48}, {15, 72}, {16, 144}}
            Select Case type
                Case 1, 2, 18 : period = TimeSpan.FromDays(If(type = 1, 1, If(type = 2, 7, 14)))
                Case 20, 21
                    Dim d = last.AddMonths(If(type = 20, 1, 3))
                    Return ToX14Date(New Date(d.Year, d.Month, Date.DaysInMonth(d.Year, d.Month), d.Hour, d.Minute, d.Second))
                Case 8
                    Dim config = Query(connection, "SELECT Config FROM ISH_TORRANOR.OT_MT_INTERVALLTYPES WHERE ID = 8").Select(Function(r) If(IsNull(r(0)), "", CStr(r(0)))).FirstOrDefault
                    If String.IsNullOrEmpty(config) Then config = "xxxxx--"
                    Dim dayOfWeek = If(last.DayOfWeek = 0, 7, CInt(last.DayOfWeek)), dayCount = 1
                    Do While config.ToLower.Substring((dayOfWeek + dayCount - 1) Mod 7, 1) <> "x" AndAlso dayCount < 7
                        dayCount += 1
                    Loop
                    period = TimeSpan.FromDays(dayCount)
                Case 100 : Return ToX14Date(last.AddDays(n))
                Case 101 : Return ToX14Date(last.AddDays(7 * n))
                Case 102 : Return ToX14Date(last.AddMonths(CInt(n)))
                Case 103 : Return ToX14Date(last.AddYears(CInt(n)))
                Case Else
                    If months.ContainsKey(type) Then period = last.AddMonths(months(type)) - last
            End Select
            Return ToX14Date(last.AddDays(period.TotalDays / n))
        End Function

        ''' <summary>SQL Server's OBJECT_ID(name): a number for a table, view, function or procedure that the catalogue (sys.objects) holds, or for a #table of the connection (tempdb..#t); NULL else.</summary>
        Private Function ObjectId(connection As SqliteConnection, name As Object) As Object
            If IsNull(name) Then Return Nothing
            If ProcedureName(CStr(name)).StartsWith("#") Then
                Dim temp = Query(connection, "SELECT -rowid FROM temp.sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", ProcedureName(CStr(name))).FirstOrDefault
                Return If(temp Is Nothing, Nothing, temp(0))
            End If
            Dim parts = CStr(name).Split("."c)
            Dim row = Query(connection, "SELECT n FROM (SELECT name, schema_name, ROW_NUMBER() OVER (ORDER BY schema_name, name) AS n FROM temp.sys_objects) WHERE name = @p0 AND (schema_name IS NULL OR @p1 IS NULL OR schema_name = @p1)",
                            ProcedureName(CStr(name)), If(parts.Length > 1, ProcedureName(parts(parts.Length - 2)), Nothing)).FirstOrDefault
            Return If(row Is Nothing, Nothing, row(0))
        End Function

        ''' <summary>The HID without its last part: A-B-C gives A-B; a top-level HID gives itself.</summary>
        Private Function HIDParent(hid As Object) As String
            If IsNull(hid) Then Return Nothing
            Dim value = CStr(hid)
            Return If(value.LastIndexOf("-"c) < 0, value, value.Substring(0, value.LastIndexOf("-"c)))
        End Function

        ''' <summary>
        ''' The part of the HID at level (onlyPart 1: A-B-C with 1 gives B), or the HID up to that level
        ''' (onlyPart 0: A-B-C with 1 gives A-B); NULL when the HID has no such level.
        ''' </summary>
        Private Function HIDPart(hid As Object, level As Object, onlyPart As Object) As String
            If IsNull(hid) OrElse IsNull(level) Then Return Nothing
            Dim parts = CStr(hid).Split("-"c), index = CInt(level)
            If index < 0 OrElse index >= parts.Length Then Return Nothing
            Return If(Not IsNull(onlyPart) AndAlso CInt(onlyPart) <> 0, parts(index), String.Join("-", parts, 0, index + 1))
        End Function

        ''' <summary>
        ''' The next component number (kom_komponente) with the prefix: the highest number after the prefix
        ''' plus one, as wide as the widest one; the prefix and 1 when there is none. Numbers are unique over
        ''' all components (the project checks them so), so they aren't counted per type.
        ''' </summary>
        Private Function NextKomponentNr(connection As SqliteConnection, prefix As Object) As String
            Dim pre = If(IsNull(prefix), "", CStr(prefix))
            Dim numbers = Query(connection, "SELECT kom_komponente FROM ISH_TORRANOR.OT_IT_KOMPONENTE WHERE kom_komponente IS NOT NULL").
                Select(Function(r) CStr(r(0))).
                Where(Function(n) n.Length > pre.Length AndAlso n.StartsWith(pre, StringComparison.OrdinalIgnoreCase) AndAlso n.Substring(pre.Length).All(AddressOf Char.IsDigit)).
                Select(Function(n) n.Substring(pre.Length)).ToList
            If numbers.Count = 0 Then Return pre & "1"
            Dim highest = numbers.Max(Function(n) Decimal.Parse(n, CultureInfo.InvariantCulture))
            Return pre & (highest + 1).ToString(CultureInfo.InvariantCulture).PadLeft(numbers.Max(Function(n) n.Length), "0"c)
        End Function

        ''' <summary>The last part of a path after the delimiter (the whole path when there is none).</summary>
        Private Function FileName(path As Object, delimiter As Object) As String
            If IsNull(path) Then Return Nothing
            Dim value = CStr(path), del = If(IsNull(delimiter), "\", CStr(delimiter))
            Dim index = If(del = String.Empty, -1, value.LastIndexOf(del, StringComparison.Ordinal))
            Return If(index < 0, value, value.Substring(index + del.Length))
        End Function

        ''' <summary>The trimmed, non-empty entries of a delimited list.</summary>
        Private Function SplitList(list As Object, delimiter As Object) As IEnumerable(Of String)
            If IsNull(list) Then Return {}
            Return CStr(list).Split({If(IsNull(delimiter), ";", CStr(delimiter))}, StringSplitOptions.None).Select(Function(p) p.Trim).Where(Function(p) p <> String.Empty)
        End Function

        ''' <summary>
        ''' The names ("FNAM VNAM") of the persons of a PNR list in the host's person table, joined by
        ''' nameDelimiter; a PNR that no person has stands as unknown (left out when that is empty).
        ''' </summary>
        Private Function PnrsToNames(connection As SqliteConnection, pnrs As Object, delimiter As Object, nameDelimiter As Object, unknown As Object) As String
            If IsNull(pnrs) Then Return Nothing
            Dim names As New List(Of String)
            For Each pnr In SplitList(pnrs, delimiter)
                Dim person = Query(connection, "SELECT FNAM, VNAM FROM dbo.T_FMS_PERSON WHERE PNR = @p0", pnr).FirstOrDefault
                Dim name = If(person Is Nothing, If(IsNull(unknown), "", CStr(unknown)), (If(IsNull(person(0)), "", CStr(person(0))) & " " & If(IsNull(person(1)), "", CStr(person(1)))).Trim)
                If name <> String.Empty Then names.Add(name)
            Next
            Return String.Join(If(IsNull(nameDelimiter), "", CStr(nameDelimiter)), names)
        End Function

#End Region

#Region "Procedures"

        ''' <summary>The procedure's own name: without brackets and schema (ISH_TORRANOR, dbo).</summary>
        Private Function ProcedureName(name As String) As String
            Dim parts = name.Split("."c)
            Return parts(parts.Length - 1).Trim.TrimStart("["c).TrimEnd("]"c).Replace("]]", "]")
        End Function

        ''' <summary>The value of a parameter by its name (any case, with or without @); Nothing when it isn't given.</summary>
        Private Function Parameter(params As DbParameter(), name As String) As DbParameter
            Return If(params, {}).FirstOrDefault(Function(p) p IsNot Nothing AndAlso String.Equals(p.ParameterName.TrimStart("@"c), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function Value(params As DbParameter(), name As String) As Object
            Dim p = Parameter(params, name)
            Return If(p Is Nothing OrElse IsNull(p.Value), Nothing, p.Value)
        End Function

        ''' <summary>Runs the stored procedure under its name; its result sets, one table each.</summary>
        Friend Function RunProcedure(ds As ISHDataSource, name As String, params As DbParameter()) As DataSet
            Dim result As New DataSet
            Select Case ProcedureName(name).ToLowerInvariant
                Case "spsearchintables"
                    SearchInTables(ds, params, result)
                Case "spinsertupdatematrixdata"
                    InsertUpdateMatrixData(ds, params)
                Case "spgetcategoryperelement"
                    result.Tables.Add(CategoryPerElement(ds))
                Case "spfillrkviversion"
                    FillRkviVersion(ds, CStr(Value(params, "DestVersionHId")), CStr(Value(params, "liegID")))
                Case "spimportrkviversion"
                    ImportRkviVersion(ds, CStr(Value(params, "DestVersionHId")), CStr(Value(params, "SourceHid")))
                Case "spcopyrkviversion"
                    CopyRkviVersion(ds, CStr(Value(params, "SourceVersionHID")), CStr(Value(params, "DestVersionHId")))
                Case Else
                    Throw New NotSupportedException("Stored procedure " & name & " can't run: the data source stand-in holds no such procedure.")
            End Select
            Return result
        End Function

        ''' <summary>
        ''' spSearchInTables: per table of the list (ISH_TORRANOR), the rows whose text columns match
        ''' @SearchStr (LIKE) and @AdditionalWhereClause, with @SelectColumns and FoundColumns, the names
        ''' of the matching columns each followed by ",". A table that the database doesn't hold is skipped.
        ''' </summary>
        Private Sub SearchInTables(ds As ISHDataSource, params As DbParameter(), result As DataSet)
            Dim where = CStr(If(Value(params, "AdditionalWhereClause"), ""))
            Dim selectColumns = CStr(If(Value(params, "SelectColumns"), "*"))
            For Each table In CStr(If(Value(params, "TableNames"), "")).Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) t.Trim)
                Dim quoted = "[" & table.Replace("]", "]]") & "]"
                Dim columns = ds.RunQuery("PRAGMA ISH_TORRANOR.table_info(" & quoted & ")").Rows.Cast(Of DataRow).
                    Where(Function(c) c("type").ToString.ToUpperInvariant.Contains("CHAR") OrElse c("type").ToString.ToUpperInvariant.Contains("TEXT")).
                    Select(Function(c) c("name").ToString).ToList
                If columns.Count = 0 Then Continue For
                Dim found = String.Join(" || ", columns.Select(Function(c) "CASE WHEN [" & c & "] LIKE @search THEN '" & c.Replace("'", "''") & ",' ELSE '' END"))
                Dim sql = "SELECT " & selectColumns & ", " & found & " AS FoundColumns FROM ISH_TORRANOR." & quoted &
                          " WHERE (" & String.Join(" OR ", columns.Select(Function(c) "[" & c & "] LIKE @search")) & ")" & If(where = String.Empty, "", " AND (" & where & ")")
                Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@search", Value(params, "SearchStr")))
                dt.TableName = table
                result.Tables.Add(dt)
            Next
        End Sub

        ''' <summary>
        ''' spInsertUpdateMatrixData: sets the value of a matrix cell (assign type, left and top value,
        ''' filter value) in MATRIX_DATA, inserting the cell when it isn't there; @assignuid returns its UID.
        ''' </summary>
        Private Sub InsertUpdateMatrixData(ds As ISHDataSource, params As DbParameter())
            Dim keys = {ds.GetNewParameter("@type", Value(params, "assigntypeuid")), ds.GetNewParameter("@left", Value(params, "leftvalue")),
                        ds.GetNewParameter("@top", Value(params, "topvalue")), ds.GetNewParameter("@filter", Value(params, "filtervalue"))}
            Dim existing = ds.GetValue("SELECT ASSIGN_UID FROM ISH_TORRANOR.MATRIX_DATA WHERE ASSIGN_TYPE_UID = @type AND LEFT_VALUE = @left AND TOP_VALUE = @top AND FILTER_VALUE IS @filter", keys)
            Dim assignUid = If(existing Is Nothing OrElse IsNull(existing), Guid.NewGuid, CType(existing, Guid))
            Dim values = keys.Concat({ds.GetNewParameter("@uid", assignUid), ds.GetNewParameter("@value", Value(params, "value")), ds.GetNewParameter("@userid", Value(params, "userid"))}).ToArray
            If existing Is Nothing OrElse IsNull(existing) Then
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.MATRIX_DATA (ASSIGN_UID, ASSIGN_TYPE_UID, LEFT_VALUE, TOP_VALUE, FILTER_VALUE, VALUE, USER_ID) VALUES (@uid, @type, @left, @top, @filter, @value, @userid)", values)
            Else
                ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.MATRIX_DATA SET VALUE = @value, USER_ID = @userid WHERE ASSIGN_UID = @uid", values)
            End If
            Dim output = Parameter(params, "assignuid")
            If output IsNot Nothing Then output.Value = assignUid
        End Sub

        ''' <summary>
        ''' spGetCategoryPerElement: HID, TYPE_UID and CATEGORY of each element whose type has a field with a
        ''' category expression, that expression read on the element's row of its type's table (OT).
        ''' </summary>
        Private Function CategoryPerElement(ds As ISHDataSource) As DataTable
            Dim parts As New List(Of String), types As New List(Of DbParameter)
            For Each field As DataRow In ds.RunQuery("SELECT t.TYPE_UID, t.TABLENAME, f.CATEGORY_EXPRESSION FROM ISH_TORRANOR.TYPE_FIELDS AS f INNER JOIN ISH_TORRANOR.TYPES AS t ON f.TYPE_UID = t.TYPE_UID WHERE IFNULL(f.CATEGORY_EXPRESSION, '') <> '' AND IFNULL(t.TABLENAME, '') <> '' ORDER BY f.SORTORDER").Rows
                parts.Add("SELECT PIDX.HID, PIDX.TYPE_UID, (" & field("CATEGORY_EXPRESSION").ToString & ") AS CATEGORY FROM ISH_TORRANOR.PIDX AS PIDX INNER JOIN ISH_TORRANOR.[" & field("TABLENAME").ToString.Replace("]", "]]") & "] AS OT ON PIDX.[UID] = OT.[UID] WHERE PIDX.TYPE_UID = @type" & types.Count)
                types.Add(ds.GetNewParameter("@type" & types.Count, field("TYPE_UID")))
            Next
            Return ds.RunQuery(If(parts.Count = 0, "SELECT HID, TYPE_UID, NAME AS CATEGORY FROM ISH_TORRANOR.PIDX WHERE 0 = 1", String.Join(" UNION ALL ", parts)), types.ToArray)
        End Function

        ' The project's RKVI types and the assign type of a version's properties (FixedGUIDs of the core).
        Private ReadOnly RkviItemType As New Guid("2E237EE8-2AA0-4A08-8FCF-6F68ACA2FD7A")
        Private ReadOnly RkviMerkmalType As New Guid("fc42f70c-d695-4cb3-8a41-5fc0e93923fc")
        Private ReadOnly LiegenschaftAssignType As New Guid("9812EFCA-6F6D-416F-8B3E-CE0CEEE41F6C")

        ''' <summary>
        ''' spFillRkviVersion: the version gets a part area (under its group versionHid-TF, the RKV_ID with "_"
        ''' for "-" as its part) for each current room of the stock (rkv.T_ITEMS_AREA, trades 49, 120 and 188)
        ''' whose RKV_ID begins with @liegID and that it doesn't hold yet: its PIDX row, its OT_RKVI row from the
        ''' room's drawing data, and its usage node (MM_FLNUTZ) with the stock's usage (T_FM_BELEGFLAECHE).
        ''' </summary>
        Private Sub FillRkviVersion(ds As ISHDataSource, versionHid As String, liegId As String)
            Dim rooms = ds.RunQuery("SELECT * FROM rkv.T_ITEMS_AREA WHERE RKV_ID LIKE @liegid AND GEWERK_ID IN (49, 120, 188) AND END_DATE IS NULL AND RKV_ID NOT IN (SELECT RKV_ID FROM ISH_TORRANOR.PIDX WHERE HID LIKE @below AND STATE = 10 AND RKV_ID IS NOT NULL) ORDER BY RKV_ID",
                                    ds.GetNewParameter("@liegid", liegId & "%"), ds.GetNewParameter("@below", versionHid & "-%"))
            For Each room As DataRow In rooms.Rows
                Dim uid = Guid.NewGuid, hid = versionHid & "-TF-" & room("RKV_ID").ToString.Replace("-", "_")
                Dim usage = ds.GetValue("SELECT bf.BELEG_ID FROM dbo.T_FM_BELEGFLAECHE AS bf INNER JOIN dbo.T_FM_VERSION AS fmv ON bf.VERS_ID = fmv.ID AND fmv.BESTAND <> 0 WHERE bf.BER_ID = 3 AND bf.RKV_ID = @rkvid", ds.GetNewParameter("@rkvid", room("RKV_ID")))
                InsertRkviElement(ds, uid, hid, RkviItemType, room("RKV_ID").ToString, room("RKV_ID"), Nothing, If(usage Is Nothing, 0, 1))
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_RKVI (UID, ITEM_ID, AREA_GEWERK_ID, CONFIG_ID, AREA_RKV_ID, DWG_NAME, HANDLE, LAYERNAME, UPDATE_DATE, UPDATE_TIME, UPDATE_USER, END_DATE, AREA_X1, AREA_X2, AREA_Y1, AREA_Y2, ATTRIBUTES, AREA, FMS_EDIT, RKV_EDIT, METADATA) " &
                                    "SELECT @uid, ID, GEWERK_ID, CONFIG_ID, RKV_ID, DWG_NAME, HANDLE, LAYERNAME, UPDATE_DATE, UPDATE_TIME, UPDATE_USER, END_DATE, AREA_X1, AREA_X2, AREA_Y1, AREA_Y2, ATTRIBUTES, AREA, FMS_EDIT, RKV_EDIT, METADATA FROM rkv.T_ITEMS_AREA WHERE ID = @id",
                                    ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@id", room("ID")))
                If usage IsNot Nothing Then InsertRkviElement(ds, Guid.NewGuid, hid & "-MM_FLNUTZ", RkviMerkmalType, "Flächennutzung", Nothing, usage, 0)
            Next
            CountChildren(ds, versionHid & "-TF")
        End Sub

        Private Sub InsertRkviElement(ds As ISHDataSource, uid As Guid, hid As String, type As Guid, name As String, rkvId As Object, serialNr2 As Object, children As Integer)
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID, HID, HID_TYPEID, TYPE_UID, STATE, CHILDS, INTEND, NAME, RKV_ID, SERIALNR2, CRDAT, CHDAT) VALUES (@uid, @hid, 1, @type, 10, @childs, @intend, @name, @rkvid, @serialnr2, @now, @now)",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@type", type), ds.GetNewParameter("@childs", children),
                                ds.GetNewParameter("@intend", hid.Split("-"c).Length - 1), ds.GetNewParameter("@name", name), ds.GetNewParameter("@rkvid", rkvId),
                                ds.GetNewParameter("@serialnr2", serialNr2), ds.GetNewParameter("@now", Date.Now))
        End Sub

        ''' <summary>CHILDS of an element: the number of elements one level below it.</summary>
        Private Sub CountChildren(ds As ISHDataSource, hid As String)
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.PIDX SET CHILDS = (SELECT COUNT(*) FROM ISH_TORRANOR.PIDX AS c WHERE c.HID LIKE @below AND c.INTEND = @intend) WHERE HID = @hid",
                                ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@below", hid & "-%"), ds.GetNewParameter("@intend", hid.Split("-"c).Length))
        End Sub

        ''' <summary>
        ''' spImportRkviVersion: the part area @SourceHid of another version, with the elements below it, their
        ''' OT_RKVI rows and its assigns, is copied into the version @DestVersionHId at the same place below it.
        ''' </summary>
        Private Sub ImportRkviVersion(ds As ISHDataSource, destVersionHid As String, sourceHid As String)
            Dim sourceVersionHid = String.Join("-", sourceHid.Split("-"c), 0, 2)
            Dim map As New Dictionary(Of String, Guid)
            For Each element As DataRow In ds.RunQuery("SELECT * FROM ISH_TORRANOR.PIDX WHERE (HID = @hid OR HID LIKE @below) AND STATE = 10 ORDER BY HID", ds.GetNewParameter("@hid", sourceHid), ds.GetNewParameter("@below", sourceHid & "-%")).Rows
                Dim uid = Guid.NewGuid
                map.Add(element("UID").ToString, uid)
                Dim columns = element.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (" & String.Join(", ", columns.Select(Function(c) "[" & c & "]")) & ") SELECT " &
                                    String.Join(", ", columns.Select(Function(c) If(c = "UID", "@uid", If(c = "HID", "@newhid", "[" & c & "]")))) & " FROM ISH_TORRANOR.PIDX WHERE UID = @source",
                                    ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@newhid", destVersionHid & element("HID").ToString.Substring(sourceVersionHid.Length)), ds.GetNewParameter("@source", element("UID")))
                CopyRow(ds, "OT_RKVI", "UID", element("UID"), uid)
            Next
            CountChildren(ds, HIDParent(destVersionHid & sourceHid.Substring(sourceVersionHid.Length)).ToString)
            CopyAssigns(ds, sourceVersionHid, destVersionHid, map)
        End Sub

        ''' <summary>
        ''' spCopyRkviVersion: the version data that isn't an element (those the element copy takes) goes from
        ''' @SourceVersionHID to @DestVersionHId: its properties (PIDX_ASSIGNS) and the assigns of its part
        ''' areas, each to the part area at the same place below the new version.
        ''' </summary>
        Private Sub CopyRkviVersion(ds As ISHDataSource, sourceVersionHid As String, destVersionHid As String)
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGNS (XID, ID1, ID2, DATE_FROM, DATE_TO, STATE) SELECT XID, @dest, ID2, DATE_FROM, DATE_TO, STATE FROM ISH_TORRANOR.PIDX_ASSIGNS WHERE XID = @xid AND ID1 = @source",
                                ds.GetNewParameter("@dest", destVersionHid), ds.GetNewParameter("@source", sourceVersionHid), ds.GetNewParameter("@xid", LiegenschaftAssignType))
            Dim map As New Dictionary(Of String, Guid)
            For Each pair As DataRow In ds.RunQuery("SELECT s.UID, d.UID AS DEST_UID FROM ISH_TORRANOR.PIDX AS s INNER JOIN ISH_TORRANOR.PIDX AS d ON d.HID = @dest || substr(s.HID, @length) WHERE s.HID LIKE @below",
                                                    ds.GetNewParameter("@dest", destVersionHid), ds.GetNewParameter("@length", sourceVersionHid.Length + 1), ds.GetNewParameter("@below", sourceVersionHid & "-%")).Rows
                map(pair("UID").ToString) = CType(pair("DEST_UID"), Guid)
            Next
            CopyAssigns(ds, sourceVersionHid, destVersionHid, map)
        End Sub

        ''' <summary>The assigns (OT_RKVI_ASSIGN and their values) of the source version's part areas in map, for their copies in the destination version.</summary>
        Private Sub CopyAssigns(ds As ISHDataSource, sourceVersionHid As String, destVersionHid As String, map As Dictionary(Of String, Guid))
            Dim destVersion = ds.GetValue("SELECT UID FROM ISH_TORRANOR.PIDX WHERE HID = @hid", ds.GetNewParameter("@hid", destVersionHid))
            For Each assign As DataRow In ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_RKVI_ASSIGN WHERE VERSIONUID = (SELECT UID FROM ISH_TORRANOR.PIDX WHERE HID = @hid)", ds.GetNewParameter("@hid", sourceVersionHid)).Rows
                If Not map.ContainsKey(assign("TFUID").ToString) Then Continue For
                Dim uid = Guid.NewGuid
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_RKVI_ASSIGN (UID, VERSIONUID, TFUID, ASSIGNKEY, ID2) VALUES (@uid, @version, @tf, @key, @id2)",
                                    ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@version", destVersion), ds.GetNewParameter("@tf", map(assign("TFUID").ToString)),
                                    ds.GetNewParameter("@key", assign("ASSIGNKEY")), ds.GetNewParameter("@id2", assign("ID2")))
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_RKVI_ASSIGN_VALUES (ASSIGN_UID, SCHLUESSEL, WERT_STRING, WERT_FLOAT, WERT_GUID, WERT_INT) SELECT @uid, SCHLUESSEL, WERT_STRING, WERT_FLOAT, WERT_GUID, WERT_INT FROM ISH_TORRANOR.OT_RKVI_ASSIGN_VALUES WHERE ASSIGN_UID = @source",
                                    ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@source", assign("UID")))
            Next
        End Sub

        ''' <summary>Copies a table's row (by its key column) under a new key, all other columns as they are; nothing when there is no such row.</summary>
        Private Sub CopyRow(ds As ISHDataSource, table As String, key As String, sourceKey As Object, newKey As Object)
            Dim columns = ds.RunQuery("PRAGMA ISH_TORRANOR.table_info([" & table & "])").Rows.Cast(Of DataRow).Select(Function(c) "[" & c("name").ToString & "]").ToList
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.[" & table & "] (" & String.Join(", ", columns) & ") SELECT " & String.Join(", ", columns.Select(Function(c) If(c = "[" & key & "]", "@new", c))) & " FROM ISH_TORRANOR.[" & table & "] WHERE [" & key & "] = @source",
                                ds.GetNewParameter("@new", newKey), ds.GetNewParameter("@source", sourceKey))
        End Sub

#End Region

    End Module

    ''' <summary>A parameter that can also be an output of a stored procedure (SQLite's own takes input only).</summary>
    Public Class ProcedureParameter
        Inherits SqliteParameter

        Private m_Direction As ParameterDirection = ParameterDirection.Input

        Public Sub New(name As String, value As Object)
            MyBase.New(name, value)
        End Sub

        Public Overrides Property Direction As ParameterDirection
            Get
                Return m_Direction
            End Get
            Set(value As ParameterDirection)
                m_Direction = value
            End Set
        End Property

    End Class

End Namespace

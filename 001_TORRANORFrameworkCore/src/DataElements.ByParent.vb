' Reads element rows from the PIDX hierarchy table or a named view into DataTables or
' PIDXViewEntry lists, for one or more parent entries. The typeless SelectElementsByParent asks
' SelectTypeIdByParent which type ids occur beneath the parents, then calls its per-type overload
' for each id. That overload runs GenerateFullSelectSqls2 once per parent and merges the per-type
' tables it returns. GenerateFullSelectSqls2 builds a SQL template with bracketed and @-prefixed
' placeholders, fills them per type (type join, assignment join, view columns, full element name)
' and runs each query. Merged rows are trimmed to the columns their object type defines and
' filtered by the security provider's HID assignments, while smaller helpers return distinct field
' values, direct child counts and sorted view entries.
Imports System.Data.Common
Imports ISH.BLL
Imports ISH.XMLStructure

Partial Public Class DataElements
    Inherits Data

    ''' <summary>
    ''' Returns the distinct non-empty values of one field for all elements of a type, sorted
    ''' ascending. When the type has its own table, the field is read from that table joined to PIDX
    ''' on UID; otherwise it is read from PIDX itself.
    ''' </summary>
    Public Shared Function SelectDistinctFieldValues(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal typeUid As Guid, ByVal fieldname As String) As DataTable

        Dim tableName As String = DataTypes.SelectTableNameFromTypeId(ds, typeUid)

        Dim sSql As String = vbNewLine
        If tableName <> String.Empty Then
            sSql += "SELECT distinct [@fieldname] FROM ISH_TORRANOR." & tableName & " AS OT" & vbNewLine
            sSql += "INNER JOIN ISH_TORRANOR.PIDX as PIDX ON PIDX.UID=OT.UID" & vbNewLine
        Else
            sSql += "SELECT distinct PIDX.[@fieldname] FROM @schema.PIDX AS PIDX" & vbNewLine
        End If
        sSql += "WHERE PIDX.TYPE_UID=@tid" & vbNewLine
        sSql += "and ISNULL([@fieldname],'') <> '' " & vbNewLine
        sSql += "order by [@fieldname]" & vbNewLine

        ' A column name cannot be a parameter, so it is spliced in as text after PrepareSql.
        ' Nothing becomes an empty name, and each ] is doubled so the name stays inside its
        ' brackets, e.g. a]b gives [a]]b]. The type id stays a real parameter (@tid).
        sSql = Data.PrepareSql(sSql).Replace("@fieldname", If(fieldname, "").Replace("]", "]]"))

        Return ds.RunQuery(sSql, ds.GetNewParameter("@tid", typeUid))

    End Function

    ''' <summary>
    ''' Collects the elements of every type found beneath the given parents into one table: each
    ''' distinct TYPE_UID from SelectTypeIdByParent is fetched through the per-type overload below
    ''' and merged in. Returns Nothing when no type yields a table.
    ''' </summary>
    Public Shared Function SelectElementsByParent(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, joinAssignTypes As String, includeFullElementName As Boolean, ByVal ParamArray parents As PIDXEntry()) As DataTable

        Dim returnTable As DataTable = Nothing
        Dim tmpTypeIdTable = SelectTypeIdByParent(ds, appSpace, parents)

        For Each row As DataRow In tmpTypeIdTable.Rows
            ' A NULL TYPE_UID cannot be cast to Guid, so such rows are skipped here.
            If row.IsNull(0) Then Continue For

            Dim tmpTable As DataTable = SelectElementsByParent(ds, appSpace, DirectCast(row(0), Guid), joinAssignTypes, includeFullElementName, parents)

            If Not tmpTable Is Nothing Then
                If returnTable Is Nothing Then
                    returnTable = tmpTable
                Else
                    ' Columns that only the new type has are added up front with their data type
                    ' and caption, so the captions set per type in the overload survive the merge.
                    For Each col As DataColumn In tmpTable.Columns
                        If Not returnTable.Columns.Contains(col.ColumnName) Then
                            returnTable.Columns.Add(col.ColumnName, col.DataType).Caption = col.Caption
                        End If
                    Next
                    returnTable.Merge(tmpTable)
                End If

                ' Each column gets a Category extended property from the first type, in loop
                ' order, that has a field of exactly that name (the comparison is case-sensitive).
                ' Columns already tagged keep their category, and columns no type defines stay
                ' untagged.
                Dim objType As ObjectType = appSpace.ObjectTypes(DirectCast(row(0), Guid))
                For Each col As DataColumn In returnTable.Columns
                    If Not col.ExtendedProperties.ContainsKey("Category") Then
                        Dim objTypeFd = objType.Fields.Values.Where(Function(v) v.Name = col.ColumnName).FirstOrDefault
                        If objTypeFd IsNot Nothing Then
                            Dim fdCat = objTypeFd.Category
                            col.ExtendedProperties.Add("Category", fdCat)
                        End If
                    End If
                Next
            End If

        Next

        ' Merged rows arrive as Added; AcceptChanges marks them Unchanged so callers get a table
        ' without pending changes.
        If returnTable IsNot Nothing Then returnTable.AcceptChanges()
        Return returnTable

    End Function

    ''' <summary>
    ''' Fetches the elements of one type beneath each parent. Every parent goes through
    ''' GenerateFullSelectSqls2 without a depth limit (subSelectLevel -1), each returned per-type
    ''' table is trimmed and captioned from its object type, and the non-empty tables are merged.
    ''' Rows whose HID is not assigned to the user are removed before returning.
    ''' </summary>
    Public Shared Function SelectElementsByParent(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal typeId As Guid, joinAssignTypes As String, includeFullElementName As Boolean, ByVal ParamArray parents As PIDXEntry()) As DataTable

        'Die Elemente und ihre Zuordnungen (ASSIGN_<ASSIGN_TYPE>) werden in einer Abfrage je Typ gelesen
        'und anschließend im Speicher über DataTable.Merge zusammengeführt
        Dim returnTable As DataTable = Nothing
        For Each parent As PIDXEntry In parents

            Dim fullSelectTableList = GenerateFullSelectSqls2(ds, appSpace, parent, -1, typeId, joinAssignTypes, includeFullElementName)
            ' Nothing here means SQL generation failed and the error was already shown; that
            ' parent contributes no rows.
            If fullSelectTableList Is Nothing Then Continue For

            For Each key As Guid In fullSelectTableList.Keys

                Dim objType As ObjectType = Nothing
                ' The Guid.Empty key stands for elements without a type; with no object type, its
                ' table keeps all columns and captions unchanged.
                If key <> Guid.Empty Then objType = appSpace.ObjectTypes(key)
                Dim tmpTable As DataTable = fullSelectTableList(key)

                If objType IsNot Nothing Then
                    ' Walking backwards keeps the indexes of the columns still to visit valid when
                    ' RemoveAt drops one.
                    For colIndex As Integer = tmpTable.Columns.Count - 1 To 0 Step -1
                        If Not tmpTable.Columns(colIndex).ColumnName.ToUpper.StartsWith("ASSIGN_") Then
                            Dim bFoundColInDefinition As Boolean = False
                            For Each fd As ObjectTypeFieldDefinition In objType.Fields.Values
                                If fd.Name.ToUpper = tmpTable.Columns(colIndex).ColumnName.ToUpper Then
                                    tmpTable.Columns(colIndex).Caption = fd.DisplayName
                                    bFoundColInDefinition = True
                                End If
                            Next
                            ' Columns not found in the type's field definitions are dropped unless
                            ' they are named in this list. The test searches for the name plus a
                            ' comma as a substring, so a name that ends another entry also
                            ' survives, even with no field definition: HID matches inside
                            ' ORIG_HID, and NAME inside VIEWNAME. This keeps the HID column that
                            ' the security check below reads.
                            If Not bFoundColInDefinition AndAlso Not "NAMEWE,VIEWNAME,ORIG_HID,TYPEID,CREATEPARENT_HID,PIDX_FULLELEMENTNAME,".Contains(tmpTable.Columns(colIndex).ColumnName & ",") Then
                                tmpTable.Columns.RemoveAt(colIndex)
                            End If
                        End If
                    Next
                End If

                If tmpTable IsNot Nothing AndAlso tmpTable.Rows.Count > 0 Then
                    ' The first non-empty table becomes the result as a copy, and later ones are
                    ' merged in as copies, so the result never shares a table object with the
                    ' dictionary.
                    If returnTable Is Nothing OrElse returnTable.Rows.Count = 0 Then
                        returnTable = tmpTable.Copy
                    Else
                        returnTable.Merge(tmpTable.Copy)
                    End If
                End If
            Next

        Next

        If returnTable IsNot Nothing Then

            'Elemente, deren HID dem Benutzer nicht zugeordnet ist, werden entfernt
            Dim rowsToRemove = New List(Of DataRow)
            ' Rows are only collected here and deleted afterwards, because deleting inside this
            ' For Each could alter the collection being enumerated.
            For Each row As DataRow In returnTable.Rows
                'Ohne Spalte ORIG_HID wird nur die HID geprüft
                Dim hid As String = ""
                ' View rows carry the original element's HID in ORIG_HID, and that is the HID the
                ' security check needs. Plain PIDX rows have an empty ORIG_HID, so the row's own
                ' HID is used instead.
                If returnTable.Columns.Contains("ORIG_HID") AndAlso row("ORIG_HID").ToString() <> String.Empty Then
                    hid = row("ORIG_HID").ToString
                Else
                    hid = row("HID").ToString
                End If

                If Not appSpace.SecurityProvider.IsHidAssigned(New HID(hid)) Then rowsToRemove.Add(row)
            Next
            For Each row As DataRow In rowsToRemove
                row.Delete()
            Next

            ' Rows marked Deleted above are physically removed from the table here.
            returnTable.AcceptChanges()
        End If

        Return returnTable

    End Function

    ''' <summary>
    ''' Returns the distinct TYPE_UIDs of each non-null parent and all its descendants, excluding
    ''' rows with STATE 99. One SELECT per parent is chained with UNION, which also removes
    ''' duplicate ids across parents. Each SELECT reads the entry's view for PIDXViewEntry parents
    ''' and PIDX otherwise.
    ''' </summary>
    Public Shared Function SelectTypeIdByParent(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal ParamArray parents As PIDXEntry()) As DataTable

        Dim baseSql As String = "SELECT DISTINCT TYPE_UID FROM @schema.@view AS PIDX WHERE STATE <> 99 AND "
        Dim sSql As String = ""
        Dim pl As New List(Of DbParameter)
        For idx As Integer = 0 To parents.Length - 1
            If parents(idx) IsNot Nothing Then
                ' Each parent gets its own parameter, e.g. @hid_0 and @hid_1. The condition
                ' matches the parent's HID exactly or any HID starting with it plus '-', so for
                ' 4-2 it matches 4-2 and 4-2-7 but not 4-21.
                Dim tmp As String = "@hid_" & idx
                pl.Add(ds.GetNewParameter(tmp, parents(idx).HID.ToString))
                Dim tmpS As String = baseSql & " (HID = " & tmp & " OR HID like (" & tmp & " + '-%') )"
                If TypeOf parents(idx) Is PIDXViewEntry Then
                    tmpS = tmpS.Replace("@view", DirectCast(parents(idx), PIDXViewEntry).View_Name)
                Else
                    tmpS = tmpS.Replace("@view", "PIDX")
                End If
                sSql += tmpS & vbNewLine & "UNION" & vbNewLine
            End If
        Next

        ' Each part ends with newline, UNION, newline (9 characters). Cutting the last 7 removes
        ' the final UNION and its trailing newline and keeps one newline.
        If sSql.Length > 6 Then sSql = sSql.Substring(0, sSql.Length - 7)

        ' The combined query runs with 300 as its timeout value and one parameter per non-null
        ' parent.
        Return ds.RunQueryTimeOut(Data.PrepareSql(sSql), 300, pl.ToArray)

    End Function

    ''' <summary>
    ''' Counts the direct children of an element: rows whose HID starts with the given HID plus '-'
    ''' and whose INTEND equals that HID's Level plus one, skipping STATE 99. Deeper descendants
    ''' share the prefix but fail the INTEND test.
    ''' </summary>
    Public Shared Function SelectElementChildCount(ByVal ds As ISHDataSource, ByVal hid As String) As Integer

        Dim sSql As String = "select count(hid) from @schema.PIDX where state <> 99 and hid like @hid + '-%' and intend=" & CStr(New HID(hid).Level + 1)
        Return CInt(ds.GetValue(Data.PrepareSql(sSql), ds.GetNewParameter("@hid", hid)))

    End Function

    ''' <summary>
    ''' Same count against the named view, whose name is spliced into the SQL as text.
    ''' </summary>
    Public Shared Function SelectElementChildCount(ByVal ds As ISHDataSource, ByVal hid As String, ByVal View As String) As Integer

        Dim sSql As String = "select count(hid) from @schema." & View & " where state <> 99 and hid like @hid + '-%' and intend=" & CStr(New HID(hid).Level + 1)
        Return CInt(ds.GetValue(Data.PrepareSql(sSql), ds.GetNewParameter("@hid", hid)))

    End Function

    ''' <summary>
    ''' Builds and runs one select per object type beneath Parent and returns the result tables
    ''' keyed by type id, or shows an error message and returns Nothing if anything throws. A
    ''' subSelectLevel of -1 means no depth limit; any other value limits rows to INTEND up to
    ''' Parent.Intend + 1 + subSelectLevel.
    ''' </summary>
    Private Shared Function GenerateFullSelectSqls2(ds As ISHDataSource, appSpace As ApplicationSpace, Parent As PIDXEntry, subSelectLevel As Integer, typeUid As Guid, Optional joinAssignTypes As String = Nothing, Optional includeFullElementName As String = Nothing) As Dictionary(Of Guid, DataTable)

        Dim AdditQuery As String = ""
        Dim addQueryFn As String = ""
        ' For a view entry, the view replaces PIDX as the source, and a view-specific full element
        ' name function is used when the database has one.
        If TypeOf Parent Is PIDXViewEntry Then
            AdditQuery = DirectCast(Parent, PIDXViewEntry).View_Name
            'Wenn die Funktion GetFullElementName_<Viewname> existiert, wird diese Funktion verwendet
            Dim tmpTableFuncName As String = "[ISH_TORRANOR].[GetFullElementName_" & AdditQuery & "]"
            If ISH.BLL.FMCommon.ExistsDbObject(ds, tmpTableFuncName) Then
                addQueryFn = ", ISH_TORRANOR.GetFullElementName_" & AdditQuery & "(PIDX.HID,'$|$',0) AS PIDX_FULLELEMENTNAME "
            End If
        End If

        ' Matches the parent row itself and all its descendants; the INTEND limit is added only
        ' when subSelectLevel is set.
        Dim queryWhere As String = " ((PIDX.HID like @hidfilter or PIDX.HID = @parenthid) " & If(subSelectLevel = -1, "", " AND PIDX.INTEND <= @intend") & " AND STATE <> 99) "

        Dim baseSql As String = vbNewLine

        baseSql += "SELECT PIDX.*[TYPEJOIN_SEL][ASSIGNJOIN_SEL] @ORIG_HID @VIEWNAME @CREATEPARENT_HID @FULLELEMENTNAME" &
                   " FROM @schema." & If(AdditQuery <> String.Empty, AdditQuery, "PIDX") & " AS PIDX [TYPEJOIN] [ASSIGNJOIN] WHERE " & queryWhere & " AND PIDX.Type_UId=@typeid"

        ' Used only to discover which type ids occur when no type was given.
        Dim typeIdSql As String = Data.PrepareSql("SELECT DISTINCT PIDX.TYPE_UID FROM @schema." & If(AdditQuery <> String.Empty, AdditQuery, "PIDX") & " AS PIDX WHERE " & queryWhere)

        Try

            Dim parHidFilter As String = ""
            Dim parParHid As String = ""
            Dim parIntend = 0

            ' Example: a parent with HID 5-3, Intend 2 and subSelectLevel 1 gives @hidfilter
            ' 5-3-%, @parenthid 5-3 and @intend 4. Without a parent, both HID parameters stay
            ' empty strings and @intend is 0.
            If Parent IsNot Nothing Then
                parHidFilter = Parent.HID.ToString & "-%"
                parParHid = Parent.HID.ToString
                parIntend = Parent.Intend + 1 + If(subSelectLevel <> -1, subSelectLevel, 0)
            End If
            Dim localTypeIdList As New List(Of Guid)
            ' Type discovery runs only for plain PIDX when no type was given. For a view, or when
            ' a type was given, only the single typeUid (possibly Guid.Empty) is queried.
            If typeUid = Guid.Empty AndAlso AdditQuery = String.Empty Then
                Dim dtTypeId As DataTable = ds.RunQuery(typeIdSql,
                        ds.GetNewParameter("@hidfilter", parHidFilter),
                        ds.GetNewParameter("@parenthid", parParHid),
                        ds.GetNewParameter("@intend", parIntend))
                For Each row As DataRow In dtTypeId.Rows
                    localTypeIdList.Add(DirectCast(row("TYPE_UID"), Guid))
                Next
            Else
                localTypeIdList.Add(typeUid)
            End If

            Dim retFullSqlList As New Dictionary(Of Guid, DataTable)
            For Each typeGuid As Guid In localTypeIdList

                'Bugfix 7.1.0: Typeguid kann auch Guid.Empty sein! Sonst kommen Objekte welche TypeId=Null haben nicht mehr mit!
                If (appSpace.ObjectTypes.ContainsKey(typeGuid)) OrElse (typeGuid = Guid.Empty) Then

                    Dim ot As ObjectType = Nothing
                    'Wenn Typeuid = Guid.Empty, dann sollte ot nicht befüllt werden (=Nothing)
                    If typeUid <> Guid.Empty Then
                        ' The object type is looked up only when the caller passed a type. For
                        ' types discovered above, ot stays Nothing, so those queries get no type
                        ' join and keep the raw NAME.
                        ot = appSpace.ObjectTypes(typeGuid)
                    End If

                    ' Each type starts from the unfilled template, so replacements made for one
                    ' type never leak into the next.
                    Dim tmpSql As String = baseSql

                    'Instead of PIDX.* all main columns are written in the Select clause in a fixed order
                    tmpSql = tmpSql.Replace("PIDX.*", "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID]," &
                                             "PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME]," &
                                             "PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2]," &
                                             "PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE]," &
                                             "PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT]")

                    'Das Feld Name ist entweder Name1, Name2 aus der Konfiguration, welches über einen Ausdruck (Concat, Case, When...) zusammengebastelt wird
                    'In diesem Fall die Expression holen und als Namen verwenden ansonsten das ganz normale Feld welches ggfs. eine DB-Spalte überschreibt!
                    If ot IsNot Nothing AndAlso ot.HasNameExpression Then
                        ' NAMEWE always holds the stored NAME column, while NAME itself becomes
                        ' the type's name expression when the type has one.
                        tmpSql = tmpSql.Replace("[NAME]", "[NAME] AS NAMEWE," & ot.NameExpression & " AS NAME")
                    Else
                        tmpSql = tmpSql.Replace("[NAME]", "[NAME] AS NAMEWE, [NAME]")
                    End If

                    ' Plain PIDX rows get empty ORIG_HID, VIEWNAME and CREATEPARENT_HID columns,
                    ' so both sources produce the same column set. The view name literal has its
                    ' quotes doubled.
                    If TypeOf (Parent) Is PIDXViewEntry Then
                        tmpSql = tmpSql.Replace("@ORIG_HID", ",ORIG_HID")
                        tmpSql = tmpSql.Replace("@VIEWNAME", ", '" & If(DirectCast(Parent, PIDXViewEntry).View_Name, "").Replace("'", "''") & "' as VIEWNAME")
                        tmpSql = tmpSql.Replace("@CREATEPARENT_HID", ", CREATEPARENT_HID")
                    Else
                        tmpSql = tmpSql.Replace("@ORIG_HID", ", '' AS ORIG_HID")
                        tmpSql = tmpSql.Replace("@VIEWNAME", ", '' AS VIEWNAME")
                        tmpSql = tmpSql.Replace("@CREATEPARENT_HID", ", '' AS CREATEPARENT_HID")
                    End If

                    If ot IsNot Nothing Then
                        ' The type's join SQL brings in OT, and OT's columns are selected only
                        ' when that join text is non-empty.
                        tmpSql = tmpSql.Replace("[TYPEJOIN]", ot.FullSelectJoinSql)
                        tmpSql = tmpSql.Replace("[TYPEJOIN_SEL]", If(ot.FullSelectJoinSql <> String.Empty, " ,OT.*", ""))
                    Else
                        tmpSql = tmpSql.Replace("[TYPEJOIN]", "") 'Im TypeId = Guid.Empty sollen nicht alle OT JOINs übergeben werden, sonst wird die Detailierung unübersichtlich (nicht mehr alle anzeigbar) und langsam,
                        tmpSql = tmpSql.Replace("[TYPEJOIN_SEL]", "") 'da im Fall Guid.Empty hier auch keine OT-Felder Verwendung finden (da keine Definition hier für)!!!
                    End If

                    'All ASSIGN_TYPE_UIDs are joined in one query,
                    'asg.* is added to the select clause so that the assignments come with the elements
                    If joinAssignTypes <> String.Empty Then
                        ' The caller's comma-separated list is spliced into IN (...), and a
                        ' Nothing list compares equal to String.Empty in VB and skips the join.
                        ' With the join, an element with several matching assignments yields one
                        ' row per assignment, and one with none gets NULL asg columns. View rows
                        ' join on ORIG_HID.
                        tmpSql = tmpSql.Replace("[ASSIGNJOIN]", "LEFT JOIN ISH_TORRANOR.PIDX_ASSIGN_VIEW as asg on PIDX." & If(TypeOf (Parent) Is PIDXViewEntry, "ORIG_HID", "HID") & "=asg.ASSIGN_HID AND asg.ASSIGN_TYPE_UID in (" & joinAssignTypes & ")")
                        tmpSql = tmpSql.Replace("[ASSIGNJOIN_SEL]", ",asg.*")
                    Else
                        tmpSql = tmpSql.Replace("[ASSIGNJOIN]", "")
                        tmpSql = tmpSql.Replace("[ASSIGNJOIN_SEL]", "")

                    End If

                    ' includeFullElementName is a String here and is converted with CBool, so a
                    ' Boolean argument arrives as True or False text. Views use their own full
                    ' name function if one was found, else the generic one on ORIG_HID; plain PIDX
                    ' uses the generic one on HID.
                    If CBool(includeFullElementName) Then
                        If AdditQuery <> String.Empty Then
                            If addQueryFn <> String.Empty Then
                                tmpSql = tmpSql.Replace("@FULLELEMENTNAME", addQueryFn)
                            Else
                                tmpSql = tmpSql.Replace("@FULLELEMENTNAME", ", ISH_TORRANOR.GetFullElementName(ORIG_HID,'$|$',0) AS PIDX_FULLELEMENTNAME ")
                            End If
                        Else
                            tmpSql = tmpSql.Replace("@FULLELEMENTNAME", ", ISH_TORRANOR.GetFullElementName(PIDX.HID,'$|$',0) AS PIDX_FULLELEMENTNAME ")
                        End If
                    Else
                        tmpSql = tmpSql.Replace("@FULLELEMENTNAME", "")
                    End If

                    ' All four parameters are always passed, even when the template does not
                    ' reference @intend.
                    Dim paramList As New List(Of DbParameter)
                    paramList.Add(ds.GetNewParameter("@hidfilter", parHidFilter))
                    paramList.Add(ds.GetNewParameter("@intend", parIntend))
                    paramList.Add(ds.GetNewParameter("@typeid", typeGuid))
                    paramList.Add(ds.GetNewParameter("@parenthid", parParHid))

                    Dim dtFullSql As DataTable = ds.RunQuery(Data.PrepareSql(tmpSql), paramList.ToArray)
                    retFullSqlList.Add(typeGuid, dtFullSql)

                End If

            Next

            Return retFullSqlList

        Catch ex As Exception
            ' Any failure while building or running the queries shows a message box and falls
            ' through to return Nothing, which the callers skip.
            MsgBox("Fehler beim Generieren der SQL Scripts!", MsgBoxStyle.Critical, "Fehler...")
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Reads the child entries of a view parent as PIDXViewEntry objects through a data reader. The
    ''' entries are sorted by the parent's sort type, else by the application's default sort type.
    ''' Errors are logged and Nothing is returned.
    ''' </summary>
    Public Shared Function SelectElementsFromView(ds As ISHDataSource, View_Name As String, Parent As PIDXViewEntry, AppSpace As ApplicationSpace) As List(Of PIDXViewEntry)

        Dim dtNow = Now

        Try

            Dim returnList As New List(Of PIDXViewEntry)

            ' TOP 0 returns only the view's column layout, which is used to detect the optional
            ' ASSIGN_UID and CREATEPARENT_HID columns.
            Dim tmpTable As DataTable = ds.RunQuery(Data.PrepareSql("SELECT TOP 0 * FROM @schema." & View_Name))
            Dim assignExists = tmpTable.Columns.Contains("ASSIGN_UID")
            Dim isLinked = tmpTable.Columns.Contains("CREATEPARENT_HID")
            Dim allSql = GenerateFullSelectSqls(ds, AppSpace, Parent, View_Name)

            If allSql IsNot Nothing AndAlso allSql.Length > 0 Then

                'Das Select-Statement wird direkt über den Reader gelesen
                For Each fullSql As String In allSql
                    ' The extra view columns are inserted right after PIDX.[AUSDAT], so each
                    ' generated SQL must contain that exact text for them to be read.
                    fullSql = fullSql.Replace("PIDX.[AUSDAT]", "PIDX.[AUSDAT],PIDX.[ORIG_HID]" & If(isLinked, ",PIDX.[CREATEPARENT_HID]", "") & If(assignExists, ",PIDX.[ASSIGN_UID]", ""))

                    Using cmd = ds.Connection.CreateCommand
                        ' Example: a parent HID 7-1 gives @hid 7-1- and @hidlen 4, and @intend is
                        ' the parent's Intend plus one.
                        cmd.Parameters.Add(ds.GetNewParameter("@hid", Parent.HID.ToString & "-"))
                        cmd.Parameters.Add(ds.GetNewParameter("@hidlen", (Parent.HID.ToString & "-").Length))
                        cmd.Parameters.Add(ds.GetNewParameter("@intend", Parent.Intend + 1))
                        cmd.CommandText = fullSql

                        Using reader = cmd.ExecuteReader

                            While reader.Read
                                Dim piEntry As PIDXViewEntry = DirectCast(PIDXViewEntry.FromReader(reader, Parent), PIDXViewEntry)
                                piEntry.View_Name = View_Name
                                returnList.Add(piEntry)
                            End While
                        End Using
                    End Using
                Next

                ' This guard keeps the Aggregate Max below from running on an empty list.
                If returnList.Count > 0 Then

                    'Sortiert
                    Dim usedSortType As PIDXEntrySortTypeEnum? = Nothing
                    Dim dummyName As String = String.Empty
                    If Parent.SortType.HasValue Then
                        usedSortType = Parent.SortType
                    ElseIf AppSpace.DefaultSortType.HasValue Then
                        usedSortType = AppSpace.DefaultSortType
                    End If

                    If usedSortType.HasValue Then
                        Dim allRetItems As IEnumerable(Of PIDXViewEntry) = Nothing
                        Select Case usedSortType
                            Case PIDXEntrySortTypeEnum.HID
                                allRetItems = From tItem In returnList Order By tItem.HID.ToString
                            Case PIDXEntrySortTypeEnum.NAME
                                allRetItems = From tItem In returnList Order By tItem.Name
                            Case PIDXEntrySortTypeEnum.SQLEXPRESSION
                                allRetItems = From tItem In returnList Order By tItem.SortValue
                            Case PIDXEntrySortTypeEnum.SORTVALUE
                                ' SORTVALUE pads every sort value on the right with '0' to the
                                ' longest length before comparing: values 12 and 3 become 12 and
                                ' 30, so 12 sorts first. SQLEXPRESSION sorts the values unpadded.
                                Dim maxLength = Aggregate tItem In returnList Select SortValLength = tItem.SortValue.Length Into Max(SortValLength)
                                allRetItems = From tItem In returnList Order By tItem.SortValue.PadRight(maxLength, CChar("0"))

                        End Select
                        ' Without a sort type, the list keeps the order in which the readers
                        ' returned the rows.
                        returnList = New List(Of PIDXViewEntry)(allRetItems)
                    End If
                End If
            End If

            Dim te = Now - dtNow

            Return returnList

        Catch ex As Exception
            ' The error is logged through LogHandler with the exception, and the method falls
            ' through to return Nothing.
            ISH.LogHandler.ShowError(GetType(DataElements), "Fehler beim Abfragen der Elemente!", "Fehler...", ex)
        End Try

        Return Nothing
    End Function

End Class

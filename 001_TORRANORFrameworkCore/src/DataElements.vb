' Loads index entries and their full object rows by building SQL text and running it through the
' supplied ISHDataSource, which returns DataTables that are turned into PIDXEntry or PIDXViewEntry
' objects or handed back as DataRows. Lookups can key on UID, HID or ORIG_HID, against the base
' PIDX table or a named view. The full-row methods share one pattern: look up the type's own table
' through DataTypes, join it to PIDX by UID, and swap the PIDX.* placeholder for an explicit
' column list. They then insert or drop the type's name expression and finally pass the text
' through PrepareSql before running it. Several methods build queries for many keys by joining the
' keys into one delimited string that is split on the server.
Partial Public Class DataElements
    Inherits Data

    Public Const Settings_ObjectTree = "OBJECTTREE"
    Public Const Settings_ShowSearchNameExpression = "SHOW_SEARCH_NAME_EXPRESION"

    Public Shared Function SelectElement(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal GUID As String, Optional ByVal View As String = "") As PIDXEntry
        ' An empty View means the base PIDX table; any other value is used as the table or view
        ' name. Only the first matching row is used, and no match returns Nothing.
        Dim Sql As String = PrepareSql("SELECT * FROM @schema." & If(View <> String.Empty, View, "PIDX") & " WHERE UID=@uid")
        Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@uid", GUID)})

        If (Not TempTable Is Nothing) AndAlso (TempTable.Rows.Count > 0) Then
            ' A view lookup yields a PIDXViewEntry that remembers its view name, so the
            ' SelectFullElement overload taking appSpace can later query the same view again.
            If View <> String.Empty Then
                SelectElement = PIDXViewEntry.FromRow(TempTable.Rows(0), Nothing)
                CType(SelectElement, PIDXViewEntry).View_Name = View
            Else
                SelectElement = PIDXEntry.FromRow(TempTable.Rows(0), Nothing)
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function SelectElements(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal GUIDs As List(Of String), Optional ByVal View As String = "") As Dictionary(Of String, PIDXEntry)
        Dim result As New Dictionary(Of String, PIDXEntry)
        ' All GUIDs travel as one ';'-joined parameter split on the server, so the whole list
        ' takes a single round trip; an empty list still runs the query and returns an empty
        ' dictionary.
        Dim Sql As String = PrepareSql("SELECT * FROM @schema." & If(View <> String.Empty, View, "PIDX") & " WHERE ") & vbNewLine
        Sql = Sql & "UID in (select * from dbo.spSplitString(@uids,';'))" & vbNewLine

        Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@uids", String.Join(";", GUIDs))})

        If TempTable IsNot Nothing Then
            If TempTable.Rows.Count > 0 Then
                For Each row In TempTable.Rows()
                    ' Rows whose UID is already in the dictionary are skipped, so each UID maps to
                    ' the first row read for it.
                    If Not result.ContainsKey(row("UID").ToString()) Then
                        Dim tEntry As PIDXEntry
                        If View <> String.Empty Then
                            tEntry = PIDXViewEntry.FromRow(row, Nothing)
                            CType(tEntry, PIDXViewEntry).View_Name = View
                        Else
                            tEntry = PIDXEntry.FromRow(row, Nothing)
                        End If
                        result.Add(tEntry.GUID, tEntry)
                    End If
                Next

            End If
        End If

        Return result
    End Function
    Public Shared Function SelectElement(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HID As HID, Optional ByVal View As String = "") As PIDXEntry
        ' A Nothing HID returns Nothing without touching the database.
        If Not HID Is Nothing Then
            Dim Sql As String = PrepareSql("SELECT * FROM @schema." & If(View <> String.Empty, View, "PIDX") & " WHERE HID=@hid")
            Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@hid", HID.ToString)})

            If (Not TempTable Is Nothing) AndAlso (TempTable.Rows.Count > 0) Then
                If View <> String.Empty Then
                    SelectElement = PIDXViewEntry.FromRow(TempTable.Rows(0), Nothing)
                    CType(SelectElement, PIDXViewEntry).View_Name = View
                    Return SelectElement
                Else
                    SelectElement = PIDXEntry.FromRow(TempTable.Rows(0), Nothing)
                    Return SelectElement
                End If
            End If
        End If
        Return Nothing
    End Function
    Public Shared Function SelectViewElementByOrigHID(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HID As HID, ByVal View As String) As PIDXEntry
        ' Both a HID and a non-empty view name are required; otherwise the method returns Nothing.
        ' ORIG_HID is only read from views.
        If Not HID Is Nothing AndAlso View <> String.Empty Then
            Dim Sql As String = PrepareSql("SELECT * FROM @schema." & If(View <> String.Empty, View, "PIDX") & " WHERE ORIG_HID=@hid")
            Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@hid", HID.ToString)})

            If (Not TempTable Is Nothing) AndAlso (TempTable.Rows.Count > 0) Then
                If View <> String.Empty Then
                    SelectViewElementByOrigHID = PIDXViewEntry.FromRow(TempTable.Rows(0), Nothing)
                    CType(SelectViewElementByOrigHID, PIDXViewEntry).View_Name = View
                    Return SelectViewElementByOrigHID
                Else
                    SelectViewElementByOrigHID = PIDXEntry.FromRow(TempTable.Rows(0), Nothing)
                    Return SelectViewElementByOrigHID
                End If
            End If
        End If
        Return Nothing
    End Function
    Public Shared Function SelectElementByOriginalHID(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal OriginalHID As HID, ByVal View As String) As PIDXViewEntry
        ' View has no default here and is inserted as given, so callers must pass a real view
        ' name. The result is always a PIDXViewEntry with View_Name set.
        Dim Sql As String = PrepareSql("SELECT * FROM @schema." & View & " WHERE ORIG_HID=@hid")
        Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@hid", OriginalHID.ToString)})

        If (Not TempTable Is Nothing) AndAlso (TempTable.Rows.Count > 0) Then
            SelectElementByOriginalHID = PIDXViewEntry.FromRow(TempTable.Rows(0), Nothing)
            SelectElementByOriginalHID.View_Name = View
        Else
            Return Nothing
        End If
    End Function
    Public Shared Function SelectFullElement(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal Entry As PIDXEntry) As DataRow
        Dim Sql As String
        ' An empty table name means the type keeps no extra columns, so only the PIDX row is
        ' selected; otherwise the type table (alias OT) is joined to PIDX on UID.
        Dim TrgTable As String = DataTypes.SelectTableNameFromTypeId(ds, Entry.TypeId)
        ' With this SQL Server setting off, concatenating NULL yields the other operand instead of
        ' NULL, so name expressions that concatenate columns still produce text when some parts
        ' are NULL.
        Sql = "SET CONCAT_NULL_YIELDS_NULL OFF" & vbCrLf
        If TrgTable <> String.Empty Then
            Sql = Sql & "SELECT PIDX.*,[NAME_EXPR_REPL] AS [NAME_EXPR],OT.* FROM @schema." & TrgTable & " AS OT" & vbCrLf
            Sql = Sql & "INNER JOIN @schema.[View] as PIDX ON PIDX.UID=OT.UID" & vbCrLf
            Sql = Sql & "WHERE OT.UID=@uid"
        Else
            Sql = Sql & "SELECT [NAME_EXPR_REPL] AS [NAME_EXPR],PIDX.* FROM @schema.[View] AS PIDX WHERE UID=@uid"
        End If
        ' View entries get two extra columns, ORIG_HID and CREATEPARENT_HID, that plain PIDX rows
        ' do not get in this list.
        If TypeOf Entry Is PIDXViewEntry = False Then
            Sql = Sql.Replace("PIDX.*", "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT],PIDX.[CRDAT]")
        Else
            Sql = Sql.Replace("PIDX.*", "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT],PIDX.[ORIG_HID],PIDX.[CREATEPARENT_HID],PIDX.[CRDAT]")
        End If

        ' The name expression comes from the cached appSpace types. If the type is unknown or has
        ' none, the whole "[NAME_EXPR_REPL] AS [NAME_EXPR]," text, trailing comma included, is
        ' removed so that both query templates stay valid SQL. Template edits must keep that exact
        ' text.
        If appSpace.ObjectTypes.ContainsKey(Entry.TypeId) AndAlso appSpace.ObjectTypes.Item(Entry.TypeId).HasNameExpression Then
            Sql = Sql.Replace("[NAME_EXPR_REPL]", appSpace.ObjectTypes.Item(Entry.TypeId).NameExpression)
        Else
            Sql = Sql.Replace("[NAME_EXPR_REPL] AS [NAME_EXPR],", "")
        End If

        ' The [View] placeholder is filled last: the view name for a PIDXViewEntry, PIDX
        ' otherwise. The alias stays PIDX in both cases, so the column list above fits either
        ' source.
        Sql = Sql.Replace("[View]", If(TypeOf Entry Is PIDXViewEntry, CType(Entry, PIDXViewEntry).View_Name, "PIDX"))

        Sql = PrepareSql(Sql)

        Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@uid", Entry.GUID)})

        If (Not TempTable Is Nothing) AndAlso (TempTable.Rows.Count > 0) Then
            SelectFullElement = TempTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same query shape as the overload above, but it always reads base PIDX and takes the name
    ''' expression from the type row in the database instead of an ApplicationSpace. A Nothing entry
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function SelectFullElement(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal Entry As PIDXEntry) As DataRow
        Dim Sql As String

        If Not Entry Is Nothing Then
            Dim TrgTable As String = DataTypes.SelectTableNameFromTypeId(ds, Entry.TypeId)
            Sql = "SET CONCAT_NULL_YIELDS_NULL OFF" & vbCrLf
            If TrgTable <> String.Empty Then
                Sql = Sql & "SELECT PIDX.*,[NAME_EXPR_REPL] AS [NAME_EXPR],OT.* FROM @schema." & TrgTable & " AS OT" & vbCrLf
                Sql = Sql & "INNER JOIN @schema.PIDX as PIDX ON PIDX.UID=OT.UID" & vbCrLf
                Sql = Sql & "WHERE OT.UID=@uid"
            Else
                Sql = Sql & "SELECT [NAME_EXPR_REPL] AS [NAME_EXPR],PIDX.* FROM @schema.PIDX AS PIDX WHERE UID=@uid"
            End If
            Sql = Sql.Replace("PIDX.*", "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT],PIDX.[CRDAT]")
            Dim TaRow As DataRow = DataTypes.SelectObjectTypeRow(ds, Entry.TypeId)
            If TaRow("NAME_EXPR").ToString <> String.Empty Then
                Sql = Sql.Replace("[NAME_EXPR_REPL]", TaRow("NAME_EXPR").ToString)
            Else
                Sql = Sql.Replace("[NAME_EXPR_REPL] AS [NAME_EXPR],", "")
            End If


            Sql = PrepareSql(Sql)

            Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@uid", Entry.GUID)})

            If Not TempTable Is Nothing Then
                If TempTable.Rows.Count > 0 Then
                    SelectFullElement = TempTable.Rows(0)
                    Return SelectFullElement
                End If
            End If
        End If

        Return Nothing

    End Function
    Public Shared Function SelectElementsNameExpression(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal entries As List(Of PIDXEntry)) As DataTable
        Dim Sql As String
        Dim ResultTable As New DataTable

        ' A null or empty list skips all queries and returns an empty DataTable.
        If entries?.Count > 0 Then

            'Processing types
            Dim list As New Dictionary(Of Guid, List(Of PIDXEntry))
            For Each entry In entries
                If Not list.ContainsKey(entry.TypeId) Then list.Add(entry.TypeId, New List(Of PIDXEntry))
                list(entry.TypeId).Add(entry)
            Next

            Dim types = DataTypes.SelectObjectTypesDt(ds, list.Keys.ToList)
            Dim types_res As New Dictionary(Of Guid, DataRow)()
            For Each type In types.Rows
                ' Type rows are indexed by type_uid; entries whose type has no row here are left
                ' out of the result.
                If Not types_res.ContainsKey(type("type_uid")) Then
                    types_res.Add(type("type_uid"), type)
                End If
            Next
            For Each type In list
                If (types_res.ContainsKey(type.Key)) Then
                    Dim TrgTable As String = types_res(type.Key)("TABLENAME").ToString
                    Dim NameExpr As String = types_res(type.Key)("NAME_EXPR").ToString
                    Sql = "SET CONCAT_NULL_YIELDS_NULL OFF" & vbCrLf
                    If TrgTable <> String.Empty Then
                        Sql = Sql & "SELECT PIDX.*,[NAME_EXPR_REPL] AS [NAME_EXPR] FROM @schema." & TrgTable & " AS OT" & vbCrLf
                        Sql = Sql & "INNER JOIN @schema.PIDX as PIDX ON PIDX.UID=OT.UID" & vbCrLf
                        Sql = Sql & "WHERE OT.UID in (select PNR from dbo.spSplitString(@uids,';'))"
                    Else
                        Sql = Sql & "SELECT [NAME_EXPR_REPL] AS [NAME_EXPR],PIDX.* FROM @schema.PIDX AS PIDX WHERE PIDX.UID in (select PNR from dbo.spSplitString(@uids,';'))"
                    End If
                    Sql = Sql.Replace("PIDX.*", "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT],PIDX.[CRDAT]")
                    If NameExpr <> String.Empty Then
                        Sql = Sql.Replace("[NAME_EXPR_REPL]", NameExpr.ToString)
                    Else
                        ' Unlike the single-row methods, an empty expression is replaced by ''
                        ' instead of being dropped, so every result table has a NAME_EXPR column
                        ' and Merge lines the columns up across types.
                        Sql = Sql.Replace("[NAME_EXPR_REPL]", "''")
                    End If
                    Sql = PrepareSql(Sql)

                    Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@uids", String.Join(";", type.Value.Select(Function(tEnetry) tEnetry.GUID)))})

                    ' Each type's rows are merged into one table, so its columns are the union of
                    ' those returned by all the types queried.
                    If TempTable?.Rows.Count > 0 Then ResultTable.Merge(TempTable)
                End If
            Next
        End If

        Return ResultTable

    End Function
    Public Shared Function SelectFullElementName(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal hid As String, ByVal nodeDelimiter As String, ByVal anchestorDepth As Integer) As String
        ' The array bound is 2, which in Visual Basic gives three slots for the three parameters.
        Dim Parameters(2) As System.Data.Common.DbParameter
        Parameters(0) = ds.GetNewParameter("@hid", hid)
        Parameters(1) = ds.GetNewParameter("@delimter", nodeDelimiter)
        Parameters(2) = ds.GetNewParameter("@depth", anchestorDepth)

        ' The name is built by a database scalar function from the HID, the node delimiter and the
        ' ancestor depth; the returned value is converted with CStr.
        Return CStr(ds.GetValue("select ish_torranor.GetFullElementName(@hid,@delimter,@depth)", Parameters))
    End Function
    Public Shared Function SelectFullElements(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HIDs As List(Of String), ByVal viewName As String) As DataSet
        ' Defaults to including the PIDX columns alongside the type-table columns.
        Return SelectFullElements(ds, HIDs, viewName, True)
    End Function
    Public Shared Function SelectFullElements(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HIDs As List(Of String), ByVal viewName As String, ByVal includePidxCols As Boolean) As DataSet
        Dim result As DataSet = Nothing

        ' An empty HID list returns Nothing rather than an empty DataSet.
        If HIDs.Count > 0 Then

            Dim lstryHID = Join(HIDs.ToArray, "|")

            ' A first query finds each HID's type table, so the full rows can then be fetched with
            ' one query per table instead of one per element.
            Dim sql = "SELECT pidx.HID, t.TABLENAME" & vbNewLine
            sql &= "FROM @schema.@PIDX as pidx" & vbNewLine
            sql &= "INNER JOIN @schema.TYPES as t on pidx.TYPE_UID = t.TYPE_UID" & vbNewLine
            sql &= "WHERE pidx.HID in (select pnr from dbo.spSplitString(@hids,'|'))"
            sql = sql.Replace("@PIDX", If(viewName <> String.Empty, viewName, "PIDX"))
            Dim ResultRows = (From Row In ds.RunQuery(PrepareSql(sql), {ds.GetNewParameter("@hids", lstryHID)}).Rows().Cast(Of Object)).Select(Function(Row) CType(Row, DataRow))
            ' An empty TABLENAME is mapped to "PIDX", so elements without a type table are grouped
            ' and queried from PIDX alone.
            Dim tableNames = ResultRows.Select(Function(Row) New With {.TableName = If(Row("TABLENAME").ToString = String.Empty, "PIDX", Row("TABLENAME").ToString), .HID = Row("HID").ToString})
            ' Example: HIDs A and B in table X and C with no table give groups X:[A,B] and
            ' PIDX:[C], so two queries run and the DataSet gets tables named X and PIDX.
            Dim TargetTableHIDs = From Row In tableNames Group Row.HID By Row.TableName Into HIDList = Group

            result = New DataSet

            For Each targetTable In TargetTableHIDs

                Dim hidNrs = Join(targetTable.HIDList.ToArray, "|")

                ' PIDX columns are forced when the group is PIDX itself, since there is nothing
                ' else to select. With includePidxCols False and table X the text becomes "SELECT
                ' ot.* from ...". For the PIDX group it becomes "SELECT pidx.* from ...".
                Dim returnAllCols As Boolean = includePidxCols OrElse (targetTable.TableName = "PIDX")
                sql = String.Format("SELECT {0} {1} from @schema.@PIDX As pidx", If(returnAllCols, "pidx.*", ""), If(targetTable.TableName <> "PIDX", If(returnAllCols, ",", "") & "ot.*", "")) & vbNewLine
                If targetTable.TableName <> "PIDX" Then
                    sql = sql & "INNER JOIN @schema." & targetTable.TableName & " As ot On pidx.UID = ot.UID" & vbNewLine
                End If
                sql = sql & "WHERE pidx.HID In (Select pnr from dbo.spSplitString(@hids,'|'))"
                sql = sql.Replace("@PIDX", If(viewName <> String.Empty, viewName, "PIDX"))
                Dim tempTable As DataTable = ds.RunQuery(PrepareSql(sql), {ds.GetNewParameter("@hids", hidNrs)})
                ' Groups returning no rows add no table, so callers must check that a table exists
                ' before reading it by name.
                If (Not tempTable Is Nothing) AndAlso (tempTable.Rows.Count > 0) Then
                    tempTable.TableName = targetTable.TableName
                    result.Tables.Add(tempTable)
                End If

            Next
        End If

        Return result

    End Function

    ''' <summary>
    ''' Runs the normal full-row query only to get its column layout, then adds a blank row to that
    ''' table and returns it.
    ''' </summary>
    Public Shared Function SelectEmptyElement(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal infrastructureContainer As InfrastructureContainer, ByVal Entry As PIDXEntry) As DataRow
        Dim Sql As String
        Dim TrgTable As String = DataTypes.SelectTableNameFromTypeId(ds, Entry.TypeId)
        Sql = "SET CONCAT_NULL_YIELDS_NULL OFF" & vbCrLf
        If TrgTable <> String.Empty Then
            Sql = Sql & "SELECT PIDX.*,[NAME_EXPR_REPL] AS [NAME_EXPR],OT.* FROM @schema." & TrgTable & " AS OT" & vbCrLf
            Sql = Sql & "INNER JOIN @schema.PIDX as PIDX ON PIDX.UID=OT.UID" & vbCrLf
            Sql = Sql & "WHERE OT.UID=@uid"
        Else
            Sql = Sql & "SELECT [NAME_EXPR_REPL] AS [NAME_EXPR],PIDX.* FROM @schema.PIDX AS PIDX WHERE UID=@uid"
        End If

        Sql = Sql.Replace("PIDX.*", "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT],PIDX.[CRDAT]")
        ' The type is resolved through the infrastructure container instead of an
        ' ApplicationSpace; its name expression is inserted or dropped as in SelectFullElement.
        Dim typ As ObjectType = DataTypes.SelectObjectType(ds, infrastructureContainer, Entry.TypeId)
        If typ.HasNameExpression Then
            Sql = Sql.Replace("[NAME_EXPR_REPL]", typ.NameExpression)
        Else
            Sql = Sql.Replace("[NAME_EXPR_REPL] AS [NAME_EXPR],", "")
        End If

        Sql = PrepareSql(Sql)

        Dim TempTable As DataTable = ds.RunQuery(Sql, {ds.GetNewParameter("@uid", Entry.GUID)})

        If Not TempTable Is Nothing Then
            ' AcceptChanges marks the new blank row as Unchanged. Any rows the query did return
            ' also stay in the same table, next to the blank row.
            Dim NewRow As DataRow = TempTable.NewRow
            TempTable.Rows.Add(NewRow)
            TempTable.AcceptChanges()
            SelectEmptyElement = NewRow
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns every element of one type as a table, using the same column list and name-expression
    ''' handling as SelectFullElement, filtered by TYPE_UID instead of UID.
    ''' </summary>
    Public Shared Function SelectAllFullElements(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal typeUid As Guid) As DataTable
        Dim Sql As String
        Dim TrgTable As String = DataTypes.SelectTableNameFromTypeId(ds, typeUid)
        Sql = "SET CONCAT_NULL_YIELDS_NULL OFF" & vbCrLf
        If TrgTable <> String.Empty Then
            Sql = Sql & "SELECT PIDX.*,[NAME_EXPR_REPL] AS [NAME_EXPR],OT.* FROM @schema." & TrgTable & " AS OT" & vbCrLf
            Sql = Sql & "INNER JOIN @schema.PIDX as PIDX ON PIDX.UID=OT.UID" & vbCrLf
            Sql = Sql & "WHERE PIDX.TYPE_UID=@tid"
        Else
            Sql = Sql & "SELECT [NAME_EXPR_REPL] AS [NAME_EXPR],PIDX.* FROM @schema.PIDX AS PIDX WHERE TYPE_UID=@tid"
        End If

        Sql = Sql.Replace("PIDX.*", "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],PIDX.[PREDECESSOR],PIDX.[AUSDAT],PIDX.[CRDAT]")
        ' There is no ContainsKey check here, so typeUid must already be present in
        ' appSpace.ObjectTypes.
        If appSpace.ObjectTypes.Item(typeUid).HasNameExpression Then
            Sql = Sql.Replace("[NAME_EXPR_REPL]", appSpace.ObjectTypes.Item(typeUid).NameExpression)
        Else
            Sql = Sql.Replace("[NAME_EXPR_REPL] AS [NAME_EXPR],", "")
        End If

        Sql = PrepareSql(Sql)

        ' The DataTable from RunQuery is returned as is, with no check for Nothing or for zero
        ' rows.
        Return ds.RunQuery(Sql, {ds.GetNewParameter("@tid", typeUid)})
    End Function
End Class

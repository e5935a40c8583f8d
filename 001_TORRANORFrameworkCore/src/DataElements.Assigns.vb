Imports System.Data.Common
Imports ISH
Imports ISH.Secure.Provider
Imports ISH.XMLStructure

Partial Public Class DataElements
    Inherits Data

    Private Shared Function GenerateFullSelectSqls(ByVal ds As ISH.XMLStructure.ISHDataSource, appSpace As ApplicationSpace, ByVal Parent As PIDXEntry, Optional ByVal View As String = "") As String()
        ' With this option off, SQL Server treats NULL as an empty string in concatenation, so a
        ' name expression built from several columns still yields text when one of them is NULL.
        Dim sql As String = "SET CONCAT_NULL_YIELDS_NULL OFF" + vbCrLf
        Static sqlChildsTypes As String
        ' With a view name the rows come from that view instead of the PIDX table. The [TYPEJOIN]
        ' token is filled in later for each type.
        If View <> String.Empty Then
            sql += "SELECT PIDX.* FROM @schema." + View + " AS PIDX [TYPEJOIN] WHERE PIDX.HID like @hid + '%' " & _
                        " AND PIDX.INTEND=@intend AND PIDX.INTEND=@intend AND PIDX.TYPE_UID="
            ' Children are matched by comparing the first @hidlen characters of HID with the
            ' prefix and by intend level. Rows with STATE 99 are excluded from the type list.
            sqlChildsTypes = Data.PrepareSql("SELECT DISTINCT PIDX.TYPE_UID FROM @schema." + View + " AS PIDX WHERE Substring(PIDX.HID,1,@hidlen)=@hid AND PIDX.INTEND=@intend AND PIDX.STATE <> 99")
        Else
            sql += "SELECT PIDX.* FROM @schema.PIDX AS PIDX [TYPEJOIN] WHERE PIDX.HID like @hid + '%' AND PIDX.INTEND=@intend AND PIDX.TYPE_UID="
            sqlChildsTypes = Data.PrepareSql("SELECT DISTINCT PIDX.TYPE_UID FROM @schema.PIDX AS PIDX WHERE Substring(PIDX.HID,1,@hidlen)=@hid AND PIDX.INTEND=@intend AND PIDX.STATE <> 99")
        End If

        Try
            Dim hid As String = ""
            Dim intend As Integer = 0
            If Not Parent Is Nothing Then
                ' Children carry the parent HID plus "-" as a prefix and sit one intend level
                ' deeper. For example, a parent with HID "A1" and Intend 2 gives hid "A1-", intend
                ' 3 and hidlen 3. Without a parent, hid is empty and hidlen is 0, so only rows at
                ' intend 0 match.
                hid = Parent.HID.ToString + "-"
                intend = Parent.Intend + 1
            End If

            Dim dt As DataTable = ds.RunQuery(sqlChildsTypes, {ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@intend", intend), ds.GetNewParameter("@hidlen", hid.Length)})
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim Sqls As New List(Of String)
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim row As DataRow = dt.Rows(i)
                    ' Skips types that appSpace does not know. Guid.Empty and the virtual-room
                    ' type uid are the exceptions: they go through without an ObjectType.
                    If (Not appSpace.ObjectTypes.ContainsKey(row("TYPE_UID"))) AndAlso (CType(row("TYPE_UID"), Guid) <> Guid.Empty AndAlso CType(row("TYPE_UID"), Guid) <> FixedGUIDs.PidxView_VirtualRoom_TypeUid) Then Continue For

                    Dim objectType As ObjectType = Nothing
                    ' Only known types get an ObjectType. For the two special ids it stays
                    ' Nothing, so the plain NAME branch below is taken.
                    If CType(row("TYPE_UID"), Guid) <> Guid.Empty AndAlso _
                       CType(row("TYPE_UID"), Guid) <> FixedGUIDs.PidxView_VirtualRoom_TypeUid Then
                        objectType = appSpace.ObjectTypes.Item(CType(row("TYPE_UID"), Guid))
                    End If

                    ' The TYPE_UID is appended as a quoted literal, so each generated statement
                    ' returns a single type.
                    Dim asql As String = sql + "'" + row("TYPE_UID").ToString + "'"
                    ' The [NAME] column is written unqualified and kept as a token, so the next
                    ' step can rewrite it.
                    asql = asql.Replace("PIDX.*", "PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS]," & _
                                                  "PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT]," & _
                                                  "PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID]," & _
                                                  "PIDX.[PREDECESSOR],PIDX.[AUSDAT]")
                    ' With a name expression, the stored name comes back as NAMEWE and the
                    ' computed expression as NAME, and the type's join brings in the tables the
                    ' expression uses. Otherwise the stored name is returned under both aliases
                    ' and the join token is removed.
                    If Not objectType Is Nothing AndAlso objectType.HasNameExpression Then
                        asql = asql.Replace("[NAME]", "[NAME] AS NAMEWE," + objectType.NameExpression + " AS NAME")
                        asql = asql.Replace("[TYPEJOIN]", objectType.FullSelectJoinSql)
                    Else
                        asql = asql.Replace("[NAME]", "[NAME] AS NAMEWE, [NAME]")
                        asql = asql.Replace("[TYPEJOIN]", "")
                    End If
                    ' When the parent sorts by an SQL expression, that expression with "ORDER BY"
                    ' removed replaces the SORT_VALUE column. For example, "ORDER BY PIDX.NAME"
                    ' becomes " PIDX.NAME AS SORT_VALUE", so each child carries its computed sort
                    ' key.
                    If Parent IsNot Nothing AndAlso Parent.SortType IsNot Nothing AndAlso CType(Parent.SortType, PIDXEntrySortTypeEnum) = PIDXEntrySortTypeEnum.SQLEXPRESSION Then
                        asql = asql.Replace("PIDX.[SORT_VALUE]", (Parent.SortExpression.Replace("ORDER BY", "") + " AS SORT_VALUE"))
                    End If

                    Sqls.Add(Data.PrepareSql(asql))
                Next
                Return Sqls.ToArray
            End If
        Catch ex As Exception
            ' After logging, control falls through to the same Nothing result as the empty case.
            LogHandler.LogError(GetType(DataElements), "Fehler beim Generieren der SQL Scripts.", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when the HID parent of newElementUID (found through GetHIDParent) is the
    ''' element that targetElementUID names in its REF_TEMPLATE_UID. Any non-null UID counts as a
    ''' match. No row or a NULL value gives False.
    ''' </summary>
    Public Shared Function IsSameTemplate(ds As ISH.XMLStructure.ISHDataSource, newElementUID As String, targetElementUID As String) As Boolean
        Dim retVal As Boolean = False
        Dim strSQLCmd As String = "select prefParent.UID from @schema.PIDX pref" & vbNewLine
        strSQLCmd += "left join @schema.pidx prefParent on ish_torranor.GetHIDParent(pref.HID)=prefParent.HID" & vbNewLine
        strSQLCmd += "where pref.uid=@newElementUID and prefParent.UID = (select REF_TEMPLATE_UID from ish_torranor.PIDX where uid=@targetElementUID)" & vbNewLine
        Dim parentUid As Object = ds.GetValue(Data.PrepareSql(strSQLCmd), {ds.GetNewParameter("@newElementUID", newElementUID), ds.GetNewParameter("@targetElementUID", targetElementUID)})
        If Not parentUid Is Nothing AndAlso Not IsDBNull(parentUid) Then
            retVal = True
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Finds the HID parent of newElementUID, then returns the first PIDX row whose
    ''' REF_TEMPLATE_UID points at that parent. The query has no ORDER BY, so when several rows
    ''' qualify, which one comes first is up to the database. Returns Nothing when nothing matches.
    ''' </summary>
    Public Shared Function GetRealViewParent(ds As ISH.XMLStructure.ISHDataSource, newElementUID As String) As DataRow
        Dim strSQLCmd As String = "select pref.* from ish_torranor.PIDX pref" & vbNewLine
        strSQLCmd += "where pref.REF_TEMPLATE_UID =	(" & vbNewLine
        strSQLCmd += "									select prefParent.UID" & vbNewLine
        strSQLCmd += "									from ish_torranor.PIDX pref " & vbNewLine
        strSQLCmd += "									left join ish_torranor.pidx prefParent on ish_torranor.GetHIDParent(pref.HID)=prefParent.HID " & vbNewLine
        strSQLCmd += "									where pref.uid=@newElementUID" & vbNewLine
        strSQLCmd += "								)" & vbNewLine
        Dim dt As DataTable = ds.RunQuery(Data.PrepareSql(strSQLCmd), {ds.GetNewParameter("@newElementUID", newElementUID)})
        If Not dt Is Nothing AndAlso dt?.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a DataSet with one DataTable per type table, named "TABLE_" plus the table name.
    ''' Each table holds the PIDX elements linked to the given RKV ids through plan-reference assign
    ''' types that are keyed HID on the left and RKV on the right. Returns Nothing when no such
    ''' assign type exists or the security provider yields an empty HID filter.
    ''' </summary>
    Public Shared Function SelectAssignedElementsData(ds As ISHDataSource, appSpace As ApplicationSpace, ByVal RKVIds As String(), ByVal CutKeys As Boolean) As DataSet
        Dim dsAssigns As DataTable = SelectAssignTypes(ds, appSpace.Id)
        Dim assignIds As String = ""
        For Each assignRow As DataRow In dsAssigns.Rows
            ' SelectAssignTypes keeps types bound to this app space or to none. The APPSPACE_UID
            ' check then narrows this to types bound to an app space.
            If Not IsDBNull(assignRow.Item("APPSPACE_UID")) AndAlso assignRow.Item("IS_PLAN_REFERENCE") = True AndAlso assignRow.Item("LEFT_KEY").ToString.ToUpper = "HID" AndAlso assignRow.Item("RIGHT_KEY").ToString.ToUpper = "RKV" Then
                assignIds += "'" + assignRow.Item("ID").ToString + "',"
            End If
        Next
        ' The ids form a quoted, comma-joined IN list such as 'a','b'. The trailing comma is
        ' removed here.
        assignIds = assignIds.TrimEnd(",")

        Dim assignedHidFilter As String = String.Empty
        If assignIds <> String.Empty Then
            assignedHidFilter = appSpace.SecurityProvider.IsHidAssignedSQL("@pidx")
        End If

        If Not assignIds = String.Empty AndAlso Not assignedHidFilter = String.Empty Then
            ' RKV ids are grouped by length. With CutKeys, ASG.Id2 is cut to each group's length,
            ' so an id matches every assigned key that starts with it. For example, ids "12" and
            ' "3456" give Left(ASG.Id2,2) in ('12') OR Left(ASG.Id2,4) in ('3456'). Single quotes
            ' inside ids are doubled.
            Dim rkvGroups = GroupIds(RKVIds)
            Dim rkvWhereCond As String = " WHERE "
            For Each rkvGroup In rkvGroups.Keys
                If CutKeys Then
                    rkvWhereCond &= " Left(ASG.Id2," & rkvGroup & ") in ('" & Join(rkvGroups.Item(rkvGroup).Select(Function(id) id.Replace("'", "''")).ToArray(), "','") & "') OR " & vbCrLf
                Else
                    rkvWhereCond &= " ASG.Id2 in ('" & Join(rkvGroups.Item(rkvGroup).Select(Function(id) id.Replace("'", "''")).ToArray(), "','") & "') OR " & vbCrLf
                End If
            Next
            ' TrimEnd removes the trailing " OR " and line break character by character. It stops
            ' at the closing parenthesis of the last group.
            rkvWhereCond = rkvWhereCond.TrimEnd(("OR " & vbCrLf).ToCharArray())

            Dim ds2 As New DataSet()
            ' This first pass finds which types and type tables have assignments of the selected
            ' assign types that pass the HID filter. The RKV ids are applied later, in each
            ' per-table query.
            Dim sql As String = "SELECT distinct PI.TYPE_UID,T.TABLENAME FROM @schema.PIDX AS PI" & vbCrLf
            sql += "INNER JOIN @schema.PIDX_ASSIGNS AS ASG ON PI.HID = ASG.ID1 " & vbCrLf
            sql += "INNER JOIN @schema.TYPES as T on PI.TYPE_UID = T.TYPE_UID"
            sql += " WHERE ASG.XID in (" & assignIds & ")" & vbCrLf
            sql += " AND (" & assignedHidFilter.Replace("@pidx", "PI") & ")"
            sql = Data.PrepareSql(sql)
            LogHandler.LogDebug(GetType(DataElements), "SQL: " & sql)

            Dim dtT As DataTable = ds.RunQuery(sql)
            ' Types are grouped by TABLENAME so that one query runs per table. A NULL TABLENAME
            ' becomes an empty string through ToString.
            Dim q = From row As DataRow In dtT.Rows
                    Group By tablename = row.Item("TABLENAME").ToString Into Group _
                    Select tablename = tablename, types = Group
            For Each tg In q

                Dim assignedTypes As String = ""
                ' The set collects each sort column once across all types in the group. HID is
                ' qualified with PIDX, and aggregated fields sorted by value use their "_Value"
                ' column.
                Dim nameExprCols As New HashSet(Of String)
                Dim nameExpr As String = ""

                For Each atRow As DataRow In tg.types
                    assignedTypes += "'" & atRow("TYPE_UID").ToString & "',"

                    If appSpace.ObjectTypes.ContainsKey(CType(atRow("TYPE_UID"), Guid)) Then
                        Dim ot As ObjectType = appSpace.ObjectTypes.Item(CType(atRow("TYPE_UID"), Guid))

                        If ot.SortFields.Count > 0 Then
                            For Each field In ot.SortFields.Values
                                Dim fieldPrefix As String
                                If field.Name = "HID" Then
                                    fieldPrefix = ("PIDX." & field.Name)
                                ElseIf field.IsAggreation AndAlso field.SortByValue Then
                                    fieldPrefix = (field.Name & "_Value")
                                Else
                                    fieldPrefix = field.Name
                                End If
                                If Not nameExprCols.Contains(fieldPrefix) Then
                                    nameExprCols.Add(fieldPrefix)
                                End If
                            Next
                        End If

                        If ot.NameExpression <> String.Empty Then
                            ' Builds one CASE on pidx.type_uid, with a WHEN for each type that has
                            ' a name expression. The "OT." alias is rewritten to the type table's
                            ' name, and the CASE is closed below as NAME_EXPR.
                            If nameExpr = String.Empty Then nameExpr = "case pidx.type_uid" & vbCrLf
                            nameExpr &= "when '" & ot.TypeId.ToString & "' then " & ot.NameExpression.Replace("OT.", tg.tablename & ".") & vbCrLf
                        End If
                    End If
                Next
                If nameExpr <> String.Empty Then
                    nameExpr &= vbCrLf & "END AS NAME_EXPR"
                End If
                assignedTypes = assignedTypes.TrimEnd(",")

                ' Types without a type table are read from PIDX alone. The others join their table
                ' on UID and add its columns.
                If tg.tablename = String.Empty Then
                    sql = "SELECT PIDX.*, ASG.ID2 AS ASSIGNED_RKVID,ASGT.DISPLAY_NAME AS ASGTYPE_NAME" & vbCrLf
                    If nameExpr <> String.Empty Then
                        sql &= "," & nameExpr & vbCrLf
                    End If
                    sql += "FROM @schema.PIDX AS PIDX " & vbCrLf
                    sql += "INNER JOIN @schema.PIDX_ASSIGNS AS ASG ON PIDX.HID=ASG.ID1" & vbCrLf
                    sql += "INNER JOIN @schema.PIDX_ASSIGN_TYPES AS ASGT ON ASG.XID = ASGT.ID " & vbCrLf
                    sql += rkvWhereCond & vbCrLf
                    sql += " AND PIDX.TYPE_UID in (" + assignedTypes + ")"
                    sql = Data.PrepareSql(sql)
                Else
                    sql = "SELECT PIDX.*," & tg.tablename & ".*, ASG.ID2 AS ASSIGNED_RKVID,ASGT.DISPLAY_NAME AS ASGTYPE_NAME " & vbCrLf
                    If nameExpr <> String.Empty Then
                        sql &= "," & nameExpr & vbCrLf
                    End If
                    sql += "FROM @schema.PIDX AS PIDX " & vbCrLf
                    sql += "INNER JOIN @schema." + tg.tablename + " AS " + tg.tablename + " ON PIDX.UID=" & tg.tablename & ".UID" & vbCrLf
                    sql += "INNER JOIN @schema.PIDX_ASSIGNS AS ASG ON PIDX.HID=ASG.ID1" & vbCrLf
                    sql += "INNER JOIN @schema.PIDX_ASSIGN_TYPES AS ASGT ON ASG.XID = ASGT.ID " & vbCrLf
                    sql += rkvWhereCond & vbCrLf
                    sql += " AND PIDX.TYPE_UID in (" + assignedTypes + ")"
                    sql = Data.PrepareSql(sql)
                End If

                ' Columns are added to the ORDER BY in the HashSet's enumeration order.
                If nameExprCols.Count > 0 Then
                    Dim _orderby As String = " ORDER BY "
                    For Each col In nameExprCols
                        _orderby &= col & ","
                    Next
                    sql &= _orderby.TrimEnd(",")
                End If

                LogHandler.LogDebug(GetType(DataElements), "SQL: " & sql)
                Dim dt = ds.RunQuery(sql)
                ' Grouping gives each table a distinct name within ds2. The group without a table
                ' is named "TABLE_".
                dt.TableName = "TABLE_" + tg.tablename
                ds2.Tables.Add(dt)
            Next
            Return ds2
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the rows of assignments of one type where the id column on the side opposite
    ''' ResultSide matches one of Ids. Ids are grouped by length into OR-joined IN lists, with
    ''' single quotes doubled.
    ''' </summary>
    Public Shared Function SelectAssignedElements(ByVal ds As ISH.XMLStructure.ISHDataSource,
                                                  appSpace As ApplicationSpace,
                                                  ByVal AssignTypeId As Guid,
                                                  ByVal Ids As String(),
                                                  ByVal ResultSide As Side,
                                                  ByVal distinct As Boolean) As DataTable

        Dim sql As String = "SELECT @distinct @select FROM @schema.PIDX_ASSIGNS AS ASG"
        Dim whereClausel As String = " WHERE ASG.XID='" & AssignTypeId.ToString() & "' AND ("
        ' The Side value is appended to "ASG.ID" to name a column. The filter uses the side
        ' opposite the requested result side.
        Dim resultField As Side = If(ResultSide = Side.Left, Side.Right, Side.Left)

        Dim idGroups As Dictionary(Of Integer, List(Of String)) = GroupIds(Ids)

        If distinct Then
            sql = sql.Replace("@distinct", "distinct")
        End If
        ' When distinct is True the token was already replaced. Otherwise this call removes it.
        sql = sql.Replace("@distinct", "")

        For Each IdGroup In idGroups.Keys
            whereClausel += " ASG.ID" & resultField & " IN ('" & Join(idGroups.Item(IdGroup).Select(Function(id) id.Replace("'", "''")).ToArray(), "','") & "') OR "
        Next
        ' Trims the trailing " OR " left by the loop, then closes the parenthesis opened in the
        ' initial WHERE.
        whereClausel = whereClausel.TrimEnd("OR ".ToCharArray()) & ")"


        Dim selectedAssignType As AssignType = Nothing
        If appSpace.AssignTypes.ContainsKey(AssignTypeId) Then
            selectedAssignType = appSpace.AssignTypes(AssignTypeId)
        End If

        ' For types keyed HID-RKV or HID-IFC, PIDX is joined on ID1 and the security HID filter is
        ' added. Distinct mode selects only the result-side id; otherwise both ids are selected.
        ' Any other key combination returns the raw assignment rows.
        Dim key = selectedAssignType.LeftKey & "-" & selectedAssignType.RightKey
        If key = AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.RKV OrElse _
           key = AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.IFC Then
            sql += " INNER JOIN @schema.PIDX AS PI ON ASG.ID1=PI.HID "

            If distinct Then
                sql = sql.Replace("@select", "PI.*, ASG.XID, ASG.ID" & ResultSide)
            Else
                sql = sql.Replace("@select", "PI.*, ASG.XID, ASG.ID1, ASG.ID2")
            End If
            Dim assignedHidFilter = appSpace.SecurityProvider.IsHidAssignedSQL("@pidx")
            whereClausel &= String.Format("  AND ({0})", assignedHidFilter.Replace("@pidx", "PI"))
        Else
            sql = sql.Replace("@select", "*")
        End If

        Return ds.RunQuery(Data.PrepareSql(sql & whereClausel))
    End Function

#Region "Assign"

    ''' <summary>
    ''' The SelectAssign overloads narrow PIDX_ASSIGNS by type, then optionally by ID1 and ID2, all
    ''' passed as parameters.
    ''' </summary>
    Public Shared Function SelectAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignType As System.Guid, ByVal Id1 As String, ByVal Id2 As String) As DataTable
        Dim sql As String = "SELECT * FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID1=@id1 AND ID2=@id2"
        Return ds.RunQuery(Data.PrepareSql(sql), {ds.GetNewParameter("@xid", AssignType), ds.GetNewParameter("@id1", Id1), ds.GetNewParameter("@id2", Id2)})
    End Function

    Public Shared Function SelectAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignType As System.Guid, ByVal Id1 As String) As DataTable
        Dim sql As String = "SELECT * FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID1=@id1"
        Return ds.RunQuery(Data.PrepareSql(sql), {ds.GetNewParameter("@xid", AssignType), ds.GetNewParameter("@id1", Id1)})
    End Function

    Public Shared Function SelectAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignType As System.Guid) As DataTable
        Dim sql As String = "SELECT * FROM @schema.PIDX_ASSIGNS WHERE XID=@xid"
        Return ds.RunQuery(Data.PrepareSql(sql), {ds.GetNewParameter("@xid", AssignType)})
    End Function

    ''' <summary>
    ''' Returns the assignments of a type, dropping rows whose HID-side id the security provider
    ''' does not allow. If both keys are HID, ID2 is checked, because it is assigned second. If
    ''' neither key is HID, hidSide stays Nothing, which VB treats as equal to String.Empty. The
    ''' method then returns Nothing, as it also does for an unknown type or no rows.
    ''' </summary>
    Public Shared Function SelectAssigns(ByVal ds As ISH.XMLStructure.ISHDataSource, appSpace As ApplicationSpace, ByVal AssignTypeId As System.Guid) As DataTable
        Dim sql As String = Data.PrepareSql("SELECT * FROM @schema.PIDX_ASSIGNS WHERE XID=@xid")
        Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@xid", AssignTypeId)})
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 AndAlso appSpace.AssignTypes.ContainsKey(AssignTypeId) Then
            Dim hidSide As String = Nothing
            If appSpace.AssignTypes.Item(AssignTypeId).LeftKey = AssignType.AssignSideKeyTypes.HID Then hidSide = "ID1"
            If appSpace.AssignTypes.Item(AssignTypeId).RightKey = AssignType.AssignSideKeyTypes.HID Then hidSide = "ID2"
            If hidSide <> String.Empty Then
                For Each r As DataRow In dt.Rows
                    If Not appSpace.SecurityProvider.IsHidAssigned(r.Item(hidSide).ToString) Then
                        ' The deleted rows are removed from the table by AcceptChanges before it
                        ' is returned.
                        r.Delete()
                    End If
                Next
                dt.AcceptChanges()
                Return dt
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Groups ids by their length, keeping duplicates and input order within each group. For
    ''' example, {"AB","CD","XYZ"} gives 2 → ["AB","CD"] and 3 → ["XYZ"].
    ''' </summary>
    Private Shared Function GroupIds(Ids As String()) As Dictionary(Of Integer, List(Of String))
        Dim res As New Dictionary(Of Integer, List(Of String))
        For Each id In Ids
            If Not res.ContainsKey(id.Length) Then
                res.Item(id.Length) = New List(Of String)()
            End If
            res.Item(id.Length).Add(id)
        Next
        Return res
    End Function

    Public Shared Function SelectAssignType(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal assignTypeId As System.Guid) As DataTable
        Dim sql As String = "SELECT * FROM @schema.PIDX_ASSIGN_TYPES WHERE ID='" & assignTypeId.ToString() & "'" & vbCrLf
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function

    ''' <summary>
    ''' Attaches an APPSPACE_UID to each assign type from the SEC_ASSIGN rows with XID 6, matched on
    ''' the lower-cased type ID. A NULL IS_PLAN_REFERENCE becomes 0. With a non-empty appSpaceId,
    ''' only types of that space or unbound types are kept. Nothing or Guid.Empty returns every
    ''' type.
    ''' </summary>
    Public Shared Function SelectAssignTypes(ByVal ds As ISH.XMLStructure.ISHDataSource, Optional appSpaceId As Guid? = Nothing) As DataTable
        Dim sql As String = "SELECT t.ID,t.NAME,t.DISPLAY_NAME,t.LEFT_KEY,t.RIGHT_KEY,t.SORT,ISNULL(t.IS_PLAN_REFERENCE,0) IS_PLAN_REFERENCE,t.GEWERK_IDS,CASE WHEN SEC.ID2 IS NULL THEN NULL ELSE convert(uniqueidentifier,SEC.ID2) END AS APPSPACE_UID" & vbNewLine
        sql += "FROM @schema.PIDX_ASSIGN_TYPES AS T" & vbNewLine
        sql += "LEFT JOIN (select * from @schema.SEC_ASSIGN WHERE XID=6) AS SEC ON Lower(T.ID)=SEC.ID1" & vbNewLine
        If appSpaceId IsNot Nothing Then
            If appSpaceId <> Guid.Empty Then
                sql += "WHERE (SEC.ID2='" & appSpaceId.ToString & "' OR SEC.ID2 IS NULL)"
            End If
        End If
        sql += "ORDER BY T.SORT"
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function

#End Region
End Class

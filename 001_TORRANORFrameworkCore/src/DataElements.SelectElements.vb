' Reads entries of a hierarchy stored in the PIDX table (or a table or view shaped like it) and
' returns them as PIDXEntry lists or raw DataTables. Children of a parent are found by HID prefix:
' the parent's HID plus "-", compared against the start of each row's HID, together with the
' INTEND level. Every query text passes through PrepareSql, which receives the "@schema."
' placeholder. Entry lists are also filtered through the application space's SecurityProvider, and
' SelectElements may then sort them.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data
Imports ISH.XMLStructure
Imports System.Text

Partial Public Class DataElements
    Inherits Data


#Region "public shared function"

    Public Shared Function SelectElements(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal Parent As PIDXEntry) As List(Of PIDXEntry)

        Dim t As Double = Timer
        Dim Sql() As String = Nothing

        Try
            Dim tList As New List(Of PIDXEntry)()

            ' GenerateFullSelectSqls can yield several statements. Each runs on its own command,
            ' and all their rows go into one list in statement order.
            Sql = GenerateFullSelectSqls(ds, appSpace, Parent, "")

            If (Not (Sql) Is Nothing) AndAlso (Sql.Length > 0) Then
                For Each str As String In Sql
                    Using cmd As DbCommand = ds.Connection.CreateCommand()
                        ' @hid is the parent HID plus "-", and @hidlen is its length. @intend is
                        ' one level below the parent. Example: HID "12" at Intend 2 gives "12-", 3
                        ' and 3.
                        cmd.Parameters.Add(ds.GetNewParameter("@hid", (Parent.HID.ToString & "-")))
                        cmd.Parameters.Add(ds.GetNewParameter("@hidlen", (Parent.HID.ToString & "-").Length))
                        cmd.Parameters.Add(ds.GetNewParameter("@intend", (Parent.Intend + 1)))
                        cmd.CommandText = str

                        Using r As DbDataReader = cmd.ExecuteReader()

                            Do While r.Read()
                                Dim tEntry As PIDXEntry = PIDXEntry.FromReader(r, Parent)

                                ' Rows whose HID the security provider does not report as assigned
                                ' are dropped before sorting.
                                If appSpace.SecurityProvider.IsHidAssigned(tEntry.HID) Then
                                    tList.Add(tEntry)
                                End If
                            Loop
                        End Using
                    End Using
                Next

                If (tList.Count > 0) Then
                    Dim sortType As PIDXEntrySortTypeEnum? = Nothing
                    Dim sortExpr As String = String.Empty


                    ' The parent's own sort type wins and the application default is the fallback.
                    ' With neither, the list keeps the order the queries returned.
                    If (Parent.SortType IsNot Nothing) Then
                        sortType = Parent.SortType

                    ElseIf (appSpace.DefaultSortType IsNot Nothing) Then
                        sortType = appSpace.DefaultSortType
                    End If
                    If (sortType IsNot Nothing) Then
                        Dim resTemp As IOrderedEnumerable(Of PIDXEntry) = Nothing

                        Select Case sortType
                            Case PIDXEntrySortTypeEnum.HID
                                ' HID is compared as text, so "10" sorts before "9".
                                resTemp = (From tItem In tList Order By tItem.HID.ToString)
                            Case PIDXEntrySortTypeEnum.Name
                                ' Entries with equal names are ordered by HID as a tie-breaker.
                                resTemp = (From tItem In tList Order By tItem.Name, tItem.HID.ToString)
                            Case PIDXEntrySortTypeEnum.SQLEXPRESSION
                                resTemp = (From tItem In tList Order By tItem.SortValue)
                            Case PIDXEntrySortTypeEnum.SORTVALUE
                                ' The longest SortValue sets the padding width. Left-padding with
                                ' spaces lines up values of different lengths, so "9" and "10" are
                                ' compared as " 9" and "10".
                                Dim i As Integer = (From tItem In tList Select SortValLength = tItem.SortValue.Length).Max()

                                resTemp = (From tItem In tList Order By tItem.SortValue.PadLeft(i))
                        End Select
                        ' The sorted sequence replaces the unsorted list.
                        tList = New List(Of PIDXEntry)(resTemp)
                    End If
                End If
            End If
            Dim t2 As Double = Timer

            Return tList
        Catch ex As Exception
            ' The log message lists every generated statement, each followed by a separator line,
            ' so the failing SQL can be identified before the exception is rethrown.
            Dim strSQL As String = ""

            If (Not (Sql) Is Nothing) AndAlso (Sql.Length > 0) Then
                For Each tSQL As String In Sql
                    strSQL += tSQL & vbCrLf & "############### ENDE #################"
                Next
            End If

            ISH.LogHandler.LogError(GetType(DataElements), "Fehler beim Abfragen der Elemente!" & Environment.NewLine & strSQL, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Selects all Data of all PIDXEntries for their present childs.
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="appSpace"></param>
    ''' <param name="Parent">The root Element of a subtree</param>
    ''' <returns>A flat list of all PIDXEntries of a subtree including their childs
    ''' an their Corresponding  childs attributes set properly, too
    ''' </returns>
    Public Shared Function SelectElementsAll(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal Parent As PIDXEntry) As List(Of PIDXEntry)
        Dim tList As New List(Of PIDXEntry)()
        Dim dpList As New List(Of DbParameter)()

        ' The parameters match SelectElements, but the query below uses INTEND >= @intend. It
        ' therefore returns every level of the subtree, not only direct children.
        dpList.Add(ds.GetNewParameter("@hid", (Parent.HID.ToString & "-")))
        dpList.Add(ds.GetNewParameter("@hidlen", (Parent.HID.ToString & "-").Length))
        dpList.Add(ds.GetNewParameter("@intend", (Parent.Intend + 1)))

        Dim sql As String = PrepareSql(
                                "SELECT" &
                                    " PIDX.[UID]," &
                                    "PIDX.[RKV_ID]," &
                                    "PIDX.[GEWERK_ID]," &
                                    "PIDX.[HID]," &
                                    "PIDX.[HID_TYPEID]," &
                                    "PIDX.[TYPE_UID]," &
                                    "PIDX.[STATE]," &
                                    "PIDX.[CHILDS]," &
                                    "PIDX.[INTEND]," &
                                    "[NAME]," &
                                    "PIDX.[DESCRIPTION]," &
                                    "PIDX.[COMMENT]," &
                                    "PIDX.[SERIALNR]," &
                                    "PIDX.[SERIALNR2]," &
                                    "PIDX.[AMOUNT]," &
                                    "PIDX.[SORT_TYPE]," &
                                    "PIDX.[SORT_EXPRESSION]," &
                                    "PIDX.[SORT_VALUE]," &
                                    "PIDX.[REF_TEMPLATE_UID]," &
                                    "PIDX.[PREDECESSOR]," &
                                    "PIDX.[AUSDAT]" &
                             " FROM @schema.PIDX" &
                             " WHERE Substring(PIDX.HID,1,@hidlen)=@hid AND PIDX.INTEND>=@intend")
        ' NAME is returned twice, once under the alias NAMEWE. Only the bare "[NAME]" column
        ' matches, because every other column is written as PIDX.[...].
        sql = sql.Replace("[NAME]",
                          "[NAME] AS NAMEWE, " &
                          "[NAME]")
        Using verZ As DataTable = ds.RunQuery(sql, dpList.ToArray())
            ' If RunQuery returns Nothing, the null-conditional comparison yields Nothing, which
            ' the If treats as false, and an empty list is returned.
            If verZ?.Rows.Count > 0 Then
                For Each dataRow2 As DataRow In verZ.Rows
                    ' Every row, at any depth, is built with the subtree root as its parent
                    ' argument.
                    Dim tEntry As PIDXEntry = PIDXEntry.FromRow(dataRow2, Parent)

                    If appSpace.SecurityProvider.IsHidAssigned(tEntry.HID) Then
                        tList.Add(tEntry)
                    End If
                Next dataRow2
            End If
        End Using
        Return tList
    End Function

    Public Shared Function SelectElementsByUID(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal tableName As String, ByVal ParamArray uids() As String) As DataTable
        Dim res As DataTable
        Dim sb As New StringBuilder()

        ' With no UIDs the method returns Nothing instead of an empty table.
        If uids.Length > 0 Then

            ' At most the first 1000 UIDs (indexes 0 to 999) are used. With 1200 UIDs, the last
            ' 200 are ignored.
            For i As Integer = 0 To If(uids.Length > 999, 999, uids.Length - 1)
                sb.Append(uids(i).ToString + ",")
            Next

            ' Removes the trailing comma left by the loop.
            sb.Remove(sb.Length - 1, 1)

            ' All UIDs travel as one comma-separated parameter, which dbo.spSplitString splits on
            ' the server. UID is converted to nvarchar(200) for the comparison.
            Dim uidsSerail As String = sb.ToString()

            Dim sql As String =
            "SELECT" &
                    " PIDX.[UID]," &
                    "PIDX.[RKV_ID]," &
                    "PIDX.[GEWERK_ID]," &
                    "PIDX.[HID]," &
                    "PIDX.[HID_TYPEID]," &
                    "PIDX.[TYPE_UID]," &
                    "PIDX.[STATE]," &
                    "PIDX.[CHILDS]," &
                    "PIDX.[INTEND]," &
                    "[NAME]," &
                    "PIDX.[DESCRIPTION]," &
                    "PIDX.[COMMENT]," &
                    "PIDX.[SERIALNR]," &
                    "PIDX.[SERIALNR2]," &
                    "PIDX.[AMOUNT]," &
                    "PIDX.[SORT_TYPE]," &
                    "PIDX.[SORT_EXPRESSION]," &
                    "PIDX.[SORT_VALUE]," &
                    "PIDX.[REF_TEMPLATE_UID]," &
                    "PIDX.[PREDECESSOR]," &
                    "PIDX.[AUSDAT]" & vbCrLf

            ' Tables other than PIDX are expected to carry an ORIG_HID column. For PIDX itself,
            ' HID is aliased as ORIG_HID, so both cases return the same columns. The table-name
            ' check ignores case.
            If tableName.ToLower <> "pidx" Then
                sql &= ", @schema.GetFullElementName(ORIG_HID,' - ',0) as FULLNAME, ORIG_HID" & vbCrLf
            Else
                sql &= ", @schema.GetFullElementName(HID,' - ',0) as FULLNAME, HID as ORIG_HID" & vbCrLf
            End If

            ' The table name is bracket-quoted and aliased as PIDX, so the PIDX.[...] column
            ' references work for any table.
            sql &= " FROM @schema." & QuoteSqlIdentifier(tableName) & " as PIDX" &
                   " WHERE Convert(nvarchar(200),UID) in (select * from dbo.spSplitString(@uids,','))" & vbCrLf

            sql &= " ORDER BY HID,NAME" & vbCrLf

            ' The NAMEWE duplication is done before PrepareSql here. "ORDER BY HID,NAME" has no
            ' brackets and is left unchanged.
            sql = sql.Replace("[NAME]",
                              "[NAME] AS NAMEWE, " &
                              "[NAME]")

            sql = PrepareSql(sql)

            res = ds.RunQuery(sql, ds.GetNewParameter("@uids", uidsSerail))
        Else
            res = Nothing
        End If
        Return res
    End Function

    Public Shared Function SelectElementsByRKV_ID(ByVal ds As ISHDataSource, ByVal RKV_ID As String) As DataTable
        Dim sql As String = PrepareSql("SELECT * FROM @schema.PIDX WHERE RKV_ID = @rkvid")

        Return ds.RunQuery(sql, ds.GetNewParameter("@rkvid", RKV_ID))
    End Function

    Public Shared Function SelectRootElements(ByVal ds As ISHDataSource, ByVal TypeUid As Guid) As DataTable
        ' The Static local is prepared on the first call and reused by all later calls of this
        ' overload.
        Static sql As String = PrepareSql("SELECT * FROM @schema.PIDX WHERE TYPE_UID=@typeid AND INTEND=0 ORDER BY NAME")

        Return ds.RunQuery(sql, ds.GetNewParameter("@typeid", TypeUid))
    End Function

    Public Shared Function SelectRootElements(ByVal ds As ISHDataSource) As DataTable
        ' This is the same one-time preparation as above, but without a type filter.
        Static sql As String = PrepareSql("SELECT * FROM @schema.PIDX WHERE INTEND=0 ORDER BY NAME")

        Return ds.RunQuery(sql)
    End Function

    Public Shared Function SelectRootElements(ByVal ds As ISHDataSource, ByVal typeIds As String, ByVal state As PIDXEntryState) As Object
        Dim dpList As New List(Of DbParameter)()
        Dim paramNames As New List(Of String)()

        ' typeIds is a comma-separated list of GUIDs, optionally single-quoted, and each one
        ' becomes its own parameter. Example: two GUIDs give "TYPE_UID in (@typeid0,@typeid1)". An
        ' empty or malformed part makes Guid.Parse throw.
        For Each part As String In typeIds.Split(","c)
            Dim paramName As String = "@typeid" & paramNames.Count.ToString()
            dpList.Add(ds.GetNewParameter(paramName, Guid.Parse(part.Trim().Trim("'"c).Trim())))
            paramNames.Add(paramName)
        Next
        ' The state is passed as its integer value.
        dpList.Add(ds.GetNewParameter("@state", CInt(state)))

        Dim sql As String = PrepareSql("SELECT * FROM @schema.PIDX WHERE TYPE_UID in (" & String.Join(",", paramNames) & ") AND INTEND=0 AND STATE=@state ORDER BY NAME")

        Return ds.RunQuery(sql, dpList.ToArray())
    End Function

    Public Shared Function SelectRootElementsTypes(ByVal ds As ISHDataSource) As DataTable
        ' Returns the distinct type UIDs of top-level entries that are not in the Deleted state.
        ' The enum's numeric value is written directly into the SQL text.
        Dim sql As String = PrepareSql("SELECT DISTINCT TYPE_UID FROM @schema.PIDX WHERE INTEND=0 AND STATE <> " & CStr(PIDXEntryState.Deleted))
        Return ds.RunQuery(sql)
    End Function

    Public Shared Function SelectRootElementFromView(ByVal ds As ISHDataSource, View_Name As String) As DataTable
        ' The view name is bracket-quoted before being placed after the schema.
        Dim sql As String = PrepareSql("SELECT * FROM @schema." & QuoteSqlIdentifier(View_Name) & " WHERE INTEND=0 ORDER BY NAME")
        Return ds.RunQuery(sql)
    End Function

    Private Shared Function QuoteSqlIdentifier(ByVal name As String) As String
        ' Closing brackets are doubled so the name cannot end the quoted identifier early.
        ' Example: "a]b" becomes "[a]]b]".
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    Public Shared Function SelectElementsByFilter(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, ByVal typeUid As Guid, ByVal Field As ObjectTypeFieldDefinition, ByVal FilterText As String, ByVal CaseSensitive As Boolean, Optional ByVal SelectDeleted As Boolean = False) As HashSet(Of Core.DataElements.FoundElement)
        ' Delegates with the table name "PIDX" and an empty string for the overload's extra
        ' argument, passing the other arguments unchanged.
        Return SelectElementsByFilter(ds, appSpace, typeUid, Field, FilterText, CaseSensitive, "PIDX", "", SelectDeleted)
    End Function

#End Region


End Class

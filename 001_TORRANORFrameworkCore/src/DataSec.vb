' Reads and writes the SEC_ASSIGN link table, where each row pairs an ID1 with an ID2 under a
' numeric XID. It uses that table to find a user's groups and commands in an application space,
' the users reachable from a HID node, the space bound to a root HID, and the symbol
' representations visible to a space. Every method is shared and keeps no state, taking an
' ISHDataSource on each call. Most methods pass SQL containing @schema through PrepareSql before
' running it, while AssignHID and IsHIDAssigned name the schema directly.
' InsertUpdateSymbolRepresentation saves a representation, links a newly created one through
' AssignSymbRepresentationToAppspace, and can mark it as default.
Imports ISH.XMLStructure

Public Class DataSec
  Inherits Data

    ''' <summary>
    ''' Returns the user's groups that are also linked to the space. Rows with XID=1 and ID1=uid
    ''' give group ids in ID2, and the derived XID=3 table, whose ID1 is converted to
    ''' uniqueidentifier, keeps only groups whose space GUID equals appSpaceId. The result is keyed
    ''' by group ID and is empty when nothing matches.
    ''' </summary>
    Public Shared Function SelectSecGroups(ByVal ds As ISHDataSource, ByVal uid As Integer, ByVal appSpaceId As Guid) As Dictionary(Of Integer, SecGroup)
        Dim sql As String = "SELECT GROUPS.* FROM @schema.SEC_ASSIGN AS XTAB" & vbNewLine
        sql &= "INNER JOIN (SELECT convert(uniqueidentifier,ID1) AS APPSPACE_UID, ID2 as GROUPID FROM @schema.SEC_ASSIGN WHERE XID=3) AS ASSIGN ON XTAB.ID2=ASSIGN.GROUPID" & vbNewLine
        sql &= "INNER JOIN @schema.GROUPS AS GROUPS ON XTAB.ID2=GROUPS.ID" & vbNewLine
        sql &= "WHERE XTAB.XID=1 AND XTAB.ID1=@uid AND ASSIGN.APPSPACE_UID='" & appSpaceId.ToString & "'"
        sql = PrepareSql(sql)
        Dim Parameters(0) As Common.DbParameter
        Parameters(0) = ds.GetNewParameter("@uid", uid)
        Dim table As DataTable = ds.RunQuery(sql, Parameters)
        Dim dic As New Dictionary(Of Integer, SecGroup)
        For Each row As DataRow In table.Rows
            ' CInt requires ID and GROUPTYPE to be non-null; GROUPTYPE is read as an integer and
            ' then cast to the GroupType enum.
            Dim secgroup As New SecGroup(CInt(row("ID")), row("NAME").ToString, row("DESCRIPTION").ToString, CType(CInt(row("GROUPTYPE")), GroupType))
            ' A group yielded twice by the joins, for example when a group is linked to the
            ' space by two XID=3 rows, is kept once.
            dic(secgroup.Id) = secgroup
        Next
        Return dic
    End Function


    ''' <summary>
    ''' Uses the same row mapping as the user overload but skips the XID=1 step, so it returns every
    ''' group linked to the space through an XID=3 row, whatever the membership.
    ''' </summary>
    Public Shared Function SelectSecGroups(ByVal ds As ISHDataSource, appSpaceId As Guid) As Dictionary(Of Integer, SecGroup)
        Dim sql As String = "SELECT GROUPS.* FROM @schema.GROUPS AS GROUPS" & vbNewLine
        sql &= "INNER JOIN (SELECT convert(uniqueidentifier,ID1) AS APPSPACE_UID, ID2 as GROUPID FROM @schema.SEC_ASSIGN WHERE XID=3) AS ASSIGN ON GROUPS.ID=ASSIGN.GROUPID" & vbNewLine
        sql &= "WHERE ASSIGN.APPSPACE_UID='" & appSpaceId.ToString & "'"
        sql = PrepareSql(sql)
        Dim table As DataTable = ds.RunQuery(sql)
        Dim dic As New Dictionary(Of Integer, SecGroup)
        For Each row As DataRow In table.Rows
            Dim secgroup As New SecGroup(CInt(row("ID")), row("NAME").ToString, row("DESCRIPTION").ToString, CType(CInt(row("GROUPTYPE")), GroupType))
            dic(secgroup.Id) = secgroup
        Next
        Return dic
    End Function

    Public Shared Function SelectSecAssigment(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal XID As Integer) As DataTable
        Dim sql As String = PrepareSql("SELECT * FROM @schema.SEC_ASSIGN WHERE @schema.SEC_ASSIGN.XID=@xid")
        Dim Parameters(0) As Common.DbParameter
        Parameters(0) = ds.GetNewParameter("@xid", XID)
        Return ds.RunQuery(sql, Parameters)
    End Function

    ''' <summary>
    ''' Both bounds are inclusive, so XidMin=100 and XidMax=130 return rows with XID 100 through
    ''' 130; if XidMin exceeds XidMax the table is empty.
    ''' </summary>
    Public Shared Function SelectSecAssigment(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal XidMin As Integer, ByVal XidMax As Integer) As DataTable
        Dim sql As String = PrepareSql("SELECT * FROM @schema.SEC_ASSIGN WHERE @schema.SEC_ASSIGN.XID>=@xidmin AND @schema.SEC_ASSIGN.XID<=@xidmax")
        Dim Parameters(1) As Common.DbParameter
        Parameters(0) = ds.GetNewParameter("@xidmin", XidMin)
        Parameters(1) = ds.GetNewParameter("@xidmax", XidMax)
        Return ds.RunQuery(sql, Parameters)
    End Function

    ''' <summary>
    ''' Proverava da pripada HID root ID-u koji je vezan za prostor, ako je tako vraca true, jer je dozvoljen pristup
    ''' </summary>
    Public Shared Function IsRootHIDAssigned(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HID As String, ByVal AppSpaceUID As Guid) As Boolean
        ' The WHERE test on PIDX.HID discards rows the LEFT JOIN left unmatched. Only XID=10 rows
        ' whose ID1 matches a PIDX UID with this HID and whose ID2 equals the space are counted,
        ' and one such row is enough for True.
        Dim sql As String = "SELECT * FROM @schema.SEC_ASSIGN" & vbNewLine
        sql &= "LEFT JOIN @schema.PIDX on @schema.SEC_ASSIGN.ID1 = @schema.PIDX.UID" & vbNewLine
        sql &= "WHERE @schema.SEC_ASSIGN.XID=10 And @schema.PIDX.HID=@hid And @schema.SEC_ASSIGN.ID2=@id2"
        Dim Parameters(1) As Common.DbParameter
        Parameters(0) = ds.GetNewParameter("@hid", HID)
        Parameters(1) = ds.GetNewParameter("@id2", AppSpaceUID)
        Return ds.RunQuery(PrepareSql(sql), Parameters).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Returns, as text, the ID2 of an XID=10 row whose ID1 matches the PIDX entry with this HID,
    ''' or an empty string when GetValue yields DBNull or an empty value.
    ''' </summary>
    Public Shared Function SelectAssignedAppSpaceByRootHID(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HID As String) As String
        Dim sql As String = "SELECT @schema.SEC_ASSIGN.id2 FROM @schema.SEC_ASSIGN" & vbNewLine
        sql &= "LEFT JOIN @schema.PIDX on @schema.SEC_ASSIGN.ID1 = @schema.PIDX.UID" & vbNewLine
        sql &= "WHERE @schema.SEC_ASSIGN.XID=10 And @schema.PIDX.HID=@hid"
        Dim Parameters(0) As Common.DbParameter
        Parameters(0) = ds.GetNewParameter("@hid", HID)
        Dim value As Object = ds.GetValue(PrepareSql(sql), Parameters)
        ' OrElse keeps the late-bound string comparison from running on a DBNull value.
        If IsDBNull(value) OrElse value = String.Empty Then
            Return String.Empty
        Else
            Return value.ToString
        End If
    End Function

    ''' <summary>
    ''' Chains three uses of SEC_ASSIGN. XTAB_USER (XID=1) gives the user's groups, ASSIGN (XID=3)
    ''' limits them to the space, and XTAB_CMD (XID=2) maps each group in ID2 to command ids in ID1,
    ''' which are joined to COMMAND. A command granted through two of the user's groups comes back
    ''' twice, once per GRPID.
    ''' </summary>
    Public Shared Function SelectCommands(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal uid As Integer, ByVal appSpaceId As Guid) As DataTable
        Dim sql As String = "SELECT CMD.*, XTAB_USER.ID2 AS GRPID FROM @schema.SEC_ASSIGN AS XTAB_USER" & vbNewLine
        sql &= "INNER JOIN (SELECT convert(uniqueidentifier,ID1) AS APPSPACE_UID, ID2 as GROUPID FROM @schema.SEC_ASSIGN WHERE XID=3) AS ASSIGN ON XTAB_USER.ID2=ASSIGN.GROUPID" & vbNewLine
        sql &= "INNER JOIN @schema.SEC_ASSIGN AS XTAB_CMD ON XTAB_CMD.ID2=XTAB_USER.ID2" & vbNewLine
        sql &= "INNER JOIN @schema.COMMAND AS CMD ON XTAB_CMD.ID1=CMD.ID" & vbNewLine
        sql &= "WHERE XTAB_USER.XID=1 And XTAB_USER.ID1=@uid And XTAB_CMD.XID=2 And ASSIGN.APPSPACE_UID='" & appSpaceId.ToString & "'"
        sql = PrepareSql(sql)
        Dim Parameters(0) As Common.DbParameter
        Parameters(0) = ds.GetNewParameter("@uid", uid)
        Return ds.RunQuery(sql, Parameters)
    End Function


    ''' <summary>
    ''' First gathers the IDs linked to the node through XID 100, 110, 120 and 130 rows, then
    ''' returns the distinct ID1 of XID=1 rows whose ID2 is one of those IDs. InfoPoint rises
    ''' through 10, 20, 30, 40 and 50 as the steps pass. After an exception the method returns an
    ''' empty list, and InfoPoint shows the last step reached.
    ''' </summary>
    Public Shared Function SelectUsers(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HID As String, ByRef InfoPoint As Integer) As List(Of String)
        Try
            Dim hidObject As New HID(HID)
            Dim sql As String
            Dim sqlParams As New List(Of Common.DbParameter)
            InfoPoint = 10
            sql = "SELECT * FROM @schema.SEC_ASSIGN WHERE XID=100 AND Id2=@hid" & vbNewLine  '// čvorišta na koje je direktno vezana grupa
            sqlParams.Add(ds.GetNewParameter("@hid", hidObject.ToString))
            sql &= "UNION" & vbNewLine
            ' The pattern is the node text followed by '-%', so it also matches descendants more
            ' than one level down; the level check after the query removes those.
            sql &= "SELECT * FROM @schema.SEC_ASSIGN WHERE XID=110 AND Id2 like @hidlike" & vbNewLine '//deca čvorišta, da bi se znao nivo
            sqlParams.Add(ds.GetNewParameter("@hidlike", hidObject.ToString & "-%"))
            ' The XID=120 branch is added only when the node has a parent, and it tests that
            ' immediate parent alone.
            Dim parenthid As HID = hidObject.Parent
            If parenthid IsNot Nothing Then '// da se prvo ispita da li ima yzlazni čvor,pa da vrati i njega
                sql &= "UNION" & vbNewLine
                sql &= "SELECT * FROM @schema.SEC_ASSIGN WHERE XID=120 AND Id2=@parenthid" & vbNewLine  '// roditeljska čvorišta 
                sqlParams.Add(ds.GetNewParameter("@parenthid", parenthid.ToString))
            End If
            ' Walks from the node itself up through each Parent until Nothing, and each HID gets
            ' its own parameter. A node with two ancestors produces @anc0 (the node), @anc1 and
            ' @anc2.
            parenthid = hidObject
            Dim ancestorIndex As Integer = 0
            Do While parenthid IsNot Nothing
                sql &= "UNION" & vbNewLine
                sql &= "SELECT * FROM @schema.SEC_ASSIGN WHERE XID=130 AND Id2=@anc" & ancestorIndex & vbNewLine  '// roditeljska čvorišta 
                sqlParams.Add(ds.GetNewParameter("@anc" & ancestorIndex, parenthid.ToString))
                ancestorIndex += 1
                parenthid = parenthid.Parent
            Loop
            ' UNION drops identical rows coming from different branches.
            sql = PrepareSql(sql)
            InfoPoint = 20
            Dim dt As DataTable = ds.RunQuery(sql, sqlParams.ToArray)
            ' Filters the in-memory table down to the descendant rows gathered by the LIKE branch.
            Dim results() As DataRow = dt.Select("XID=110")
            '// proverava da li je nivo tacno 1 ispod nivoa na kome se nalazi HID, ako nije ne sme da se uzme u obzir
            If results.Length > 0 Then
                Dim secondLevelResultToRemove As New List(Of DataRow)
                For Each row As DataRow In results
                    Dim levelHID As HID = New HID(CStr(row("Id2")))
                    ' Only rows exactly one level below the node survive: for a node at level 2, a
                    ' row at level 3 is kept and a row at level 4 is removed.
                    If levelHID.Level <> hidObject.Level + 1 Then
                        secondLevelResultToRemove.Add(row)
                    End If
                Next
                If secondLevelResultToRemove.Count > 0 Then
                    For Each row As DataRow In secondLevelResultToRemove
                        ' The loop runs over the collected list rather than dt.Rows, so the table
                        ' is not changed while it is being enumerated.
                        dt.Rows.Remove(row)
                    Next
                End If
                dt.AcceptChanges()
            End If
            InfoPoint = 30
            '// u dt ima sve id1 vrednosti koje su vezane za taj hid i one su ili grupe ili useri, ako je user onda samo moze da se nadje direktna veza, 
            '// ako je grupa moze da pripada vise grupa i da bude roditeljska grupa, tako da se za HID prave grupe hierarhije, a onda se od tih grupe
            '// odredjuju useri 
            Dim grupsList As New List(Of String)
            ' Each distinct ID1 is kept once, in first-seen order, and its index becomes the @grp
            ' parameter number below.
            For Each r As DataRow In dt.Rows
                If Not grupsList.Contains(CStr(r("Id1"))) Then
                    grupsList.Add(CStr(r("Id1")))
                End If
            Next
            InfoPoint = 40
            '// ovde su sve godinje grupe n...1, i za njih sada treba naci sve useare
            Dim groupParams As New List(Of Common.DbParameter)
            Dim groupNames As New List(Of String)
            For groupIndex As Integer = 0 To grupsList.Count - 1
                groupNames.Add("@grp" & groupIndex)
                groupParams.Add(ds.GetNewParameter("@grp" & groupIndex, grupsList(groupIndex)))
            Next
            sql = "SELECT distinct Id1 FROM @schema.SEC_ASSIGN" & vbNewLine
            ' One parameter per collected ID goes into the IN list, so three IDs give "in
            ' (@grp0,@grp1,@grp2)". DISTINCT returns a user linked through several of them only
            ' once.
            sql &= "WHERE XID=1 AND ID2 in (" & Join(groupNames.ToArray, ",") & ")"
            sql = PrepareSql(sql)
            Dim dt1 As DataTable = ds.RunQuery(sql, groupParams.ToArray)
            Dim u As New List(Of String)
            For Each row As DataRow In dt1.Rows
                u.Add(CStr(row("Id1")))
            Next
            InfoPoint = 50
            Return u
        Catch ex As Exception
            Return New List(Of String)
        End Try

    End Function


    ''' <summary>
    ''' Adds one link row with GroupID as text in Id1 and the HID in Id2, without looking for an
    ''' identical existing row.
    ''' </summary>
    Public Shared Sub AssignHID(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HID As String, ByVal GroupID As Integer, ByVal XID As Integer)
        Dim sql As String = "INSERT INTO ISH_TORRANOR.SEC_ASSIGN (XID,Id1,Id2) VALUES (@xid,@id1,@id2)"
        Dim param(2) As Common.DbParameter
        param(0) = ds.GetNewParameter("@xid", XID)
        param(1) = ds.GetNewParameter("@id1", CStr(GroupID))
        param(2) = ds.GetNewParameter("@id2", HID)
        ds.ExcecuteNonQuery(sql, param)
    End Sub

    ''' <summary>
    ''' Counts rows matching all three of XID, Id1 and Id2, so any count above zero, duplicates
    ''' included, yields True.
    ''' </summary>
    Public Shared Function IsHIDAssigned(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal HID As String, ByVal GroupID As Integer, ByVal XID As Integer) As Boolean
        Dim sql As String = "SELECT Count(*) FROM ISH_TORRANOR.SEC_ASSIGN WHERE XID = @xid AND Id1=@id1 AND Id2=@id2"
        Dim param(2) As Common.DbParameter
        param(0) = ds.GetNewParameter("@xid", XID)
        param(1) = ds.GetNewParameter("@id1", CStr(GroupID))
        param(2) = ds.GetNewParameter("@id2", HID)
        Return CInt(ds.GetValue(sql, param)) > 0
    End Function

    ''' <summary>
    ''' Insert u @schema.SEC_ASSIGN
    ''' </summary>
    Public Shared Sub InsertSecAssign(ByVal ds As ISHDataSource, ByVal xid As SecAssignEnum, ByVal id1 As String, ByVal id2 As String)
        Dim sql As String = "INSERT INTO @schema.SEC_ASSIGN (XID,ID1,ID2) VALUES (@xid,@id1,@id2)"
        Dim param(2) As Common.DbParameter
        param(0) = ds.GetNewParameter("@xid", xid)
        param(1) = ds.GetNewParameter("@id1", id1)
        param(2) = ds.GetNewParameter("@id2", id2)
        ds.ExcecuteNonQuery(PrepareSql(sql), param)
    End Sub

    ''' <summary>
    ''' Delete iz @schema.SEC_ASSIGN
    ''' </summary>
    Public Shared Sub DeleteSecAssign(ByVal ds As ISHDataSource, ByVal xid As SecAssignEnum, ByVal id1 As String, ByVal id2 As String)
        ' Removes every row holding exactly this triple; when no row matches, nothing is deleted.
        Dim sql As String = "DELETE FROM @schema.SEC_ASSIGN WHERE XID=@xid AND ID1=@id1 AND ID2=@id2"
        Dim param(2) As Common.DbParameter
        param(0) = ds.GetNewParameter("@xid", xid)
        param(1) = ds.GetNewParameter("@id1", id1)
        param(2) = ds.GetNewParameter("@id2", id2)
        ds.ExcecuteNonQuery(PrepareSql(sql), param)
    End Sub

    Public Shared Function SelectMarkupSymbRepresentations(ds As ISHDataSource, appSpaceId As String) As DataTable
        ' Returns one row for each pair of TYPES row and representation visible to the space. For
        ' example, 3 types and 4 visible representations give 12 rows, ordered by type and then by
        ' representation name.
        Dim sql As String = "select t.TYPE_UID, rep.*, symb.LAYER_NAME,symb.REPRESENTATION_UID,isnull(symb.SCALE,1) SCALE, symb.SCRIPTICON_HANDLER_NAME, symb.SYMBOL_NAME, symb.TYPE_UID, isnull(symb.TEXTSCALE,1) TEXTSCALE from ISH_TORRANOR.TYPES t" & vbNewLine
        sql &= "cross join(" & vbNewLine
        sql &= "SELECT srep.*, sas.Id2 APPID " & vbNewLine
        sql &= "FROM @schema.[MARKUP_SYMBOL_REPRESENTATION] srep" & vbNewLine
        sql &= "left join @schema.SEC_ASSIGN sas on (srep.UID = sas.Id1 and sas.XID = 11)" & vbNewLine
        ' A representation with no XID=11 link has a NULL sas.Id2, which isnull replaces with
        ' @appid. Unlinked representations therefore show in every space, while those linked only
        ' to other spaces are dropped.
        sql &= "where isnull(sas.Id2,@appid) = @appid" & vbNewLine
        sql &= ") rep" & vbNewLine
        ' Per-type symbol settings are left-joined, so a pair without a TYPE_MARKUP_SYMBOLS row
        ' still appears with NULL symbol columns, and SCALE and TEXTSCALE fall back to 1.
        sql &= "left join @schema.TYPE_MARKUP_SYMBOLS symb on rep.UID = symb.REPRESENTATION_UID and t.TYPE_UID = symb.TYPE_UID" & vbNewLine
        sql &= "order by t.TYPE_UID, rep.NAME" & vbNewLine

        sql = PrepareSql(sql)
        Return ds.RunQuery(sql, New Common.DbParameter() {ds.GetNewParameter("@appid", appSpaceId)})
    End Function

    Public Shared Function SelectSymbRepresentations(ds As ISHDataSource, appSpaceId As Guid, onlyParents As Boolean) As DataTable
        ' IS_DEFAULT is always false here, and IS_DEFAULT_SYMB is true only for the row whose UID
        ' equals the fixed literal.
        Dim sql As String = "SELECT  *, convert(bit,0) IS_DEFAULT, (convert(bit,case when [UID] = 'a1a3b4bb-df87-4656-9641-a6b5d04ad346' then 1 else 0 end)) IS_DEFAULT_SYMB  FROM @schema.[MARKUP_SYMBOL_REPRESENTATION] srep" & vbNewLine
        ' Without a space filter, a representation linked to several spaces comes back once per
        ' link.
        sql &= "left join @schema.SEC_ASSIGN sas on (srep.UID = sas.Id1 and sas.XID = 11)" & vbNewLine
        sql &= "where 1=1" & vbNewLine
        ' For a Guid, Nothing means Guid.Empty, so passing Guid.Empty skips the space filter; the
        ' @appid parameter is still supplied.
        If appSpaceId <> Nothing Then
            sql &= "and isnull(sas.Id2,@appid) = @appid" & vbNewLine
        End If
        If onlyParents Then
            sql &= "and srep.PARENT_UID is null" & vbNewLine
        End If
        sql &= "order by srep.NAME" & vbNewLine

        sql = PrepareSql(sql)
        Return ds.RunQuery(sql, New Common.DbParameter() {ds.GetNewParameter("@appid", appSpaceId)})
    End Function

    Public Shared Function GetSymbRepresentations(ds As ISHDataSource) As Dictionary(Of Guid, String)
        Dim result As New Dictionary(Of Guid, String)
        ' Guid.Empty and False request every representation, whatever its space or parent.
        Dim dt As DataTable = SelectSymbRepresentations(ds, Guid.Empty, False)
        ' If dt is Nothing, the null-conditional comparison yields Nothing, which the If treats as
        ' False, so the dictionary stays empty.
        If dt?.Rows.Count > 0 Then
            For Each row In dt.Rows
                ' Repeated UIDs from representations linked to several spaces are skipped, so the
                ' first row's NAME is kept and Add never meets a duplicate key.
                If Not result.ContainsKey(CType(row("UID"), Guid)) Then
                    result.Add(CType(row("UID"), Guid), CStr(row("NAME")))
                End If
            Next
        End If
        Return result
    End Function


    ''' <summary>
    ''' A row whose UID is DBNull or Guid.Empty is inserted under a new GUID, which is written back
    ''' into the row and linked to appspaceId. Any other row is updated by its UID, and its space
    ''' links stay as they are. Either way the row's final UID is returned.
    ''' </summary>
    Public Shared Function InsertUpdateSymbolRepresentation(ds As ISHDataSource, ByRef row As DataRow, appspaceId As Guid) As Guid
        Dim uid As Guid = If(IsDBNull(row("UID")), Guid.Empty, CType(row("UID"), Guid))

        Dim iup As New ISH.BLL.InsertUpateManager(ds, "ish_torranor.MARKUP_SYMBOL_REPRESENTATION")
        iup.AddDataParameter("NAME", row("NAME"))
        iup.AddDataParameter("DESCRIPTION", row("DESCRIPTION"))
        iup.AddDataParameter("DEFAULT_SYMBOL_NAME", row("DEFAULT_SYMBOL_NAME"))
        ' A missing scale is stored as 1, the same fallback used when symbol scales are read.
        iup.AddDataParameter("DEFAULT_SCALE", If(IsDBNull(row("DEFAULT_SCALE")), 1, row("DEFAULT_SCALE")))
        iup.AddDataParameter("DEFAULT_TEXT_SCALE", If(IsDBNull(row("DEFAULT_TEXT_SCALE")), 1, row("DEFAULT_TEXT_SCALE")))
        iup.AddDataParameter("PARENT_UID", row("PARENT_UID"))
        iup.AddDataParameter("DEFAULT_LAYER_NAME", row("DEFAULT_LAYER_NAME"))
        ' An empty or null handler name is stored as DBNull rather than as an empty string.
        iup.AddDataParameter("DEFAULT_SCRIPTICON_HANDLER_NAME", If(row("DEFAULT_SCRIPTICON_HANDLER_NAME").ToString <> String.Empty, row("DEFAULT_SCRIPTICON_HANDLER_NAME").ToString, DBNull.Value))

        If uid = Nothing Then
            uid = Guid.NewGuid()
            row("UID") = uid
            iup.AddDataParameter("UID", uid)
            iup.PerformInsert()
            ' Only newly created representations are linked to the space, and the link uses the
            ' generated uid.
            AssignSymbRepresentationToAppspace(ds, uid, appspaceId)
        Else
            iup.AddWhereParameter("UID", row("UID"))
            iup.PerformUpdate()
        End If

        ' DBNull is checked first so the late-bound comparison with True never sees it. The
        ' default is then set with the final uid, whether the row was just inserted or updated.
        If Not IsDBNull(row("IS_DEFAULT")) AndAlso row("IS_DEFAULT") IsNot Nothing AndAlso row("IS_DEFAULT") = True Then
            DataSettings.SpecialFunctions.SetSymbRepresentationDefault(ds, uid, appspaceId, 0)
        End If

        Return uid
    End Function

    ''' <summary>
    ''' Deletes by UID only; SEC_ASSIGN rows linking the representation to spaces are not touched
    ''' here.
    ''' </summary>
    Public Shared Sub DeleteSymbolRepresentation(ds As ISHDataSource, uid As String)
        Dim sql As String = "delete from @schema.[MARKUP_SYMBOL_REPRESENTATION] where [UID] = @uid"
        sql = PrepareSql(sql)
        ds.RunQuery(sql, New Common.DbParameter() {ds.GetNewParameter("@uid", uid)})
    End Sub

    ''' <summary>
    ''' Writes the representation into ID1 and the space into ID2, the same layout the sas joins
    ''' above read.
    ''' </summary>
    Public Shared Sub AssignSymbRepresentationToAppspace(ds As ISHDataSource, symbRepId As Guid, appspaceId As Guid)
        Dim iup As New ISH.BLL.InsertUpateManager(ds, "ish_torranor.SEC_ASSIGN")
        iup.AddDataParameter("XID", SecAssignEnum.SymbRepresentation_Appspace)
        iup.AddDataParameter("ID1", symbRepId)
        iup.AddDataParameter("ID2", appspaceId)
        iup.PerformInsert()
    End Sub

End Class

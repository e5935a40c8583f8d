' Writes hierarchical elements into the PIDX index table or its template table, and copies
' elements with their subtrees, type-specific detail rows, documents and assignments to a new HID
' position. It also reads drawing references and plan-reference assignments for an HID, looks up
' an RKV_ID by walking up the HID parents, adds converted text columns to DataTables, and counts
' direct children per parent HID. The CopyElement overloads all forward to the thirteen-parameter
' version. Both InsertElement and CopyElement keep the parent's CHILDS column in step with the
' rows they add. Most SQL here holds an @schema placeholder and is passed through PrepareSql
' before it runs.
Imports System.Data.Common
Imports TORRANOR.Framework.Core.ModuleFrameworks.Application
Imports TORRANOR.Framework.Core.ModuleFrameworks.Application.Data
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports ISH.XMLStructure

Partial Public Class DataElements
    Inherits Data

    ''' <summary>
    ''' Adds an element to the database
    ''' </summary>
    ''' <param name="NewHID"></param>
    ''' <param name="typeUid"></param>
    ''' <param name="name"></param>
    ''' <param name="description"></param>
    ''' <param name="comment"></param>
    ''' <param name="serialNr"></param>
    ''' <param name="amount"></param>
    ''' <param name="isTemplate"></param>
    ''' <param name="NewUID"></param>
    ''' <returns>UID</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertElement(ds As ISHDataSource, NewHID As String, typeUid As Guid, name As String, description As String, comment As String, serialNr As String, amount As Integer, isTemplate As Boolean, NewUID As Guid, typeTableName As String, userId As Integer, serialNr2 As String) As HashSet(Of String)

        ' Collects the UIDs touched by the insert: the new element's UID is added first and read
        ' back as newUIDs(0), and the parent's GUID is added only when its child count was raised.
        Dim newUIDs As New HashSet(Of String)

        ' Template elements go to PIDX_TEMPLATE and all others to PIDX. HID_TYPEID is fixed at 1,
        ' STATE at 10 and CHILDS at 0, and the creator and changer columns both get userId and the
        ' current server time.
        Dim sql =
            "INSERT INTO @schema.PIDX" & If(isTemplate, "_TEMPLATE", "") & " (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME,DESCRIPTION,COMMENT,SERIALNR,AMOUNT,CHUID,CHDAT,CRUID,CRDAT,SERIALNR2) VALUES ("
        sql &= "@uid,@hid,1,@typeid,10,0,@intend,@name,@description,@comment,@serialnr,@amount,@userid,GetDate(),@userid,GetDate(),@serialnr2)"
        sql = PrepareSql(sql)

        ' An empty Guid means the caller wants a fresh UID; any other value is used as the new
        ' row's UID.
        newUIDs.Add(If(NewUID = Guid.Empty, Guid.NewGuid().ToString(), NewUID.ToString()))

        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@uid", newUIDs(0)))
        params.Add(ds.GetNewParameter("@hid", NewHID))
        params.Add(ds.GetNewParameter("@typeid", typeUid))

        params.Add(ds.GetNewParameter("@name", name))
        ' Empty text is stored as NULL. In VB, Nothing compares equal to String.Empty, so a
        ' Nothing argument also becomes DBNull here and in the next three lines.
        params.Add(ds.GetNewParameter("@description", If(description <> String.Empty, description, DBNull.Value)))
        params.Add(ds.GetNewParameter("@comment", If(comment <> String.Empty, comment, DBNull.Value)))
        params.Add(ds.GetNewParameter("@serialnr", If(serialNr <> String.Empty, serialNr, DBNull.Value)))
        params.Add(ds.GetNewParameter("@serialnr2", If(serialNr2 <> String.Empty, serialNr2, DBNull.Value)))
        params.Add(ds.GetNewParameter("@amount", amount))
        ' INTEND holds the nesting level, read from NewHID converted to an HID.
        params.Add(ds.GetNewParameter("@intend", CType(NewHID, HID).Level))
        params.Add(ds.GetNewParameter("@userid", userId))

        ds.ExcecuteNonQuery(sql, params.ToArray)

        'Nur bei Pidx Elementen Childs Count aktualisieren nicht bei Templates
        Dim parent As HID = CType(NewHID, HID)
        ' The parent of the new HID; a top-level HID has none, so no child count is updated for
        ' it.
        parent = parent.Parent()
        If Not isTemplate AndAlso parent IsNot Nothing Then

            ' The parent row must exist in the index; if SelectElement finds nothing, the insert
            ' still stands but no count is raised.
            Dim element As PIDXEntry = SelectElement(ds, parent, "")

            If element IsNot Nothing Then

                ' CHILDS is raised by one in the PIDX table only, matching the rule that templates
                ' skip this step.
                sql = PrepareSql("UPDATE @schema.PIDX SET CHILDS = CHILDS + 1 WHERE UID=@uid")
                ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@uid", element.GUID))

                ' The parent's GUID is returned as well, so the caller learns that this row
                ' changed too.
                newUIDs.Add(element.GUID)

            End If

        End If

        ' When the type has its own table, a detail row linked to the new element by HID and UID
        ' is created. The table name is placed directly into the SQL text.
        If typeTableName <> String.Empty Then

            sql = "INSERT INTO @schema." & typeTableName & " (HID, UID) VALUES (@hid, @uid)"

            ' The parameter list is reused, so it is cleared to drop the parameters of the PIDX
            ' insert.
            params.Clear()

            params.Add(ds.GetNewParameter("@uid", newUIDs(0)))
            params.Add(ds.GetNewParameter("@hid", NewHID))
            ds.ExcecuteNonQuery(PrepareSql(sql), params.ToArray)

        End If

        Return newUIDs

    End Function

    ''' <summary>
    ''' Copies without setting a predecessor and without any default type fields.
    ''' </summary>
    Public Overloads Shared Sub CopyElement(ds As ISHDataSource, appSpace As ApplicationSpace, source As HID, dest As HID, newName As String, copySubElements As Boolean, truncateComment As Boolean, userId As Integer, copyElementZuw As Boolean)

        CopyElement(ds, appSpace, source, dest, newName, copySubElements, truncateComment, userId, copyElementZuw, False, Nothing)

    End Sub

    ''' <summary>
    ''' Same as the previous overload but lets the caller set the predecessor column.
    ''' </summary>
    Public Overloads Shared Sub CopyElement(ds As ISHDataSource, appSpace As ApplicationSpace, source As HID, dest As HID, newName As String, copySubElements As Boolean, truncateComment As Boolean, userId As Integer, copyElementZuw As Boolean, setPredecessor As Boolean)

        CopyElement(ds, appSpace, source, dest, newName, copySubElements, truncateComment, userId, copyElementZuw, setPredecessor, Nothing)

    End Sub

    ''' <summary>
    ''' Takes dest as the full target HID of the copied root. The last HID part becomes newPart and
    ''' the remaining parent HID becomes the destination under which the copy is placed.
    ''' </summary>
    Public Overloads Shared Sub CopyElement(ds As ISHDataSource, appSpace As ApplicationSpace, source As HID, dest As HID, newName As String, copySubElements As Boolean, truncateComment As Boolean, userId As Integer, copyElementZuw As Boolean, setPredecessor As Boolean, includeDefaultTypeFields As List(Of String))

        Dim newPart As String = HID.GetHIDPart(dest, dest.Level)

        Dim ziel As String = HID.GetHIDParent(dest)

        CopyElement(ds, appSpace, source, dest:=ziel, newPart:=newPart, newName:=newName, copySubElements:=copySubElements, truncateComment:=truncateComment, copyDocuments:=False, userId:=userId, copyElementZuw:=copyElementZuw, setPredecessor:=setPredecessor, includeDefaultTypeFields:=includeDefaultTypeFields)

    End Sub

    ''' <summary>
    ''' Copies under dest using an explicit new last HID part, with no predecessor and no default
    ''' type fields.
    ''' </summary>
    Public Overloads Shared Sub CopyElement(ds As ISHDataSource, appSpace As ApplicationSpace, source As HID, dest As HID, newPart As String, newName As String, copySubElements As Boolean, truncateComment As Boolean, copyDocuments As Boolean, userId As Integer, copyElementZuw As Boolean)

        CopyElement(ds, appSpace, source, dest, newPart, newName, copySubElements, truncateComment, copyDocuments, userId, copyElementZuw, False, Nothing)

    End Sub

    ''' <summary>
    ''' Main copy routine that every other overload calls.
    ''' </summary>
    Public Overloads Shared Sub CopyElement(ds As ISHDataSource, appSpace As ApplicationSpace, source As HID, dest As HID, newPart As String, newName As String, copySubElements As Boolean, truncateComment As Boolean, copyDocuments As Boolean, userId As Integer, copyElementZuw As Boolean, setPredecessor As Boolean, includeDefaultTypeFields As List(Of String))
        Dim userId2 As Integer = userId
        Dim sourceItem As PIDXEntry = SelectElement(ds, source, "")
        ' A Nothing dest makes the copy top-level: kopHID stays empty and no parent count is
        ' raised.
        Dim destItem As PIDXEntry = If(dest Is Nothing, Nothing, SelectElement(ds, dest, ""))

        Dim items As New List(Of PIDXEntry)

        ' With sub-elements, every entry that SelectElementsAll returns for the source is copied
        ' as well; the source root itself is appended last.
        If copySubElements Then
            items = SelectElementsAll(ds, appSpace, sourceItem)
        End If

        items.Add(sourceItem)

        ' Prefix for every new HID: the destination HID plus a dash, or empty when there is no
        ' destination.
        Dim kopHID As String = If(destItem Is Nothing, String.Empty, destItem.HID.ToString & "-")

        '' name of new root element


        sourceItem.Name = newName

        ''update child count of root element
        If Not destItem Is Nothing Then
            ' Only the destination gains a child, and only one, because nested copies keep their
            ' copied CHILDS values. This statement names the ISH_TORRANOR schema directly and
            ' matches by HID.
            Dim sql2 = PrepareSql("UPDATE ISH_TORRANOR.PIDX SET CHILDS = CHILDS + 1 WHERE HID=@hid")
            ds.ExcecuteNonQuery(sql2, ds.GetNewParameter("@hid", destItem.HID.ToString))
        End If

        ''insert comand
        Dim sql = "INSERT INTO @schema.PIDX (PIDX.[UID],PIDX.[RKV_ID],PIDX.[GEWERK_ID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],PIDX.[DESCRIPTION],PIDX.[COMMENT],PIDX.[SERIALNR],PIDX.[SERIALNR2],PIDX.[AMOUNT],PIDX.[SORT_TYPE],PIDX.[SORT_EXPRESSION],PIDX.[SORT_VALUE],PIDX.[REF_TEMPLATE_UID],CHUID,CHDAT,CRUID,CRDAT,PREDECESSOR)" & vbCrLf
        ' INSERT ... SELECT copies the source row itself. CHILDS is carried over only when
        ' sub-elements are copied too; otherwise the copy starts with 0 children.
        sql &= "SELECT distinct @newuid,RKV_ID,GEWERK_ID,@newhid,HID_TYPEID,TYPE_UID,STATE," & If(copySubElements, "CHILDS", "0") & ",@intend,@newname,DESCRIPTION,@comment,SERIALNR,SERIALNR2,AMOUNT," & vbCrLf
        ' When @reftempluid is NULL (source is not a template), the existing REF_TEMPLATE_UID is
        ' kept; otherwise the copy points to the template entry it came from.
        sql &= "SORT_TYPE,SORT_EXPRESSION,SORT_VALUE,ISNULL(@reftempluid,REF_TEMPLATE_UID)," & vbCrLf
        ' Here @uid carries the user ID for CHUID and CRUID, not a row UID. Only rows with STATE
        ' 10 are copied, so an entry in any other state gets no PIDX copy.
        sql &= "@uid,GetDate(),@uid,GetDate(), @preHid FROM @schema.PIDX WHERE HID=@hid and STATE=10"

        ' The statement is prepared once and run for each entry with that entry's parameters.
        sql = PrepareSql(sql)

        For Each entry In items
            'Untertypen kopieren

            If appSpace.ObjectTypes.ContainsKey(entry.TypeId) Then

                ' Entries whose type is missing from appSpace.ObjectTypes are skipped entirely: no
                ' PIDX row, detail row, documents or assignments are copied for them.
                Dim objectType As ObjectType = appSpace.ObjectTypes.Item(entry.TypeId)

                ' Replaces the source root prefix with the new position. Example: source A-B,
                ' entry A-B-1, destination X and newPart C give X-C-1, and the root itself gives
                ' X-C because its suffix is empty.
                Dim newHid As HID = CType(kopHID & newPart & entry.HID.ToString.Substring(sourceItem.HID.ToString.Length), HID)

                ' Every copy gets a new UID, which is shared by the PIDX row and the detail row.
                Dim uid As String = Guid.NewGuid.ToString
                Dim comment As String = entry.Comment


                ' Truncation keeps only the lines after a line reading @beschreibungende (trimmed,
                ' any case). The marker line itself is dropped, and a comment without the marker
                ' becomes empty.
                If truncateComment AndAlso entry.Comment <> String.Empty Then

                    ' CRLF is reduced to CR before splitting so both line-break styles split the
                    ' same way; the kept lines are joined again with CRLF.
                    Dim lines = comment.Replace(vbCrLf, vbCr).Split(vbCr)
                    Dim commentLines As New List(Of String)
                    Dim commentBereich As Boolean = False
                    For Each line In lines

                        If line.ToLower.Trim = "@beschreibungende" Then
                            commentBereich = True
                        Else
                            If commentBereich Then
                                commentLines.Add(line)
                            End If
                        End If

                    Next

                    If commentLines.Count > 0 Then
                        comment = Join(commentLines.ToArray, vbCrLf)
                    Else
                        comment = String.Empty
                    End If

                End If

                ' Left as Nothing unless a predecessor is wanted. Nothing equals String.Empty in
                ' VB, so it is then stored as NULL.
                Dim prehid As String = Nothing

                If setPredecessor Then
                    prehid = entry.HID.ToString
                End If

                Dim params As New List(Of DbParameter)

                params.Add(ds.GetNewParameter("@intend", newHid.Level))

                params.Add(ds.GetNewParameter("@newhid", newHid.ToString))
                params.Add(ds.GetNewParameter("@newname", entry.Name))
                params.Add(ds.GetNewParameter("@uid", userId2))
                params.Add(ds.GetNewParameter("@hid", entry.HID.ToString))
                params.Add(ds.GetNewParameter("@newuid", uid))
                ' The template test uses the source root, so either every copied entry gets a
                ' template reference or none does.
                params.Add(ds.GetNewParameter("@reftempluid", If(source.IsTemplate, entry.GUID, DBNull.Value)))
                params.Add(ds.GetNewParameter("@comment", comment))
                params.Add(ds.GetNewParameter("@preHid", If(prehid = String.Empty, DBNull.Value, prehid)))

                ' Detail rows are copied only for types with a table whose name does not start
                ' with OD (any case).
                If objectType.TableName <> String.Empty AndAlso Not objectType.TableName.ToUpper.StartsWith("OD") Then


                    Dim fields = New List(Of ObjectTypeFieldDefinition)
                    ' Without a list, every default field is left out. The empty list is assigned
                    ' to the parameter, so later entries reuse it.
                    If includeDefaultTypeFields Is Nothing Then

                        includeDefaultTypeFields = New List(Of String)

                    End If

                    For Each feldDef In objectType.Fields.Values

                        If feldDef.IsDefault Then
                            ' A default field is copied only if listed as lower-case table name, a
                            ' dollar sign and lower-case field name; a missing table name gives
                            ' just the dollar sign and field name.
                            If Not includeDefaultTypeFields.Contains(feldDef.TableName?.ToLower & "$" & feldDef.Name.ToLower) Then
                                Continue For
                            End If
                        End If

                        ' Only fields whose Id compares greater than the string "0" are added to
                        ' the copy.
                        If feldDef.Id > "0" Then
                            fields.Add(feldDef)
                        End If

                    Next

                    Dim sql_insert = "INSERT INTO @schema." & objectType.TableName & " (UID,HID,"
                    Dim sql_select = "SELECT @newuid,@newhid,"

                    For Each field In fields
                        ' The namewe column is never copied, so the new detail row leaves it to
                        ' its default.
                        If field.Name.ToLower <> "namewe" Then
                            sql_insert &= "[" & field.Name & "],"
                            sql_select &= "[" & field.Name & "],"
                        End If
                    Next

                    ' Drops the trailing comma. With no fields left, the statement still copies
                    ' UID and HID: INSERT (UID,HID) SELECT @newuid,@newhid.
                    sql_insert = sql_insert.TrimEnd(",".ToCharArray) & ")" & vbCrLf

                    sql_select = sql_select.TrimEnd(",".ToCharArray) & " FROM @schema." & objectType.TableName & " WHERE HID=@hid"

                    Dim params2 As New List(Of DbParameter)

                    params2.Add(ds.GetNewParameter("@newhid", newHid.ToString))
                    params2.Add(ds.GetNewParameter("@newuid", uid))
                    params2.Add(ds.GetNewParameter("@hid", entry.HID.ToString))

                    ' The detail row is written before the PIDX row of the same entry.
                    ds.ExcecuteNonQuery(PrepareSql(sql_insert & sql_select), params2.ToArray)

                End If
                'copy pidx row
                ds.ExcecuteNonQuery(sql, params.ToArray)

                ' Documents are copied only when asked; the overload taking a full target HID
                ' never asks.
                If copyDocuments Then
                    ' files copy
                    CopyElementDocuments(ds, entry.HID.ToString, newHid)
                End If

                If copyElementZuw Then
                    ' Assignment copies are stamped with the logged-in user from the security
                    ' provider, not with the userId argument.
                    Dim currentUserId As Integer = appSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID
                    DBLayerCPS.CopyElementAssignConnections(ds, entry.HID.ToString, newHid, currentUserId)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' For each document under oldHID, runs one batch that copies the ixDoc row to newHID, then its
    ''' T_DOC_EXT and T_DOC_BIN rows under the new document ID. The copy has RKV set to HID and
    ''' RKVID set to NULL.
    ''' </summary>
    Public Shared Sub CopyElementDocuments(ByVal ds As ISHDataSource, oldHID As String, newHID As String)

        Dim tableDocs As DataTable = ds.RunQuery("SELECT ID FROM ixDoc where HID = @oldhid", ds.GetNewParameter("@oldhid", oldHID))

        For Each rowDoc As DataRow In tableDocs.Rows

            Dim query As String = ""
            query &= "insert into ixDoc ([ObjId],[RKV],[RKVID],[Name],[Label],[Tooltip],[Path],[Ext],[Type],[Words],[Categories],[UId],[ContextId],[HID],[CRUID],[CRDAT],[KEY_TYPE],[KEY_VALUE])" & vbCrLf
            query &= "select [ObjId],'HID',NULL,[Name],Label,Tooltip,[Path],Ext,[Type],Words,Categories,UId,ContextId,@newhid,CRUID,CRDAT,KEY_TYPE,KEY_VALUE from ixdoc where id = @DocID" & vbCrLf
            query &= vbCrLf
            query &= "declare @NewDocID int" & vbCrLf
            ' The new document ID is taken as the highest ID under the new HID, which is the row
            ' just inserted when IDs only grow.
            query &= "SELECT @NewDocID = MAX(ID) from ixDoc where HID = @newhid" & vbCrLf
            query &= vbCrLf
            query &= "insert into T_DOC_EXT (CategoryID,WID,RKV_ID,DocID,Bezeichnung,AZ,Datum_Vertrag,Datum_Beginn,Datum_Ende,Datum_Erinnerung,FirmenID,Schlagwoerter,LaufzeitVon,LaufzeitBis,Schlagwoerter2)" & vbCrLf
            ' The extension row gets the new HID in its RKV_ID column.
            query &= "select CategoryID,WID,@newhid,@NewDocID,Bezeichnung,az,Datum_Vertrag,Datum_Beginn,Datum_Ende,Datum_Erinnerung,FirmenID,Schlagwoerter,LaufzeitVon,LaufzeitBis,Schlagwoerter2 from T_DOC_EXT where DocID = @DocID" & vbCrLf
            query &= vbCrLf
            query &= "insert into T_DOC_BIN (DocId,DocumentData,Thumbnail,FileCreatedDate,FileChangedDate,BinaryFormat,cruid,crdat,chuid,chdat)" & vbCrLf
            ' Binary content is copied with creator and changer 0 and the current server time.
            query &= "select @NewDocID,DocumentData,Thumbnail,FileCreatedDate,FileChangedDate,BinaryFormat,0,getdate(),0,getdate() from T_DOC_BIN where DocId = @DocID" & vbCrLf

            ' RunQuery runs the whole batch; its result is not used.
            ds.RunQuery(query, ds.GetNewParameter("@newhid", newHID), ds.GetNewParameter("@DocID", rowDoc("ID")))

        Next

    End Sub

    ''' <summary>
    ''' Returns open drawing references (END_DATE NULL) of the HID, leaving out those with the given
    ''' handle and drawing name. Rows with an empty handle or drawing name always pass those tests,
    ''' and Nothing arguments are sent as empty strings.
    ''' </summary>
    Public Shared Function GetAssociatedPlans2HID(ds As ISHDataSource, HID As String, AcadHandle As String, DWGName As String) As DataTable
        Dim sql As String = "SELECT * FROM Q_ITEMS_DRAWING_REF WHERE HID=@hid AND (HANDLE<>@handle OR Len(Isnull(HANDLE,''))=0) AND (DWG_NAME<>@dwgname OR Len(Isnull(DWG_NAME,''))=0) AND END_DATE is NULL"

        Dim params As New List(Of DbParameter)

        params.Add(ds.GetNewParameter("@dwgname", If(DWGName, "")))
        params.Add(ds.GetNewParameter("@hid", HID))
        params.Add(ds.GetNewParameter("@handle", If(AcadHandle, "")))

        Return ds.RunQuery(sql, params.ToArray)

    End Function

    ''' <summary>
    ''' Returns one combined table for the HID: open drawing references matched by HID or RKV_ID,
    ''' plus assignments whose type is marked as a plan reference. Both parts fill the same column
    ''' set, using placeholder values where a part has no data.
    ''' </summary>
    Public Shared Function GetAssociatedPlans2HID(ds As ISHDataSource, HID As String) As DataTable

        Dim sql As String = "select Q_ITEMS_DRAWING_REF.HID,Q_ITEMS_DRAWING_REF.RKV_ID,Q_ITEMS_DRAWING_REF.HANDLE,Q_ITEMS_DRAWING_REF.DWF_NAME,QRR_RAUM.NUTZUNG + ' (' + QRR_RAUM.TUERSNR + ')' as ELEMENT_INFO, 'Zeichnungsreferenz' AS REF_TYPE, '' AS REF_TYPEID, '' AS ID1, '' AS ID2,1 AS ASSIGN_COUNT from Q_ITEMS_DRAWING_REF" & vbCrLf

        sql &= "Left join QRR_RAUM as QRR_RAUM ON Q_ITEMS_DRAWING_REF.RKV_ID = QRR_RAUM.RKV_ID" & vbCrLf

        sql &= "WHERE (Q_ITEMS_DRAWING_REF.HID=@hid OR Q_ITEMS_DRAWING_REF.RKV_ID=@hid) AND Q_ITEMS_DRAWING_REF.END_DATE is NULL" & vbCrLf

        ' Drawing files stored under a DWFHistorie folder are left out.
        sql &= "and DWF_NAME not like '%\DWFHistorie\%'" & vbCrLf

        sql &= "union all" & vbCrLf

        sql &= "select ASSIGNS.HID, ASSIGNS.RKV_ID,'','',QRR_RAUM.NUTZUNG + ' (' + QRR_RAUM.TUERSNR + ')',DISPLAY_NAME as REF_TYPE,Lower(ASSIGNS.REF_TYPEID) AS REF_TYPEID,ASSIGNS.ID1,ASSIGNS.ID2,ASSIGNS.ASSIGN_COUNT from" & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "		select" & vbCrLf
        ' LEFT_KEY tells which ID holds the HID: for HID it is ID1, otherwise ID2. RKV_ID is read
        ' the other way round.
        sql &= "		case when LEFT_KEY='HID' then asg.ID1 else asg.ID2 end as HID," & vbCrLf
        sql &= "		case when LEFT_KEY='RKV' then asg.ID1 else asg.ID2 end as RKV_ID," & vbCrLf
        sql &= "   ASGTYPE.DISPLAY_NAME,ASGTYPE.ID AS REF_TYPEID,ASG.ID1,ASG.ID2,ASG.ASSIGN_COUNT" & vbCrLf
        sql &= "		from ish_torranor.PIDX_ASSIGNS as ASG" & vbCrLf
        sql &= "		inner join ish_torranor.PIDX_ASSIGN_TYPES as ASGTYPE on asg.XID = ASGTYPE.ID" & vbCrLf
        sql &= "		where (ASGTYPE.IS_PLAN_REFERENCE <> 0)" & vbCrLf
        sql &= ") as ASSIGNS" & vbCrLf
        sql &= "Left join QRR_RAUM as QRR_RAUM ON ASSIGNS.RKV_ID = QRR_RAUM.RKV_ID" & vbCrLf
        sql &= "WHERE ASSIGNS.HID=@hid" & vbCrLf

        Dim params As New List(Of DbParameter)

        params.Add(ds.GetNewParameter("@hid", HID))

        Return ds.RunQuery(sql, params.ToArray)

    End Function

    ''' <summary>
    ''' Sets the DWF name on every reference matching both the drawing name and the handle; no match
    ''' changes nothing.
    ''' </summary>
    Public Shared Sub UpdateItemRKVReference(ds As ISHDataSource, dwgName As String, acadHandle As String, dwfName As String)
        Dim sql As String = "UPDATE Q_ITEMS_DRAWING_REF SET DWF_NAME=@dwfname WHERE DWG_NAME=@dwgname AND HANDLE=@handle"

        Dim params As New List(Of DbParameter)

        params.Add(ds.GetNewParameter("@dwgname", dwgName))
        params.Add(ds.GetNewParameter("@handle", acadHandle))
        params.Add(ds.GetNewParameter("@dwfname", dwfName))

        ds.ExcecuteNonQuery(sql, params.ToArray)

    End Sub

    Public Shared Sub PositionElement(ByVal appSpace As ApplicationSpace, entry As PIDXEntry)
    End Sub

    ''' <summary>
    ''' Returns the element's RKV_ID. If that is empty and Recursive is set, the parents are asked
    ''' in turn. Example: A-B-C without a value and A-B with R1 return R1. With no value anywhere,
    ''' an empty string is returned.
    ''' </summary>
    Public Shared Function SelectRKVIDByHID(ds As ISHDataSource, [HID] As HID, Optional Recursive As Boolean = True, Optional View As String = "") As String

        ' A view name, if given, replaces PIDX as the source and is placed directly into the SQL
        ' text.
        Dim sql As String = "SELECT RKV_ID FROM @schema." & If(View <> String.Empty, View, "PIDX") & " WHERE HID=@hid"

        Dim obj As Object = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", [HID].ToString))

        If Not obj Is Nothing AndAlso obj.ToString <> String.Empty Then

            Return CType(obj, String)

        ElseIf Recursive AndAlso [HID].Parent IsNot Nothing Then

            Return SelectRKVIDByHID(ds, [HID].Parent, Recursive, View)

        Else

            Return String.Empty

        End If

    End Function


    ''' <summary>
    ''' Adds an additional text column (column name + _TEXT) to the datatable for each converter field
    ''' based on predefined converter fields of appspace.objecttypes
    ''' and fills it with the converted value of the column
    ''' </summary>
    ''' <param name="dt">Datatable having a column with values from a table</param>
    ''' <param name="typeUidColumnName">Name of the column containing the type UID of the row</param>
    ''' <param name="appspace">Accessor to appspace.objecttypes values</param>
    ''' <remarks></remarks>
    Public Shared Sub GetListValuesConverted(dt As DataTable, typeUidColumnName As String, appspace As ApplicationSpace)

        ' A table without the type column is left unchanged.
        If dt.Columns.Contains(typeUidColumnName) Then
            Dim listValueColumns As New List(Of DataColumn)

            Dim typeUid As Guid
            For Each dr As DataRow In dt.Rows

                ' Each row must hold a Guid in the type column; DBNull or any other type makes
                ' DirectCast throw.
                typeUid = DirectCast(dr.Item(typeUidColumnName), Guid)
                If appspace.ObjectTypes.ContainsKey(typeUid) Then
                    Dim ot As ObjectType = appspace.ObjectTypes(typeUid)
                    For Each obf As ObjectTypeFieldDefinition In ot.ConverterFields.Values

                        Dim colname As String = obf.Name
                        Dim colNameUi = obf.Name & "_TEXT"
                        If dt.Columns.Contains(colname) Then

                            Dim ordinal = dt.Columns(colname).Ordinal
                            ' The text column is added once, right after its source column; rows
                            ' of other types leave it DBNull.
                            If Not dt.Columns.Contains(colNameUi) Then
                                dt.Columns.Add(colNameUi).SetOrdinal(ordinal + 1)
                            End If
                            ' The field's converter turns the raw value into a string using the
                            ' current culture.
                            dr(colNameUi) = obf.ConverterInstance.Convert(dr(colname), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)

                        End If
                    Next
                End If
            Next
            ' Marks the new values as unchanged, so later change tracking does not report them.
            dt.AcceptChanges()
        End If
    End Sub
    ''' <summary>
    ''' Get number of childs the direct child by hid helper dictionary
    ''' </summary>
    ''' <param name="viewName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SelectObjectViewChildCounts(ds As ISHDataSource, viewName As String) As Dictionary(Of String, Integer)
        ' Reads every HID from the named view in the ISH_TORRANOR schema. Any ] in the name is
        ' doubled so it stays inside the brackets.
        Dim sql As String = "select p.HID  from " & vbCrLf
        sql &= "[ISH_TORRANOR].[@viewname] p" & vbCrLf
        sql = sql.Replace("@viewname", If(viewName, "").Replace("]", "]]"))

        Return GetObjectChildCountDict(ds.RunQuery(sql))

    End Function


    ''' <summary>
    ''' Maps each parent HID to its number of direct children found in data. Top-level HIDs get an
    ''' entry of 0, and other HIDs appear only if they have children.
    ''' </summary>
    Private Shared Function GetObjectChildCountDict(data As DataTable) As Dictionary(Of String, Integer)
        Dim res As New Dictionary(Of String, Integer)

        ' The sorted set removes duplicates and puts a root such as A before A-1. The root is
        ' therefore added with 0 before its children raise it; in any other order, Add would fail
        ' on a key already created by a child.
        Dim hids As New SortedSet(Of String)
        For Each row As DataRow In data.Rows
            hids.Add(row.Item("HID").ToString)
        Next
        For Each childHid As String In hids
            Dim parentHid As String = HID.GetHIDParent(childHid)
            If parentHid <> String.Empty Then
                If Not res.ContainsKey(parentHid) Then
                    res.Add(parentHid, 0)

                End If
                res.Item(parentHid) += 1
            Else
                res.Add(childHid, 0)
            End If

        Next

        Return res
    End Function

    ''' <summary>
    ''' Get number of childs for each element relative to the given root element (only next level)
    ''' </summary>
    ''' <param name="rootHids">list of root elements to get the next level children from</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SelectElementChildCounts(ds As ISHDataSource, rootHids As List(Of PIDXEntry)) As Dictionary(Of String, Integer)

        If rootHids IsNot Nothing AndAlso rootHids.Count > 0 Then
            Dim sqlCountChildren As String = "select p.HID from @schema.PIDX p where state <> 99"

            ' Each root yields a LIKE pattern for all HIDs below it, with single quotes doubled.
            ' Deeper descendants add counts for their own parents as well. Rows with STATE 99 are
            ' left out.
            Dim sqlChildWheres As String = String.Join(" or ", rootHids.Select(Function(t) String.Format("p.HID like '{0}-%'", t.HID.ToString.Replace("'", "''"))))

            sqlCountChildren &= " and (" & sqlChildWheres & ")"

            Return GetObjectChildCountDict(ds.RunQuery(PrepareSql(sqlCountChildren)))
        Else
            ' Null or empty input gives an empty result without a query.
            Return New Dictionary(Of String, Integer)
        End If

    End Function


    Partial Public Class FoundElement


        Public Property UID As String
        Public Property HID As String

        Public Property ViewHID As String
        Public Property Field As String
        Public Property Entry As PIDXEntry

    End Class


End Class

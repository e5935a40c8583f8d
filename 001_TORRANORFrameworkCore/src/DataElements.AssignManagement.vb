' Manages assignments between elements. Each assignment is a row of PIDX_ASSIGNS keyed by an
' assign type id (XID) and two side ids (ID1, ID2), and the type's left and right key kinds, read
' from the ApplicationSpace, decide which column holds a given element. The validation methods
' count existing rows against the per-type maximum before InsertAssign or UpdateElementAssign
' writes. InsertAssign, DeleteAssign and DeleteAssignByHID each write a history entry through
' UpdateAssignHistory, which needs the assign row to still exist. History text is stored as
' Name:value pairs joined by a {\n} marker and is split back into columns for display; smaller
' helpers read element predecessor links and a room-info view.
Imports System.Linq
Imports System.Data.Common
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.Interfaces
Imports ISH.BLL

Partial Public Class DataElements
    Inherits Data

#Region "Select"


    ''' <summary>
    ''' Counts the assignments of the given type that involve Id, choosing the column from the
    ''' type's key kinds. For HID-RKV the element is in ID1, for RKV-HID it is in ID2, and for
    ''' HID-HID it may be on either side, so both columns are checked. Any other combination throws
    ''' NotImplementedException. ValidateAssign and ValidateMultipleAssigns compare this count with
    ''' the type's maximum.
    ''' </summary>
    Public Shared Function HasAssigns(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignTypeID As System.Guid, ByVal Id As String, ByVal appSpace As ApplicationSpace) As Integer
        Dim sql As String = Nothing
        Dim currentAssignType = appSpace.AssignTypes(AssignTypeID)
        ' Both key kinds are joined with a dash so that one Select Case can match the pair; every
        ' Case builds its label the same way, so the order of left and right matters.
        Select Case currentAssignType.LeftKey & "-" & currentAssignType.RightKey
            Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.RKV
                sql = PrepareSql("SELECT COUNT(*) FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID1=@id")
            Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.HID
                sql = PrepareSql("SELECT COUNT(*) FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND (ID1=@id OR ID2=@id)")
            Case AssignType.AssignSideKeyTypes.RKV & "-" & AssignType.AssignSideKeyTypes.HID
                sql = PrepareSql("SELECT COUNT(*) FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID2=@id")
            Case Else
                Throw New NotImplementedException("Dieser Verweistyp ist nicht implementiert!")
        End Select

        Dim params As DbParameter() = {ds.GetNewParameter("@xid", AssignTypeID), ds.GetNewParameter("@id", Id)}
        Return CInt(ds.GetValue(sql, params))
    End Function

    ''' <summary>
    ''' Returns True when at least one row links Id1 to Id2 under this type. CBool turns any nonzero
    ''' count into True, and only this exact order of Id1 and Id2 is checked, not the reverse pair.
    ''' </summary>
    Public Shared Function ExsitsAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignType As System.Guid, ByVal Id1 As String, ByVal Id2 As String) As Boolean
        ' A Static local is initialised once and reused by every later call, so PrepareSql runs
        ' only on the first call of this method.
        Static sql As String = PrepareSql("SELECT COUNT(*) FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID1=@id1 AND ID2=@id2")

        Dim Params As New List(Of DbParameter)
        Params.Add(ds.GetNewParameter("@xid", AssignType))
        Params.Add(ds.GetNewParameter("@id1", Id1))
        Params.Add(ds.GetNewParameter("@id2", Id2))

        Return CBool(ds.GetValue(sql, Params.ToArray()))

    End Function

#End Region

#Region "Insert"

#End Region

#Region "Update"

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes every assignment of the type whose column on the given side equals Id. The rows are
    ''' read first and then removed one at a time through DeleteAssign, so each one gets its own
    ''' history entry.
    ''' </summary>
    Public Shared Sub DeleteAssigns(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignType As System.Guid, ByVal Id As String, ByVal Side As DataElements.Side, ByVal userId As Integer)
        ' CType of an enum to String yields its numeric value, so the column name is ID followed
        ' by that number; the shown columns ID1 and ID2 match the values 1 and 2.
        Dim sql As String = "SELECT * FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID" & CType(Side, String) & "=@id"
        Dim params As DbParameter() = {ds.GetNewParameter("@xid", AssignType), ds.GetNewParameter("@id", Id)}

        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), params)
        For Each dr As DataRow In dt.Rows
            DeleteAssign(ds, AssignType, dr("ID1").ToString, dr("ID2").ToString, userId)
        Next
    End Sub

    ''' <summary>
    ''' The history entries are written before the DELETE because UpdateAssignHistory reloads the
    ''' assign row by its ID and reads Rows(0); once the row is deleted that lookup would find
    ''' nothing.
    ''' </summary>
    Public Shared Function DeleteAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignType As System.Guid, ByVal Id1 As String, ByVal Id2 As String, ByVal userId As Integer) As Boolean
        Static sql As String = PrepareSql("DELETE FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID1=@id1 AND ID2=@id2")

        'Add to History
        Dim Rows = SelectAssign(ds, AssignType, Id1, Id2)
        If (Not Rows Is Nothing AndAlso Rows.Rows.Count > 0) Then
            For Each Row In Rows.Rows
                UpdateAssignHistory(ds, "DELETE", CInt(Row("ID")), userId)
            Next
        End If

        'Delete Assign
        Dim params As DbParameter() = {ds.GetNewParameter("@xid", AssignType), _
                                       ds.GetNewParameter("@id1", Id1), _
                                       ds.GetNewParameter("@id2", Id2)}
        Return ds.ExcecuteNonQuery(sql, params)
    End Function

    ''' <summary>
    ''' Removes every assignment of the type that involves hid, on the side or sides given by the
    ''' type's key kinds; HID-LIEGID is handled like HID-RKV, with the element in ID1. One
    ''' FROM/WHERE fragment serves both the ID query for history and the DELETE, so both act on the
    ''' same rows. Returns True whenever no exception is raised.
    ''' </summary>
    Public Shared Function DeleteAssignByHID(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignTypeID As System.Guid, ByVal hid As String, ByVal appSpace As ApplicationSpace) As Boolean
        Dim sql As String
        Dim currentAssignType = appSpace.AssignTypes(AssignTypeID)
        Select Case currentAssignType.LeftKey & "-" & currentAssignType.RightKey
            Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.RKV
                ' The fragment begins with a space so that it can be appended directly after
                ' "DELETE" as well as after "SELECT ID ".
                sql = PrepareSql(" FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID1=@id")
            Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.HID
                sql = PrepareSql(" FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND (ID1=@id OR ID2=@id)")
            Case AssignType.AssignSideKeyTypes.RKV & "-" & AssignType.AssignSideKeyTypes.HID
                sql = PrepareSql(" FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID2=@id")
            Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.LIEGID
                sql = PrepareSql(" FROM @schema.PIDX_ASSIGNS WHERE XID=@xid AND ID1=@id")
            Case Else
                Throw New NotImplementedException("Dieser Verweistyp ist nicht implementiert!")
        End Select

        Dim assignsHIDss = ds.RunQuery("SELECT ID " + sql, _
                                        New DbParameter() {ds.GetNewParameter("@xid", AssignTypeID), _
                                         ds.GetNewParameter("@id", hid.ToString)})

        If (Not assignsHIDss Is Nothing AndAlso assignsHIDss.Rows.Count > 0) Then
            For Each assignRow In assignsHIDss.Rows
                ' The history user here is the security provider's current UID, not a passed-in
                ' user id as in DeleteAssign.
                UpdateAssignHistory(ds, "DELETE", CInt(assignRow("ID")), appSpace.SecurityProvider.UID)
            Next
        End If

        ds.ExcecuteNonQuery("DELETE" + sql, _
                                        New DbParameter() {ds.GetNewParameter("@xid", AssignTypeID), _
                                         ds.GetNewParameter("@id", hid.ToString)})
        Return True
    End Function


    ''' <summary>
    ''' Marks the matching rows with STATE 30 instead of removing them, and no history entry is
    ''' written on this path.
    ''' </summary>
    Public Shared Function SetAssignStateDeleted(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignType As System.Guid, ByVal Id1 As String, ByVal Id2 As String) As Boolean
        Static sql As String = PrepareSql("UPDATE @schema.PIDX_ASSIGNS SET STATE=" & CStr(30) & " WHERE XID=@xid AND ID1=@id1 AND ID2=@id2")

        Dim params As DbParameter() = {ds.GetNewParameter("@xid", AssignType.ToString), _
                                       ds.GetNewParameter("@id1", Id1), _
                                       ds.GetNewParameter("@id2", Id2)}

        Return ds.ExcecuteNonQuery(sql, params)
    End Function

#End Region


#Region "Assign Management"

    ''' <summary>
    ''' Fails if the pair already exists, if Type1 is Nothing, or if Id1 has already reached the
    ''' type's maximum; a MaxAssignCount of -1 or 0 means no limit. Example: with a maximum of 2 and
    ''' 2 existing rows, 2 &gt; 2 is false, so MaxAssignCountExceeded is set with MaxAssign 2; with
    ''' 1 existing row the check passes. Every exception is caught and returned as a failed result
    ''' carrying its message, and Positiv is True only on the final return.
    ''' </summary>
    Public Shared Function ValidateAssign(ByVal ds As ISH.XMLStructure.ISHDataSource, ByVal AssignType As System.Guid, ByVal Id1 As String, ByVal Id2 As String, ByVal Type1 As ObjectType, ByVal Type2 As ObjectType, ByVal appSpace As ApplicationSpace) As ValidateAssignResult
        Try
            'Prüfung auf existierenden Verweis!
            If Not ExsitsAssign(ds, AssignType, Id1, Id2) Then
                If Not Type1 Is Nothing Then
                    Dim HasAssignments As Integer = HasAssigns(ds, AssignType, Id1, appSpace)
                    Dim MaxAssignCount As Integer = DataTypes.SelectMaxAssign(ds, Type1.TypeId, AssignType)
                    If Not (MaxAssignCount = -1 OrElse MaxAssignCount > HasAssignments OrElse MaxAssignCount = 0) Then
                        Return New ValidateAssignResult With {.Msg = "Die maximale Anzahl an Zuweisungen ist bereits erreicht!", .MaxAssignCountExceeded = True, .MaxAssign = MaxAssignCount}
                    End If
                Else
                    Return New ValidateAssignResult With {.Msg = "Objekttyp für Element nicht vorhanden!"}
                End If
            Else
                Return New ValidateAssignResult With {.Msg = "Zuweisung ist bereits vorhanden!"}
            End If
        Catch ex As Exception
            Return New ValidateAssignResult With {.Msg = "Fehler beim Prüfen der Zuweisung." & vbNewLine & ex.Message}
        End Try
        Return New ValidateAssignResult With {.Msg = String.Empty, .Positiv = True}

    End Function


    ''' <summary>
    ''' Applies the same limit when several right ids are added at once. It fails when the existing
    ''' count plus the new ids would pass the maximum; for example, a maximum of 5 with 3 existing
    ''' and 3 new gives 5 &lt; 6. The limit is checked before duplicates, the loop stops at the
    ''' first right id that already exists, and repeated ids inside RightIDs each count toward the
    ''' limit.
    ''' </summary>
    Public Shared Function ValidateMultipleAssigns(ByVal ds As ISH.XMLStructure.ISHDataSource, _
                                         ByVal AssignType As System.Guid, _
                                         ByVal Id1 As String, _
                                         ByVal RightIDs As List(Of String), _
                                         ByVal Type As ObjectType, _
                                         ByVal appSpace As ApplicationSpace) As ValidateAssignResult

        Try
            'Prüfung auf existierenden Verweis!
            If Not Type Is Nothing Then
                Dim HasAssignments As Integer = HasAssigns(ds, AssignType, Id1, appSpace)
                Dim MaxAssignCount As Integer = DataTypes.SelectMaxAssign(ds, Type.TypeId, AssignType)
                If MaxAssignCount <> -1 AndAlso MaxAssignCount < HasAssignments + RightIDs.Count AndAlso MaxAssignCount <> 0 Then
                    Return New ValidateAssignResult With {.Msg = "Die maximale Anzahl an Zuweisungen würde überschritten!", .MaxAssignCountExceeded = True}
                End If

                For Each rightId In RightIDs
                    If ExsitsAssign(ds, AssignType, Id1, rightId) Then
                        Return New ValidateAssignResult With {.Msg = "Eine oder mehrere Zuweisungen sind bereits vorhanden!"}
                    End If
                Next
            Else
                Return New ValidateAssignResult With {.Msg = "Objekttyp für Element nicht vorhanden!"}
            End If
        Catch ex As Exception
            Return New ValidateAssignResult With {.Msg = "Fehler beim Prüfen der Zuweisungen." & vbNewLine & ex.Message}
        End Try

        Return New ValidateAssignResult With {.Msg = String.Empty, .Positiv = True}
    End Function


    ''' <summary>
    ''' Inserts one assignment and then its INSERT history entry. It throws
    ''' InvalidOperationException if this pair already exists under the type. A missing DateFrom or
    ''' DateTo is stored as DBNull, and given dates go through FMCommon.ToX14DateNulled.
    ''' </summary>
    Public Shared Sub InsertAssign(ByVal userId As Integer, _
                                   ByVal ds As ISH.XMLStructure.ISHDataSource, _
                                   ByVal AssignType As System.Guid, _
                                   ByVal Id1 As String, _
                                   ByVal Id2 As String, _
                                   Optional ByVal DateFrom As Date? = Nothing, _
                                   Optional ByVal DateTo As Date? = Nothing)

        If ExsitsAssign(ds, AssignType, Id1, Id2) Then
            Throw New InvalidOperationException("Zuweisung ist bereits vorhanden!")
        End If

        Dim mgr As New InsertUpateManager(ds, PrepareSql("@schema.PIDX_ASSIGNS"))
        mgr.AddDataParameter("xid", AssignType)
        mgr.AddDataParameter("id1", Id1)
        mgr.AddDataParameter("id2", Id2)
        mgr.AddDataParameter("date_from", If(DateFrom Is Nothing, CObj(System.DBNull.Value), ISH.BLL.FMCommon.ToX14DateNulled(DateFrom.Value)))
        mgr.AddDataParameter("date_to", If(DateTo Is Nothing, CObj(System.DBNull.Value), ISH.BLL.FMCommon.ToX14DateNulled(DateTo.Value)))
        mgr.PerformInsert()

        ' The new row's ID is read back as the largest ID for this type and pair. Because the
        ' existence check above rejects a pair that is already present, that row is taken to be
        ' the one just inserted, and UpdateAssignHistory needs its ID.
        Dim sql As String = PrepareSql("SELECT max(ID) FROM @schema.PIDX_ASSIGNS WHERE XID = @xid and id1 = @id1 and id2 = @id2")
        'get the id of the last assign 
        Dim id As Integer = CInt(ds.GetValue(sql, New DbParameter() {ds.GetNewParameter("@xid", AssignType.ToString), ds.GetNewParameter("@id1", Id1), ds.GetNewParameter("@id2", Id2)}))

        'Add to History
        UpdateAssignHistory(ds, "INSERT", id, userId)
    End Sub

    ''' <summary>
    ''' Aktualisiert die Zuweisung eines Elements JE nachdem ob eine RKV Id oder ein leerer String übergeben wurde.
    ''' Leerer String entfernt die Zuweisung.
    ''' Eine RKV Id ersetzt bestehende Zuweisungen oder erstellt die erste Zuweisung.
    ''' </summary>
    Public Shared Function UpdateElementAssign(ds As ISH.XMLStructure.ISHDataSource, hid As String, typeUid As System.Guid, assignType As Guid, rkvId As String, oldRkvId As String, appSpace As ApplicationSpace) As ValidateAssignResult
        ' Returns a failed result before any database access if typeUid is not a known object
        ' type.
        If Not appSpace.ObjectTypes.ContainsKey(typeUid) Then
            Return New ValidateAssignResult With {.Msg = "Objekttyp für Element nicht vorhanden!"}
        End If

        ' A Nothing rkvId also counts as empty, because VB string comparison treats Nothing as an
        ' empty string. The old assignment is deleted only when oldRkvId is non-empty, and the
        ' result is positive either way.
        If rkvId = String.Empty Then
            If oldRkvId <> String.Empty Then DeleteAssign(ds, assignType, hid, oldRkvId, appSpace.SecurityProvider.UID)
            Return New ValidateAssignResult With {.Msg = "Zuweisung entfernt.", .Positiv = True}
        End If

        ' Validation uses hid as the left id, so both the count and the limit refer to assignments
        ' of hid. If the pair already exists, the result is neither positive nor exceeded and is
        ' returned unchanged below.
        Dim validationResult = ValidateAssign(ds, assignType, hid, rkvId, appSpace.ObjectTypes(typeUid), Nothing, appSpace)
        If validationResult.MaxAssignCountExceeded Then
            ' With a maximum of one, an element that already holds its single assignment is
            ' switched over: every assignment of this type for hid is deleted, each with a history
            ' entry, and the new one is inserted. With a higher maximum nothing is replaced.
            If validationResult.MaxAssign = 1 Then
                'in diesem fall löschen wir alle Verweise und erstellen einen neuen.
                DeleteAssignByHID(ds, assignType, hid, appSpace)
                InsertAssign(appSpace.SecurityProvider.UID, ds, assignType, hid, rkvId)
                Return New ValidateAssignResult With {.Msg = "Zuweisung wurde aktualisiert!", .Positiv = True}
            Else
                'Die max. Anzahl erreicht bereits die Maximale
                Return validationResult
            End If
        ElseIf Not validationResult.Positiv Then
            'Es ist ein fehler aufgetreten
            Return validationResult
        Else
            InsertAssign(appSpace.SecurityProvider.UID, ds, assignType, hid, rkvId)
            Return New ValidateAssignResult With {.Msg = "Zuweisung wurde aktualisiert!", .Positiv = True}
        End If
    End Function

    ''' <summary>
    ''' Looks up an assign type id by its name. When GetValue returns Nothing, the function returns
    ''' Nothing, which for a Guid is Guid.Empty.
    ''' </summary>
    Public Shared Function SelectAssignID(ds As ISH.XMLStructure.ISHDataSource, AssignName As String) As Guid
        Static sql As String = PrepareSql("SELECT ID FROM @schema.PIDX_ASSIGN_TYPES WHERE NAME=@name")
        Dim id = ds.GetValue(sql, ds.GetNewParameter("@name", AssignName))
        If id Is Nothing Then
            Return Nothing
        End If
        Return CType(id, Guid)
    End Function

    ''' <summary>
    ''' Returns the history rows where key appears on a side whose key kind equals keyType. The LEFT
    ''' JOIN keeps rows whose user is no longer in ixUser and shows 'Gelöscht' as their UserName.
    ''' </summary>
    Public Shared Function SelectAssignHistory(ds As ISH.XMLStructure.ISHDataSource, keyType As String, key As String) As DataTable
        Dim sql As String = "SELECT hist.*,isnull(ixuser.name,'Gelöscht') as [UserName] FROM @schema.PIDX_ASSIGNS_HISTORY AS Hist" & vbNewLine
        sql += "LEFT JOIN ixUser on hist.chuid=ixuser.id" & vbNewLine
        sql += "WHERE (Hist.LEFT_KEY=@keyType AND Hist.ID1=@key) OR (Hist.RIGHT_KEY=@keyType AND Hist.ID2=@key)" & vbNewLine
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@keyType", keyType), ds.GetNewParameter("@key", key))
    End Function

    ''' <summary>
    ''' Builds a display table with the columns Aktion, Benutzer and Datum, plus one column for each
    ''' Name:value pair in ASSIGNED_TEXTINFO. Rows with empty text are skipped, and Nothing is
    ''' returned when there is no history at all. Example: "Name:Pump{\n}Kommentar:x{\n}" becomes
    ''' the columns NAME and KOMMENTAR with the values Pump and x.
    ''' </summary>
    Public Shared Function SelectAssignHistoryAsTable(ds As ISH.XMLStructure.ISHDataSource, keyType As String, key As String) As DataTable
        Dim dt = SelectAssignHistory(ds, keyType, key)

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Dim tmp As New DataTable
            tmp.Columns.Add("Aktion", GetType(String))
            tmp.Columns.Add("Benutzer", GetType(String))
            tmp.Columns.Add("Datum", GetType(String))

            For Each dr As DataRow In dt.Rows
                Dim AssignedText = dr("ASSIGNED_TEXTINFO").ToString
                If AssignedText = String.Empty Then Continue For
                ' The {\n} marker is replaced by a carriage return and the text is split on it;
                ' RemoveEmptyEntries drops the blank pieces left by leading or trailing markers.
                Dim entries = AssignedText.Replace("{\n}", vbCr).Split(vbCr.ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                Dim nr = tmp.NewRow
                ' An ACTION other than these three leaves Aktion empty.
                Select Case dr("ACTION").ToString
                    Case "INSERT"
                        nr("Aktion") = "Eingefügt"
                    Case "UPDATE"
                        nr("Aktion") = "Aktualisiert"
                    Case "DELETE"
                        nr("Aktion") = "Gelöscht"
                End Select
                nr("Benutzer") = dr("UserName")
                Dim chdat As Date = CDate(dr("CHDAT"))
                nr("Datum") = chdat.ToString("yyyy-MM-dd HH:mm")

                For Each d In entries
                    ' Every entry must contain a colon. The name is the text before the first
                    ' colon, and TrimStart strips that colon and any further leading colons from
                    ' the value, so "A::b" gives the name A and the value b.
                    Dim colName As String = d.Substring(0, d.IndexOf(":"))
                    Dim value As String = d.Substring(d.IndexOf(":")).TrimStart(":"c)
                    ' Columns are added under the upper-cased name, and the assignment below using
                    ' the original spelling still finds them because DataTable column lookup
                    ' ignores case. A column added for one row stays for all later rows, which
                    ' simply have no value in it.
                    If Not tmp.Columns.Contains(colName.ToUpper) Then
                        tmp.Columns.Add(colName.ToUpper, GetType(String))
                    End If
                    nr(colName) = value
                Next
                tmp.Rows.Add(nr)
            Next
            Return tmp
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes one history row for the assign row with this ID, so that row must still exist or
    ''' Rows(0) fails. Besides copying the row's keys and dates, it stores a text snapshot of the
    ''' assigned object. For an RKV side this is the type and attributes of the current area or
    ''' point item; for an HID side it is the element's name, comment, description and serial
    ''' number.
    ''' </summary>
    Private Shared Sub UpdateAssignHistory(ds As ISH.XMLStructure.ISHDataSource, action As String, assignId As Integer, userId As Integer)
        Dim row = ds.RunQuery(PrepareSql("SELECT * FROM @schema.PIDX_ASSIGNS WHERE ID='" & assignId.ToString & "'")).Rows(0)
        Dim assignTypeRow = SelectAssignType(ds, CType(row.Item("XID"), Guid)).Rows(0)
        Dim rkvId As String = String.Empty
        ' The left side is checked first, so when both sides are RKV only ID1 is used.
        If assignTypeRow.Item("LEFT_KEY") = "RKV" Then
            rkvId = CType(row.Item("ID1"), String)
        ElseIf assignTypeRow.Item("RIGHT_KEY") = "RKV" Then
            rkvId = CType(row.Item("ID2"), String)
        End If

        Dim typeId As String = Nothing
        Dim assignText As String = String.Empty

        If rkvId <> String.Empty Then
            ' Both item tables are searched and only rows with no end_date count, so only the
            ' current item is used; the first row found supplies the type and the attributes.
            Dim sql As String = "select rkv_id,gewerk_id,attributes from t_items_area as area where end_date is null and rkv_id=@rkvid" & vbCrLf
            sql += "union all" & vbCrLf
            sql += "select rkv_id,gewerk_id,attributes from t_items_point as point where end_date is null and rkv_id=@rkvid" & vbCrLf

            Dim rkvTable As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rkvid", rkvId))
            If Not rkvTable Is Nothing AndAlso rkvTable.Rows.Count > 0 Then
                typeId = CType(rkvTable.Rows(0)("GEWERK_ID"), String)
                ' In VB "\n" is the two-character text backslash-n, not a line break; each
                ' occurrence in the attributes becomes the {\n} marker, the same separator the
                ' other entries use.
                assignText = rkvTable.Rows(0)("ATTRIBUTES").ToString.Replace("\n", "{\n}")
            ElseIf rkvId.Length >= 10 Then 'FM ID, bzw noch keine Zuweisung vorhanden AzNr
                assignText = "{\n}RAUM_ID:" + rkvId.Substring(0, 10) + "{\n}"
                ' An extra placeholder entry is appended only when the configured customer
                ' property has one particular value, compared after ToUpper.
                If ISH.PropertyService.Get(Of String)("RKVView.Costumer", "").ToUpper = "JALLERIX" Then
                    assignText = assignText + "JALLERIX-RAUM_JALLERIX-LANGBEZEICHNUNG:keine Raumzuweisung{\n}"
                End If

            End If
        ElseIf assignTypeRow.Item("LEFT_KEY") = "HID" OrElse assignTypeRow.Item("RIGHT_KEY") = "HID" Then
            ' ID2 is read as the element when the right side holds the HID key, otherwise ID1.
            Dim el = SelectElement(ds, New HID(CType(If(CStr(assignTypeRow.Item("RIGHT_KEY")) = "HID", row.Item("ID2"), row.Item("ID1")), String)), "")
            If Not el Is Nothing Then
                Dim name As String = SelectFullElementName(ds, el.HID.ToString, " - ", 0)
                If Not el Is Nothing Then
                    typeId = el.TypeId.ToString
                    assignText = "Name:" & name & "{\n}Kommentar:" & el.Comment & "{\n}Beschreibung:" & el.Desc & "{\n}Seriennummer:" & el.SerialNr & "{\n}"
                End If
            End If
        End If

        ' When nothing could be resolved, typeId stays Nothing and the text stays empty, but the
        ' history row is still written. CHDAT takes the local time from Now.
        Dim mgr As New InsertUpateManager(ds, PrepareSql("@schema.PIDX_ASSIGNS_HISTORY"))
        mgr.AddDataParameter("ACTION", action)
        mgr.AddDataParameter("ASSIGN_ID", row.Item("ID"))
        mgr.AddDataParameter("XID", row.Item("XID"))
        mgr.AddDataParameter("LEFT_KEY", assignTypeRow.Item("LEFT_KEY"))
        mgr.AddDataParameter("RIGHT_KEY", assignTypeRow.Item("RIGHT_KEY"))
        mgr.AddDataParameter("ID1", row.Item("ID1"))
        mgr.AddDataParameter("ID2", row.Item("ID2"))
        mgr.AddDataParameter("DATE_FROM", row.Item("DATE_FROM"))
        mgr.AddDataParameter("DATE_TO", row.Item("DATE_TO"))
        mgr.AddDataParameter("ASSIGNED_TYPE_ID", typeId)
        mgr.AddDataParameter("ASSIGNED_TEXTINFO", assignText)
        mgr.AddDataParameter("CHUID", userId)
        mgr.AddDataParameter("CHDAT", Now)
        mgr.PerformInsert()
    End Sub

    ''' <summary>
    ''' Returns the element's PREDECESSOR HID. Convert.ToString turns both a missing row and a NULL
    ''' column into an empty string, which HasElementPredecessor reads as having no predecessor.
    ''' </summary>
    Public Shared Function SelectElementPredecessor(ds As ISH.XMLStructure.ISHDataSource, HID As String) As String
        Dim sql As String = "SELECT PREDECESSOR FROM @schema.PIDX WHERE HID=@hid"
        Dim ret As Object = ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", HID))
        Return Convert.ToString(ret)
    End Function

    ''' <summary>
    ''' Finds an element whose PREDECESSOR is this HID; if several match, only the first row's HID
    ''' is returned, and an empty string means none.
    ''' </summary>
    Public Shared Function SelectElementSuccessor(ds As ISH.XMLStructure.ISHDataSource, HID As String) As String
        Dim sql As String = "SELECT HID FROM @schema.PIDX WHERE PREDECESSOR=@hid"
        Dim table = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@hid", HID))
        If table.Rows.Count > 0 Then
            Return table.Rows(0)("HID").ToString
        End If

        Return String.Empty
    End Function

    Public Shared Function HasElementPredecessor(ds As ISH.XMLStructure.ISHDataSource, HID As String) As Boolean
        Return Not SelectElementPredecessor(ds, HID) = String.Empty
    End Function

    Public Shared Function HasElementSuccessor(ds As ISH.XMLStructure.ISHDataSource, HID As String) As Boolean
        Return Not SelectElementSuccessor(ds, HID) = String.Empty
    End Function

    ''' <summary>
    ''' Hole Assign aus View ish_torranor.PIDX_ASSIGN_VIEW
    ''' </summary>
    ''' <remarks>
    ''' Die View wurde erstellt, um eine Möglichkeit zu erstellen, aus einem CUSTOM PLUGIN, die Structur von TORRANOR nicht modifizieren zu müssen.
    ''' Sollten es Änderungen in TORRANOR geben, welche die View beeinflussen, müssen diese nachgezogen werden.
    ''' </remarks>
    Public Shared Function SelectAssignFromRoomInfoView(ds As ISH.XMLStructure.ISHDataSource, hid As String, assignTypeUid As Guid) As DataTable
        ' Unlike the other queries, this one names its schema directly and does not go through
        ' PrepareSql.
        Return ds.RunQuery("select * from ish_torranor.PIDX_ASSIGN_VIEW where ASSIGN_TYPE_UID=@typeuid and ASSIGN_HID=@hid", _
                           ds.GetNewParameter("@typeuid", assignTypeUid), _
                           ds.GetNewParameter("@hid", hid))
    End Function

#End Region

End Class

' Writes element changes to the PIDX table and to the per-type table named by each ObjectType's
' TableName, always through ISHDataSource with values passed as DbParameters. The code handles
' batch updates from an edited DataTable, single-element field updates, HID changes, state changes
' that deactivate, delete or restore an element, physical removal, sort settings and insert
' overloads. Rows are addressed by UID or HID. Descendants are found by HID prefix: the parent HID
' plus a hyphen, sometimes also filtered by a larger Intend. Most methods first resolve the entry
' with SelectElement and then work from its GUID, HID, Intend and TypeId.
Imports ISH.Oracle.PMServices.Persistency.ClientInterface
Imports ISH.Oracle.PMServices.Persistency.ClientInterface.TORRANORStructure
Imports ISH.Oracle.PMServices.Persistency.ClientInterface.TORRANORStructure.Mapping
Imports ISH.Oracle.PMServices.Persistency.MaskAPI
Imports ISH.Configuration
Imports ISH.XMLStructure
Imports System.Data.Common
Imports ISH.BLL
Imports ISH.PM.Runtime.ClientInterface

Partial Public Class DataElements
    Inherits Data

    ''' <summary>
    ''' Writes every Modified row of dt back to the database, then accepts all changes in dt. Each
    ''' row is written in two statements: one for the type's default fields on PIDX, and one for the
    ''' remaining fields on the type's own table. Added rows are only accepted, not inserted.
    ''' Deleted rows are skipped, with no delete statement issued. The return value is always 0.
    ''' </summary>
    Public Shared Function UpdateDataElements(ds As ISH.XMLStructure.ISHDataSource, infrastructureContainer As InfrastructureContainer, dt As DataTable, IgnoreName As Boolean, userId As Integer) As Integer
        ' GetChanges returns Nothing when dt has no pending changes; then no statement runs and
        ' AcceptChanges is never reached.
        Dim dtChanges As DataTable = dt.GetChanges()
        Dim ErrString As String = ""
        Dim typeDictionary As New Dictionary(Of Guid, ObjectType)()
        Dim Param As List(Of DbParameter)
        If (Not dtChanges Is Nothing) Then
            For Each dr As DataRow In dtChanges.Rows
                ' The current values of a deleted row cannot be read. These rows are skipped here
                ' and are dropped from dt by AcceptChanges at the end.
                If dr.RowState = DataRowState.Deleted Then Continue For
                Dim TypeId As Guid = Guid.Empty
                'Ermittle den Typ der Zeile
                If dtChanges.Columns.Contains("TYPE_UID") Then
                    TypeId = CType(dr("TYPE_UID"), Guid)
                Else
                    Dim t As PIDXEntry
                    If (dt.Columns.Contains("UID")) Then
                        t = SelectElement(ds, dr("UID").ToString(), "")
                    ElseIf (dt.Columns.Contains("ORIG_HID")) Then
                        t = SelectElement(ds, New HID(dr("ORIG_HID").ToString()), "")
                    Else
                        t = SelectElement(ds, New HID(dr("HID").ToString()), "")
                    End If
                    ' An exception from FromRow is swallowed. If no entry is found, TypeId stays
                    ' Guid.Empty and is still passed to SelectObjectType below.
                    Try
                        If t Is Nothing Then
                            t = PIDXEntry.FromRow(dr, Nothing)
                        End If
                    Catch ex As Exception

                    End Try
                    If t IsNot Nothing Then TypeId = t.TypeId
                End If
                ' Caches one ObjectType per distinct TypeId, so SelectObjectType runs once per
                ' type and not once per row.
                If Not typeDictionary.ContainsKey(TypeId) Then
                    typeDictionary.Add(TypeId, DataTypes.SelectObjectType(ds, infrastructureContainer, TypeId))
                End If
                Select Case dr.RowState
                    ' Nothing is written for added rows, yet AcceptChanges below still marks them
                    ' Unchanged.
                    Case DataRowState.Added
                        'Insert
                    Case DataRowState.Modified
                        'Update
#Region "Track HistoryEvent"
                        ' The default-field pass always adds @chuid, so Param is never empty and
                        ' this PIDX update always runs. It stamps CHUID and CHDAT even when no
                        ' default field changed.
                        Param = New List(Of DbParameter)
                        ErrString = BuildQuery(ds, dr, typeDictionary(TypeId), Param, True, IgnoreName, userId)
                        ds.ExcecuteNonQuery(ErrString, Param.ToArray())

                        ' The second pass covers only non-default fields. BuildQuery adds no
                        ' @wherekey when nothing changed, so an empty Param means there is nothing
                        ' to write.
                        Param = New List(Of DbParameter)
                        ErrString = BuildQuery(ds, dr, typeDictionary(TypeId), Param, False, IgnoreName, userId)
                        If Param.Count > 0 Then
                            ds.ExcecuteNonQuery(ErrString, Param.ToArray())
                        End If
#End Region

                        If (dtChanges.Columns().Contains("AUSDAT")) Then
                            Dim AusdatCurrentValue = dr("AUSDAT")
                            Dim AusdatOriginalValue = dr("AUSDAT", DataRowVersion.Original)

                            ' Compare current and original value. Anly track HistoricEvent if Date value has actually changed.
                            If Not AusdatCurrentValue.ToString() = AusdatOriginalValue.ToString() AndAlso TypeOf AusdatCurrentValue Is Date Then
                                PMClient.CreateEventAbortExsisting(ds, "TORRANORElement", "AUSDAT", dr("UID").ToString(), FMCommon.ToX14DateNulled(CDate(AusdatCurrentValue)), userId)
                            End If
                        End If
                End Select
            Next
            ' Runs only after every row has been written. If any statement throws, dt keeps its
            ' pending changes.
            dt.AcceptChanges()
        End If
        Return 0
    End Function
    Public Shared Sub UpdateDataElements(ds As ISH.XMLStructure.ISHDataSource, dt As DataTable, TableName As String)
        Dim sqlstring As String = "UPDATE @schema." & TableName & " SET @set WHERE UID=@uid"
        For Each dr As DataRow In dt.Rows
            Dim Param As New List(Of DbParameter)
            Param.Add(ds.GetNewParameter("@uid", dr("UID")))
            Dim sqlset As String = ""
            For Each column As DataColumn In dt.Columns
                ' "UID" is compared case-sensitively, while "intend" is compared in lower case.
                If column.ColumnName <> "UID" AndAlso column.ColumnName.ToLower() <> "intend" Then
                    sqlset &= ", " & column.ColumnName & "=@" & column.ColumnName
                    Param.Add(ds.GetNewParameter("@" & column.ColumnName, dr(column.ColumnName)))
                End If
            Next
            ' Removes the leading ", " of the first assignment. dt needs at least one column
            ' besides UID and intend; otherwise Substring(2) on an empty string throws.
            sqlset = sqlset.Substring(2)
            Dim sql As String = sqlstring.Replace("@set", sqlset)
            ds.ExcecuteNonQuery(PrepareSql(sql), Param.ToArray())
        Next
    End Sub
    ''' <summary>
    ''' Builds the UPDATE text for one modified row and fills Param. DefaultFields True targets PIDX
    ''' with CHUID/CHDAT and the type's IsDefault fields. False targets the type table with the
    ''' other fields. Only columns whose text value changed are included.
    ''' </summary>
    Private Shared Function BuildQuery(ds As ISH.XMLStructure.ISHDataSource, dr As DataRow, objectType As ObjectType, ByRef Param As List(Of DbParameter), DefaultFields As Boolean, IgnoreName As Boolean, userId As Integer) As String
        Dim TableName As String = objectType.TableName
        ' A type without its own table is written to PIDX.
        If TableName = String.Empty Then TableName = "PIDX"
        Dim sqlstring, sqlwhere, wherevalue As String
        sqlstring = "" : sqlwhere = "" : wherevalue = ""
        ' UID is the preferred key. ORIG_HID is used only when it is non-empty; otherwise the
        ' row's HID is used.
        If (dr.Table.Columns.Contains("UID")) Then
            sqlwhere = " WHERE UID=@wherekey"
            wherevalue = dr("UID").ToString()
        ElseIf (dr.Table.Columns.Contains("ORIG_HID") AndAlso dr("ORIG_HID").ToString() <> String.Empty) Then
            sqlwhere = " WHERE HID=@wherekey"
            wherevalue = dr("ORIG_HID").ToString()
        Else
            sqlwhere = " WHERE HID=@wherekey"
            wherevalue = dr("HID").ToString()
        End If

        If DefaultFields Then
            sqlstring = "UPDATE @schema.PIDX SET CHUID=@chuid, CHDAT=GETDATE(), "
        Else
            sqlstring = "UPDATE @schema." & TableName & " SET "
        End If

        If (DefaultFields) Then
            Param.Add(ds.GetNewParameter("@chuid", userId))
        End If
        ' Each name keeps a trailing comma, so the Contains check below matches whole
        ' comma-terminated names. "name" is excluded only when IgnoreName is set.
        Dim ExceptionColumns As String = "uid,hid,hid_typeid,intend," & If(IgnoreName, "name,", "")
        For Each column As DataColumn In dr.Table.Columns
            Dim columnName As String = column.ColumnName.ToLower()
            ' Matches the column to a type field by case-insensitive name. Columns with no field
            ' in the type definition are never written.
            Dim fields = objectType.Fields.Values.Select(Function(field) field).Where(Function(field) field.Name.ToLower() = columnName).Take(1)
            If fields.ToArray().Length > 0 Then
                Dim fieldDefinition As ObjectTypeFieldDefinition = fields.First()
                If fieldDefinition Is Nothing Then
                    Throw New InvalidOperationException("Field not found in typedefinition.")
                End If
                If Not dr.Table.PrimaryKey.Contains(column) AndAlso Not ExceptionColumns.Contains(column.ColumnName.ToLower() & ",") Then
                    ' Each matching field is handled by exactly one of the two passes, chosen by
                    ' its IsDefault flag.
                    If (DefaultFields AndAlso fieldDefinition.IsDefault) OrElse (Not DefaultFields AndAlso Not fieldDefinition.IsDefault) Then
                        Dim currentValue = dr(column.ColumnName)
                        Dim originalValue = dr(column.ColumnName, DataRowVersion.Original)
                        ' Change detection compares text. DBNull and an empty string both give "",
                        ' so changing one into the other is not written.
                        If currentValue.ToString() <> originalValue.ToString() Then
                            ' NAMEWE is written into the NAME column, and only in the default
                            ' pass. In the other pass it is skipped.
                            If columnName = "namewe" Then
                                If DefaultFields Then
                                    sqlstring = sqlstring & "[NAME]=@" & columnName
                                    Param.Add(ds.GetNewParameter("@" & columnName, currentValue))
                                    sqlstring &= ", " & vbCrLf
                                End If
                            Else
                                ' The column keeps its original case in brackets, while the
                                ' parameter name uses the lower-cased name.
                                sqlstring = sqlstring & "[" & column.ColumnName & "]=@" & columnName
                                Param.Add(ds.GetNewParameter("@" & columnName, currentValue))
                                sqlstring &= ", " & vbCrLf
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Strips the trailing ", " and line break. Example: with no changed field, "...
        ' CHDAT=GETDATE(), " becomes "... CHDAT=GETDATE()" and "... SET " becomes "... SET".
        sqlstring = sqlstring.Trim().TrimEnd((", " & vbCrLf).ToCharArray())
        ' @wherekey is added only when some parameter exists. The caller relies on this to detect
        ' a non-default pass with nothing to update.
        If Param.Count > 0 Then
            Param.Add(ds.GetNewParameter("@wherekey", wherevalue))
        End If
        Return PrepareSql(sqlstring & sqlwhere)
    End Function

    ''' <summary>
    ''' Updates PIDX columns of the element with this HID. Only arguments that are not Nothing
    ''' become SET columns. A DBNull.Value argument is not Nothing, so it is passed on.
    ''' </summary>
    Public Shared Sub UpdateElement(ds As ISH.XMLStructure.ISHDataSource, hid As HID, Optional name As Object = Nothing, Optional desc As Object = Nothing, Optional comment As Object = Nothing, Optional serial As Object = Nothing, Optional serial2 As Object = Nothing, Optional amount As Object = Nothing)
        Dim manager As New InsertUpateManager(ds, PrepareSql("@schema.PIDX"))
        manager.AddWhereParameter("HID", hid.ToString())
        If name IsNot Nothing Then manager.AddDataParameter("name", name)
        If desc IsNot Nothing Then manager.AddDataParameter("description", desc)
        If comment IsNot Nothing Then manager.AddDataParameter("comment", comment)
        If serial IsNot Nothing Then manager.AddDataParameter("serialnr", serial)
        If serial2 IsNot Nothing Then manager.AddDataParameter("serialnr2", serial2)
        If amount IsNot Nothing Then manager.AddDataParameter("amount", amount)
        manager.PerformUpdate()
    End Sub
    ''' <summary>
    ''' Same as the HID overload, but the element is addressed by its UID.
    ''' </summary>
    Public Shared Sub UpdateElement(ds As ISH.XMLStructure.ISHDataSource, guid As Guid, Optional name As Object = Nothing, Optional desc As Object = Nothing, Optional comment As Object = Nothing, Optional serial As Object = Nothing, Optional serial2 As Object = Nothing, Optional amount As Object = Nothing)
        Dim manager As New InsertUpateManager(ds, PrepareSql("@schema.PIDX"))
        manager.AddWhereParameter("UID", guid.ToString())
        If name IsNot Nothing Then manager.AddDataParameter("name", name)
        If desc IsNot Nothing Then manager.AddDataParameter("description", desc)
        If comment IsNot Nothing Then manager.AddDataParameter("comment", comment)
        If serial IsNot Nothing Then manager.AddDataParameter("serialnr", serial)
        If serial2 IsNot Nothing Then manager.AddDataParameter("serialnr2", serial2)
        If amount IsNot Nothing Then manager.AddDataParameter("amount", amount)
        manager.PerformUpdate()
    End Sub

    ''' <summary>
    ''' The entry is read before the change so its type is known. If no element has this UID, entry
    ''' is Nothing and TypeId access throws.
    ''' </summary>
    Public Shared Sub UpdateHID(ds As ISH.XMLStructure.ISHDataSource, guid As String, newHID As String, appSpace As ApplicationSpace)
        Dim entry As PIDXEntry = SelectElement(ds, guid, "")
        Dim objType As ObjectType = appSpace.ObjectTypes(entry.TypeId)
        ' Only the row with this UID changes. Descendant HIDs that start with the old HID are left
        ' as they are.
        ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.PIDX SET HID=@hid WHERE UID=@uid"), New DbParameter() {ds.GetNewParameter("@hid", newHID), ds.GetNewParameter("@uid", guid)})
        ' Types without their own table keep HID only in PIDX.
        If objType.TableName <> String.Empty Then
            ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema." & objType.TableName & " SET HID=@hid WHERE UID=@uid"), New DbParameter() {ds.GetNewParameter("@hid", newHID), ds.GetNewParameter("@uid", guid)})
        End If
    End Sub

#Region "Delete"
    ''' <summary>
    ''' Sets the element's state to State and stamps CHDAT/CHUID. AUSDAT is set to now only when
    ''' State is Inactive.
    ''' </summary>
    Public Shared Function UpdateElementState(ds As ISH.XMLStructure.ISHDataSource, GUID As String, State As PIDXEntryState, userId As Integer) As Boolean
        Dim Node As PIDXEntry = SelectElement(ds, GUID, "")
        Dim ChildTableName As String = DataTypes.SelectTableNameFromTypeId(ds, Node.TypeId) 'Need because of UPDATE TABLE connection
        Dim currentUserId As Integer = userId
        Dim sqlstring As String
        ' Descendants match by prefix: HID "A-1" gives @hid "A-1-", which matches "A-1-3" but not
        ' "A-10". Their Intend must also exceed the node's. Descendants always get STATE 20,
        ' whatever State is. Connection points are excluded, and an existing AUSDAT is kept.
        If HasChilds(ds, Node.HID) > 0 Then
            'Delete childnodes with childnodes
            sqlstring = "UPDATE @schema.PIDX SET STATE=20 , AUSDAT = ISNULL(AUSDAT,GETDATE()) WHERE Left(HID,Len(@hid))=@hid AND Intend>" & "@intend AND STATE <> @state"
            ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@hid", Node.HID.ToString() & "-"), ds.GetNewParameter("@intend", Node.Intend), ds.GetNewParameter("@state", PIDXEntryState.ConnectionPoint)})
        End If
        sqlstring = "UPDATE @schema.PIDX SET STATE=@state, CHDAT=GetDate(), CHUID=@chuid" & IIf(State = PIDXEntryState.Inactive, ", AUSDAT=GETDATE()", "") & " WHERE UID=@uid"
        Dim Param As New List(Of DbParameter)
        Param.Add(ds.GetNewParameter("@state", State))
        Param.Add(ds.GetNewParameter("@chuid", currentUserId))
        Param.Add(ds.GetNewParameter("@uid", Node.GUID))
        ds.ExcecuteNonQuery(PrepareSql(sqlstring), Param.ToArray())
    End Function
    ''' <summary>
    ''' Unlike UpdateElementState, one statement covers the element and its descendants with no
    ''' Intend filter.
    ''' </summary>
    Public Shared Sub DeactivateElement(ds As ISH.XMLStructure.ISHDataSource, HID As String, NewHID As String, userId As Integer)

        Dim currentUserId As Integer = userId
        Dim sqlstring As String
        ' Matches the element itself and every HID that starts with its HID plus a hyphen.
        ' Connection points are skipped. AUSDAT is overwritten here for every matched
        ' row.
        sqlstring = "UPDATE @schema.PIDX SET STATE=20, CHDAT=GETDATE(), CHUID=@chuid, AUSDAT=GETDATE() WHERE (HID = @hid OR HID like @hid + '-%') AND STATE <> @state"
        Dim Param As New List(Of DbParameter)
        Param.Add(ds.GetNewParameter("@chuid", currentUserId))
        Param.Add(ds.GetNewParameter("@hid", HID))
        Param.Add(ds.GetNewParameter("@state", PIDXEntryState.ConnectionPoint))
        ds.ExcecuteNonQuery(PrepareSql(sqlstring), Param.ToArray())

        ' Links the replacement element to this one by writing the old HID into PREDECESSOR of the
        ' row with NewHID.
        If NewHID <> String.Empty Then
            sqlstring = "UPDATE @schema.PIDX SET PREDECESSOR = @hid WHERE HID = @newhid"
            Param = New List(Of DbParameter)
            Param.Add(ds.GetNewParameter("@hid", HID))
            Param.Add(ds.GetNewParameter("@newhid", NewHID))
            ds.ExcecuteNonQuery(PrepareSql(sqlstring), Param.ToArray())
        End If
    End Sub
    ''' <summary>
    ''' Copies each PIDX_ASSIGNS row of OldHID to NewHID, keeping xid, id2 and the dates. The old
    ''' rows stay, and each call inserts another set of copies.
    ''' </summary>
    Public Shared Sub CopyAssigns(ds As ISH.XMLStructure.ISHDataSource, OldHID As String, NewHID As String)
        Dim sqlstring As String = "INSERT INTO @schema.PIDX_ASSIGNS (xid,id1,id2,date_from,DATE_TO)" & vbCrLf
        sqlstring &= "select xid,@newhid,id2,date_from,DATE_TO from @schema.PIDX_ASSIGNS where id1=@hid"
        Dim Param As New List(Of DbParameter)
        Param = New List(Of DbParameter)
        Param.Add(ds.GetNewParameter("@hid", OldHID))
        Param.Add(ds.GetNewParameter("@newhid", NewHID))
        ds.ExcecuteNonQuery(PrepareSql(sqlstring), Param.ToArray())
    End Sub
    ''' <summary>
    ''' Sets STATE 30 on descendants (same prefix and Intend rule as UpdateElementState) and then on
    ''' the element. Connection points are excluded in both steps, and an AUSDAT already set is
    ''' kept.
    ''' </summary>
    Public Shared Function DeleteElement(ds As ISH.XMLStructure.ISHDataSource, GUID As String, userId As Integer) As Boolean 'reset state
        Dim Node As PIDXEntry, MainNode As DataRow
        Node = SelectElement(ds, GUID, "")

        MainNode = SelectFullElement(ds, Node)
        Dim ChildTableName As String = DataTypes.SelectTableNameFromTypeId(ds, Node.TypeId) 'Need because of UPDATE TABLE connection
        Dim sqlstring As String
        If HasChilds(ds, Node.HID) > 0 Then
            'Delete childnodes with childnodes
            sqlstring = "UPDATE @schema.PIDX SET STATE=30 , AUSDAT = ISNULL(AUSDAT,GETDATE()) WHERE Left(HID,Len(@hid))=@hid AND Intend>" & "@intend AND STATE <> @state"
            ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@hid", Node.HID.ToString() & "-"), ds.GetNewParameter("@intend", Node.Intend), ds.GetNewParameter("@state", PIDXEntryState.ConnectionPoint)})
        End If
        sqlstring = "UPDATE @schema.PIDX SET STATE=30 , AUSDAT = ISNULL(AUSDAT,GETDATE()) WHERE UID=@uid AND STATE <> @state"
        ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@uid", Node.GUID), ds.GetNewParameter("@state", PIDXEntryState.ConnectionPoint)})
    End Function
    ''' <summary>
    ''' Physically deletes the element, its PIDX descendants, its assignments and its type-table
    ''' rows. A GUID that resolves to no element returns True without any change.
    ''' </summary>
    Public Shared Function RemoveElement(ds As ISH.XMLStructure.ISHDataSource, GUID As String, appSpace As ApplicationSpace) As Boolean
        Dim Node As PIDXEntry
        Node = SelectElement(ds, GUID, "")
        Dim userId = appSpace.SecurityProvider.UID
        Dim sqlstring As String

        If Node Is Nothing Then
            Return True
        End If

        ' Descendant PIDX rows are deleted before the element's own PIDX row, which is deleted
        ' last.
        If HasChilds(ds, Node.HID) > 0 Then
            'Delete childnodes with childnodes
            sqlstring = "DELETE @schema.PIDX WHERE Left(HID,Len(@hid))=@hid AND Intend>@intend"
            ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@hid", Node.HID.ToString() & "-"), ds.GetNewParameter("@intend", Node.Intend)})
        End If
        'Delete all pidx_ assigns
        For Each at As AssignType In appSpace.AssignTypes.Values
            ' Goes through every assign type. Any failure aborts the removal with an exception,
            ' after the descendants are already gone.
            If Not DeleteAssignByHID(ds, at.Id, Node.HID.ToString(), appSpace) Then
                Throw New System.Exception("Fehler beim löschen einer oder mehrerer Zuweisungen!")
            End If
        Next

        ' Several object types can share one table. The set makes each table get its delete
        ' statements only once.
        Dim deletedTables As New HashSet(Of String)()
        For Each ot As ObjectType In appSpace.ObjectTypes.Values
            If ot.TableName <> String.Empty AndAlso Not deletedTables.Contains(ot.TableName) Then
                ' Errors from either delete on a table are swallowed, and the loop goes on with
                ' the next table.
                Try
                    sqlstring = "DELETE FROM @schema." & ot.TableName & " WHERE UID=@uid"
                    ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@uid", Node.GUID)})

                    sqlstring = "DELETE @schema." & ot.TableName & " WHERE HID like @hid"
                    ' LIKE with "HID-%" removes the descendants' rows from the type table.
                    ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@hid", Node.HID.ToString() & "-%")})
                Catch ex As Exception
                End Try
                deletedTables.Add(ot.TableName)
            End If
        Next
        sqlstring = "DELETE FROM @schema.PIDX WHERE UID=@uid"
        ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@uid", Node.GUID)})
        Return True
    End Function
    ''' <summary>
    ''' Sets STATE 10 on the element and, when it has children, on its non-connection-point
    ''' descendants. AUSDAT is not cleared.
    ''' </summary>
    Public Shared Function RestoreElement(ds As ISH.XMLStructure.ISHDataSource, GUID As String, userId As Integer) As Boolean
        Dim Node As PIDXEntry = SelectElement(ds, GUID, "")
        Dim ChildTableName As String = DataTypes.SelectTableNameFromTypeId(ds, Node.TypeId)

        ' Refuses the restore when HasParent returns 0; the message says the parent element is
        ' still inactive.
        If HasParent(ds, Node.HID) = 0 Then
            Throw New InvalidOperationException("Das übergeordnete Element ist noch inaktiv!")
        End If
        Dim sqlstring As String
        If HasChilds(ds, Node.HID) > 0 Then
            'Restore childnodes with childnodes
            sqlstring = "UPDATE @schema.PIDX SET STATE=10 WHERE Left(HID,Len(@hid))=@hid AND Intend>" & "@intend AND STATE <> @state"
            ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@hid", Node.HID.ToString() & "-"), ds.GetNewParameter("@intend", Node.Intend), ds.GetNewParameter("@state", PIDXEntryState.ConnectionPoint)})
        End If
        ' The element itself is restored without the connection-point filter used for descendants.
        sqlstring = "UPDATE @schema.PIDX SET STATE=10 WHERE UID=@uid"
        ds.ExcecuteNonQuery(PrepareSql(sqlstring), New DbParameter() {ds.GetNewParameter("@uid", Node.GUID)})
    End Function
    ''' <summary>
    ''' Sets only this element's PIDX state back to 10 and resets its fields in OT_INTERNE_ELPRUEF.
    ''' It does not check the parent or touch descendants.
    ''' </summary>
    Public Shared Function RestoreIGPElement(ds As ISH.XMLStructure.ISHDataSource, GUID As String, userId As Integer) As Boolean

        Dim Node As PIDXEntry = SelectElement(ds, GUID, "")
        Dim ChildTableName As String = DataTypes.SelectTableNameFromTypeId(ds, Node.TypeId)
        'status zurücksetzen
        Dim sql As String = "UPDATE @schema.PIDX SET STATE=10 WHERE UID=@uid" & vbCrLf
        ' Both statements are sent as one batch, separated by a line break, and share the @uid
        ' parameter.
        sql &= "UPDATE @schema.OT_INTERNE_ELPRUEF SET GE_AUSDAT = NULL, GE_STATE = 120, GE_BETRIEB_NEIN = 0, GE_BETRIEB_JA = 0 WHERE UID=@uid"
        ds.ExcecuteNonQuery(PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@uid", Node.GUID)})
    End Function
#End Region

    ''' <summary>
    ''' Stores the sort type and sort expression of the element with this HID, writing NULL for
    ''' missing values.
    ''' </summary>
    Public Shared Sub UpdateEntrySortOrder(ds As ISH.XMLStructure.ISHDataSource, sortType As PIDXEntrySortTypeEnum?, expression As String, hid As HID)
        Dim sqlstring As String = "UPDATE @schema.PIDX set SORT_TYPE=@type,SORT_EXPRESSION=@expr WHERE HID=@hid"
        Dim Param As New List(Of DbParameter)
        Param.Add(ds.GetNewParameter("@type", If(sortType.HasValue, CObj(sortType.Value), DBNull.Value)))
        ' In VB, Nothing = String.Empty is True, so both a Nothing and an empty expression are
        ' stored as DBNull.
        Param.Add(ds.GetNewParameter("@expr", If(expression = String.Empty, DBNull.Value, CObj(expression))))
        Param.Add(ds.GetNewParameter("@hid", hid.ToString()))
        ds.RunQuery(PrepareSql(sqlstring), Param.ToArray())
    End Sub

    Public Shared Function InsertElement(ds As ISH.XMLStructure.ISHDataSource, NewHID As String, typeUid As Guid, name As String, typeTableName As String, userId As Integer) As HashSet(Of String)
        ' Leaves description, comment and serial number as Nothing and sets amount to 1.
        Return InsertElement(ds, NewHID, typeUid, name, Nothing, Nothing, Nothing, 1, typeTableName, userId)
    End Function

    Public Shared Function InsertElement(ds As ISH.XMLStructure.ISHDataSource, NewHID As String, typeUid As Guid, name As String, description As String, comment As String, serialNr As String, amount As Integer, typeTableName As String, userId As Integer) As HashSet(Of String)
        ' Not a template and no second serial number.
        Return InsertElement(ds, NewHID, typeUid, name, description, comment, serialNr, amount, False, typeTableName, userId, Nothing)
    End Function

    Public Shared Function InsertElement(ds As ISH.XMLStructure.ISHDataSource, NewHID As String, typeUid As Guid, name As String, description As String, comment As String, serialNr As String, amount As Integer, typeTableName As String, userId As Integer, serialNr2 As String) As HashSet(Of String)
        ' Not a template, but keeps the given second serial number.
        Return InsertElement(ds, NewHID, typeUid, name, description, comment, serialNr, amount, False, typeTableName, userId, serialNr2)
    End Function

    Public Shared Function InsertElement(ds As ISH.XMLStructure.ISHDataSource, NewHID As String, typeUid As Guid, name As String, description As String, comment As String, serialNr As String, amount As Integer, isTemplate As Boolean, typeTableName As String, userId As Integer) As HashSet(Of String)
        ' Passes Guid.Empty as NewUID and no second serial number.
        Return InsertElement(ds, NewHID, typeUid, name, description, comment, serialNr, amount, isTemplate, Guid.Empty, typeTableName, userId, Nothing)
    End Function

    Public Shared Function InsertElement(ds As ISH.XMLStructure.ISHDataSource, NewHID As String, typeUid As Guid, name As String, description As String, comment As String, serialNr As String, amount As Integer, isTemplate As Boolean, typeTableName As String, userId As Integer, serialNr2 As String) As HashSet(Of String)
        ' Passes Guid.Empty as NewUID and keeps serialNr2.
        Return InsertElement(ds, NewHID, typeUid, name, description, comment, serialNr, amount, isTemplate, Guid.Empty, typeTableName, userId, serialNr2)
    End Function

    Public Shared Function InsertElement(ds As ISH.XMLStructure.ISHDataSource, NewHID As String, typeUid As Guid, name As String, description As String, comment As String, serialNr As String, amount As Integer, isTemplate As Boolean, NewUID As Guid, typeTableName As String, userId As Integer) As HashSet(Of String)
        ' Keeps the given NewUID and passes no second serial number to the full overload.
        Return InsertElement(ds, NewHID, typeUid, name, description, comment, serialNr, amount, isTemplate, NewUID, typeTableName, userId, Nothing)
    End Function
End Class

' Static data-access helpers for object types. They cover type rows in TYPES, their edit layouts
' in TYPE_EDITS, field definitions, per-assign-type limits and a category lookup per element. SQL
' text carries an @schema placeholder and goes through PrepareSql before it runs on the given
' ISHDataSource. Three shared dictionaries hold state across calls: table names per type, the
' field cache and the category maps per app space. Once CacheCreate_ObjectTypeFields has run,
' SelectObjectTypeFields answers only from that cache until CacheClear_ObjectTypeFields resets it.
' The save and delete methods change the database first and then keep the ApplicationSpace's
' in-memory ObjectTypes and Groups collections in step.
Imports System.Data.Common
Imports ISH
Imports ISH.XMLStructure

''' <summary>
''' Every member is Shared, so callers use the class without creating an instance.
''' </summary>
Public Class DataTypes
  Inherits Data

  ''' <summary>
  ''' Stays Nothing until CacheCreate_ObjectTypeFields builds it. While it is set, it is the only
  ''' source SelectObjectTypeFields uses, and a type missing from it yields Nothing with no database
  ''' fallback.
  ''' </summary>
  Private Shared m_ObjectTypeFieldsCache As Dictionary(Of Guid, DataRow())
  ''' <summary>
  ''' Outer key is an app space id, or Guid.Empty for the result of the standard procedure. Several
  ''' app spaces can point to that same inner dictionary instance. Inner keys have the form
  ''' "HID__TYPE_UID" and map to a category.
  ''' </summary>
  Private Shared m_CategoriesPerElement As Dictionary(Of Guid, Dictionary(Of String, String))


    ''' <summary>
    ''' Filled lazily and never cleared, so a later change to a type's TABLENAME stays unseen for a
    ''' type already cached.
    ''' </summary>
    Private Shared m_ObjectTableNames As New Dictionary(Of Guid, String)
    ''' <summary>
    ''' Queries TYPES once per type id and caches the answer, even an empty one. Appending "" turns
    ''' a NULL or missing TABLENAME into an empty string.
    ''' </summary>
    Public Shared Function SelectTableNameFromTypeId(ds As ISHDataSource, typeUid As Guid) As String
        If Not m_ObjectTableNames.ContainsKey(typeUid) Then
            Dim tablename = ds.GetValue(PrepareSql("SELECT TABLENAME FROM @schema.TYPES WHERE TYPE_UID=@typeuid"), ds.GetNewParameter("@typeuid", typeUid)) & ""
            m_ObjectTableNames.Add(typeUid, tablename)
        End If
        Return m_ObjectTableNames(typeUid)
    End Function

  ''' <summary>
  ''' Returns every type row with the id of its specific edit, meaning the TYPE_EDITS row whose
  ''' TYPE_UID points back to the type. A type appears once for each such edit row. With a non-empty
  ''' appSpaceId, it keeps only types that have an XID=4 SEC_ASSIGN row for that app space or no
  ''' XID=4 row at all.
  ''' </summary>
  Public Shared Function SelectObjectTypes(ds As ISHDataSource, appSpaceId As Guid) As DataTable
    Dim sql As String = "SELECT t.*,edits.edit_uid as SPEZ_EDIT_UID FROM @schema.TYPES as t" & vbNewLine
    sql += "LEFT JOIN @schema.TYPE_EDITS as edits on t.type_uid = edits.type_uid" & vbNewLine
    If appSpaceId <> Guid.Empty Then
      ' lower() is applied because ID1 holds the type id as text and Guid.ToString writes
      ' lowercase hex.
      sql += "LEFT JOIN (SELECT * FROM @schema.SEC_ASSIGN WHERE XID=4) AS SEC ON lower(T.TYPE_UID) = SEC.ID1" & vbNewLine
      sql += "WHERE (SEC.ID2='" & appSpaceId.ToString & "' OR SEC.ID2 IS NULL)"
    End If

    Return ds.RunQuery(PrepareSql(sql))
  End Function
  ''' <summary>
  ''' Same join as SelectObjectTypes but for one id. It builds the ObjectType from the first row and
  ''' returns Nothing when no row matches.
  ''' </summary>
  Public Shared Function SelectObjectType(ds As ISHDataSource, infrastructureContainer As InfrastructureContainer, typeUid As Guid) As ObjectType
    Dim sql As String = "SELECT t.*,edits.edit_uid as SPEZ_EDIT_UID FROM @schema.TYPES as t" & vbNewLine
    sql += "LEFT JOIN @schema.TYPE_EDITS as edits on t.type_uid = edits.type_uid" & vbNewLine
    sql += "WHERE t.TYPE_UID='" & typeUid.ToString & "'"
    Dim dt As DataTable = ds.RunQuery(PrepareSql(sql))

    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      Return ObjectType.FromRow(ds, infrastructureContainer, dt.Rows(0))
    Else
      Return Nothing
    End If
  End Function
  ''' <summary>
  ''' Indexes Rows(0) directly, so an unknown id throws instead of returning Nothing. SaveObjectType
  ''' uses this to reload a row it has just updated.
  ''' </summary>
  Public Shared Function SelectObjectTypeRow(ds As ISHDataSource, typeUid As Guid) As DataRow
    Return ds.RunQuery(PrepareSql("Select * from @schema.TYPES WHERE TYPE_UID='" & typeUid.ToString & "'")).Rows(0)
  End Function
  Public Shared Function SelectObjectTypesDt(ds As ISHDataSource, typeUid As List(Of Guid)) As DataTable
    Return ds.RunQuery(PrepareSql(String.Format("Select * from @schema.TYPES WHERE TYPE_UID in (select PNR from dbo.spSplitString('{0}',';'))", String.Join(";", typeUid))))
  End Function
  ''' <summary>
  ''' Without a cache, it reads the type's table fields by table name and falls back to TYPE_FIELDS
  ''' by type id when that read finds nothing. Both orderings put sort fields (IS_SORT not 0, mapped
  ''' to 'A') before the others ('X'), then sort by SORTORDER. For example, a field with IS_SORT=1
  ''' and SORTORDER=5 comes before one with IS_SORT=0 and SORTORDER=1.
  ''' </summary>
  Public Shared Function SelectObjectTypeFields(ds As ISHDataSource, typeUid As Guid, tableName As String) As DataRow()
    If m_ObjectTypeFieldsCache IsNot Nothing Then
      If m_ObjectTypeFieldsCache.ContainsKey(typeUid) Then
        Return m_ObjectTypeFieldsCache(typeUid)
      Else
        Return Nothing
      End If
    End If

    Dim result As DataTable = Nothing
    ' In VB, Nothing compares equal to String.Empty, so a Nothing table name also skips straight
    ' to the TYPE_FIELDS query.
    If tableName <> String.Empty Then
      result = ds.RunQuery(PrepareSql("Select * from @schema.TYPE_TABLE_FIELDS WHERE TABLE_NAME=@tablename ORDER BY CASE WHEN IS_SORT=0 THEN 'X' ELSE 'A' END, SORTORDER"), ds.GetNewParameter("@tablename", tableName))
    End If
    If result IsNot Nothing AndAlso result.Rows.Count > 0 Then
      Return result.Select()
    Else
      result = ds.RunQuery(PrepareSql("Select * from @schema.TYPE_FIELDS WHERE TYPE_UID='" & typeUid.ToString & "' ORDER BY CASE WHEN IS_SORT=0 THEN 'X' ELSE 'A' END, SORTORDER"))
      Return result.Select()
    End If
  End Function
  ''' <summary>
  ''' Rebuilds the whole field cache. The property decides the mode. In table mode, the types come
  ''' from SelectObjectTypes filtered by appSpaceGuid. A type with rows in TYPE_TABLE_FIELDS_ASSIGN
  ''' gets exactly those fields. Any other type gets all fields of its table plus the OT_NULL
  ''' fields, re-sorted.
  ''' </summary>
  Public Shared Sub CacheCreate_ObjectTypeFields(ds As ISHDataSource, appSpaceGuid As Guid)

    If ISH.PropertyService.Get(Of Boolean)("RKVView.TORRANOR.UseTypeTableFields", True) Then

      ' Ermitteln aller Typ-Tabellen-Felder, die per Default für Anlage und Sortierung aktiv geschaltet sind
      Dim typeTableFields As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.TYPE_TABLE_FIELDS ORDER BY TABLE_NAME,CASE WHEN IS_SORT=0 THEN 'X' ELSE 'A' END, SORTORDER"))
      ' Ermitteln aller Typ-Tabellen-Feld-Zuweisungen
      Dim typeTableFieldsAssign As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.TYPE_TABLE_FIELDS_ASSIGN"))
      ' Adding the column here means every cached row carries IS_REQUIRED. Rows loaded before the
      ' column existed hold DBNull in it unless an assignment sets a value later.
      If Not typeTableFields.Columns.Contains("IS_REQUIRED") Then
        typeTableFields.Columns.Add("IS_REQUIRED", GetType(Boolean))
      End If

      Dim typeDt As DataTable = SelectObjectTypes(ds, appSpaceGuid)

      ' Dictionary von {Tabellenname: {TypeTableFieldsRows der Tabelle }}
      Dim tableToFieldsDict As New Dictionary(Of String, List(Of DataRow))
      ' Dictionary von {TypeTableField_ID: TypeTableFieldRow}
      Dim tableFieldsDict As New Dictionary(Of String, DataRow)
      ' Dictionary von {TypeUid: {List(Von TypeTableFieldId)}}
      Dim typesDict As New Dictionary(Of Guid, List(Of Guid))
      ' Dictionary von {TypeUID: {Dictionary von {TypeTableFieldId: IsRequired}}
      Dim typeTableFieldRequiredDict As New Dictionary(Of Guid, Dictionary(Of Guid, Boolean))

      ' Builds two indexes in one pass: the rows grouped per table and each row by its ID as a
      ' string. A duplicate ID makes Dictionary.Add throw and stops the build.
      For Each row In typeTableFields.Rows

        Dim tablename As String = row("TABLE_NAME").ToString
        If Not tableToFieldsDict.ContainsKey(tablename) Then
          tableToFieldsDict.Add(tablename, New List(Of DataRow))
        End If
        tableToFieldsDict(tablename).Add(row)

        tableFieldsDict.Add(row("ID").ToString, row)

      Next

      ' Guarantees an OT_NULL entry, so the merge below and types without a table name can always
      ' look it up.
      If Not tableToFieldsDict.ContainsKey("OT_NULL") Then
        tableToFieldsDict.Add("OT_NULL", New List(Of DataRow))
      End If

      For Each rowAssign As DataRow In typeTableFieldsAssign.Rows

        ' A direct conversion of TYPE_UID to Guid, so a NULL TYPE_UID in an assignment row throws.
        Dim typeUId As Guid = rowAssign("TYPE_UID")
        ' Both dictionaries get their entry together, so the required-flag lookup later always
        ' finds a dictionary for any type present in typesDict.
        If Not typesDict.ContainsKey(typeUId) Then
          typeTableFieldRequiredDict.Add(typeUId, New Dictionary(Of Guid, Boolean))
          typesDict.Add(typeUId, New List(Of Guid))
        End If
        typesDict(typeUId).Add(rowAssign("TYPE_TABLE_FIELD_ID"))

        ' The IS_REQUIRED column on the assignment table is optional. Without it, the copied field
        ' rows keep whatever IS_REQUIRED they had. A field assigned twice to the same type makes
        ' the Add throw.
        If typeTableFieldsAssign.Columns.Contains("IS_REQUIRED") Then
          typeTableFieldRequiredDict(typeUId).Add(rowAssign("TYPE_TABLE_FIELD_ID"), If(IsDBNull(rowAssign("IS_REQUIRED")), False, rowAssign("IS_REQUIRED")))
        End If

      Next

      ' Each named table receives the OT_NULL fields and is sorted again: IS_SORT not 0 ranks 1,
      ' IS_SORT 0 ranks 2, then SORTORDER decides. For example, table A holds a (IS_SORT 0, order
      ' 1) and OT_NULL holds n (IS_SORT 1, order 3), which gives n, a. The OT_NULL list itself is
      ' skipped, so it stays unmerged.
      For Each tableName As String In tableToFieldsDict.Keys
        If tableName <> "OT_NULL" Then
          ' Fügen Sie alle Felder ohne Zuweisungen den spezifischen Tabellen hinzu
          tableToFieldsDict(tableName).AddRange(tableToFieldsDict("OT_NULL"))
          ' Sortieren Sie die Felder nach Sortorder
          Dim sortedTypeTableFields As DataRow() = tableToFieldsDict(tableName).Select(Function(row) row).OrderBy(Function(row) If(row.Item("IS_SORT") = 0, 2, 1)).ThenBy(Function(row) row.Item("SORTORDER")).ToArray

          ' Clears the list and refills it in place, so the dictionary keeps the same list object,
          ' now in sorted order.
          tableToFieldsDict(tableName).Clear()
          tableToFieldsDict(tableName).AddRange(sortedTypeTableFields)

        End If
      Next

      ' The dictionary is assigned before the per-type loop. An exception thrown inside the loop
      ' therefore leaves the cache set with only the types processed so far.
      m_ObjectTypeFieldsCache = New Dictionary(Of Guid, DataRow())

      For Each row As DataRow In typeDt.Rows
        Dim typeUid As Guid = row("TYPE_UID")
        Dim tableName As String = row("TABLENAME").ToString
        ' Types with an empty TABLENAME fall into the OT_NULL group, both for matching assigned
        ' fields and for the default field list.
        If tableName = String.Empty Then tableName = "OT_NULL"


        ' Explicitly assigned fields are copied into new rows that are never added to
        ' typeTableFields. This lets IS_REQUIRED differ per type without changing the shared
        ' source row. An assignment whose field ID is missing from TYPE_TABLE_FIELDS makes the
        ' dictionary lookup throw.
        If typesDict.ContainsKey(typeUid) Then

          Dim fields As New List(Of DataRow)
          For Each typeTableFieldId As Guid In typesDict(typeUid)

            Dim newRow As DataRow = typeTableFields.NewRow
            newRow.ItemArray = tableFieldsDict(typeTableFieldId.ToString).ItemArray

            ' The table name is compared case-insensitively. Each assigned field must belong to
            ' the type's own table or to OT_NULL; any other table aborts the whole cache build
            ' with an exception.
            If newRow("TABLE_NAME").ToString.ToLower = tableName.ToLower OrElse newRow("TABLE_NAME").ToString.ToLower = "ot_null" Then

              If typeTableFieldRequiredDict(typeUid).ContainsKey(typeTableFieldId) Then
                newRow("IS_REQUIRED") = typeTableFieldRequiredDict(typeUid).Item(typeTableFieldId)
              End If

              fields.Add(newRow)
            Else
              Throw New Exception(String.Format("Ungültige Typenfeldzuweisung. Die Zuweisungen müssen bereinigt werden.{0} Tabellennamen stimmen nicht überein.{1} TYPE_UID: {2}{3} TYPE_TABLE_FIELD_ID: {4}", vbNewLine, vbNewLine, typeUid.ToString, vbNewLine, typeTableFieldId.ToString))
            End If
          Next

          ' When the same type id appears in several type rows, the first field array wins
          ' silently here.
          If Not m_ObjectTypeFieldsCache.ContainsKey(typeUid) Then
            m_ObjectTypeFieldsCache.Add(typeUid, fields.ToArray)
          End If
        ElseIf tableToFieldsDict.ContainsKey(tableName) Then

          If Not m_ObjectTypeFieldsCache.ContainsKey(typeUid) Then
            m_ObjectTypeFieldsCache.Add(typeUid, tableToFieldsDict(tableName).ToArray)
          Else
            LogHandler.LogError(GetType(DataTypes), "Doppelte Type UID: " & typeUid.ToString)
          End If
        End If

      Next

    Else
      ' Legacy mode reads TYPE_FIELDS for all types, with no app-space filter. LINQ grouping keeps
      ' the SQL order inside each group. Each group key is converted to Guid when it is added, and
      ' types with no fields get no entry.
      Dim rows As DataRow() = ds.RunQuery(PrepareSql("Select * from @schema.TYPE_FIELDS ORDER BY TYPE_UID,CASE WHEN IS_SORT=0 THEN 'X' ELSE 'A' END, SORTORDER")).Select
      Dim Test = From row In rows Group row By TypeUid = row("type_uid") Into Group Select TypeUid, Group

      m_ObjectTypeFieldsCache = New Dictionary(Of Guid, DataRow())
      For Each typeData In Test
        m_ObjectTypeFieldsCache.Add(typeData.TypeUid, typeData.Group.ToArray)
      Next
    End If


  End Sub
  ''' <summary>
  ''' Setting the field back to Nothing makes SelectObjectTypeFields query the database again until
  ''' the next CacheCreate_ObjectTypeFields.
  ''' </summary>
  Public Shared Sub CacheClear_ObjectTypeFields()
    If m_ObjectTypeFieldsCache IsNot Nothing Then
      m_ObjectTypeFieldsCache.Clear()
    End If
    m_ObjectTypeFieldsCache = Nothing
  End Sub
  ''' <summary>
  ''' Each Nothing argument matches only NULL columns. TYPE_UID NULL is swapped for a fresh random
  ''' Guid on both sides, and USER_ID and GROUP_ID NULL are swapped for -1. For example, (Nothing,
  ''' 5, Nothing) returns edits with no type, user 5 and no group. A stored USER_ID or GROUP_ID of
  ''' -1 matches Nothing as well. It returns Nothing, not an empty list, when no row matches.
  ''' </summary>
  Public Shared Function SelectEdits(ds As ISHDataSource, typeUid As Guid?, UserId As Integer?, GroupId As Integer?) As List(Of TypeEdit)
    Dim tmpG As Guid = Guid.NewGuid
    Dim sql As String = "SELECT * FROM @schema.TYPE_EDITS WHERE IsNull(TYPE_UID,'" & tmpG.ToString & "')=@typeuid AND IsNull(USER_ID,-1)=@userid AND IsNull(GROUP_ID,-1)=@groupid ORDER BY NAME"
    Dim paras As New List(Of DbParameter)
    paras.Add(ds.GetNewParameter("@typeuid", If(typeUid.HasValue, typeUid.Value, tmpG)))
    paras.Add(ds.GetNewParameter("@userid", If(UserId.HasValue, UserId.Value, -1)))
    paras.Add(ds.GetNewParameter("@groupid", If(GroupId.HasValue, GroupId.Value, -1)))

    Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), paras.ToArray)
    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      Dim result As New List(Of TypeEdit)
      For Each row As DataRow In dt.Rows
        result.Add(TypeEdit.FromRow(row))
      Next
      Return result
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Returns edits that are unbound or bound to this type, minus any edit that some type uses as
  ''' its default EDIT_UID. The IsNull with a random Guid keeps NULL out of the NOT IN list, because
  ''' in SQL a NULL in that list makes the condition match no row.
  ''' </summary>
  Public Shared Function SelectSpezEdits(ds As ISHDataSource, typeUid As Guid) As List(Of TypeEdit)
    Dim sql As String = "select * from @schema.type_edits where (TYPE_UID IS NULL or TYPE_UID='" & typeUid.ToString & "') and EDIT_UID not in (select distinct IsNull(edit_uid,'" & Guid.NewGuid.ToString & "') from @schema.TYPES) ORDER BY NAME"
    Dim dt As DataTable = ds.RunQuery(PrepareSql(sql))
    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      Dim result As New List(Of TypeEdit)
      For Each row As DataRow In dt.Rows
        result.Add(TypeEdit.FromRow(row))
      Next
      Return result
    Else
      Return Nothing
    End If
  End Function

  Public Shared Function SelectAllEdits(ds As ISHDataSource) As DataTable
    Dim sql As String = "SELECT * FROM @schema.TYPE_EDITS ORDER BY NAME"
    Return ds.RunQuery(PrepareSql(sql))
  End Function

  ''' <summary>
  ''' Each GROUPID value is converted to Guid as it is added, so a NULL value throws.
  ''' </summary>
  Public Shared Function SelectGroupAssigns(ds As ISHDataSource, typeUid As Guid) As List(Of Guid)
    Dim sql As String = "SELECT GROUPID FROM @schema.TYPE_GROUPS_ASSIGN WHERE TYPE_UID='" & typeUid.ToString & "'"
    Dim dt As DataTable = ds.RunQuery(PrepareSql(sql))
    Dim result As New List(Of Guid)
    For Each row As DataRow In dt.Rows
      result.Add(row("GROUPID"))
    Next
    Return result
  End Function

  ''' <summary>
  ''' Without typeUid, it inserts a row with a new Guid, links the type to the app space in
  ''' SEC_ASSIGN, loads the type and adds it to appSpace.ObjectTypes. With typeUid, it updates the
  ''' row, and the type must already be in appSpace.ObjectTypes so it can be refreshed there. Either
  ''' way, the specific edit is rebound afterwards, and the in-memory instance is returned.
  ''' </summary>
  Public Shared Function SaveObjectType(ds As ISHDataSource, appSpace As ApplicationSpace, typeUid As Guid?, Name As String, Description As String, TableName As String, NewHid As String, NameExpression As String, MaxAssigns As Integer?, EditId As Guid?, AllowSubElements As Boolean, SpezEditId As Guid) As ObjectType
    Dim sql As String = ""
    ' Nine slots, indices 0 to 8, one per parameter. Both statements use the same array.
    Dim paras(8) As DbParameter
    Dim newHasBeenSet As Boolean
    If Not typeUid.HasValue Then
      newHasBeenSet = True
      typeUid = Guid.NewGuid
    End If

    ' typeUid always has a value at this point, because a missing one was filled with a new Guid
    ' just above.
    paras(0) = ds.GetNewParameter("@id", If(typeUid.HasValue, typeUid.Value, DBNull.Value))
    paras(1) = ds.GetNewParameter("@name", Name)
    ' Empty strings, and Nothing (which VB treats as equal to ""), are stored as NULL. Name is
    ' passed as it is.
    paras(2) = ds.GetNewParameter("@desc", IIf(Description <> String.Empty, Description, DBNull.Value))
    paras(3) = ds.GetNewParameter("@tablename", IIf(TableName <> String.Empty, TableName, DBNull.Value))
    paras(4) = ds.GetNewParameter("@newhid", IIf(NewHid <> String.Empty, NewHid, DBNull.Value))
    paras(5) = ds.GetNewParameter("@nameexpr", IIf(NameExpression <> String.Empty, NameExpression, DBNull.Value))
    paras(6) = ds.GetNewParameter("@maxassigns", If(MaxAssigns.HasValue, MaxAssigns.Value, DBNull.Value))
    paras(7) = ds.GetNewParameter("@editid", If(EditId.HasValue, EditId.Value, DBNull.Value))
    paras(8) = ds.GetNewParameter("@subel", AllowSubElements)

    If Not newHasBeenSet Then
      sql = "UPDATE @schema.TYPES SET Name=@name,DESCRIPTION=@desc,TABLENAME=@tablename,NEWHID=@newhid,NAME_EXPR=@nameexpr,MAX_ASSIGN=@maxassigns,EDIT_UID=@editid,ALLOWSUBELEMENTS=@subel WHERE TYPE_UID=@id"
      ds.ExcecuteNonQuery(PrepareSql(sql), paras)
      ' Re-reads the updated row so the cached ObjectType reflects values the database may have
      ' changed or defaulted.
      appSpace.ObjectTypes(typeUid.Value).UpdateFromRow(ds, appSpace.InfrastructureContainer, SelectObjectTypeRow(ds, typeUid.Value))
      Dim ot As ObjectType = appSpace.ObjectTypes(typeUid.Value)
      ' A failure in the after-change hook is only logged, so the saved row and the in-memory
      ' update remain in place.
      Try
        ExecuteAfterObjectTypeChange(ds, "U", typeUid.Value, appSpace.Id, appSpace.SecurityProvider.UID)
      Catch ex As Exception
        LogHandler.LogError(GetType(DataTypes), ex.Message, ex)
      End Try
    Else
      sql = "INSERT INTO @schema.TYPES (TYPE_UID,Name,Description,TABLENAME,NEWHID,NAME_EXPR,MAX_ASSIGN,EDIT_UID,ALLOWSUBELEMENTS) VALUES (@id,@name,@desc,@tablename,@newhid,@nameexpr,@maxassigns,@editid,@subel)"
      ds.ExcecuteNonQuery(PrepareSql(sql), paras)

      ' Stores the link with both ids as lowercase strings, which is the form SelectObjectTypes
      ' compares through lower().
      DataSec.InsertSecAssign(ds, SecAssignEnum.Type_Appspace, typeUid.ToString, appSpace.Id.ToString)
      Dim ot As ObjectType = SelectObjectType(ds, appSpace.InfrastructureContainer, typeUid.Value)
      appSpace.ObjectTypes.Add(typeUid.Value, ot)
      Try
        ExecuteAfterObjectTypeChange(ds, "I", typeUid.Value, appSpace.Id, appSpace.SecurityProvider.UID)
      Catch ex As Exception
        LogHandler.LogError(GetType(DataTypes), ex.Message, ex)
      End Try
    End If

    ' Setzt die SpezEdit auf den gespeicherten Wert
    sql = "UPDATE @schema.TYPE_EDITS SET TYPE_UID=NULL WHERE TYPE_UID='" & typeUid.ToString & "'" & vbNewLine
    sql += "UPDATE @schema.TYPE_EDITS SET TYPE_UID='" & typeUid.ToString & "' WHERE EDIT_UID='" & SpezEditId.ToString & "'"
    ' One batch runs both statements in order: it first unbinds whatever edit pointed to this
    ' type, then binds SpezEditId. If SpezEditId matches no edit, for example Guid.Empty, the type
    ' ends up with no specific edit.
    ds.ExcecuteNonQuery(PrepareSql(sql))

    Return appSpace.ObjectTypes(typeUid.Value)
  End Function
  ''' <summary>
  ''' Calls [ISH_TORRANOR].[spAfterObjectTypeChange] only if a procedure with that name exists.
  ''' ChangeType is "I", "U" or "D" as passed by the save and delete methods. The text skips
  ''' PrepareSql, so the schema name is fixed here, while the existence check looks at the name in
  ''' sys.procedures without a schema.
  ''' </summary>
  Private Shared Sub ExecuteAfterObjectTypeChange(ds As ISHDataSource, ChangeType As String, Type_UID As Guid, Appspace_UID As Guid, UserId As Integer)
    Dim sql As String = "if exists (select * from sys.procedures where name='spAfterObjectTypeChange')" & vbNewLine
    sql += "begin" & vbNewLine
    sql += vbTab & "EXEC" & vbTab & "[ISH_TORRANOR].[spAfterObjectTypeChange]" & vbNewLine
    sql += vbTab & vbTab & vbTab & "@ChangeType," & vbNewLine
    sql += vbTab & vbTab & vbTab & "@Type_UID," & vbNewLine
    sql += vbTab & vbTab & vbTab & "@Appspace_UID," & vbNewLine
    sql += vbTab & vbTab & vbTab & "@UserId" & vbNewLine
    sql += "end" & vbNewLine

    ds.ExcecuteNonQuery(sql, _
                        ds.GetNewParameter("@ChangeType", ChangeType), _
                        ds.GetNewParameter("@Type_UID", Type_UID.ToString), _
                        ds.GetNewParameter("@Appspace_UID", Appspace_UID.ToString), _
                        ds.GetNewParameter("@UserId", UserId) _
                        )

  End Sub
  ''' <summary>
  ''' Counts PIDX rows that reference the type. The late-bound comparison with 0 treats any positive
  ''' count as in use.
  ''' </summary>
  Public Shared Function IsTypeUsed(ds As ISHDataSource, Id As Guid) As Boolean
    Dim sql As String = "SELECT Count(TYPE_UID) FROM @schema.PIDX WHERE TYPE_UID='" & Id.ToString & "'"
    If ds.GetValue(PrepareSql(sql)) > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Refuses to delete a type that PIDX still references. Otherwise it unbinds the type's specific
  ''' edits, deletes the TYPES row, runs the hook (failures only logged), removes the app-space link
  ''' and then drops the type from its group and from appSpace.ObjectTypes. The type must be present
  ''' in appSpace.ObjectTypes.
  ''' </summary>
  Public Shared Sub DeleteType(ds As ISHDataSource, appSpace As ApplicationSpace, typeUid As Guid, DeleteAssigns As Boolean)
    If IsTypeUsed(ds, typeUid) Then
      Throw New InvalidOperationException("Der Typ kann nicht glöscht werden, da er noch in Verwendung ist.")
    End If
    DeleteTypeEditAssign(ds, typeUid)
    ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.TYPES WHERE TYPE_UID='" & typeUid.ToString & "'"))

    Try
      ExecuteAfterObjectTypeChange(ds, "D", typeUid, appSpace.Id, appSpace.SecurityProvider.UID)
    Catch ex As Exception
      LogHandler.LogError(GetType(DataTypes), ex.Message, ex)
    End Try

    DataSec.DeleteSecAssign(ds, SecAssignEnum.Type_Appspace, typeUid.ToString, appSpace.Id.ToString)
    Dim ot As ObjectType = appSpace.ObjectTypes(typeUid)
    ' Only types with a GroupId are listed in a group's Types collection, so only those need
    ' removing there.
    If ot.GroupId.HasValue Then
      appSpace.Groups(ot.GroupId.Value).Types.Remove(typeUid)
    End If
    appSpace.ObjectTypes.Remove(typeUid)
  End Sub
  ''' <summary>
  ''' If an edit is bound to the type through TYPE_UID, its Content is overwritten. Otherwise the
  ''' type's default edit, named by EditId, is overwritten, and that changes the layout of every
  ''' type sharing that edit. If neither exists, nothing is written.
  ''' </summary>
  Public Shared Sub SaveEditXAMLForType(ds As ISHDataSource, appSpace As ApplicationSpace, typeUid As Guid, Content As String)
    Dim para1 As DbParameter = ds.GetNewParameter("@xaml", Content)
    Dim sql As String
    Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.TYPE_EDITS WHERE TYPE_UID='" & typeUid.ToString & "'"))
    If dt.Rows.Count > 0 Then
      'UPDATE
      sql = PrepareSql("UPDATE @schema.TYPE_EDITS SET Content=@xaml WHERE TYPE_UID='" & typeUid.ToString & "'")
      ds.ExcecuteNonQuery(sql, para1)
    Else
      'Default
      If appSpace.ObjectTypes(typeUid).EditId.HasValue Then
        dt = ds.RunQuery(PrepareSql("SELECT Content from @schema.TYPE_EDITS WHERE EDIT_UID='" & appSpace.ObjectTypes(typeUid).EditId.Value.ToString & "'"))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          sql = PrepareSql("UPDATE @schema.TYPE_EDITS SET Content=@xaml WHERE EDIT_UID='" & appSpace.ObjectTypes(typeUid).EditId.Value.ToString & "'")
          ds.ExcecuteNonQuery(sql, para1)
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Uses the same order as SaveEditXAMLForType: the bound specific edit first, then the default
  ''' edit from EditId, and String.Empty when neither has a row.
  ''' </summary>
  Public Shared Function GetEditXAMLForType(ds As ISHDataSource, appSpace As ApplicationSpace, typeUid As Guid) As String
    Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.TYPE_EDITS WHERE TYPE_UID='" & typeUid.ToString & "'"))
    If dt.Rows.Count > 0 Then
      Return dt.Rows(0)("Content")
    Else
      'Default
      If appSpace.ObjectTypes(typeUid).EditId.HasValue Then
        dt = ds.RunQuery(PrepareSql("SELECT Content from @schema.TYPE_EDITS WHERE EDIT_UID='" & appSpace.ObjectTypes(typeUid).EditId.Value.ToString & "'"))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          Return dt.Rows(0)("Content")
        End If
      End If
    End If
    Return String.Empty
  End Function
  ''' <summary>
  ''' Reads an edit directly by its id and returns String.Empty when no row exists.
  ''' </summary>
  Public Shared Function GetEditXAMLFromEditID(ds As ISHDataSource, EditID As Guid) As String
    Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT * FROM @schema.TYPE_EDITS WHERE EDIT_UID='" & EditID.ToString & "'"))
    If dt.Rows.Count > 0 Then
      Return dt.Rows(0)("Content")
    Else
      Return String.Empty
    End If
  End Function

  ''' <summary>
  ''' Skips the specific edit and reads only the content of the default edit named by EditId.
  ''' </summary>
  Public Shared Function GetDefaultEditXAMLForType(ds As ISHDataSource, appSpace As ApplicationSpace, typeUid As Guid) As String
    If appSpace.ObjectTypes(typeUid).EditId.HasValue Then
      Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT Content from @schema.TYPE_EDITS WHERE EDIT_UID='" & appSpace.ObjectTypes(typeUid).EditId.Value.ToString & "'"))
      If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
        Return dt.Rows(0)("Content")
      End If
    End If
    Return String.Empty
  End Function
  ''' <summary>
  ''' Same as the default lookup, but follows NewEditId instead of EditId.
  ''' </summary>
  Public Shared Function GetNewEditXAMLForType(ds As ISHDataSource, appSpace As ApplicationSpace, typeUid As Guid) As String
    If appSpace.ObjectTypes(typeUid).NewEditId.HasValue Then
      Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT Content from @schema.TYPE_EDITS WHERE EDIT_UID='" & appSpace.ObjectTypes(typeUid).NewEditId.Value.ToString & "'"))
      If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
        Return dt.Rows(0)("Content")
      End If
    End If
    Return String.Empty
  End Function

  ''' <summary>
  ''' Reads only the edit bound through TYPE_UID. With several bound rows, the first returned is
  ''' used.
  ''' </summary>
  Public Shared Function GetSpezEditXAMLForType(ds As ISHDataSource, typeUid As Guid) As String
    Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT Content FROM @schema.TYPE_EDITS WHERE TYPE_UID='" & typeUid.ToString & "'"))
    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      Return dt.Rows(0)("Content")
    Else
      Return String.Empty
    End If
  End Function

  ''' <summary>
  ''' Returns the name of the bound edit, or String.Empty when the type has none.
  ''' </summary>
  Public Shared Function GetSpezEditNameForType(ds As ISHDataSource, typeUid As Guid) As String
    Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT NAME FROM @schema.TYPE_EDITS WHERE TYPE_UID='" & typeUid.ToString & "'"))
    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      Return dt.Rows(0)("NAME")
    Else
      Return String.Empty
    End If
  End Function

  ''' <summary>
  ''' Guid.Empty signals that no edit is bound. That matches what SaveObjectType receives as
  ''' SpezEditId when nothing is chosen.
  ''' </summary>
  Public Shared Function GetSpezEditIdForType(ds As ISHDataSource, typeUid As Guid) As Guid
    Dim dt As DataTable = ds.RunQuery(PrepareSql("SELECT EDIT_UID FROM @schema.TYPE_EDITS WHERE TYPE_UID='" & typeUid.ToString & "'"))
    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      Return dt.Rows(0)("EDIT_UID")
    Else
      Return Guid.Empty
    End If
  End Function

  ''' <summary>
  ''' Only clears the TYPE_UID link, so the edit rows stay available for other types.
  ''' </summary>
  Public Shared Sub DeleteTypeEditAssign(ds As ISHDataSource, typeUid As Guid)
    Dim sql = "UPDATE @schema.TYPE_EDITS SET TYPE_UID=NULL WHERE TYPE_UID=@typeuid"
    ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@typeuid", typeUid))
  End Sub
  ''' <summary>
  ''' Returns one row per assign type visible to the app space (an XID=6 link to it, or no link)
  ''' with this type's limit, where a missing limit becomes 0. ID is NULL when no limit row exists
  ''' yet, which is what lets SaveObjectTypeMaxAssigns choose an insert.
  ''' </summary>
  Public Shared Function SelectMaxAssigns(ds As ISHDataSource, typeUid As Guid, appSpaceId As Guid) As DataTable
    Dim sql As String = "SELECT ASS.ID, AST.ID as ASSIGN_UID, ISNULL(ASS.MAX_ASSIGN,0) as MAX_ASSIGN, AST.DISPLAY_NAME FROM @schema.PIDX_ASSIGN_TYPES as AST" & vbNewLine
    sql += "LEFT JOIN @schema.PIDX_MAX_ASSIGN as ASS on ASS.ASSIGN_UID=AST.ID AND ASS.TYPE_UID='" & typeUid.ToString & "'" & vbNewLine
    sql += "LEFT JOIN (select convert(uniqueidentifier,id1) as asId, convert(uniqueidentifier,id2) as APPSPACE_UID from @schema.SEC_ASSIGN WHERE XID=6) AS SEC ON AST.ID=sec.asId" & vbNewLine
    sql += "WHERE (SEC.APPSPACE_UID='" & appSpaceId.ToString & "' OR SEC.APPSPACE_UID is NULL)"
    Return ds.RunQuery(PrepareSql(sql))
  End Function
  ''' <summary>
  ''' Maps a NULL ID to Nothing so the overload below inserts a new limit row instead of updating
  ''' one.
  ''' </summary>
  Public Shared Sub SaveObjectTypeMaxAssigns(ds As ISHDataSource, dr As DataRow, typeUid As Guid)
    SaveObjectTypeMaxAssigns(ds, typeUid, dr("ASSIGN_UID"), dr("MAX_ASSIGN"), If(IsDBNull(dr("ID")), Nothing, dr("ID")))
  End Sub
  Public Shared Sub SaveObjectTypeMaxAssigns(ds As ISHDataSource, typeUid As Guid, assignId As Guid, maxAssign As Integer, id As Integer?)
    Dim sql As String = ""
    If Not id.HasValue Then
      sql = "INSERT INTO @schema.PIDX_MAX_ASSIGN (TYPE_UID,ASSIGN_UID,MAX_ASSIGN) VALUES (@tid,@aid,@max)"
    Else
      sql = "UPDATE @schema.PIDX_MAX_ASSIGN SET MAX_ASSIGN=@max WHERE ID=@id"
    End If

    Dim paras As New List(Of DbParameter)
    paras.Add(ds.GetNewParameter("@tid", typeUid))
    paras.Add(ds.GetNewParameter("@aid", assignId))
    paras.Add(ds.GetNewParameter("@max", maxAssign))
    paras.Add(ds.GetNewParameter("@id", If(id.HasValue, id.Value, 0)))

    ds.ExcecuteNonQuery(PrepareSql(sql), paras.ToArray)
  End Sub
  ''' <summary>
  ''' Returns 0 both when no limit row exists and when MAX_ASSIGN is NULL.
  ''' </summary>
  Public Shared Function SelectMaxAssign(ds As ISHDataSource, typeUid As Guid, assignId As Guid) As Integer
    Dim sql As String = "SELECT MAX_ASSIGN FROM @schema.PIDX_MAX_ASSIGN WHERE Type_UID='" & typeUid.ToString & "' AND Assign_UID='" & assignId.ToString & "'"
    Dim result = ds.GetValue(PrepareSql(sql))
    If result Is Nothing OrElse IsDBNull(result) Then
      Return 0
    Else
      Return result
    End If
  End Function
  Public Shared Sub DeleteMaxAssign(ds As ISHDataSource, typeUid As Guid, assignType As Guid)
    ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.PIDX_MAX_ASSIGN WHERE TYPE_UID=@typeid AND ASSIGN_UID=@assignid"), ds.GetNewParameter("@typeid", typeUid), ds.GetNewParameter("@assignid", assignType))
  End Sub
  ''' <summary>
  ''' Writes GROUP_UID, adds the type to the target group's Types and sets GroupId. Only the target
  ''' group's collection is touched.
  ''' </summary>
  Public Shared Sub UpdateTypeGroup(ds As ISHDataSource, appSpace As ApplicationSpace, typeUid As Guid, groupUid As Guid)
    ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.TYPES SET GROUP_UID=@groupid WHERE TYPE_UID=@typeid"), ds.GetNewParameter("@typeid", typeUid), ds.GetNewParameter("@groupid", groupUid))
    Dim ot As ObjectType = appSpace.ObjectTypes(typeUid)
    appSpace.Groups(groupUid).Types.Add(typeUid, ot)
    ot.GroupId = groupUid
  End Sub

  ''' <summary>
  ''' Returns Nothing both before any category load and for an app space not loaded yet.
  ''' </summary>
  Private Shared Function GetCategoriesPerElementDict(appSpaceUid As Guid) As Dictionary(Of String, String)
    If m_CategoriesPerElement IsNot Nothing AndAlso m_CategoriesPerElement.ContainsKey(appSpaceUid) Then
      Return m_CategoriesPerElement(appSpaceUid)
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Creates the outer dictionary on first use. An existing entry is kept, so a second add for the
  ''' same app space has no effect.
  ''' </summary>
  Private Shared Sub AddCategoriesPerElementDict(appSpaceUid As Guid, dict As Dictionary(Of String, String))
    If m_CategoriesPerElement Is Nothing Then m_CategoriesPerElement = New Dictionary(Of Guid, Dictionary(Of String, String))

    If Not m_CategoriesPerElement.ContainsKey(appSpaceUid) Then
      m_CategoriesPerElement.Add(appSpaceUid, dict)
    End If
  End Sub

  ''' <summary>
  ''' This overload always forces a reload.
  ''' </summary>
  Public Shared Function GetCategoryPerElement(ds As ISHDataSource, appSpace As ApplicationSpace) As Dictionary(Of String, String)
    Return GetCategoryPerElement(ds, appSpace, True)
  End Function

  ''' <summary>
  ''' Prefers a procedure named after the app space, with "]" doubled so the bracketed name stays
  ''' valid, and falls back to the standard procedure. The standard result lives in one dictionary
  ''' under Guid.Empty that every app space without its own procedure references. Forcing a reload
  ''' for one of them therefore clears and refills the data for all of them. Returns Nothing when
  ''' neither procedure exists.
  ''' </summary>
  Public Shared Function GetCategoryPerElement(ds As ISHDataSource, appSpace As ApplicationSpace, force As Boolean) As Dictionary(Of String, String)
    Dim result As Dictionary(Of String, String) = GetCategoriesPerElementDict(appSpace.Id)
    If result Is Nothing OrElse force Then
      Dim checkAppSpace = ds.GetValue("select object_id(@procname)", ds.GetNewParameter("@procname", String.Format("[ISH_torranor].[spGetCategoryPerElement_{0}]", Replace(appSpace.Name, "]", "]]"))))
      Dim checkStandard = ds.GetValue("select object_id('[ISH_torranor].[spGetCategoryPerElement]')")
      If Not IsDBNull(checkAppSpace) OrElse Not IsDBNull(checkStandard) Then
        Dim dt As DataTable = Nothing

        If Not IsDBNull(checkAppSpace) Then
          dt = ds.ExcecuteProcedureQuery(String.Format("[ISH_torranor].[spGetCategoryPerElement_{0}]", Replace(appSpace.Name, "]", "]]")))

          If GetCategoriesPerElementDict(appSpace.Id) Is Nothing Then AddCategoriesPerElementDict(appSpace.Id, New Dictionary(Of String, String))
        Else
          dt = ds.ExcecuteProcedureQuery("[ISH_torranor].[spGetCategoryPerElement]")

          If GetCategoriesPerElementDict(Guid.Empty) Is Nothing Then
            Dim dict As New Dictionary(Of String, String)
            AddCategoriesPerElementDict(Guid.Empty, dict)
            AddCategoriesPerElementDict(appSpace.Id, dict)
          ElseIf GetCategoriesPerElementDict(appSpace.Id) Is Nothing Then
            AddCategoriesPerElementDict(appSpace.Id, GetCategoriesPerElementDict(Guid.Empty))
          End If
        End If


        ' A forced load empties the dictionary before filling it. Without force, only keys not yet
        ' present are added.
        If force Then
          result = GetCategoriesPerElementDict(appSpace.Id) : result.Clear()
        Else
          result = GetCategoriesPerElementDict(appSpace.Id)
        End If

        For Each row As DataRow In dt.Rows
          ' For example, HID "A1" with a given type id gives the key "A1__" followed by the type
          ' id as text. A repeated key keeps its first category.
          Dim key = row("HID") & "__" & row("TYPE_UID").ToString
          If Not result.ContainsKey(key) Then
            result.Add(key, row("CATEGORY").ToString)
          End If
        Next

        Return GetCategoriesPerElementDict(appSpace.Id)
      Else
        Return Nothing
      End If
    Else
      Return GetCategoriesPerElementDict(appSpace.Id)
    End If
  End Function
  ''' <summary>
  ''' Loads the categories through the forcing overload only when the app space has nothing cached
  ''' yet. It returns String.Empty for an unknown key or when no procedure exists, and in that case
  ''' each call checks for the procedures again.
  ''' </summary>
  Public Shared Function GetCategoryPerElement(ds As ISHDataSource, appSpace As ApplicationSpace, key As String) As String
    If GetCategoriesPerElementDict(appSpace.Id) Is Nothing Then
      GetCategoryPerElement(ds, appSpace)
    End If
    Dim result = GetCategoriesPerElementDict(appSpace.Id)
    If result IsNot Nothing AndAlso result.ContainsKey(key) Then
      Return result(key)
    Else
      Return String.Empty
    End If
  End Function

  ''' <summary>
  ''' Uses the fixed ish_torranor schema. It returns only fields with an explicit assignment to the
  ''' type, without the OT_NULL merge that the cache applies.
  ''' </summary>
  Public Shared Function SelectAssignedTypeTableFields(ds As ISHDataSource, typeUid As Guid) As DataTable
    Dim sql As String = "select f.* from ish_torranor.TYPE_TABLE_FIELDS as f" & vbNewLine
    sql += "inner join ish_torranor.TYPE_TABLE_FIELDS_ASSIGN As a On f.id = a.TYPE_TABLE_FIELD_ID" & vbNewLine
    sql += "where a.TYPE_UID = @typeuid" & vbNewLine
    Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@typeuid", typeUid))
  End Function

  ''' <summary>
  ''' Lists the fields defined for exactly one table name, without any OT_NULL fields.
  ''' </summary>
  Public Shared Function SelectTypeTableFields(ds As ISHDataSource, tableName As String) As DataTable
    Dim sql As String = "select f.* from ish_torranor.TYPE_TABLE_FIELDS as f" & vbNewLine
    sql += "where f.TABLE_NAME=@tablename" & vbNewLine
    Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@tablename", tableName))
  End Function

  ''' <summary>
  ''' Looks a field up by table name and field name and returns the first match, or Nothing when
  ''' there is none.
  ''' </summary>
  Public Shared Function SelectTypeTableField(ds As ISHDataSource, tableName As String, fieldName As String) As DataRow
    Dim sql As String = "select f.* from ish_torranor.TYPE_TABLE_FIELDS as f" & vbNewLine
    sql += "where f.TABLE_NAME=@tablename and f.NAME=@name" & vbNewLine
    Dim dt = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@tablename", tableName), ds.GetNewParameter("@name", fieldName))
    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
      Return dt.Rows(0)
    Else
      Return Nothing
    End If
  End Function
End Class

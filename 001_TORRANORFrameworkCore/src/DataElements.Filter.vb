' Searches element tables for text and answers hierarchy questions against the PIDX table.
' SelectElementsByFilterOld builds one UNION ALL query itself, with a block per type table, from
' the type field catalogue plus the default fields. SelectElementsByFilter first gathers every
' type table linked to the searched table and passes that list to the spSearchInTables procedure.
' It then keeps only rows the security provider allows, loads their attribute rows through
' SelectElementsByUID, and turns the raw column names into field display names. The remaining
' functions run single-value queries that treat an HID as a string path, matching descendants and
' parents by prefix.
Imports System.Data.Common
Imports ISH.XMLStructure

Partial Public Class DataElements
    Inherits Data


    ''' <summary>
    ''' Sucht in einer Type For Each Field nach einem Suchtext
    ''' </summary>
    Public Shared Function SelectElementsByFilterOld(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, typeUid As Guid, Field As ObjectTypeFieldDefinition, FilterText As String, CaseSensitive As Boolean, ByVal TableName As String, Optional RootHID As String = "", Optional SelectDeleted As Boolean = False) As HashSet(Of FoundElement)


        ' When the search is not case-sensitive only the filter text is lowercased, so the column
        ' values are compared as the database collation compares them.
        If CaseSensitive = False Then
            FilterText = FilterText.ToLower
        End If
        Dim ret As New HashSet(Of FoundElement)
        Dim FoundAttributeByUid As New Dictionary(Of String, FoundElement)
        Dim whereHID As String

        ' Only the PIDX table gets the security provider's SQL condition; for any other table the
        ' condition is the neutral "1=1", so the later "AND ( … )" stays valid.
        If TableName = "PIDX" Then
            whereHID = appSpace.SecurityProvider.IsHidAssignedSQL("PIDX")
        Else
            whereHID = "1=1"
        End If

        Dim tableIdent As String = QuoteIdentifier(TableName)

        ' Lists each distinct table, field and type combination for types that have rows under
        ' RootHID, optionally narrowed to one field and one type.
        Dim SqlABFelder = "SELECT DISTINCT TYPES.TABLENAME, TYPE_FIELDS.NAME, TYPES.TYPE_UID" & vbCrLf
        SqlABFelder &= " from (select type_uid from @schema." & tableIdent & " as PIDX" & vbCrLf
        SqlABFelder &= "WHERE PIDX.HID like '" & Replace(RootHID, "'", "''") & "%'" & vbCrLf
        SqlABFelder &= "group by TYPE_UID) as PIDX" & vbCrLf
        SqlABFelder &= "inner join ish_torranor.TYPES on PIDX.TYPE_UID = types.TYPE_UID" & vbCrLf
        SqlABFelder &= "inner join ish_torranor.TYPE_FIELDS on TYPES.TYPE_UID = TYPE_FIELDS.[TYPE_UID]" & vbCrLf
        SqlABFelder &= "WHERE (1=1)" & vbCrLf

        ' A field Id of -1000 leaves out the name condition here and, in the loop below, takes in
        ' every default field, so it searches all fields.
        If Field.Id <> -1000 Then
            SqlABFelder &= "AND TYPE_FIELDS.NAME = '" & Replace(Field.Name, "'", "''") & "'" & vbCrLf
        End If

        If typeUid <> ObjectType.AllTypesGUID Then
            SqlABFelder &= "AND TYPES.TYPE_UID = '" & typeUid.ToString() & "'" & vbCrLf
        End If
        SqlABFelder &= "order by types.TABLENAME, TYPE_FIELDS.NAME" & vbCrLf

        Dim allFormFields As DataTable = ds.RunQuery(PrepareSql(SqlABFelder))

        ' Type UIDs that actually occur under RootHID; they drive the step that adds default
        ' fields each type may lack in the field catalogue.
        Dim AllTypes As DataTable = ds.RunQuery(PrepareSql("SELECT TYPE_UID FROM @schema." & tableIdent & " WHERE HID like '" & Replace(RootHID, "'", "''") & "%' group by TYPE_UID"))

        'Ergebnistabelle um die virtuellen Felder ergänzen
        For Each dr As DataRow In AllTypes.Rows
            'auf anderen Type filtern
            If typeUid <> ObjectType.AllTypesGUID Then
                If CType(dr("TYPE_UID"), Guid) <> typeUid Then Continue For
            End If
            ' Stays empty when the type is not in appSpace.ObjectTypes; such rows fall into the
            ' empty-table-name group, which is queried without a join.
            Dim TableName2 = ""
            If appSpace.ObjectTypes.ContainsKey(CType(dr("TYPE_UID"), Guid)) Then
                TableName2 = appSpace.ObjectTypes(CType(dr("TYPE_UID"), Guid)).TableName
            End If
            For Each vf In ObjectTypeFieldDefinition.DefaultFieldsByName.Values
                If Field.Id = -1000 OrElse vf.Id = Field.Id Then
                    ' Adds a default field only if that name/type pair is not already a row, so a
                    ' field is never searched twice for one type.
                    If allFormFields.Select("NAME = '" & vf.Name & "' AND TYPE_UID = '" & dr("TYPE_UID").ToString & "'").Length = 0 Then
                        'virtuelles Feld zur Ergebnistabelle hinzufügen
                        allFormFields.Rows.Add(TableName2, vf.Name, dr("TYPE_UID"))
                    End If
                End If
            Next
        Next

        ' Commits the added rows so the table holds only unchanged rows before the LINQ grouping
        ' below.
        allFormFields.AcceptChanges()

        'Abfrage für ein Feld
        Dim values = From dr As DataRow In allFormFields.Rows _
                        Select tTableName = dr("TABLENAME").ToString(), tColumnName = dr("NAME").ToString(), tTypeID = CType(dr("TYPE_UID"), Guid) _
                        Group By tTableName _
                        Into Group


        ' Declares @filtertext once at the top of the batch so every UNION ALL block can use it.
        ' Asterisks become % and quotes are doubled, and no % is added around the text, so "ab*"
        ' matches values starting with "ab" and "ab" matches only "ab".
        Dim sqlSearch As String = "declare @filtertext as nvarchar(300)" & vbCrLf & vbCrLf
        sqlSearch &= "set @filtertext = '" & FilterText.Replace("*", "%").Replace("'", "''") & "'" & vbCrLf & vbCrLf

        For Each Zeile In values

            Dim allTypeUids As New List(Of String)
            'liste mit allen Type_UIDs aufbauen um nach ihnen zu filtern (typ UND feld)
            For Each item In Zeile.Group
                ' Several fields share a type, so duplicates are skipped; the list becomes the
                ' TYPE_UID IN (...) filter of this table's block.
                If Not allTypeUids.Contains(item.tTypeID.ToString) Then
                    allTypeUids.Add(item.tTypeID.ToString())
                End If
            Next

            Dim sql As String = ""
            If Zeile.tTableName = String.Empty Then
                sql = "SELECT @schema." & tableIdent & ".UID,@schema." & tableIdent & ".STATE,@schema." & tableIdent & ".HID,@schema." & tableIdent & ".NAME, @FoundColumns FROM @schema." & tableIdent & vbCrLf
                ' Rows of the main table are kept only when their STATE is 10, unless
                ' SelectDeleted is set.
                sql &= " WHERE " & tableIdent & ".TYPE_UID in ('" & Join(allTypeUids.ToArray, "','") & "') AND ( " & whereHID & " ) AND (@Where)"
                If SelectDeleted = False Then
                    sql &= "AND @schema." & tableIdent & ".STATE=10" & vbCrLf
                End If
            Else
                sql = "SELECT @schema." & tableIdent & ".UID,@schema." & tableIdent & ".STATE,@schema." & tableIdent & ".HID,@schema." & tableIdent & ".NAME, @FoundColumns FROM @schema." & tableIdent & vbCrLf
                ' Joins the type's own table on UID so that its field columns can appear in the
                ' CASE and LIKE expressions.
                sql &= "inner Join @schema." & Zeile.tTableName & " ON @schema." & tableIdent & ".UID=@schema." + Zeile.tTableName & ".UID" & vbCrLf
                sql &= " WHERE " & tableIdent & ".TYPE_UID in ('" & Join(allTypeUids.ToArray, "','") & "') AND ( " & whereHID & " ) AND (@Where)"
                If SelectDeleted = False Then
                    sql &= "AND @schema." & tableIdent & ".STATE=10" & vbCrLf
                End If
            End If

            ' PrepareSql runs before @FoundColumns and @Where are replaced, so only the fixed text
            ' of the block passes through it.
            sql = PrepareSql(sql)

            ' Each field gives one CASE term that yields its name plus ";" when it matches. With
            ' fields HID and NAME, FoundColumns becomes e.g. "HID;" or "HID;NAME;".
            Dim tFoundColumns = "CASE WHEN @column like @filtertext THEN '@column' + ';' ELSE '' END + "
            Dim tEx = "@column like @filtertext OR "
            Dim CheckFormFields = ""
            Dim CheckFormFields2 As String = ""

            'SELECT UID,...,@FoundColumns FROM PIDX or SRCH 
            'WHERE ( HID/UID LIKE filter OR @column LiKE @filtertext OR .... ) AND TEXT_UID=12345

            Dim allFieldNames As New List(Of String)

            For Each aField In Zeile.Group
                'mehrfachfelder vermeiden
                If allFieldNames.Contains(aField.tColumnName) OrElse aField.tColumnName.ToLower = "namewe" Then
                    Continue For
                End If

                ' HID and UID are prefixed with the main table identifier because the joined type
                ' table also has a UID column, which would leave the reference ambiguous.
                If aField.tColumnName = "HID" Or aField.tColumnName = "UID" Then

                    CheckFormFields &= Replace(tFoundColumns, "@column", tableIdent & "." & aField.tColumnName)
                    CheckFormFields2 &= Replace(tEx, "@column", tableIdent & "." & aField.tColumnName)
                Else
                    CheckFormFields &= Replace(tFoundColumns, "@column", aField.tColumnName)
                    CheckFormFields2 &= Replace(tEx, "@column", aField.tColumnName)
                End If

                allFieldNames.Add(aField.tColumnName)
            Next


            ' Takes the table prefix out of the quoted label: "THEN '[PIDX].HID'" becomes "THEN
            ' 'HID'", so FoundColumns shows bare field names.
            CheckFormFields = CheckFormFields.Replace("'" & tableIdent & ".", "'")
            ' Removes the trailing " + " (three characters) after the last CASE term.
            CheckFormFields = CheckFormFields.Substring(0, CheckFormFields.Length - 3)
            ' Removes the trailing " OR " (four characters) after the last LIKE term.
            CheckFormFields2 = CheckFormFields2.Substring(0, CheckFormFields2.Length - 4)
            sql = sql.Replace("@FoundColumns", CheckFormFields & " AS FoundColumns").Replace("@Where", CheckFormFields2)

            sqlSearch &= sql & vbCrLf & "UNION ALL" & vbCrLf
        Next

        ' If there are no groups the batch holds only the declaration, so an empty set is returned
        ' without a query.
        If Not values.Any() Then Return ret
        ' Removes the final "UNION ALL" plus CRLF, 9 + 2 = 11 characters.
        sqlSearch = sqlSearch.Substring(0, sqlSearch.Length - 11)
        Dim tDT As DataTable = ds.RunQuery(sqlSearch)

        For Each tRow As DataRow In tDT.Rows
            Dim elem = FoundElement.NewElement(tRow("UID").ToString(), tRow("FoundColumns").ToString(), tRow("HID").ToString(), tRow("NAME").ToString())
            ' "HID;NAME;" becomes "HID, NAME": the trailing semicolon goes first, then the others
            ' become comma-space.
            elem.Field = elem.Field.TrimEnd(";".ToArray()).Replace(";", ", ")
            ' Deleted rows arrive only when SelectDeleted is set; their names get a marker prefix.
            If tRow("STATE") = PIDXEntryState.Deleted Then elem.Name = "(gelöscht) " & elem.Name
            ret.Add(elem)
        Next

        Return ret

    End Function

    'Sucht in einer Liste an zu durchsuchenden HIDs/Types/Fields nach einem bestimmten Text und gibt gefundene Elemente zurück
    Public Shared Function SelectElementsByFilter(ByVal ds As ISHDataSource, ByVal appSpace As ApplicationSpace, typeUid As Guid, Field As ObjectTypeFieldDefinition, FilterText As String, CaseSensitive As Boolean, ByVal TableName As String, Optional RootHID As String = "", Optional SelectDeleted As Boolean = False) As HashSet(Of FoundElement)

        ' Lowercased before the search pattern is built at the @SearchStr parameter.
        If CaseSensitive = False Then
            FilterText = FilterText.ToLower
        End If

        Dim ret As New HashSet(Of FoundElement)
        Dim FoundAttributeByUid As New Dictionary(Of String, FoundElement)
        Dim whereHID As String = ""

        ' The security condition is built only when no RootHID is given. It is wrapped as a UID
        ' subquery over PIDX aliased T, e.g. "UID in (select UID from ISH_TORRANOR.PIDX AS T WHERE
        ' …)".
        If IsNothing(RootHID) OrElse RootHID = String.Empty Then
            whereHID = appSpace.SecurityProvider.IsHidAssignedSQL("T")
            If Not whereHID = String.Empty Then whereHID = "UID in (select UID from ISH_TORRANOR.PIDX AS T WHERE " & whereHID & ")"
        End If

        '#####################################################
        '###   Tabellenliste erstellen   ###
        '###############################

        'Tabellenliste mit angegebener Tabelle starten
        Dim TableNames As New List(Of String)
        ' The searched table always comes first; type tables found below are added after it.
        TableNames.Add(TableName)

        'SQL um alle Tabellen zu bekommen, in denen Inhalte der durchsuchbaren Tabelle gespeichert sein können
        'Weist der RootHID eine Templates-HID zu? Dann werden nur Tabellen der jeweiligen Templates-Typen dazugenommen
        Dim sqlTableNames As String = "select distinct t.TABLENAME from ish_torranor."
        sqlTableNames &= QuoteIdentifier(TableName) & " as p" & vbCrLf
        sqlTableNames &= "inner join ish_torranor.TYPES as t on p.TYPE_UID = t.TYPE_UID" & vbCrLf
        sqlTableNames &= "where t.TABLENAME is not null" & vbCrLf

        '### DurchsuchbareTabelle hat einen RootPath?
        If Not RootHID = String.Empty Then
            ' Several root HIDs may be passed separated by carriage returns; each one becomes an
            ' OR'ed prefix LIKE.
            Dim rootHids = RootHID.Split(vbCr.ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries)

            sqlTableNames &= " and ("

            For Each rootHidSingle In rootHids
                sqlTableNames &= " p.HID like '" & rootHidSingle.Replace("'", "''") & "%' OR "
            Next

            ' Cuts the last three characters, "OR ", from the final term before the group is
            ' closed.
            sqlTableNames = sqlTableNames.Substring(0, sqlTableNames.Length - 3)
            sqlTableNames &= " )"

            'Hat der User die Sicht auf einen Template-Knoten-HID eingeschränkt?
        ElseIf Not whereHID = String.Empty Then
            ' Prefixed with "p." so the wrapped condition reads "p.UID in (…)" against the alias
            ' of the searched table.
            sqlTableNames &= " and (p." & whereHID & ")"
        End If

        'Tabellen abrufen, Dann TableNames() um weitere Tabellennamen erweitern
        Dim tAllTableCombinations As DataTable = ds.RunQuery(sqlTableNames)

        If tAllTableCombinations.Rows.Count > 0 Then
            For Each tRow As DataRow In tAllTableCombinations.Rows
                ' Table names are uppercased; the first entry keeps the caller's spelling.
                TableNames.Add(tRow("TABLENAME").ToString().ToUpper())
            Next
        End If

        ' The procedure receives the tables as one comma-separated string, e.g.
        ' "PIDX,TABLE_A,TABLE_B".
        Dim tableName2 As String = Join(TableNames.ToArray(), ",")


        '#######################################################
        '### Neue Tabellenliste für Suche übergeben     ###
        '####################################

        'Aufbauen der Parameterliste (pars) mit jeweils einem obligatorischen (name, wert)-Element
        Dim pars As New List(Of DbParameter)
        pars.Add(ds.GetNewParameter("@TableNames", tableName2))
        ' Unlike the older method the pattern is wrapped in %, so "ab*c" becomes "%ab%c%" and
        ' matches anywhere in a value.
        pars.Add(ds.GetNewParameter("@SearchStr", "%" + FilterText.Replace("*", "%") + "%"))

        pars.Add(ds.GetNewParameter("@GenerateSQLOnly", 0))
        ' An empty string when a RootHID was given, because whereHID is then never set.
        pars.Add(ds.GetNewParameter("@AdditionalWhereClause", whereHID))
        pars.Add(ds.GetNewParameter("@SelectColumns", "UID,HID"))

        'Stored Procedure ausführen mit parameterliste (pars)
        Dim ResultDs As DataSet = ds.ExcecuteProcedureQuerySet("spSearchInTables", pars.ToArray())

        '##################################################
        '### Suchergbnisse verarbeiten
        '###########################

        If Not (ResultDs Is Nothing) AndAlso ResultDs.Tables.Count > 0 Then
            'Liste um gefundene UIDs mit Tabellendaten zu betten (DataRows)
            Dim allFoundUids As New Dictionary(Of String, List(Of DataRow))

            'Stored Procedure führt bei jeder Tabelle eine UNION mit Spalten UID und HID aus. Diese werden hier zur Liste zusammengesetzt
            For Each dt As DataTable In ResultDs.Tables
                ' Each result row must carry UID, HID and FoundColumns, which are read here and
                ' below.
                For Each dr As DataRow In dt.Rows
                    ' UIDs are lowercased as keys so that the lookup from attribute rows, also
                    ' lowercased, matches whatever the case.
                    Dim FoundUID As String = dr("UID").ToString().ToLower()
                    Dim FoundHID As New HID(dr("HID").ToString())
                    'Auf berechtigte Tabellenzeilen filtern
                    If appSpace.SecurityProvider.IsHidAssigned(FoundHID) = True Or FoundHID.IsTemplate Then
                        If Not allFoundUids.ContainsKey(FoundUID) Then
                            allFoundUids.Add(FoundUID, New List(Of DataRow))
                        End If
                        'Tabellenzeile zur Vorbereitung auf weitere Bets
                        allFoundUids(FoundUID).Add(dr)
                    End If
                Next
            Next

            '######################################################
            '###   Übergeben, An welchen Stellen die Inhalte gefunden wurden ###
            '###########################################

            'Tabelle abrufen, An welchen Stellen Inhalt gefunden wurde. Anmerkung: Nur die Attributsdaten der betroffenen Objekte

            Dim FoundAttributeLocations As DataTable = SelectElementsByUID(ds, appSpace, TableName, allFoundUids.Keys.ToArray())

            ' The attribute query is run for the allowed UIDs only; a null or empty result makes
            ' the method return Nothing, not an empty set.
            If Not FoundAttributeLocations Is Nothing AndAlso Not FoundAttributeLocations?.Rows.Count <= 0 Then


                For Each tFoundAttribute As DataRow In FoundAttributeLocations.Rows

                    Dim foundIn As List(Of DataRow) = allFoundUids(tFoundAttribute("UID").ToString.ToLower)
                    Dim FoundColumns As String = ""
                    Dim typeId As Guid
                    For Each tFoundRow In foundIn
                        ' Match lists from every table row of this UID are appended as they are;
                        ' the list is split on commas only below.
                        FoundColumns &= tFoundRow("FoundColumns")
                    Next

                    '####################################
                    '###   Gefundenes Element an RetRows übergeben   ###
                    '##################################################

                    typeId = CType(tFoundAttribute("TYPE_UID"), Guid)
                    ' Without a known type that has fields, FoundColumns stays as the raw column
                    ' list.
                    If appSpace.ObjectTypes.ContainsKey(typeId) Then
                        Dim at = appSpace.ObjectTypes(typeId)
                        If at.HasFields Then
                            Dim foundCol = FoundColumns.Split(",".ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries).ToList
                            ' Runs backwards so RemoveAt never shifts entries not yet visited.
                            ' Names with no field definition are dropped and the rest become
                            ' display names; Distinct then merges names reported twice.
                            For xIndex = foundCol.Count - 1 To 0 Step -1
                                Dim fld = at.Field(foundCol(xIndex))
                                If fld Is Nothing Then
                                    foundCol.RemoveAt(xIndex)
                                Else
                                    foundCol(xIndex) = fld.DisplayName
                                End If
                            Next
                            FoundColumns = Join(foundCol.Distinct.ToArray(), ",")
                        End If
                    End If

                    ' When every reported column was unknown the element is left out.
                    If Not FoundColumns = String.Empty Then

                        Dim elem = FoundElement.NewElement(tFoundAttribute("UID").ToString(),
                                    FoundColumns.TrimEnd(",".ToArray()),
                                    tFoundAttribute("ORIG_HID"),
                                    tFoundAttribute("NAME").ToString(),
                                    tFoundAttribute("FULLNAME").ToString(),
                                    CType(tFoundAttribute("STATE"), PIDXEntryState),
                                    tFoundAttribute("HID"))

                        ' Deleted and inactive elements keep their place in the result and get a
                        ' marker prefix on their name.
                        If tFoundAttribute("STATE") = PIDXEntryState.Deleted Then elem.Name = "(gelöscht) " & elem.Name
                        If tFoundAttribute("STATE") = PIDXEntryState.Inactive Then elem.Name = "(inaktiv) " & elem.Name
                        ret.Add(elem)
                    End If

                Next

                '#######################################################
                '###   Ergebnisse zurückgeben für die angefrage Tabelle    ###
                '################################################

                Return ret

            Else
                ' Callers must handle Nothing here and below, as well as an empty set when no
                ' element survived.
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Brackets the name and doubles any closing bracket, e.g. "A]B" becomes "[A]]B]".
    ''' </summary>
    Private Shared Function QuoteIdentifier(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Returns the largest HID, compared as a string, among rows whose HID starts with ParentHID,
    ''' the parent row excluded; with no such row MAX yields NULL.
    ''' </summary>
    Public Shared Function SelectMaxElementHID(ByVal ds As ISHDataSource, ParentHID As String) As String

        Dim sql = "SELECT MAX(HID) FROM @schema.PIDX " &
                    "WHERE Substring(HID,1,Len(@hid))=@hid and HID<>@hid"
        Return ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@hid", ParentHID))

    End Function

    ''' <summary>
    ''' Calls the database function GetFullElementName with the HID, the delimiter and 0; NULL or
    ''' Nothing comes back as an empty string.
    ''' </summary>
    Public Shared Function SelectRecursiveNameFromElement(ds As ISHDataSource, HID As HID, nodeDelimiter As String) As String
        Dim sqlFunct = "Select @schema.GetFullElementName(@hid,@del,0)"

        Dim tname = ds.GetValue(PrepareSql(sqlFunct), ds.GetNewParameter("@hid", HID.ToString()), ds.GetNewParameter("@del", nodeDelimiter))

        If IsDBNull(tname) OrElse IsNothing(tname) Then
            Return ""
        Else
            Return tname
        End If

    End Function 'SelectRecursiveNameFromElement

    ''' <summary>
    ''' Returns a count, not a flag. The Static statement is prepared on the first call only and
    ''' reused by every later call.
    ''' </summary>
    Public Shared Function HasChilds(ByVal ds As ISHDataSource, ByVal HID As HID) As Integer


        Static sql As String = PrepareSql("SELECT COUNT(*) FROM @schema.PIDX WHERE LEFT(HID,LEN(@hid))=@hid AND HID<>@hid AND STATE <> @state")

        ' Adding "-" makes the prefix stop at a segment end: "1-2" counts "1-2-5" but not "1-20".
        ' Rows in the ConnectionPoint state are not counted.
        Return ds.GetValue(sql, ds.GetNewParameter("@hid", HID.ToString & "-"),
                            ds.GetNewParameter("@state", PIDXEntryState.ConnectionPoint))

    End Function

    ''' <summary>
    ''' Counts rows whose HID is the parent computed by GetHIDParent and whose state is None, so it
    ''' gives 0 when there is no such parent.
    ''' </summary>
    Public Shared Function HasParent(ByVal ds As ISHDataSource, ByVal HID As HID) As Integer

        Static sql As String = PrepareSql("SELECT COUNT(*) FROM @schema.PIDX WHERE HID=ISH_TORRANOR.GetHIDParent(@hid) AND HID <> @hid AND STATE = @state")

        Return ds.GetValue(sql, ds.GetNewParameter("@hid", HID.ToString),
                            ds.GetNewParameter("@state", PIDXEntryState.None))


    End Function


End Class

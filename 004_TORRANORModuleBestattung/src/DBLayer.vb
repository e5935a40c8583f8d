' Reads and writes the burial module's data: person records, their assignments to graves and grave
' places, tree quality values, drawing item rows, report data and undertaker price tables. Every
' method is Shared and takes the ISHDataSource to run against, so the caller owns the connection
' and any open transaction. A person's HID is PersonPrefix followed by the PNR. The assignment
' methods match that HID in PIDX_ASSIGNS.ID1, with the grave id in ID2. Statements containing
' @schema pass through Data.PrepareSql before running, while those naming ISH_TORRANOR directly
' run as written. SaveBestatter and SaveTodesfaelle each wrap their writes in one transaction.
Imports System.Data.Common
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports ISH.BLL
Imports ISH.PlugInLib
Imports ISH.ISH2DEngine.ISHGraphObjects

Public Class DBLayer

    ''' <summary>
    ''' Prefix that turns a PNR into a person HID, e.g. PNR "1234" becomes "BEST-1234".
    ''' SelectNewPersonRow strips exactly these five characters again, and SelectAllZuweisungen
    ''' filters on the same literal.
    ''' </summary>
    Public Const PersonPrefix = "BEST-"
    ''' <summary>
    ''' Type id used both to list person root elements and as TYPE_UID when SavePerson inserts a new
    ''' PIDX entry.
    ''' </summary>
    Public Shared PersonTypeID As Guid = New Guid("55db4d3d-4db5-490f-bb7f-d7c50f485260")
#Region "Person"
    Public Shared Function SelectPersons(ds As ISHDataSource) As DataTable
        Return DataElements.SelectRootElements(ds, PersonTypeID)
    End Function

    ''' <summary>
    ''' Returns the detail row for the given PNR, or a new uncommitted row view with only PNR filled
    ''' when no row exists, so the editor can bind either case the same way.
    ''' </summary>
    Public Shared Function SelectEditPerson(ds As ISHDataSource, PNR As String) As DataRowView
        Dim sql = "SELECT * FROM @schema.OT_BEST_PERSONS WHERE PNR=@pnr"
        Dim tbl = ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@pnr", PNR)})
        If tbl.Rows.Count > 0 Then
            Return tbl.DefaultView(0)
        Else
            ' AddNew leaves the row pending in the view rather than in the table's committed rows.
            Dim view = tbl.DefaultView.AddNew
            view.Row("PNR") = PNR
            Return view
        End If
    End Function

    ''' <summary>
    ''' Keeps PIDX in step with the person row and then hands the row to FMPerson. A missing ID
    ''' means the person has no index entry yet, so one is inserted with HID BEST-PNR, the person
    ''' type, STATE 10 and creator/changer set to the current user. Otherwise only NAME and the
    ''' change stamp are updated.
    ''' </summary>
    Public Shared Sub SavePerson(ds As ISHDataSource, PersonRow As DataRow)
        Dim sql = ""
        If IsDBNull(PersonRow.Item("ID")) Then
            sql = "INSERT INTO @schema.PIDX (UID, HID, HID_TYPEID, TYPE_UID, CHILDS, INTEND, CHUID, CHDAT, CRUID, CRDAT, NAME, STATE)" + vbNewLine
            sql += "VALUES (@uid, @hid, 1, @tid, 0, 0, @userid, GETDATE(), @userid, GETDATE(), @name, 10)"
        Else
            sql = "UPDATE @schema.PIDX SET NAME=@name, CHUID=@userid, CHDAT=GETDATE() WHERE UID=@uid"
        End If
        ' NAME has to be composed before the @name parameter reads it, e.g. FNAM "A" and VNAM "B"
        ' give "A B"; the same value is also written back to the row for the FMPerson saves below.
        PersonRow.Item("NAME") = PersonRow.Item("FNAM") & " " & PersonRow.Item("VNAM")
        Dim listParams As New List(Of DbParameter)
        listParams.Add(ds.GetNewParameter("@uid", PersonRow.Item("UID")))
        listParams.Add(ds.GetNewParameter("@hid", PersonPrefix & PersonRow.Item("PNR")))
        listParams.Add(ds.GetNewParameter("@tid", PersonTypeID))
        listParams.Add(ds.GetNewParameter("@userid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID))
        listParams.Add(ds.GetNewParameter("@name", PersonRow.Item("NAME")))
        ds.RunQuery(Data.PrepareSql(sql), listParams.ToArray())

        ' DVERNR is set to 1 before both FMPerson saves receive the row.
        PersonRow.Item("DVERNR") = 1
        Call FMPerson.SaveBestattungPerson(ds, PersonRow)
        Call FMPerson.SaveBestattungFMSPerson(ds, PersonRow)
    End Sub

    ''' <summary>
    ''' Deletion runs only when HID1 holds a value. The PIDX element is removed through DataElements
    ''' using the row's UID, then both FMPerson tables are cleared by PNR.
    ''' </summary>
    Public Shared Sub DeletePerson(ds As ISHDataSource, Person As DataRow, userId As Integer)

        If Not IsDBNull(Person.Item("HID1")) Then
            DataElements.DeleteElement(ds, Person.Item("UID").ToString(), userId)

            Dim listParams As New List(Of DbParameter)
            listParams.Add(ds.GetNewParameter("@uid", Person.Item("UID")))
            listParams.Add(ds.GetNewParameter("@hid", Person.Item("HID")))

            Call FMPerson.DeletePerson(ds, CType(Person.Item("PNR"), String))
            Call FMPerson.DeleteBestattungFMSPerson(ds, CType(Person.Item("PNR"), String))
        End If
    End Sub

    ''' <summary>
    ''' Builds an in-memory person row from an index entry. TOP 0 returns no data but gives the
    ''' joined column layout of OT_BEST_PERSONS plus PIDX, so the new row has every column the
    ''' editor expects.
    ''' </summary>
    Public Shared Function SelectNewPersonRow(ds As ISHDataSource, Person As PIDXEntry) As DataRowView
        Dim tblPerson = ds.RunQuery(Data.PrepareSql("SELECT TOP 0 * FROM @schema.OT_BEST_PERSONS AS OT INNER JOIN ISH_TORRANOR.PIDX as PIDX ON PIDX.UID=OT.UID"))
        Dim rowPerson = tblPerson.NewRow
        rowPerson.Item("UID") = Person.GUID
        rowPerson.Item("HID") = Person.HID.ToString
        rowPerson.Item("HID_TYPEID") = Person.HIDTypeId
        rowPerson.Item("TYPEID") = Person.TypeId
        rowPerson.Item("NAME") = Person.Name
        ' PNR is the HID without its five-character prefix, e.g. "BEST-1234" gives "1234"; an HID
        ' shorter than five characters would throw here.
        rowPerson.Item("PNR") = Person.HID.ToString().Substring(5, Person.HID.ToString().Length - 5)
        rowPerson.Item("GESCHL") = "o"
        tblPerson.Rows.Add(rowPerson)
        ' AcceptChanges marks the row Unchanged, so it looks like loaded data rather than a
        ' pending insert.
        tblPerson.AcceptChanges()
        Return tblPerson.DefaultView(0)
    End Function
#End Region

#Region "Zuweisungen"
    ''' <summary>
    ''' Lists a person's assignments whose STATE is not 30, enriched with grave data. Each CASE
    ''' takes the grave place columns when a QRR_GRABplatz row matched ID2 and the grave columns
    ''' otherwise; ZUWEISUNGART records which source was used. Without AssignType the rows are
    ''' ordered by XID; with it they are filtered to that XID and left unordered. A null person is
    ''' sent as an empty string.
    ''' </summary>
    Public Shared Function SelectZuweisungen(ds As ISHDataSource, Person As String, Optional AssignType As Guid? = Nothing) As DataTable
        Dim queryDate = FMCommon.ToX14DateNulled(Now)
        Dim sql As String = "SELECT asg.*,"
        sql += "Case when grabplatz.rkv_id Is null then grab.bereich else grabplatz.bereich end as bereich," & vbNewLine
        sql += "Case when grabplatz.rkv_id Is null then grab.kategorie else grabplatz.kategorie end as kategorie," & vbNewLine
        sql += "Case when grabplatz.rkv_id Is null then grab.nummer else grabplatz.nummer end as nummer," & vbNewLine
        sql += "Case when grabplatz.rkv_id Is null then grab.art else grabplatz.art end as art," & vbNewLine
        sql += "Case when grabplatz.rkv_id Is null then 'GRAB' else 'GRABPLATZ' end as ZUWEISUNGART" & vbNewLine
        sql += "FROM @schema.PIDX_ASSIGNS asg" & vbNewLine
        sql += "Left Join rkv.QRR_GRAB grab on asg.id2 = grab.rkv_id" & vbNewLine
        sql += "Left Join rkv.QRR_GRABplatz grabplatz on asg.id2 = grabplatz.rkv_id" & vbNewLine
        sql += "WHERE asg.ID1=@id1 AND (asg.STATE<>30 OR asg.STATE IS NULL) " & If(Not AssignType.HasValue, "ORDER BY asg.XID", "AND asg.XID='" & AssignType.ToString & "'")
        Return ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@id1", If(Person, ""))})
    End Function


    ''' <summary>
    ''' Same assignment filter as SelectZuweisungen but across all persons whose ID1 starts with the
    ''' person prefix, without grave data.
    ''' </summary>
    Public Shared Function SelectAllZuweisungen(ds As ISHDataSource, Optional AssignType As Guid? = Nothing) As DataTable
        Dim queryDate = FMCommon.ToX14DateNulled(Now)
        Dim sql As String = "SELECT * FROM @schema.PIDX_ASSIGNS WHERE ID1 like 'BEST-%' AND (STATE<>30 OR STATE IS NULL) " & If(Not AssignType.HasValue, "ORDER BY XID", "AND XID='" & AssignType.ToString & "'")
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function

    ''' <summary>
    ''' Despite its name, returns the number of matching assignments rather than a flag, so 0 means
    ''' none.
    ''' </summary>
    Public Shared Function HasZuweisungen(ds As ISHDataSource, Person As String, Optional AssignType As Guid? = Nothing) As Integer
        Return SelectZuweisungen(ds, Person, AssignType).Rows.Count
    End Function

    ''' <summary>
    ''' True when any assignment whose STATE is not 30 points to this grave in ID2, whatever the
    ''' person or type.
    ''' </summary>
    Public Shared Function HasGrabZuweisungen(ds As ISHDataSource, Grab As String) As Boolean
        Dim queryDate = FMCommon.ToX14DateNulled(Now)
        Dim sql As String = "SELECT * FROM @schema.PIDX_ASSIGNS WHERE ID2=@id2 AND (STATE<>30 OR STATE IS NULL)"
        Return ds.RunQuery(Data.PrepareSql(sql), New DbParameter() {ds.GetNewParameter("@id2", If(Grab, ""))}).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Counts assignments for the exact person, grave and type triple; the count is converted to
    ''' Boolean on return, so any nonzero count gives True.
    ''' </summary>
    Public Shared Function ExistsZuweisung(ds As ISHDataSource, Person As String, Grab As String, AssignType As Guid) As Boolean
        Dim queryDate = FMCommon.ToX14DateNulled(Now)
        Dim sql As String = "SELECT COUNT(*) FROM @schema.PIDX_ASSIGNS WHERE ID1=@id1 AND ID2=@id2 AND XID=@xid AND (STATE<>30 OR STATE IS NULL)"
        Dim listParams As New List(Of DbParameter)
        listParams.Add(ds.GetNewParameter("@xid", AssignType.ToString))
        listParams.Add(ds.GetNewParameter("@id1", Person))
        listParams.Add(ds.GetNewParameter("@id2", Grab))
        listParams.Add(ds.GetNewParameter("@now", queryDate))
        Return ds.GetValue(Data.PrepareSql(sql), listParams.ToArray())
    End Function

    ''' <summary>
    ''' Adds one assignment row; STATE is not set here, so it stays whatever the table's default is.
    ''' </summary>
    Public Shared Sub InsertZuweisung(ds As ISHDataSource, AssignType As Guid, Id1 As String, Id2 As String,
                                      Optional DateFrom As DateTime? = Nothing, Optional DateTo As DateTime? = Nothing)
        Dim sql As String = "INSERT INTO @schema.PIDX_ASSIGNS (XID,ID1,ID2,DATE_FROM,DATE_TO) VALUES (@xid,@id1,@id2,@datefrom,@dateto)"
        sql = Data.PrepareSql(sql)
        Dim listParams As New List(Of DbParameter)
        listParams.Add(ds.GetNewParameter("@xid", AssignType.ToString))
        listParams.Add(ds.GetNewParameter("@id1", Id1))
        listParams.Add(ds.GetNewParameter("@id2", Id2))
        ' An absent date becomes DBNull, otherwise it is stored in the X14 format produced by
        ' FMCommon.ToX14DateNulled.
        listParams.Add(ds.GetNewParameter("@datefrom", If(Not DateFrom.HasValue, DBNull.Value, FMCommon.ToX14DateNulled(DateFrom.Value))))
        listParams.Add(ds.GetNewParameter("@dateto", If(Not DateTo.HasValue, DBNull.Value, FMCommon.ToX14DateNulled(DateTo.Value))))
        ds.ExcecuteNonQuery(sql, listParams.ToArray())
    End Sub

    'EDIT BESTATTUNG
    Public Shared Function SelectAssignedGraves(ds As ISHDataSource) As String
        Dim tblGraves As DataTable
        Dim queryDate = FMCommon.ToX14DateNulled(Now)
        Dim sqlGraves = "SELECT DISTINCT ID2 FROM @schema.PIDX_ASSIGNS WHERE XID in ('00000000-0000-0000-0009-000000000040','00000000-0000-0000-0009-000000000050','00000000-0000-0000-0009-000000000060') AND (STATE<>30 OR STATE IS NULL)"
        tblGraves = ds.RunQuery(Data.PrepareSql(sqlGraves), New DbParameter() {ds.GetNewParameter("@now", queryDate)})
        Dim result = ""
        For Each rowGrave As DataRow In tblGraves.Rows
            result &= "'" & rowGrave.Item("ID2") & "',"
        Next
        result = result.TrimEnd(",")
        Return result
    End Function
    ''' <summary>
    ''' Returns one key per distinct assignment in the form lowercase XID, underscore, lowercase
    ''' grave id, underscore, flag. The flag is "1" when DATE_TO lies fewer than five year
    ''' boundaries from today, counting past dates too, and "0" when DATE_TO is empty or further
    ''' away. For example, a DATE_TO two years ahead gives a difference of 2 and flag "1".
    ''' </summary>
    Public Shared Function SelectAssignedGravesTable(ds As ISHDataSource) As DataTable
        Dim queryDate = FMCommon.ToX14DateNulled(Now)
        Dim sqlGraves = "SELECT DISTINCT lower(XID) + '_' + lower(ID2) + '_' + CASE 
										WHEN date_to IS NULL
											THEN '0'
										WHEN datediff(year, getdate(), dbo.FromX14Date(date_to)) < 5
											THEN '1'
										ELSE '0'
										END AS AssignKey
								FROM ISH_TORRANOR.PIDX_ASSIGNS
								WHERE XID IN ('00000000-0000-0000-0009-000000000040', '00000000-0000-0000-0009-000000000050', '00000000-0000-0000-0009-000000000060')
									AND (
										STATE <> 30
										OR STATE IS NULL
										)"
        Return ds.RunQuery(Data.PrepareSql(sqlGraves), New DbParameter() {ds.GetNewParameter("@now", queryDate)})
    End Function

    ''' <summary>
    ''' Loads the tree rows for the given RKV ids. Each id has its single quotes doubled before
    ''' being placed in the IN list, e.g. ids A and B give IN ('A','B').
    ''' </summary>
    Public Shared Function SelectBaumQualitaeten(ds As ISHDataSource, BaumIDs As String()) As DataTable
        Dim sqlBaeume As String = "SELECT * FROM @schema.OT_BEST_BAUM WHERE RKVID IN ('" & Join(BaumIDs.Select(Function(id) Replace(id, "'", "''")).ToArray(), "','") & "')"
        Return ds.RunQuery(Data.PrepareSql(sqlBaeume))
    End Function

    ''' <summary>
    ''' Sets one quality on every tree in the dictionary's keys. Existing rows are read before the
    ''' update so the loop below can tell which keys had no row; those are inserted afterwards with
    ''' the same quality. A null quality is stored as an empty string.
    ''' </summary>
    Public Shared Sub UpdateBaumQualitaeten(ds As ISHDataSource, Baeume As Dictionary(Of String, String), Qualitaet As String)
        Dim tblBaeume As DataTable
        tblBaeume = ds.RunQuery(Data.PrepareSql("SELECT * FROM @schema.OT_BEST_BAUM WHERE RKVID IN ('" & Join(Baeume.Keys.Select(Function(key) Replace(key, "'", "''")).ToArray(), "','") & "')"))
        Dim sqlUpdate = "UPDATE @schema.OT_BEST_BAUM SET QUALITAET=@qua WHERE RKVID IN ('" & Join(Baeume.Keys.Select(Function(key) Replace(key, "'", "''")).ToArray(), "','") & "')"
        ds.ExcecuteNonQuery(Data.PrepareSql(sqlUpdate), New DbParameter() {ds.GetNewParameter("@qua", If(Qualitaet, ""))})
        For Each baum As String In Baeume.Keys
            ' DataTable.Select takes a filter expression, so the key's quotes are doubled here as
            ' well to match RKVID literally.
            If tblBaeume.Select("RKVID='" & Replace(baum, "'", "''") & "'").Count = 0 Then
                ds.ExcecuteNonQuery(Data.PrepareSql("INSERT INTO @schema.OT_BEST_BAUM (RKVID,QUALITAET) VALUES (@rkv,@qua)"), New DbParameter() {ds.GetNewParameter("@rkv", baum), ds.GetNewParameter("@qua", If(Qualitaet, ""))})
            End If
        Next
    End Sub

    ''' <summary>
    ''' Upserts quality and species for each row of the given table. A row is inserted when the
    ''' lookup for its RKVID returns no value, and updated otherwise.
    ''' </summary>
    Public Shared Sub UpdateBaumQualitaeten(ds As ISHDataSource, BaumList As DataTable)
        For Each row In BaumList.Rows
            Dim sql = ""
            If ds.GetValue(Data.PrepareSql("SELECT RKVID FROM @schema.OT_BEST_BAUM WHERE RKVID=@rkv"), New DbParameter() {ds.GetNewParameter("@rkv", row("RKVID"))}) Is Nothing Then
                sql = "INSERT INTO @schema.OT_BEST_BAUM (RKVID,QUALITAET,Baumart) VALUES (@rkv,@qua,@art)"
            Else
                sql = "UPDATE @schema.OT_BEST_BAUM SET QUALITAET=@qua, Baumart=@art WHERE RKVID=@rkv"
            End If
            Dim listParams As New List(Of DbParameter)
            listParams.Add(ds.GetNewParameter("@rkv", row("RKVID")))
            listParams.Add(ds.GetNewParameter("@qua", row("QUALITAET")))
            listParams.Add(ds.GetNewParameter("@art", row("Baumart")))
            ds.ExcecuteNonQuery(Data.PrepareSql(sql), listParams.ToArray())
        Next
    End Sub

    'BASISMODUL
    Public Shared Sub GetAssigns(ds As ISHDataSource, AssignType As Guid, Person As DataRowView)
        Dim arttext = ""
        Select Case Right(AssignType.ToString, 2)
            Case "40"
                arttext = "Kunde"
            Case "50"
                arttext = "Interessent"
            Case "60"
                arttext = "Bestatteter"
            Case "80"
                arttext = "Verstorbener"
        End Select

        Dim assigns = SelectZuweisungen(ds, Person.Row.Item("HID"), AssignType)
        If assigns.Rows.Count > 0 Then
            Dim value = ""
            For Each row As DataRow In assigns.Rows
                value &= row.Item("ID2") & ";"
            Next
            value = value.TrimEnd(";")
            Person.Row.Item(arttext) = value
        Else
            Person.Row.Item(arttext) = ""
        End If
    End Sub

    ''' <summary>
    ''' Lists every person together with each of their assignments and the grave number. The asg.ID
    ''' condition drops persons without any assignment, so the left join effectively behaves as an
    ''' inner join here.
    ''' </summary>
    Public Shared Function SelectAllAssigns(ds As ISHDataSource) As DataTable
        Dim queryDate = FMCommon.ToX14DateNulled(Now)
        Dim sql As String = "SELECT pers.hid,asg.*,grab.nummer" & vbNewLine
        sql += "from ISH_TORRANOR.OT_BEST_PERSONS as pers" & vbNewLine
        sql += "left join ISH_TORRANOR.PIDX_ASSIGNS as asg on pers.hid = asg.id1 " & vbNewLine
        sql += "left join RKV.QRR_GRAB as grab on asg.id2 = grab.rkv_id" & vbNewLine
        sql += "WHERE asg.ID is not NULL and (asg.STATE<>30 OR asg.STATE IS NULL)"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Returns the grave's Art as text, or an empty string when no grave with that RKV id exists.
    ''' </summary>
    Public Shared Function SelectGrabArt(ds As ISHDataSource, RKV_ID As String) As String
        Dim grabArt = ds.GetValue("SELECT Art FROM RKV.QRR_GRAB WHERE RKV_ID = @rkvid", New DbParameter() {ds.GetNewParameter("@rkvid", If(RKV_ID, ""))})

        If grabArt IsNot Nothing Then
            Return grabArt.ToString
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Registers a drawing item in T_ITEMS_AREA with its trade, configuration, RKV id, handle and
    ''' layer; geometry and attribute columns stay null. Date and time are stored as text, e.g.
    ''' 14:05 on a given day gives UPDATE_TIME "1405" and UPDATE_DATE in yyyyMMdd form.
    ''' </summary>
    Public Shared Sub InsertIntoT_ITEMS_AREA(ds As ISHDataSource, Item As ISHGBase)
        Dim sql As String = "INSERT INTO T_ITEMS_AREA (GEWERK_ID,CONFIG_ID,RKV_ID,DWG_NAME,HANDLE,LAYERNAME,UPDATE_DATE,UPDATE_TIME,UPDATE_USER,END_DATE,AREA_X1,AREA_X2,AREA_Y1,AREA_Y2,ATTRIBUTES,AREA,FMS_EDIT,RKV_EDIT)" & vbNewLine
        sql += "VALUES (@gewid,@confid,@rkvid,@dwgname,@handle,@layer,@updt,@upti,@upus,@enddt,@arx1,@arx2,@ary1,@ary2,@attr,@area,@fmsedit,@rkvedit)"

        Dim listParams As New List(Of DbParameter)
        listParams.Add(ds.GetNewParameter("@gewid", Item.GewerkID))
        listParams.Add(ds.GetNewParameter("@confid", Item.ConfigId))
        listParams.Add(ds.GetNewParameter("@rkvid", Item.RKVId))
        listParams.Add(ds.GetNewParameter("@dwgname", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@handle", Item.AcadHandle))
        listParams.Add(ds.GetNewParameter("@layer", Item.LayerName))
        listParams.Add(ds.GetNewParameter("@updt", Now.ToString("yyyyMMdd")))
        listParams.Add(ds.GetNewParameter("@upti", Now.ToString("HHmm")))
        listParams.Add(ds.GetNewParameter("@upus", PlugInManager.Instance.SecurityProvider.CurrentUser.User))
        listParams.Add(ds.GetNewParameter("@enddt", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@arx1", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@arx2", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@ary1", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@ary2", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@attr", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@area", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@fmsedit", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@rkvedit", DBNull.Value))
        listParams.Add(ds.GetNewParameter("@meta", DBNull.Value))
        ds.ExcecuteNonQuery(sql, listParams.ToArray())
    End Sub

    ''' <summary>
    ''' Removes every T_ITEMS_AREA row carrying the item's RKV id; a null id is sent as an empty
    ''' string.
    ''' </summary>
    Public Shared Sub DeleteFromT_ITEMS_AREA(ds As ISHDataSource, Item As ISHGBase)
        Dim sql As String = "DELETE FROM T_ITEMS_AREA WHERE RKV_ID=@rkvid"
        ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@rkvid", If(Item.RKVId, ""))})
    End Sub

    ''' <summary>
    ''' Proposes the next grave number for a location and area. Among rows with a handle starting
    ''' "MAN" and RKV_ID starting with "LiegID-BerID", it takes the highest last three characters
    ''' plus one. For example, a highest RKV_ID of "1-2-003-017" gives 18, and no matching rows give
    ''' 1 through the outer Isnull.
    ''' </summary>
    Public Shared Function SelectNextGraveID(ds As ISHDataSource, LiegID As String, BerID As String) As Integer
        Dim sql = "select Isnull(MAX(right(isnull(RKV_ID,@prefix + '-003-000'),3))+1,1) from T_ITEMS_AREA WHERE HANDLE like 'MAN%' and RKV_ID like @prefix + '%'"
        Return ds.GetValue(sql, New DbParameter() {ds.GetNewParameter("@prefix", LiegID & "-" & BerID)})
    End Function

    ''' <summary>
    ''' True when no row with a handle starting "MAN" already uses this RKV id; other handles are
    ''' ignored.
    ''' </summary>
    Public Shared Function IsGraveIDFree(ds As ISHDataSource, RKVID As String) As Boolean
        Dim sql = "SELECT Count(*) FROM T_ITEMS_AREA WHERE HANDLE like 'MAN%' and RKV_ID = @rkvid"
        Return ds.GetValue(sql, New DbParameter() {ds.GetNewParameter("@rkvid", If(RKVID, ""))}) = 0
    End Function

#End Region

#Region "Report"
    ''' <summary>
    ''' Fetches the invoice report rows for one person HID from a reporting view.
    ''' </summary>
    Public Shared Function SelectReportDataRechnung(ds As ISHDataSource, HID As String) As DataTable
        Return ds.RunQuery("SELECT * FROM [ISH_TORRANOR].[QRR_BEST_RECHNUNG_Albezo] WHERE HID = @hid", New DbParameter() {ds.GetNewParameter("@hid", HID)})
    End Function

    ''' <summary>
    ''' IsKunde is a string compared against True and False, so VB converts "True" or "False" into
    ''' those branches. The customer branch starts from the customer HID and joins the deceased
    ''' person sharing its RKVID. It excludes customers whose RKVID contains "ine".
    ''' </summary>
    Public Shared Function SelectReportDataBrief(ds As ISHDataSource, HID As String, IsKunde As String) As DataTable
        Dim sql As String
        Select Case IsKunde
            Case True
                sql = "SELECT distinct ISNULL(bestattete.GESCHL, 'M') AS GESCHL," & vbNewLine &
"	ISNULL(kunden.GESCHL, 'M') AS GESCHLKunde," & vbNewLine &
"bestattete.GEBDAT as BEST_Geburtsdatum," & vbNewLine &
"	ISNULL(bestattete.BEST_ART, 1) AS BEST_ART," & vbNewLine &
"	kunden.FNAM + ' ' + kunden.VNAM AS Kunde," & vbNewLine &
"	kunden.PLZ," & vbNewLine &
"	kunden.ORT," & vbNewLine &
"	kunden.[STR]," & vbNewLine &
"	Bestattete.VNAM as BEST_VNAM," & vbNewLine &
"	Bestattete.FNAM as BEST_FNAM," & vbNewLine &
"	bestattete.Sterbedatum," & vbNewLine &
"	bestattete.RKVID" & vbNewLine &
",	grab.NUMMER" & vbNewLine &
"FROM ish_torranor.OT_BEST_PERSONS kunden" & vbNewLine &
"LEFT JOIN ish_torranor.ot_best_persons Bestattete ON kunden.rkvid = Bestattete.rkvid" & vbNewLine &
"	AND Bestattete.perstype = '00000000-0000-0000-0009-000000000060'" & vbNewLine &
"left join RKV.QRR_GRAB grab on grab.RKV_ID = bestattete.rkvid" & vbNewLine &
"WHERE kunden.perstype = '00000000-0000-0000-0009-000000000040'" & vbNewLine &
"	AND kunden.rkvid NOT LIKE '%ine%'" & vbNewLine &
"	AND kunden.HID = @HID" & vbNewLine
            ' The other branch starts from the deceased person's HID and reaches the customer
            ' through assignments pointing to the same grave id. It returns only the first match
            ' and defaults the burial type text to "Urne" when the lookup finds none.
            Case False
                sql = "select top 1
								ISNULL(bestattete.GESCHL,'M') as GESCHL
								,ISNULL(bestattete.BEST_ART, 1) as BEST_ART
								,ISNULL(best_art.VALUE,'Urne') as Bestattungsart
								,kunden.FNAM + ' ' + kunden.VNAM as Kunde
								,kunden.PLZ
								,kunden.ORT
								,kunden.[STR]
								,bestattete.VNAM as BEST_VNAM
								,bestattete.FNAM as BEST_FNAM
								,bestattete.Sterbedatum
								,bestattete.RKVID
								from ISH_TORRANOR.OT_BEST_PERSONS kunden 
								left join ish_torranor.pidx_assigns ass on ass.id1 = kunden.hid and perstype = '00000000-0000-0000-0009-000000000040'
								left join 
								(select verstorbene.*, ass2.id2, ass2.DATE_FROM, ass2.DATE_TO from ish_torranor.ot_best_persons verstorbene left join ISH_TORRANOR.PIDX_ASSIGNS ass2 on verstorbene.hid = ass2.id1 where PersType = '00000000-0000-0000-0009-000000000060') as bestattete
								on bestattete.id2 = ass.id2
								left join ISH_TORRANOR.LOOKUP_VALUES as best_art on bestattete.BEST_ART = best_art.LOOKUPID
								where bestattete.HID = @HID"
        End Select
        Return ds.RunQuery(sql, New DbParameter() {ds.GetNewParameter("@HID", HID)})
    End Function
#End Region

#Region "Rechnung"
    ''' <summary>
    ''' Returns all undertakers for the invoice editor.
    ''' </summary>
    Public Shared Function GetBestatter(ds As ISHDataSource) As DataTable
        Dim sql = "SELECT * FROM ISH_TORRANOR.OT_BEST_Bestatter"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Returns the yearly death counts ordered by year.
    ''' </summary>
    Public Shared Function GetTodesfaelle(ds As ISHDataSource) As DataTable
        Dim sql = "SELECT * FROM ISH_TORRANOR.OT_BEST_Todesfaelle order by Jahr"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Returns prices joined to the lookup row of their grave type, so each price carries the
    ''' type's display value.
    ''' </summary>
    Public Shared Function GetBestatterPreise(ds As ISHDataSource) As DataTable
        Dim sql = "SELECT * FROM ISH_TORRANOR.OT_BEST_Bestatter_Preise preis left JOIN [ISH_TORRANOR].[LOOKUP_VALUES] lid on lid.LOOKUPID = preis.grabart"
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Returns the lookup values of the BEST_ART list used as grave types.
    ''' </summary>
    Public Shared Function GetGrabArten(ds As ISHDataSource) As DataTable
        Dim sql = "SELECT * FROM [ISH_TORRANOR].[LOOKUP_VALUES] where name = 'BEST_ART'"
        Return ds.RunQuery(sql)
    End Function


    ''' <summary>
    ''' Saves each undertaker and replaces its full price list inside one transaction. Any exception
    ''' rolls back all undertakers saved so far and is rethrown to the caller.
    ''' </summary>
    Public Shared Sub SaveBestatter(ds As ISHDataSource, bestatters As List(Of EditBestatterViewModel.Bestatter))
        ds.BeginTransaction()
        Try
            For Each bestatter In bestatters
                Dim uptQuery = New InsertUpateManager(ds, "ISH_TORRANOR.OT_BEST_Bestatter")
                uptQuery.AddDataParameter("Ansprechpartner", bestatter.Name)
                uptQuery.AddDataParameter("PLZ", bestatter.PLZ)
                uptQuery.AddDataParameter("Ort", bestatter.Ort)
                uptQuery.AddDataParameter("Strasse", bestatter.Strasse)
                uptQuery.AddDataParameter("MWSTNr", bestatter.MWSTNr)
                uptQuery.AddDataParameter("Firmenname", bestatter.Firmenname)
                If bestatter.IsNew Then
                    uptQuery.PerformInsert()
                    ' The new identity is read right after the insert and stored on the object,
                    ' because the price rows below need it as their foreign key.
                    bestatter.ID = CInt(ds.GetValue("SELECT @@IDENTITY"))
                    bestatter.IsNew = False
                Else
                    uptQuery.AddWhereParameter("ID", bestatter.ID)
                    uptQuery.PerformUpdate()
                End If

                'PREISE
                ds.RunQuery("DELETE FROM ISH_TORRANOR.OT_BEST_Bestatter_Preise WHERE BESTATTER = @bestatter", New DbParameter() {ds.GetNewParameter("@bestatter", bestatter.ID)})

                For Each preis In bestatter.Preise
                    Dim uptQuery2 = New InsertUpateManager(ds, "ISH_TORRANOR.OT_BEST_Bestatter_Preise")
                    uptQuery2.AddDataParameter("Bestatter", bestatter.ID)
                    uptQuery2.AddDataParameter("grabart", preis.GrabArtID)
                    ' A price without a value is stored as 0.
                    uptQuery2.AddDataParameter("preis", preis.Preis.GetValueOrDefault())
                    uptQuery2.PerformInsert()
                Next
            Next
            ds.CommitTransaction()
        Catch ex As Exception
            ds.RollbackTransaction()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Saves the death counts in one transaction. Rows with DBNull ID are inserted and the others
    ''' updated by ID; a failure rolls back all rows and rethrows.
    ''' </summary>
    Public Shared Sub SaveTodesfaelle(ds As ISHDataSource, rows As DataTable)
        ds.BeginTransaction()
        Try
            For Each row In rows.Rows
                Dim uptQuery = New InsertUpateManager(ds, "ISH_TORRANOR.OT_BEST_Todesfaelle")
                uptQuery.AddDataParameter("Anzahl", row("Anzahl"))
                uptQuery.AddDataParameter("Jahr", row("Jahr"))
                If IsDBNull(row("ID")) Then
                    uptQuery.PerformInsert()
                Else
                    uptQuery.AddWhereParameter("ID", row("ID"))
                    uptQuery.PerformUpdate()
                End If
            Next
            ds.CommitTransaction()
        Catch ex As Exception
            ds.RollbackTransaction()
            Throw ex
        End Try
    End Sub
#End Region
End Class

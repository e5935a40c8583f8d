' Reads and writes the sign records, sign types, yearly type configurations, tenants, invoices and
' billing rows that the billing workflow works on, all through an ISHDataSource passed into every
' shared method. Each method builds its SQL text, passes it through Data.PrepareSql, and runs it
' with RunQuery, GetValue or ExcecuteNonQuery, so the class holds no state of its own. Billing
' links them in sequence: SelectVerrechungsSchilder finds unbilled signs for a year and type,
' InsertRechnung and InsertVerRechnung record an invoice and its billing rows, and
' DeleteVerrechung soft-deletes the invoices again. Once a sign has a billing row on a non-deleted
' invoice, it drops out of both SelectVerrechungsSchilder and SelectNichtVerrechnet for that year.
Imports ISH.XMLStructure
Imports System.Reflection
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Data
Imports TORRANOR.Framework.Core.Library
Imports System.Data.Common
Imports TORRANOR.Framework.Core.Model
Imports TORRANOR.Framework.Core.Extension
Imports TORRANOR.Framework.Core.Modules

Public Class DBLayerSchilder

#Region "Selects"

    Public Shared Function SelectAnmerkungen(ds As ISHDataSource) As List(Of String)
        ' DISTINCT gives one entry per comment value, and a NULL comment becomes an empty string
        ' through ToString.
        Dim rows = ds.RunQuery(Data.PrepareSql("SELECT distinct COMMENT FROM @schema.OT_HW_SCHILDER")).Rows.Cast(Of Object).Select(Function(dr) CType(dr, DataRow))
        Return rows.Select(Function(dr) dr("COMMENT").ToString).ToList
    End Function

    Public Shared Function SelectSchilderTypen(ds As ISHDataSource) As DataTable
        Return ds.RunQuery(Data.PrepareSql("SELECT * FROM @schema.OT_HW_SCHILDER_TYPEN order by Name"))
    End Function

    ''' <summary>
    ''' ShowInactive only decides whether the validity window is negated, so one call returns either
    ''' the currently valid signs or the invalid ones, never both; a missing LZ_VON or LZ_BIS counts
    ''' as an open end.
    ''' </summary>
    Public Shared Function SelectSchilder(ds As ISHDataSource, ByVal HID As String, ByVal ShowInactive As Boolean) As DataTable
        Dim sql As String = "SELECT s.*,st.NAME as ART FROM @schema.OT_HW_SCHILDER as s" & vbCrLf
        sql += "INNER JOIN @schema.OT_HW_SCHILDER_TYPEN as st on s.TYP = st.ID" & vbCrLf
        sql += "WHERE PFEILER = @hid and s.[STATE]=10 and"
        ' Example: a sign with no LZ_VON and an LZ_BIS before today fails the window, so it is
        ' returned only when ShowInactive is True.
        If ShowInactive = True Then sql += " not "
        sql += " ((s.LZ_VON <= GETDATE() or s.LZ_VON is NULL) and (s.LZ_BIS >= GETDATE() or s.LZ_BIS is NULL))"

        Return ds.RunQuery(Data.PrepareSql(sql), ds.GetNewParameter("@hid", HID))
    End Function
    ''' <summary>
    ''' Adds a computed Active column (1 inside the validity window, 0 outside) and filters by the
    ''' two flags: both True applies no window filter, one True keeps only that side, and both False
    ''' appends 1=2, which yields an empty table that still has all its columns.
    ''' </summary>
    Public Shared Function SelectSchilderActive(ds As ISHDataSource, ByVal HID As String, ByVal ShowInactive As Boolean, ByVal ShowActive As Boolean) As DataTable
        Dim sql As String = "SELECT s.*,st.NAME as ART, case when((s.LZ_VON <= GETDATE() or s.LZ_VON is NULL) and (s.LZ_BIS >= GETDATE() or s.LZ_BIS is NULL)) then 1 else 0 end as Active " & " FROM @schema.OT_HW_SCHILDER as s" & vbCrLf
        sql += "INNER JOIN @schema.OT_HW_SCHILDER_TYPEN as st on s.TYP = st.ID" & vbCrLf
        sql += "WHERE PFEILER = @hid and s.[STATE]=10" & vbCrLf
        If ShowInactive = True And ShowActive = False Then sql += "and not ((s.LZ_VON <= GETDATE() or s.LZ_VON is NULL) and (s.LZ_BIS >= GETDATE() or s.LZ_BIS is NULL))" & vbCrLf
        If ShowActive = True And ShowInactive = False Then sql += "and ((s.LZ_VON <= GETDATE() or s.LZ_VON is NULL) and (s.LZ_BIS >= GETDATE() or s.LZ_BIS is NULL))" & vbCrLf
        If ShowActive = False And ShowInactive = False Then sql += "and 1=2" & vbCrLf

        Return ds.RunQuery(Data.PrepareSql(sql), ds.GetNewParameter("@hid", HID))

    End Function
    ''' <summary>
    ''' Builds a report over PIDX rows of one fixed TYPE_UID, left joined to their hint posts,
    ''' signs, sign types and tenant lookup, ordered by HID.
    ''' </summary>
    Public Shared Function SelectSchilder(ds As ISHDataSource, ByVal DateFrom As DateTime?, ByVal DateTo As DateTime?) As DataTable

        Dim sql As String = "select pidx.HID,pidx.COMMENT as Grundeigentuemer, hp.Strasse, hp.HausNr, hp.Standort,hp.Art,st.NAME as Schild,bes.VALUE as Bestandnehmer,s.BESTANDNEHMER as BestandneherID,s.COMMENT as Anmerkung,s.LZ_VON,s.LZ_BIS,s.Exclude as 'nicht verrechnen' from ISH_TORRANOR.PIDX" & vbCrLf
        sql += "left join @schema.OT_HW_HINWEISPFEILER as hp on pidx.uid = hp.UID" & vbCrLf
        sql += "left join @schema.OT_HW_SCHILDER as s on hp.HID = s.PFEILER" & vbCrLf
        sql += "left join @schema.OT_HW_SCHILDER_TYPEN as st on s.TYP = st.ID" & vbCrLf
        ' LOOKUPID is converted to nvarchar so that it can be compared with the sign's
        ' BESTANDNEHMER column.
        sql += "left join @schema.LOOKUP_BESTANDNEHMER as bes on s.Bestandnehmer = convert(nvarchar(max),bes.LOOKUPID)" & vbCrLf
        sql += "where pidx.TYPE_UID='f3a37b3e-d055-41c5-83c9-0bc259b08f13' AND (s.[STATE]=10 or s.[STATE] is NULL ) and s.Exclude is not null" & vbCrLf

        ' With neither date given, the report falls back to signs that are valid today, using the
        ' same open-ended window as the other selects.
        If DateFrom.HasValue = False And DateTo.HasValue = False Then
            sql += " and ((s.LZ_VON <= GETDATE() or s.LZ_VON is NULL) and (s.LZ_BIS >= GETDATE() or s.LZ_BIS is NULL))"
        End If
        ' A sign passes the lower bound if it starts on or after DateFrom, or if it has no start
        ' and its end is on or after DateFrom or missing.
        If DateFrom.HasValue Then sql += "AND ((s.LZ_VON >= @dtvon) or (s.LZ_VON is NULL AND (s.LZ_BIS >= @dtvon or s.LZ_BIS is NULL)))" & vbCrLf
        If DateTo.HasValue Then sql += "AND ((s.LZ_BIS <= @dtbis) or (s.LZ_BIS is NULL AND (s.LZ_VON <= @dtbis or s.LZ_VON is NULL)))" & vbCrLf
        sql += "ORDER by pidx.HID" & vbCrLf
        ' Both parameters are always supplied; a missing date is sent as an empty string, and its
        ' placeholder then appears nowhere in the SQL.
        Return ds.RunQuery(Data.PrepareSql(sql), ds.GetNewParameter("@dtvon", If(DateFrom.HasValue = False, "", DateFrom.Value)), ds.GetNewParameter("@dtbis", If(DateTo.HasValue = False, "", DateTo.Value)))
    End Function

    ''' <summary>
    ''' Runs one query per requested year and merges the results, so each row carries its year in
    ''' the Jahr column; an empty years list returns Nothing.
    ''' </summary>
    Public Shared Function SelectNichtVerrechnet(ds As ISHDataSource, ByVal years As List(Of Integer)) As DataTable
        Dim ret As DataTable = Nothing
        ' Aggregates are min() because every group is one tenant and one sign type; Summe adds the
        ' tariff once per sign, so three signs at a tariff of 12 give AnzahlSchilder 3, Tarif 12
        ' and Summe 36.
        Dim sql As String = "select @yer as Jahr, min(bes.BNName) as Bestandnehmer,min(bes.BNStraße + ' ' + bes.BNOrt) as Adresse, min(bes.BNStraße) as Strasse,min(bes.BNOrt) as Ort,min(sct.NAME) as Schildtyp, Count(sch.UID) as AnzahlSchilder," & vbCrLf
        sql += "min(stk.KOSTEN) as Tarif, sum(stk.Kosten) as Summe,rec.RECHNUNGSNR as Rechnungsnummer, min(rec.CREATED) as Erstellt," & vbCrLf
        sql += "convert(nvarchar(max),convert(bigint, bes.BNBNundOBNr)) as BestandnehmerID" & vbCrLf
        sql += "from @schema.[OT_HW_SCHILDER] as sch " & vbCrLf
        ' The subquery keeps only billing rows of the given year whose invoice is not
        ' soft-deleted, so a sign billed on a deleted invoice counts as unbilled again.
        sql += "left join (" & vbCrLf
        sql += "Select verr.* from @schema.[OT_HW_VERRECHNUNG] as verr" & vbCrLf
        sql += "inner join @schema.[OT_HW_RECHNUNGEN] as recc on verr.RECHNUNGSID = recc.ID" & vbCrLf
        sql += "where ISNULL(recc.ISDELETED,0) = 0 and verr.JAHR = @yer) as ver on sch.UID = ver.SCHILDUID" & vbCrLf
        sql += "left join (" & vbCrLf
        sql += "Select * from @schema.OT_HW_RECHNUNGEN where isnull(isdeleted,0) = 0 ) as rec on ver.RECHNUNGSID = rec.ID" & vbCrLf
        sql += "left join @schema.[OT_HW_BESTANDNEHMER] as bes on sch.BESTANDNEHMER =  convert(nvarchar(max),convert(bigint,bes.BNBNundOBNr))" & vbCrLf
        sql += "left join @schema.[OT_HW_SCHILDER_TYPEN] as sct on sch.TYP = sct.ID" & vbCrLf
        sql += "left join @schema.[OT_HW_SCHILDTYP_KONFIG] as stk on sct.ID = stk.SCHILDTYPID and stk.jahr = @yer and ISNULL(stk.ISDELETED,0) = 0" & vbCrLf
        ' A sign counts for a year when that year lies between year(LZ_VON) and year(LZ_BIS), with
        ' missing bounds open; a sign starting mid-2021 without an end is included for 2023 but
        ' not for 2020. rec.ID is NULL keeps only signs without a live invoice.
        sql += "where (sch.STATE = 10 or sch.STATE is null) and sct.VERRECHNEN = 1 and sch.Exclude = 0 and ((@yer >= year(sch.LZ_VON) or sch.LZ_VON is NULL) and (@yer <= year(sch.lz_bis) or sch.LZ_BIS is NULL)) and rec.ID  is NULL and ISNULL(rec.ISDELETED,0) = 0  " & vbCrLf
        sql += "group by bes.BNBNundOBNr, rec.RECHNUNGSNR,sch.TYP"
        Dim para As New List(Of DbParameter)
        For Each yer In years
            para.Clear()
            para.Add(ds.GetNewParameter("@yer", yer))
            Dim dt = ds.RunQuery(Data.PrepareSql(sql), para.ToArray)
            ' The first year's table becomes the result and later tables are merged into it;
            ' tables without a primary key are appended row by row.
            If ret Is Nothing Then
                ret = dt
            Else
                If dt IsNot Nothing Then
                    ret.Merge(dt)
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns the distinct configured years in ascending order, then appends the current year at
    ''' the end if no configuration exists for it, so the list is never empty.
    ''' </summary>
    Public Shared Function SelectYearConfigs(ds As ISHDataSource) As List(Of Integer)
        Dim ret As New List(Of Integer)
        Dim sql As String = "select distinct JAHR from @schema.[OT_HW_SCHILDTYP_KONFIG] where ISNULL(ISDELETED,0) = 0 order by JAHR"
        Dim dt = ds.RunQuery(Data.PrepareSql(sql))
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                ret.Add(CInt(dr("JAHR")))
            Next
        End If
        If ret.Contains(Now.Year) = False Then ret.Add(Now.Year)
        Return ret
    End Function
    Public Shared Function SelectVerrechnungsliste(ds As ISHDataSource) As DataTable
        Dim sql As String = "select ver.* from @schema.[OT_HW_VERRECHNUNGSLISTE] as ver" & vbCrLf
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function


    ''' <summary>
    ''' Name combines the lookup value and its ID, for example "Name (42)", while Nummer holds the
    ''' ID as text so that it matches the string stored on signs.
    ''' </summary>
    Public Shared Function SelectBestandnehmer(ds As ISHDataSource) As DataTable
        Dim sql As String = "SELECT convert(nvarchar(max),LOOKUPID) as Nummer, VALUE + ' (' + convert(nvarchar(max),LOOKUPID) + ')' as Name FROM @schema.LOOKUP_BESTANDNEHMER order by VALUE"
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function
    ''' <summary>
    ''' Only non-deleted configurations are returned; the type ID is numeric and is concatenated
    ''' straight into the SQL.
    ''' </summary>
    Public Shared Function SelectSchildTypKonfig(ds As ISHDataSource, ByVal schildTypId As Integer) As DataTable
        Dim sql As String = "select * from @schema.OT_HW_SCHILDTYP_KONFIG where ISNULL(ISDELETED,0) = 0 and SchildTypID = " & schildTypId & " order by JAHR"
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function
    ''' <summary>
    ''' Used by SaveSchildConfig to decide between INSERT and UPDATE for the pair of type and year.
    ''' </summary>
    Public Shared Function SelectSchildTypKonfig(ds As ISHDataSource, ByVal schildTypId As Integer, ByVal year As Integer) As DataTable
        Dim sql As String = "select * from @schema.OT_HW_SCHILDTYP_KONFIG where ISNULL(ISDELETED,0) = 0 and SchildTypID = " & schildTypId & " and JAHR = " & year
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function
    ''' <summary>
    ''' CInt(True) is -1 in Visual Basic, so Math.Abs maps True to 1 and False to 0 for the
    ''' VERRECHNEN comparison.
    ''' </summary>
    Public Shared Function SelectSchilderTypen(ds As ISHDataSource, ByVal verrechnen As Boolean) As DataTable
        Dim sql As String = "select * from @schema.OT_HW_SCHILDER_TYPEN where VERRECHNEN = " & Math.Abs(CInt(verrechnen))
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function
    Public Shared Function SelectSchilderTypen(ds As ISHDataSource, ByVal name As String) As DataTable
        Return ds.RunQuery(Data.PrepareSql("SELECT * FROM @schema.OT_HW_SCHILDER_TYPEN where NAME = @nam order by Name"), ds.GetNewParameter("@nam", name))
    End Function
    Public Shared Function SelectSchilderTypenByID(ds As ISHDataSource, ByVal id As Integer) As DataTable
        Return ds.RunQuery(Data.PrepareSql("SELECT * FROM @schema.OT_HW_SCHILDER_TYPEN where ID = " & id))
    End Function
    Public Shared Function SelectSchilderTypenConfig(ds As ISHDataSource, ByVal schildTypID As Integer, ByVal year As Integer) As DataTable
        Return ds.RunQuery(Data.PrepareSql("SELECT * FROM @schema.OT_HW_SCHILDTYP_KONFIG where ISNULL(ISDELETED,0) = 0 and SCHILDTYPID = " & schildTypID & " and JAHR = " & year))
    End Function
    ''' <summary>
    ''' IDENT_CURRENT returns the last identity value generated for the table, so adding 1 predicts
    ''' the ID of the next inserted invoice.
    ''' </summary>
    Public Shared Function SelectNewRechnungsID(ds As ISHDataSource, Optional inserted As Boolean = False) As Integer
        Return ds.GetValue(Data.PrepareSql("SELECT IDENT_CURRENT('ISH_TORRANOR.OT_HW_RECHNUNGEN')+1"))
    End Function
    ''' <summary>
    ''' The next number is the highest non-deleted number of that year plus 1, and 1 when the year
    ''' has none; soft-deleted invoices do not count, so if the highest one was deleted its number
    ''' is handed out again.
    ''' </summary>
    Public Shared Function SelectNewRechnungsNr(ds As ISHDataSource, ByVal year As Integer) As Integer
        Return ds.RunQuery(Data.PrepareSql("SELECT isnull(MAX(nummer),0) + 1 FROM @schema.OT_HW_RECHNUNGEN where JAHR = " & year & " AND ISNULL(ISDELETED,0) = 0")).Rows(0)(0)
    End Function
    ''' <summary>
    ''' Selects the billable signs of one type for one year: the sign has a tenant, its type is
    ''' billable and configured for that year, it is not excluded, its state is 10, it is valid in
    ''' that year, and it has no billing row on a live invoice of that year.
    ''' </summary>
    Public Shared Function SelectVerrechungsSchilder(ds As ISHDataSource, ByVal year As Integer, ByVal typ As Integer) As DataTable
        Dim sql As String = "select * from @schema.[OT_HW_SCHILDER]  as sch" & vbCrLf
        sql += "inner join @schema.[OT_HW_SCHILDTYP_KONFIG] as stc on sch.TYP = stc.[SchildTypID] and stc.jahr = @yer and ISNULL(ISDELETED,0) = 0" & vbCrLf
        sql += "inner join @schema.[OT_HW_SCHILDER_TYPEN] as sct on stc.SchildTypID = sct.ID" & vbCrLf
        sql += "where  ISNULL(sch.BESTANDNEHMER,'') <> '' and sct.verrechnen = 1 and sch.exclude = 0 and sch.typ = @typ and ((@yer >= year(sch.LZ_VON) or sch.LZ_VON is NULL) and (@yer <= year(sch.lz_bis) or sch.LZ_BIS is NULL)) and sch.state = 10 and sch.UID not in(" & vbCrLf
        sql += "select SCHILDUID from @schema.[OT_HW_VERRECHNUNG] as ver" & vbCrLf
        sql += "inner join @schema.[OT_HW_RECHNUNGEN] as rec on ver.RECHNUNGSID = rec.ID" & vbCrLf
        sql += "where ver.jahr =  @yer and ISNULL(rec.ISDELETED,0) = 0)" & vbCrLf
        ' Rows come sorted by tenant, so all signs of one tenant are next to each other.
        sql += "order by sch.BESTANDNEHMER, sch.TYP"
        Dim param As New List(Of DbParameter)
        param.Add(ds.GetNewParameter("@yer", year))
        param.Add(ds.GetNewParameter("@typ", typ))
        Return ds.RunQuery(Data.PrepareSql(sql), param.ToArray)
    End Function
    ''' <summary>
    ''' Reports whether any non-deleted invoice of the year already holds a billing row for a sign
    ''' of this type.
    ''' </summary>
    Public Shared Function IsSchildTypConfigUsed(ds As ISHDataSource, ByVal schildType As Integer, ByVal year As Integer) As Boolean
        Dim ret As Boolean = False
        Dim sql As String = "select * from @schema.[OT_HW_VERRECHNUNG]  as ver" & vbCrLf
        sql += "  inner join @schema.[OT_HW_SCHILDER] as sch on ver.SCHILDUID = sch.UID" & vbCrLf
        sql += "  inner join @schema.[OT_HW_RECHNUNGEN] as rec on ver.RECHNUNGSID = rec.ID" & vbCrLf
        sql += "  where ISNULL(rec.ISDELETED,0) = 0 and sch.TYP = " & schildType & " and rec.jahr = " & year
        Dim dt = ds.RunQuery(Data.PrepareSql(sql))
        If dt IsNot Nothing Then If dt.Rows.Count > 0 Then ret = True
        Return ret
    End Function
    ''' <summary>
    ''' The UNION returns a row if any sign uses the type or if any non-deleted configuration refers
    ''' to it; either case makes the type count as used.
    ''' </summary>
    Public Shared Function IsSchildTypUsed(ds As ISHDataSource, ByVal schildType As Integer) As Boolean
        Dim ret As Boolean = False
        Dim sql As String = "select TYP from @schema.[OT_HW_SCHILDER]" & vbCrLf
        sql += "where TYP = " & schildType & vbCrLf
        sql += "union" & vbCrLf
        sql += "select SchildTypID from ish_torranor.OT_HW_SCHILDTYP_KONFIG " & vbCrLf
        sql += "where ISNULL(ISDELETED,0) = 0 and SchildTypID = " & schildType & vbCrLf
        Dim dt = ds.RunQuery(Data.PrepareSql(sql))
        If dt IsNot Nothing Then If dt.Rows.Count > 0 Then ret = True
        Return ret
    End Function
    Public Shared Function SelectBestandnehmerConfig(ds As ISHDataSource) As DataTable
        Dim sql As String = "select * from @schema.OT_HW_BESTANDNEHMER order by BNName" & vbCrLf
        Return ds.RunQuery(Data.PrepareSql(sql))
    End Function
    ''' <summary>
    ''' In sys.objects, type U marks a user table, so this is True only when OT_HW_BESTANDNEHMER
    ''' exists as a table.
    ''' </summary>
    Public Shared Function IsBestandnehmerTable(ds As ISHDataSource) As Boolean
        Dim ret As Boolean = False
        Dim sql As String = "select type from sys.objects" & vbCrLf
        sql += "where name = 'OT_HW_BESTANDNEHMER'" & vbCrLf
        Dim dt = ds.RunQuery(Data.PrepareSql(sql))
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                If dt.Rows(0)("type").ToString = "U" Then ret = True
            End If
        End If
        Return ret
    End Function

#End Region
#Region "Inserts"

    ''' <summary>
    ''' The new ID is max(ID)+1, or 1 when the table is empty. CInt gives -1 for True and 0 for
    ''' False, and that value is concatenated into the statement.
    ''' </summary>
    Public Shared Sub InsertSchildType(ds As ISHDataSource, ByVal name As String, Optional ByVal verrechnen As Boolean = True)
        Dim sql As String = "insert into @schema.OT_HW_SCHILDER_TYPEN (ID,NAME,VERRECHNEN) values ((select case when max(ID)+1 is NULL then 1 else max(ID)+1 end from @schema.OT_HW_SCHILDER_TYPEN),@nam, " & CInt(verrechnen) & ")"
        ds.RunQuery(Data.PrepareSql(sql), ds.GetNewParameter("@nam", name))
    End Sub
    ''' <summary>
    ''' A DBNull UID means a new sign: the row gets a fresh Guid and state 10 before the parameters
    ''' are read, so the caller's DataRow holds the new key afterwards.
    ''' </summary>
    Public Shared Sub SaveSchild(ds As ISHDataSource, ByVal dr As DataRow)
        Dim sql As String = ""
        If IsDBNull(dr("UID")) Then
            sql = "INSERT INTO @schema.OT_HW_SCHILDER (UID,PFEILER,TYP,BESTANDNEHMER,COMMENT,LZ_VON,LZ_BIS,[STATE],Exclude)" & vbCrLf
            ' New signs always start with state 10 and Exclude 0, whatever the row contains.
            sql += "VALUES (@uid,@hid,@typ,@bst,@com,@von,@bis,10,0)"
            dr("UID") = Guid.NewGuid
            dr("STATE") = 10
        Else
            ' The update leaves PFEILER and TYP unchanged even though their parameters are still
            ' supplied.
            sql = "UPDATE @schema.OT_HW_SCHILDER SET BESTANDNEHMER=@bst,COMMENT=@com,LZ_VON=@von,LZ_BIS=@bis,[STATE]=@state,Exclude=@ex WHERE UID=@uid"
        End If
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@uid", dr("UID")))
        para.Add(ds.GetNewParameter("@hid", dr("PFEILER")))
        para.Add(ds.GetNewParameter("@typ", dr("TYP")))
        ' ToString turns a DBNull tenant into an empty string, and SelectVerrechungsSchilder
        ' treats an empty string the same as a missing tenant.
        para.Add(ds.GetNewParameter("@bst", dr("BESTANDNEHMER").ToString))
        para.Add(ds.GetNewParameter("@com", dr("COMMENT")))
        para.Add(ds.GetNewParameter("@von", dr("LZ_VON")))
        para.Add(ds.GetNewParameter("@bis", dr("LZ_BIS")))
        para.Add(ds.GetNewParameter("@state", dr("STATE")))
        para.Add(ds.GetNewParameter("@ex", dr("Exclude")))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    Public Shared Sub SaveSchildConfig(ds As ISHDataSource, ByVal dr As DataRow)
        Dim sql As String = ""
        'Update
        If SelectSchildTypKonfig(ds, dr("SchildTypID"), dr("JAHR")).Rows.Count = 0 Then
            sql = "INSERT INTO @schema.OT_HW_SCHILDTYP_KONFIG (SchildTypID,JAHR,KOSTEN,ANMERKUNG,RECHNUNGSNRFORMEL)" & vbCrLf
            sql += "VALUES (@sti,@year,@kos,@anm,@ref)"
        Else
            sql = "UPDATE @schema.OT_HW_SCHILDTYP_KONFIG SET KOSTEN=@kos,ANMERKUNG=@anm,RECHNUNGSNRFORMEL=@ref WHERE JAHR = @year and SchildTypID = @sti and ISNULL(ISDELETED,0) = 0"
        End If
        Dim para As New List(Of DbParameter)
        ' Neither statement uses the row's ID; the row is identified by SchildTypID and JAHR.
        para.Add(ds.GetNewParameter("@id", dr("ID")))
        para.Add(ds.GetNewParameter("@sti", dr("SchildTypID")))
        para.Add(ds.GetNewParameter("@year", dr("JAHR")))
        para.Add(ds.GetNewParameter("@kos", dr("KOSTEN")))
        para.Add(ds.GetNewParameter("@anm", dr("ANMERKUNG")))
        para.Add(ds.GetNewParameter("@ref", dr("RECHNUNGSNRFORMEL")))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    Public Shared Sub SaveSchildTyp(ds As ISHDataSource, ByVal dr As DataRow)
        Dim sql As String = ""
        ' Whether the type's ID already exists decides between INSERT and UPDATE, so the caller
        ' must supply the ID for new types as well.
        Dim dt = SelectSchilderTypenByID(ds, dr("ID"))
        Dim isUpdate As Boolean = False
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then isUpdate = True
        End If
        'Update
        If isUpdate = False Then
            sql = "INSERT INTO @schema.OT_HW_SCHILDER_TYPEN (ID,NAME,VERRECHNEN)" & vbCrLf
            sql += "VALUES (@id,@nam,@ver)"
        Else
            sql = "UPDATE @schema.OT_HW_SCHILDER_TYPEN SET NAME=@nam,VERRECHNEN=@ver WHERE ID = @id"
        End If
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@id", dr("ID")))
        para.Add(ds.GetNewParameter("@nam", dr("NAME")))
        para.Add(ds.GetNewParameter("@ver", dr("VERRECHNEN")))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    Public Shared Sub InsertRechnung(ds As ISHDataSource, ByVal rechnungsNr As String,
                                     ByVal year As Integer, ByVal beschreibung As String,
                                     ByVal nummer As Integer, ByVal bestandnehmer As String)
        Dim sql As String = ""
        ' CREATED is set to today's date with no time part; NUMMER is normally taken from
        ' SelectNewRechnungsNr for the same year.
        sql = "INSERT INTO @schema.OT_HW_RECHNUNGEN (RECHNUNGSNR,JAHR,BESCHREIBUNG,CREATED,NUMMER,BESTANDNEHMER)" & vbCrLf
        sql += "VALUES (@rnr,@year,@bes,@cre,@nr,@bsn)"
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@rnr", rechnungsNr))
        para.Add(ds.GetNewParameter("@year", year))
        para.Add(ds.GetNewParameter("@bes", beschreibung))
        para.Add(ds.GetNewParameter("@cre", Now.Date))
        para.Add(ds.GetNewParameter("@nr", nummer))
        para.Add(ds.GetNewParameter("@bsn", bestandnehmer))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    ''' <summary>
    ''' Each billing row ties one sign to one invoice for one year; this row is what removes the
    ''' sign from the unbilled lists. The verbucht argument is not written.
    ''' </summary>
    Public Shared Sub InsertVerRechnung(ds As ISHDataSource, ByVal rechnungsId As String, ByVal schildUID As Guid, ByVal verbucht As Boolean, ByVal kosten As Double, ByVal jahr As Integer)
        Dim sql As String = ""
        sql = "INSERT INTO @schema.OT_HW_VERRECHNUNG (SCHILDUID,RECHNUNGSID,KOSTEN,JAHR)" & vbCrLf
        sql += "VALUES (@sch,@rec,@kos,@jar)"
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@sch", schildUID))
        para.Add(ds.GetNewParameter("@rec", rechnungsId))
        para.Add(ds.GetNewParameter("@kos", kosten))
        para.Add(ds.GetNewParameter("@jar", jahr))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    Public Shared Sub InsertBestandnehmer(ds As ISHDataSource, ByVal row As DataRow)
        Dim sql As String
        sql = "insert into @schema.[OT_HW_BESTANDNEHMER]" & vbCrLf
        sql += "(BNBNundOBNr, BNName, BNStraße, BNOrt, BNZustName, BNZustStraße, BNZustOrt, BNEinz, BNAusz, BNBemerk, ANMERKUNG,BNSBKZ,BNSBKZ2)" & vbCrLf
        ' BNSBKZ and BNSBKZ2 are always inserted as 0.
        sql += "values (@bnr,@bna,@str, @ort, @zna,@zst,@zor,@ein,@aus,@bem,@anm,@bkz,@bk2)"
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@bnr", row("BNBNundOBNr")))
        para.Add(ds.GetNewParameter("@bna", row("BNName")))
        para.Add(ds.GetNewParameter("@str", row("BNStraße")))
        para.Add(ds.GetNewParameter("@ort", row("BNOrt")))
        para.Add(ds.GetNewParameter("@zna", row("BNZustName")))
        para.Add(ds.GetNewParameter("@zst", row("BNZustStraße")))
        para.Add(ds.GetNewParameter("@zor", row("BNZustOrt")))
        para.Add(ds.GetNewParameter("@ein", row("BNEinz")))
        para.Add(ds.GetNewParameter("@aus", row("BNAusz")))
        para.Add(ds.GetNewParameter("@bem", row("BNBemerk")))
        para.Add(ds.GetNewParameter("@anm", row("ANMERKUNG")))
        para.Add(ds.GetNewParameter("@bkz", 0))
        para.Add(ds.GetNewParameter("@bk2", 0))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
#End Region
#Region "Updates and Deletes"
    ''' <summary>
    ''' A soft delete: ISDELETED is set on every configuration row of the type and year, and the
    ''' selects then skip them.
    ''' </summary>
    Public Shared Sub DeleteSchildTypConfig(ds As ISHDataSource, ByVal typId As Integer, ByVal year As Integer)
        Dim sql As String = "UPDATE @schema.OT_HW_SCHILDTYP_KONFIG SET ISDELETED = 1 where SchildTypID = @typ and JAHR = @yer"
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@typ", typId))
        para.Add(ds.GetNewParameter("@yer", year))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    ''' <summary>
    ''' A hard delete with no check of its own; IsSchildTypUsed reports whether signs or
    ''' configurations still refer to the type.
    ''' </summary>
    Public Shared Sub DeleteSchildTyp(ds As ISHDataSource, ByVal id As Integer)
        Dim sql As String = ""
        sql = "DELETE FROM @schema.OT_HW_SCHILDER_TYPEN where ID = @id"
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@id", id))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    ''' <summary>
    ''' Soft-deletes the invoices of a year that have no billing row, or have a billing row without
    ''' VERBUCHT set; an empty invoice number applies this to the whole year.
    ''' </summary>
    Public Shared Sub DeleteVerrechung(ds As ISHDataSource, ByVal year As Integer, Optional rechnungsNummer As String = "")
        Dim sql As String = "UPDATE @schema.[OT_HW_RECHNUNGEN]" & vbCrLf
        sql += "set ISDELETED = 1" & vbCrLf
        sql += "from @schema.[OT_HW_RECHNUNGEN] as rec" & vbCrLf
        sql += "left join @schema.[OT_HW_VERRECHNUNG] as ver on rec.ID = ver.RECHNUNGSID" & vbCrLf
        sql += "where rec.JAHR = @yer and ver.VERBUCHT is NULL"
        Dim para As New List(Of DbParameter)
        If rechnungsNummer <> "" Then
            sql += " and RECHNUNGSNR = @rnr"
            para.Add(ds.GetNewParameter("@rnr", rechnungsNummer))
        End If
        para.Add(ds.GetNewParameter("@yer", year))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    ''' <summary>
    ''' Rewrites the cost of every billing row of that year for signs of the given type, whether or
    ''' not the invoice is deleted.
    ''' </summary>
    Public Shared Sub UpdateVerrechnungKosten(ds As ISHDataSource, ByVal kosten As Double, ByVal typId As Integer, ByVal year As Integer)
        Dim sql As String = ""
        sql = "update @schema.[OT_HW_VERRECHNUNG] " & vbCrLf
        sql += "set kosten = @kos" & vbCrLf
        sql += "from @schema.[OT_HW_VERRECHNUNG] as ver" & vbCrLf
        sql += "inner join @schema.[OT_HW_SCHILDER] as sch on ver.SCHILDUID = sch.uid" & vbCrLf
        sql += "where ver.jahr = @jar and sch.typ = @typ"
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@kos", kosten))
        para.Add(ds.GetNewParameter("@jar", year))
        para.Add(ds.GetNewParameter("@typ", typId))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    ''' <summary>
    ''' BNBNundOBNr is the key and is not changed; BNSBKZ and BNSBKZ2 stay untouched.
    ''' </summary>
    Public Shared Sub UpdateBestandnehmer(ds As ISHDataSource, ByVal row As DataRow)
        Dim sql As String
        sql = "update @schema.[OT_HW_BESTANDNEHMER]" & vbCrLf
        sql += "set BNName = @bna, BNStraße = @str, BNOrt = @ort, BNZustName = @zna, BNZustStraße = @zst, BNZustOrt = @zor, BNEinz = @ein, BNAusz = @aus, BNBemerk = @bem, ANMERKUNG = @anm" & vbCrLf
        sql += "where BNBNundOBNr = @bnr"
        Dim para As New List(Of DbParameter)
        para.Add(ds.GetNewParameter("@bnr", row("BNBNundOBNr")))
        para.Add(ds.GetNewParameter("@bna", row("BNName")))
        para.Add(ds.GetNewParameter("@str", row("BNStraße")))
        para.Add(ds.GetNewParameter("@ort", row("BNOrt")))
        para.Add(ds.GetNewParameter("@zna", row("BNZustName")))
        para.Add(ds.GetNewParameter("@zst", row("BNZustStraße")))
        para.Add(ds.GetNewParameter("@zor", row("BNZustOrt")))
        para.Add(ds.GetNewParameter("@ein", row("BNEinz")))
        para.Add(ds.GetNewParameter("@aus", row("BNAusz")))
        para.Add(ds.GetNewParameter("@bem", row("BNBemerk")))
        para.Add(ds.GetNewParameter("@anm", row("ANMERKUNG")))
        ds.ExcecuteNonQuery(Data.PrepareSql(sql), para.ToArray)
    End Sub
    Public Shared Function Verbuchen(ds As ISHDataSource, ByVal Jahr As Integer) As String
        Dim cmd As String = "if exists (select * from sys.procedures where name='spVerbuchen')" & vbCrLf
        cmd += "begin" & vbCrLf
        cmd += vbTab & "EXEC	[ISH_TORRANOR].[spVerbuchen]" & vbCrLf
        cmd += "  @Jahr" & vbCrLf
        cmd += "end" & vbCrLf
        Return ds.GetValue(cmd, ds.GetNewParameter("@Jahr", Jahr))
    End Function
#End Region
End Class

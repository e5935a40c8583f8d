' Builds SQL text for the IT storage screens, runs it through an ISHDataSource and returns
' DataTables of counts, details and lists for components (OT_IT_KOMPONENTE) and inventory
' (OT_INVENTAR), and also reads and writes IP records. SelectLagerTables is the main aggregator.
' It loads the non-deleted storages and adds one summary over all storages. It then adds one
' summary table per storage, with that storage's detail list attached as an extended property.
' Three inventory queries narrow their results to the current user's properties through
' LoadLiegList, which caches a key set and a quoted IN list in shared fields; it must run before
' the fragment is read. IP addresses are stored and compared in a zero-padded form so that string
' order follows numeric order.
Imports System.Data.Common
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports ISH.BLL

Namespace ModuleLayers.ITDoc
    Partial Public Class DBLayerITDoc
        Inherits Data

#Region "Fields"

#Region "IT-Doc"

        ' The user whose property list m_LiegList and m_LiegSqlIN hold.
        Private Shared m_LiegUserID As Integer

#End Region

#End Region

        ''' <summary>
        ''' Counts active components (STATE 10, shown as Aktiv by the detail queries) per type and
        ''' name across every storage not flagged IsDeleted, largest count first. Anzeige joins
        ''' name, type and count for display: for name Laptop, type PC and three rows it reads
        ''' 'Laptop (PC)  (3)'. There are two spaces because one literal ends with a space and the
        ''' next starts with one.
        ''' </summary>
        Public Shared Function SelectComponentSummaryAlleLager(ByVal ds As ISHDataSource) As DataTable

            Dim sql As String = "SELECT typ.NAME as Typ, Count(*) as Anzahl, pidx.NAME, pidx.Name + ' (' + typ.NAME + ') ' + ' (' + CONVERT(nvarchar,Count(*)) + ')' as Anzeige" & vbCrLf
            sql += "FROM ISH_TORRANOR.OT_IT_LAGER as lager" & vbCrLf
            sql += "INNER JOIN ISH_TORRANOR.OT_IT_KOMPONENTE as kom on lager.ID = kom.LagerID" & vbCrLf
            sql += "INNER JOIN ISH_TORRANOR.PIDX as pidx on kom.UID = pidx.UID" & vbCrLf
            sql += "INNER JOIN ISH_TORRANOR.TYPES as typ on pidx.TYPE_UID = typ.TYPE_UID" & vbCrLf
            sql += "WHERE pidx.[STATE] = 10 AND lager.IsDeleted = 0" & vbCrLf
            sql += "GROUP BY typ.NAME, pidx.NAME" & vbCrLf
            sql += "ORDER BY Anzahl DESC" & vbCrLf

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Same count as SelectComponentSummaryAlleLager, but over OT_INVENTAR rows and limited to
        ''' storages that match the current user's property keys.
        ''' </summary>
        Public Shared Function SelectInventorySummaryAlleLager(ByVal ds As ISHDataSource) As DataTable
            LoadLiegList(ds)

            Dim sql As String = "SELECT typ.NAME as Typ, Count(*) as Anzahl, pidx.NAME, pidx.Name + ' (' + typ.NAME + ') ' + ' (' + CONVERT(nvarchar,Count(*)) + ')' as Anzeige" & vbCrLf
            sql += "FROM ISH_TORRANOR.OT_IT_LAGER as lager" & vbCrLf
            sql += "INNER JOIN ISH_TORRANOR.OT_INVENTAR as inv on lager.ID = inv.LagerID" & vbCrLf
            sql += "INNER JOIN ISH_TORRANOR.PIDX as pidx on inv.UID = pidx.UID" & vbCrLf
            sql += "INNER JOIN ISH_TORRANOR.TYPES as typ on pidx.TYPE_UID = typ.TYPE_UID" & vbCrLf
            sql += "WHERE pidx.[STATE] = 10 AND lager.IsDeleted = 0" & vbCrLf

            LoadLiegList(ds)

            ' A storage passes if either the first six characters of its RKV_ID or its
            ' Liegenschaft value is one of the user's keys. The same quoted list fills both IN
            ' clauses.
            If Not m_LiegSqlIN = String.Empty Then
                sql &= String.Format("AND (LEFT(lager.RKV_ID,6) in ({0}) OR lager.Liegenschaft in ({1}))", m_LiegSqlIN, m_LiegSqlIN) & vbCrLf
            End If

            sql += "GROUP BY typ.NAME, pidx.NAME" & vbCrLf
            sql += "ORDER BY Anzahl DESC" & vbCrLf

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Per-storage view with minimum stock. Every minimum-stock entry defined for this storage
        ''' appears even when none of its items are present, and items without a minimum stock
        ''' appear with their plain count.
        ''' </summary>
        Public Shared Function SelectComponentSummaryByLager(ByVal ds As ISHDataSource, lagerID As Guid) As DataTable

            Dim sql As String = ""
            ' The table variable holds the grouped counts. Its column order must match the SELECT
            ' inserted into it, because INSERT ... SELECT maps columns by position.
            sql &= "declare @tmpTable as table(Typ nvarchar(max),Anzahl int,NAME nvarchar(max),Anzeige nvarchar(max),Mindestbestand int,Rest int,KompUID uniqueidentifier)" & vbCrLf
            sql &= "" & vbCrLf
            sql &= "insert into @tmpTable" & vbCrLf
            ' KompID receives the matching minimum-stock template when one exists and stays NULL
            ' otherwise, which later splits the rows between the two UNION branches. Rest is the
            ' count minus the minimum, with a missing minimum treated as 0.
            sql &= "SELECT typ.NAME as Typ, Count(*) as Anzahl, pidx.NAME, pidx.Name + ' (' + typ.NAME + ') ' + ' (' + CONVERT(nvarchar,Count(*)) + ')' as Anzeige, min(mind.Mindestbestand) as Mindestbestand, COUNT(*) - ISNULL(min(mind.Mindestbestand),0) Rest, min(mind.KompID) as KompID" & vbCrLf
            sql &= "FROM ISH_TORRANOR.OT_IT_LAGER as lager" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.OT_IT_KOMPONENTE as kom on lager.ID = kom.LagerID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.PIDX as pidx on kom.UID = pidx.UID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.TYPES as typ on pidx.TYPE_UID = typ.TYPE_UID" & vbCrLf
            ' Components are linked to this storage's minimum stock through the template they were
            ' created from, not through their own UID.
            sql &= "left join ISH_TORRANOR.OT_IT_LAGER_MINDESTBESTAND as mind on pidx.REF_TEMPLATE_UID = mind.KompID and mind.LagerID = lager.ID" & vbCrLf
            ' Deleted items (STATE 30) still count here when the storage has IsElimination = 1;
            ' otherwise only active items count.
            sql &= "where (pidx.[STATE] = 10 or (pidx.[STATE] = 30 and lager.IsElimination = 1)) AND lager.id = '" & lagerID.ToString & "'" & vbCrLf
            sql &= "GROUP BY typ.NAME, pidx.NAME" & vbCrLf
            sql &= "" & vbCrLf
            sql &= "select * from" & vbCrLf
            sql &= "(" & vbCrLf
            ' First branch: one row per minimum-stock entry, with the count taken from the temp
            ' table or 0 if absent. With a minimum of 5 and 2 items present, Anzeige ends in
            ' '(2)', Anzahl is 2 and Rest is -3; with no items it ends in '(0)' and Rest is -5.
            sql &= "SELECT typ.NAME as Typ, pidx.NAME, pidx.Name + ' (' + typ.NAME + ') ' + ' (' + CONVERT(nvarchar,ISNULL(komp.Anzahl,0)) + ')' as Anzeige, ISNULL(komp.Anzahl,0) as Anzahl, mind.Mindestbestand, ISNULL(komp.Anzahl,0) - ISNULL(mind.Mindestbestand,0) Rest" & vbCrLf
            sql &= "FROM ISH_TORRANOR.OT_IT_LAGER_MINDESTBESTAND as mind" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.PIDX as pidx on mind.KompID = pidx.UID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.TYPES as typ on pidx.TYPE_UID = typ.TYPE_UID" & vbCrLf
            sql &= "left join (select * from @tmpTable where KompUID is not NULL) as komp on mind.KompID = komp.KompUID" & vbCrLf
            sql &= "where mind.LagerID = '" & lagerID.ToString & "'" & vbCrLf
            sql &= "" & vbCrLf
            sql &= "" & vbCrLf
            ' UNION ALL keeps the rows of both branches. Both branches must list Typ, NAME,
            ' Anzeige, Anzahl, Mindestbestand and Rest in this same order.
            sql &= "UNION ALL" & vbCrLf
            sql &= "" & vbCrLf
            ' Second branch: groups with no matching minimum stock. Their Mindestbestand is NULL
            ' and their Rest equals their count.
            sql &= "select Typ,NAME,Anzeige,Anzahl,Mindestbestand,Rest from @tmpTable where KompUID is NULL" & vbCrLf
            sql &= "" & vbCrLf
            sql &= ") as x" & vbCrLf
            sql &= "ORDER BY Anzahl DESC" & vbCrLf

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Same two-step query as SelectComponentSummaryByLager, but counting OT_INVENTAR rows
        ''' instead of components. The minimum-stock table and the link through REF_TEMPLATE_UID are
        ''' shared by both.
        ''' </summary>
        Public Shared Function SelectInventorySummaryByLager(ByVal ds As ISHDataSource, lagerID As Guid) As DataTable

            Dim sql As String = ""
            sql &= "declare @tmpTable as table(Typ nvarchar(max),Anzahl int,NAME nvarchar(max),Anzeige nvarchar(max),Mindestbestand int,Rest int,KompUID uniqueidentifier)" & vbCrLf
            sql &= "" & vbCrLf
            sql &= "insert into @tmpTable" & vbCrLf
            sql &= "SELECT typ.NAME as Typ, Count(*) as Anzahl, pidx.NAME, pidx.Name + ' (' + typ.NAME + ') ' + ' (' + CONVERT(nvarchar,Count(*)) + ')' as Anzeige, min(mind.Mindestbestand) as Mindestbestand, COUNT(*) - ISNULL(min(mind.Mindestbestand),0) Rest, min(mind.KompID) as KompID" & vbCrLf
            sql &= "FROM ISH_TORRANOR.OT_IT_LAGER as lager" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.OT_INVENTAR as inv on lager.ID = inv.LagerID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.PIDX as pidx on inv.UID = pidx.UID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.TYPES as typ on pidx.TYPE_UID = typ.TYPE_UID" & vbCrLf
            sql &= "left join ISH_TORRANOR.OT_IT_LAGER_MINDESTBESTAND as mind on pidx.REF_TEMPLATE_UID = mind.KompID and mind.LagerID = lager.ID" & vbCrLf
            sql &= "where (pidx.[STATE] = 10 or (pidx.[STATE] = 30 and lager.IsElimination = 1)) AND lager.id = '" & lagerID.ToString & "'" & vbCrLf
            sql &= "GROUP BY typ.NAME, pidx.NAME" & vbCrLf
            sql &= "" & vbCrLf
            sql &= "select * from" & vbCrLf
            sql &= "(" & vbCrLf
            sql &= "SELECT typ.NAME as Typ, pidx.NAME, pidx.Name + ' (' + typ.NAME + ') ' + ' (' + CONVERT(nvarchar,ISNULL(komp.Anzahl,0)) + ')' as Anzeige, ISNULL(komp.Anzahl,0) as Anzahl, mind.Mindestbestand, ISNULL(komp.Anzahl,0) - ISNULL(mind.Mindestbestand,0) Rest" & vbCrLf
            sql &= "FROM ISH_TORRANOR.OT_IT_LAGER_MINDESTBESTAND as mind" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.PIDX as pidx on mind.KompID = pidx.UID" & vbCrLf
            sql &= "INNER JOIN ISH_TORRANOR.TYPES as typ on pidx.TYPE_UID = typ.TYPE_UID" & vbCrLf
            sql &= "left join (select * from @tmpTable where KompUID is not NULL) as komp on mind.KompID = komp.KompUID" & vbCrLf
            sql &= "where mind.LagerID = '" & lagerID.ToString & "'" & vbCrLf
            sql &= "" & vbCrLf
            sql &= "" & vbCrLf
            sql &= "UNION ALL" & vbCrLf
            sql &= "" & vbCrLf
            sql &= "select Typ,NAME,Anzeige,Anzahl,Mindestbestand,Rest from @tmpTable where KompUID is NULL" & vbCrLf
            sql &= "" & vbCrLf
            sql &= ") as x" & vbCrLf
            sql &= "ORDER BY Anzahl DESC" & vbCrLf

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Lists the number and HID of every component in one storage, whatever its STATE.
        ''' </summary>
        Public Shared Function SelectComponentsInLager(ByVal ds As ISHDataSource, lagerID As Guid) As DataTable

            Dim sql As String = "SELECT kom.kom_komponente,kom.HID" & vbCrLf
            sql += "FROM ISH_TORRANOR.OT_IT_LAGER as lager" & vbCrLf
            sql += "INNER JOIN ISH_TORRANOR.OT_IT_KOMPONENTE as kom on lager.ID = kom.LagerID" & vbCrLf
            sql += "where lager.id = '" & lagerID.ToString & "'" & vbCrLf

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Detail rows attached to the storage tables by SelectLagerTables. STATE is turned into
        ''' text (10 Aktiv, 20 Inaktiv, 30 Gelöscht), and any other value gives NULL.
        ''' </summary>
        Public Shared Function SelectComponentsInLagerDetails(ByVal ds As ISHDataSource, lagerID As Guid) As DataTable

            Dim sql As String = "SELECT  kom.kom_komponente as [Nummer],typ.NAME as Art,p.NAME as Bezeichnung,p.SERIALNR as [Seriennummer],p.SERIALNR2 as [Anlagen-Seriennummer],case p.STATE when 10 then 'Aktiv' when 20 then 'Inaktiv' when 30 then 'Gelöscht' end as [STATUS], p.UID" & vbCrLf
            sql += ",kom.Abteilung, p.AUSDAT as Abgangsdatum" & vbCrLf
            sql += "FROM @schema.OT_IT_KOMPONENTE kom" & vbCrLf
            sql += "INNER JOIN @schema.PIDX p on kom.UID = p.UID" & vbCrLf
            sql += "INNER JOIN @schema.TYPES typ on p.TYPE_UID = typ.TYPE_UID" & vbCrLf
            ' Guid.Empty means all components that sit in some storage. ISNULL maps a missing
            ' LagerID to the empty GUID, so both NULL rows and empty-GUID rows fail the <> test.
            If lagerID = Guid.Empty Then
                sql += "where ISNULL(kom.LagerID,'" & lagerID.ToString & "') <> '" & lagerID.ToString & "'" & vbCrLf
            Else
                sql += "where kom.LagerID = '" & lagerID.ToString & "'" & vbCrLf
            End If
            sql += "order by kom.kom_komponente"

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Inventory counterpart of SelectComponentsInLagerDetails, without department and exit
        ''' date, ordered by name and then inventory number.
        ''' </summary>
        Public Shared Function SelectInventoryInLagerDetails(ByVal ds As ISHDataSource, lagerID As Guid) As DataTable

            Dim sql As String = "SELECT  inv.Inventarnummer as [Nummer],typ.NAME as Art,p.NAME as Bezeichnung,p.SERIALNR as [Seriennummer],p.SERIALNR2 as [Anlagen-Seriennummer]," & vbCrLf
            sql += "case p.STATE when 10 then 'Aktiv' when 20 then 'Inaktiv' when 30 then 'Gelöscht' end as [STATUS], p.UID" & vbCrLf
            sql += "FROM @schema.OT_INVENTAR inv" & vbCrLf
            sql += "INNER JOIN @schema.PIDX p on inv.UID = p.UID" & vbCrLf
            sql += "INNER JOIN @schema.TYPES typ on p.TYPE_UID = typ.TYPE_UID" & vbCrLf
            ' As for components, Guid.Empty selects inventory in any storage and excludes rows
            ' whose LagerID is NULL or the empty GUID.
            If lagerID = Guid.Empty Then
                sql += "where ISNULL(inv.LagerID,'" & lagerID.ToString & "') <> '" & lagerID.ToString & "'" & vbCrLf
            Else
                sql += "where inv.LagerID = '" & lagerID.ToString & "'" & vbCrLf
            End If
            sql += "order by p.name,inv.Inventarnummer"

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Lists components whose HID starts with 'Komponenten'. It returns either active ones
        ''' (STATE 10) or, with selectDeleted, deleted ones (STATE 30); inactive ones (20) are never
        ''' returned.
        ''' </summary>
        Public Shared Function SelectAllComponents(ByVal ds As ISHDataSource, selectDeleted As Boolean) As DataTable
            Dim sql As String = "SELECT typ.NAME as Art,p.NAME as Bezeichnung,p.COMMENT,p.SERIALNR,p.SERIALNR2,asg.Id2 as RKV_ID,flieg.NAME as [Liegenschaft],fobj.NAME as [Objekt],raum.TUERSNR as [RaumText],kom.*,p.AUSDAT as [Abgangsdatum] FROM @schema.PIDX p" & vbCrLf
            sql += "INNER JOIN @schema.TYPES as typ on p.TYPE_UID = typ.TYPE_UID" & vbCrLf
            sql += "INNER JOIN @schema.OT_IT_KOMPONENTE as kom on p.UID = kom.UID" & vbCrLf
            ' Location comes from the assignment's ID2: its first six characters find the
            ' property, its first ten the object, and the full value the room. Because these are
            ' LEFT JOINs, an unassigned item still appears with NULL location columns, and an item
            ' with several assignments appears once per assignment.
            sql += "LEFT JOIN @schema.PIDX_ASSIGNS asg on p.hid = asg.id1" & vbCrLf
            sql += "LEFT JOIN fmsProject flieg on LEFT(asg.id2,6) = flieg.RKV_KEY" & vbCrLf
            sql += "LEFT JOIN fmsProject fobj on LEFT(asg.id2,10) = fobj.RKV_KEY" & vbCrLf
            sql += "LEFT JOIN QRR_RAUM raum on asg.id2 = raum.RKV_ID" & vbCrLf
            sql += "WHERE p.HID like 'Komponenten%' and p.STATE = " & If(selectDeleted, "30", "10") & vbCrLf
            sql += "ORDER by kom.kom_komponente"

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Full inventory export: the item, its location, asset data, and supplier and manufacturer
        ''' with their contacts. Rows are filtered to active or deleted like SelectAllComponents,
        ''' and to the current user's properties.
        ''' </summary>
        Public Shared Function SelectAllInventar(ByVal ds As ISHDataSource, selectDeleted As Boolean) As DataTable
            Dim sql As String = "SELECT typ.NAME as Art,p.NAME,asg.Id2 as RKV_ID,flieg.NAME as [Liegenschaft],fobj.NAME as [Objekt],obj.KBEZ as ObjektKurz,raum.TUERSNR as [Tuerschildnummer],raum.RAUMBUCHNUMMER," & vbCrLf
            sql += "inv.Anlagennummer,inv.Anlagenunternummer,inv.Kostenstelle,inv.Standort,inv.Anlagenklasse,inv.Anlagenklasse_Unter as Anlagenunterklasse,inv.Aktivierungsdatum,inv.Zuweisungsdatum," & vbCrLf
            sql += "inv.Inventarnummer,inv.Bezeichnung,inv.Bezeichnung2,inv.Seriennummer,inv.Anforderungsnummer,inv.HID,inv.UID," & vbCrLf
            ' Picks one cost center for the room from the cost rows of versions whose Bestand is
            ' non-zero, taking the one with the highest PROZENT. It is NULL when the room has no
            ' such row.
            sql += "(	select top 1 KOSTEN_ID from T_FM_BELEGKOSTEN kst" & vbCrLf
            sql += "	inner join T_FM_VERSION v on kst.VERS_ID = v.id and v.Bestand <> 0" & vbCrLf
            sql += "	where kst.RKV_ID = raum.RKV_ID" & vbCrLf
            sql += "	order by kst.RKV_ID,PROZENT desc) as KOSTENSTELLE_RAUM" & vbCrLf
            sql += ",p.SERIALNR, inv.Abteilung, inv.BANFB, inv.BANFE, inv.LagerID, inv.LagerName, inv.Ticketnummer, inv.Anwender_PNR, p.COMMENT,inv.AnschaffDatum" & vbCrLf
            sql += ",inv.Garantie, inv.G_frist_kurz, inv.Finanzierung, inv.AnschaffKosten, inv.Endegarantie, inv.Lieferdatum, p.AUSDAT,inv.Ausgabedatum" & vbCrLf
            sql += ", lif.Gewerk GewerkLieferant, her.Gewerk GewerkHersteller,lif.Firma FirmaLieferant, her.Firma FirmaHersteller" & vbCrLf
            sql += ", liefan.Ansprechperson LieferantAnsprech, heran.Ansprechperson HerstellerAnsprech" & vbCrLf
            sql += "FROM @schema.PIDX p" & vbCrLf
            sql += "INNER JOIN @schema.TYPES as typ on p.TYPE_UID = typ.TYPE_UID" & vbCrLf
            sql += "INNER JOIN @schema.OT_INVENTAR as inv on p.UID = inv.UID" & vbCrLf
            sql += "LEFT JOIN @schema.PIDX_ASSIGNS asg on p.hid = asg.id1" & vbCrLf
            sql += "LEFT JOIN fmsProject flieg on LEFT(asg.id2,6) = flieg.RKV_KEY" & vbCrLf
            sql += "LEFT JOIN fmsProject fobj on LEFT(asg.id2,10) = fobj.RKV_KEY" & vbCrLf
            ' The object short name matches when the ten-character prefix equals LIEGID, a hyphen
            ' and OBJID joined together.
            sql += "LEFT JOIN T_OBJEKT obj on LEFT(asg.id2,10) = obj.LIEGID + '-' + OBJ.OBJID" & vbCrLf
            sql += "LEFT JOIN QRR_RAUM raum on asg.id2 = raum.RKV_ID" & vbCrLf
            sql += "LEFT JOIN T_FIRMENVERWALTUNG lif on inv.LieferantID = lif.AutoId" & vbCrLf
            sql += "LEFT JOIN T_FIRMENVERWALTUNG her on inv.HerstellerID = her.AutoId" & vbCrLf
            sql += "LEFT JOIN T_FIRMENVERWALTUNG_ANSPRECHPARTNER liefan on inv.AnsprechpID = liefan.AutoId" & vbCrLf
            sql += "LEFT JOIN T_FIRMENVERWALTUNG_ANSPRECHPARTNER heran on inv.Hersansprech = heran.AutoId" & vbCrLf
            sql += "WHERE p.HID like 'INV%' and p.STATE = " & If(selectDeleted, "30", "10") & vbCrLf

            LoadLiegList(ds)

            ' The filter tests the property joined from the assignment. Items without an
            ' assignment have a NULL RKV_KEY and therefore drop out whenever the filter applies.
            If Not m_LiegSqlIN = String.Empty Then
                sql &= String.Format("AND (flieg.RKV_KEY in ({0}))", m_LiegSqlIN) & vbCrLf
            End If

            sql += "ORDER by inv.Inventarnummer"

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Lists component details for one product type. A Nothing type is sent as an empty string,
        ''' so the parameter value is never NULL.
        ''' </summary>
        Public Shared Function SelectComponentInfo(ByVal ds As ISHDataSource, produktArt As String) As DataTable
            Dim sql As String = "select  k.kom_bezeichnung Bezeichnung,k.kom_lieferant Lieferant,k.kom_asd" & vbCrLf
            sql += ",kom_seriennummer Seriennummer,k.kom_garantie Garantie,k.kom_finanzierung Finanzierung" & vbCrLf
            sql += ",k.kom_installation Installation,k.kom_endegarantie Garantieende,p.comment Bemerkung" & vbCrLf
            sql += "from @schema.pidx as p" & vbCrLf
            sql += "INNER JOIN @schema.OT_IT_KOMPONENTE as k on p.UID = k.UID" & vbCrLf
            sql += "where  p.HID like 'Komponenten%' and kom_produktart = @art" & vbCrLf
            sql += "order by p.NAME"

            Return ds.RunQuery(PrepareSql(sql), {ds.GetNewParameter("@art", If(produktArt, ""))})
        End Function

        ''' <summary>
        ''' Runs SelectComponentSummaryPerLieg on the thread pool so callers can await it.
        ''' </summary>
        Public Shared Function SelectComponentSummaryPerLiegAsync(ds As ISHDataSource) As Task(Of DataTable)
            Return Task.Run(Function() SelectComponentSummaryPerLieg(ds))
        End Function

        ''' <summary>
        ''' Counts active components that are in no storage, grouped by the Wirtschaftskoerper of
        ''' the property found through the first six characters of their location assignment. Only
        ''' assignments of the QuadrigaStandortAssignType kind count, and a component with two such
        ''' assignments is counted twice.
        ''' </summary>
        Public Shared Function SelectComponentSummaryPerLieg(ds As ISHDataSource) As DataTable
            Dim sql As String = "select l.Wirtschaftskoerper, count(*) as Anzahl, l.Wirtschaftskoerper + ' (' + CONVERT(nvarchar,count(*)) + ')' as Anzeige" & vbCrLf
            sql += "from @schema.PIDX_ASSIGNS as pa" & vbCrLf
            sql += "inner join @schema.PIDX as x on pa.id1 = x.hid" & vbCrLf
            sql += "INNER JOIN @schema.OT_IT_KOMPONENTE as kom on x.UID = kom.UID" & vbCrLf
            sql += "INNER JOIN T_LIEGENSCHAFT as l on left(pa.ID2,6) = l.LIEGID" & vbCrLf
            sql += "where x.state = 10 and pa.XID = '" & FixedGUIDs.QuadrigaStandortAssignType.ToString & "'" & vbCrLf
            sql += "AND kom.LagerID is NULL --AND pas.ID2 not in (select RKV_ID from ISH_TORRANOR.OT_IT_LAGER)" & vbCrLf
            sql += "group by l.Wirtschaftskoerper" & vbCrLf
            sql += "ORDER BY Anzahl DESC"

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Thread-pool wrapper around SelectInventorySummaryPerLieg.
        ''' </summary>
        Public Shared Function SelectInventorySummaryPerLiegAsync(ds As ISHDataSource) As Task(Of DataTable)
            Return Task.Run(Function() SelectInventorySummaryPerLieg(ds))
        End Function

        ''' <summary>
        ''' Inventory counterpart of SelectComponentSummaryPerLieg. It uses the
        ''' INV_RaumzuweisungAssignUID assignment type and is limited to the current user's
        ''' properties.
        ''' </summary>
        Public Shared Function SelectInventorySummaryPerLieg(ds As ISHDataSource) As DataTable
            Dim sql As String = "select l.Wirtschaftskoerper, count(*) as Anzahl, l.Wirtschaftskoerper + ' (' + CONVERT(nvarchar,count(*)) + ')' as Anzeige" & vbCrLf
            sql += "from @schema.PIDX_ASSIGNS as pa" & vbCrLf
            sql += "inner join @schema.PIDX as x on pa.id1 = x.hid" & vbCrLf
            sql += "INNER JOIN @schema.OT_INVENTAR as inv on x.UID = inv.UID" & vbCrLf
            sql += "INNER JOIN T_LIEGENSCHAFT as l on left(pa.ID2,6) = l.LIEGID" & vbCrLf
            sql += "where x.state = 10 and pa.XID = '" & FixedGUIDs.INV_RaumzuweisungAssignUID.ToString & "'" & vbCrLf
            sql += "AND inv.LagerID is NULL" & vbCrLf

            LoadLiegList(ds)

            ' LIEGID is compared against the six-character keys kept by LoadLiegList.
            If Not m_LiegSqlIN = String.Empty Then
                sql &= String.Format("AND (l.LIEGID in ({0}))", m_LiegSqlIN) & vbCrLf
            End If

            sql += "group by l.Wirtschaftskoerper" & vbCrLf
            sql += "ORDER BY Anzahl DESC"

            Return ds.RunQuery(PrepareSql(sql))
        End Function

        ''' <summary>
        ''' Thread-pool wrapper around SelectLagerTables; the whole DataSet is built on the worker
        ''' thread.
        ''' </summary>
        Public Shared Function SelectLagerTablesAsync(ByVal ds As ISHDataSource, mode As ImportType) As Task(Of DataSet)
            Return Task.Run(Function() SelectLagerTables(ds, mode))
        End Function

        ''' <summary>
        ''' Builds one DataSet for the storage overview. Table names have two parts split by ';':
        ''' 'Alle Lager;' for the combined summary and 'Name;RKV_ID' for each storage. Mode IT reads
        ''' components, and any other mode reads inventory.
        ''' </summary>
        Public Shared Function SelectLagerTables(ByVal ds As ISHDataSource, mode As ImportType) As DataSet
            Dim lagerDataSet As New DataSet("Lager")
            Dim unfilteredLagerTable As DataTable = SelectLager(ds)
            ' Deleted storages are dropped in memory through a DataView filter rather than in SQL.
            ' ToTable copies the remaining rows into a new table.
            Dim lagerTable As DataTable = New DataView(unfilteredLagerTable, "IsDeleted = 0", "", DataViewRowState.CurrentRows).ToTable

            If Not lagerTable Is Nothing Then
                Dim summaryTable As DataTable

                If mode = ImportType.IT Then
                    summaryTable = SelectComponentSummaryAlleLager(ds)
                Else
                    summaryTable = SelectInventorySummaryAlleLager(ds)
                End If
                ' The combined summary is added only when it has rows, whereas each storage table
                ' is added even when empty.
                If Not summaryTable Is Nothing AndAlso summaryTable.Rows.Count > 0 Then
                    summaryTable.TableName = "Alle Lager;"
                    lagerDataSet.Tables.Add(summaryTable)
                End If

                ' Each storage costs two more queries, its summary and its detail list, so the
                ' query count grows with the number of storages.
                For Each lagerRow As DataRow In lagerTable.Rows
                    Dim lagerDetailsTable As DataTable
                    Dim summaryByLagerTable As DataTable

                    If mode <> ImportType.IT Then
                        summaryByLagerTable = SelectInventorySummaryByLager(ds, lagerRow("ID"))
                    Else
                        summaryByLagerTable = SelectComponentSummaryByLager(ds, lagerRow("ID"))
                    End If

                    lagerDetailsTable = summaryByLagerTable
                    If Not lagerDetailsTable Is Nothing Then
                        ' Name plus RKV_ID must be unique among non-deleted storages, because the
                        ' DataSet rejects a second table with the same name.
                        lagerDetailsTable.TableName = lagerRow("Name") & ";" & lagerRow("RKV_ID")
                        With lagerDetailsTable.ExtendedProperties
                            If mode <> ImportType.IT Then
                                ' The detail table is stored in ExtendedProperties under
                                ' DetailList and the storage ID under LagerId. A consumer of one
                                ' table therefore finds both without another query.
                                .Add("DetailList", SelectInventoryInLagerDetails(ds, lagerRow("ID")))
                            Else
                                .Add("DetailList", SelectComponentsInLagerDetails(ds, lagerRow("ID")))
                            End If
                        End With

                        lagerDetailsTable.ExtendedProperties.Add("LagerId", lagerRow("ID"))

                        lagerDataSet.Tables.Add(lagerDetailsTable)
                    End If
                Next
            End If

            Return lagerDataSet

        End Function

        ''' <summary>
        ''' Asks the database function GetNextKomponentNr for the next number for this type and
        ''' prefix. It returns an empty string when no row comes back.
        ''' </summary>
        Public Shared Function GetNextKomponentNumber(ByVal ds As ISHDataSource, typeUid As Guid, praefix As String) As String

            Dim result As String = ""

            Dim sql As String = "SELECT [dbo].[GetNextKomponentNr](@tuid,@pre)"

            Dim params As New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@tuid", typeUid))
            params.Add(ds.GetNewParameter("@pre", praefix))

            Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), params.ToArray)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' The first column of the first row holds the scalar value; a DBNull there becomes
                ' an empty string through ToString.
                result = dt.Rows(0)(0).ToString
            End If

            Return result
        End Function

        Public Shared Function SelectIPs(ByVal ds As ISHDataSource, RangeFrom As String, RangeTo As String) As DataTable

            Dim sql As String = "SELECT *, '' as BearbeiterName, '' as SortableIP FROM @schema.OT_IT_IP WHERE IP >= @from AND IP <= @to" & vbCrLf
            sql += "ORDER BY IP"

            Dim params As New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@from", GetSortableIP(RangeFrom)))
            params.Add(ds.GetNewParameter("@to", GetSortableIP(RangeTo)))

            Dim result As DataTable = ds.RunQuery(PrepareSql(sql), params.ToArray)

            ' The two blank columns added in SQL are filled per row. BearbeiterName comes from
            ' FMPerson.PNRs2Names with the stored Bearbeiter value and ';' as separator, and
            ' SortableIP is computed again from the stored IP.
            For Each row As DataRow In result.Rows
                row("BearbeiterName") = FMPerson.PNRs2Names(ds, row("Bearbeiter").ToString, ";")
                row("SortableIP") = GetSortableIP(row("IP").ToString)
            Next
            ' AcceptChanges keeps the rows in the Unchanged state, so the filled-in columns do not
            ' count as pending edits.
            result.AcceptChanges()

            Return result
        End Function

        Private Shared Function GetSortableIP(IP As String) As String
            Dim result As String = ""
            Dim iparr() As String = IP.Split("."c)

            If iparr.Length = 4 Then
                result = iparr(0).PadLeft(3, "0"c) & "." & iparr(1).PadLeft(3, "0"c) & "." &
                    iparr(2).PadLeft(3, "0"c) & "." & iparr(3).PadLeft(3, "0"c)
            End If

            Return result
        End Function

        Public Shared Function IPExists(ByVal ds As ISHDataSource, IP As String) As Boolean

            Dim sql As String = "SELECT * FROM @schema.OT_IT_IP WHERE IP = @ip"
            Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), {ds.GetNewParameter("@ip", GetSortableIP(IP))})

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Deletes by the padded form, matching how SaveIP stores addresses.
        ''' </summary>
        Public Shared Sub DeleteIP(ByVal ds As ISHDataSource, IP As String)

            Dim sql As String = "DELETE FROM @schema.OT_IT_IP WHERE IP = @ip"
            ds.ExcecuteNonQuery(PrepareSql(sql), {ds.GetNewParameter("@ip", GetSortableIP(IP))})

        End Sub

        ''' <summary>
        ''' Saves one IP row: the existence check decides between UPDATE and INSERT, and an update
        ''' changes only Hostname and Bearbeiter. Both values go through ToString, so DBNull values
        ''' are written as empty strings.
        ''' </summary>
        Public Shared Sub SaveIP(ByVal ds As ISHDataSource, Row As DataRow)

            Dim sql As String = ""
            If IPExists(ds, CStr(Row("IP"))) Then
                sql = "UPDATE @schema.OT_IT_IP SET Hostname = @host, Bearbeiter = @bear WHERE IP = @ip"
            Else
                sql = "INSERT INTO @schema.OT_IT_IP (IP,Hostname,Bearbeiter) VALUES (@ip,@host,@bear)"
            End If
            ds.ExcecuteNonQuery(PrepareSql(sql), {ds.GetNewParameter("@ip", GetSortableIP(Row("IP").ToString)),
                                                  ds.GetNewParameter("@host", Row("Hostname").ToString),
                                                  ds.GetNewParameter("@bear", Row("Bearbeiter").ToString)})

        End Sub

        ''' <summary>
        ''' Fills the property list on the first call in the process and again whenever another
        ''' user has become current; calls for the same user reuse the list and SQL fragment.
        ''' </summary>
        Private Shared Function LoadLiegList(ByVal ds As ISHDataSource)
            If m_LiegList Is Nothing OrElse m_LiegUserID <> PlugInManager.Instance.SecurityProvider.CurrentUser.ID Then
                m_LiegUserID = PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                m_LiegList = New HashSet(Of String)

                ' Only the projects returned for the current user feed the list.
                Dim dt As DataTable = FMCommon.GetProjectsByUserID(ds, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

                If dt.Rows.Count > 0 Then
                    For Each liegRow As DataRow In dt.Rows
                        ' Only six-character keys are kept. The filters built from this list
                        ' compare them with values taken as the first six characters of an RKV
                        ' code, or with values joined on such a prefix.
                        If liegRow("RKV_KEY").ToString.Length = 6 AndAlso
                            Not m_LiegList.Contains(liegRow("RKV_KEY").ToString) Then
                            m_LiegList.Add(liegRow("RKV_KEY").ToString)
                        End If
                    Next
                End If

                ' Builds the IN list body: keys 123456 and 234567 give '123456','234567', and any
                ' single quote inside a key is doubled. This assignment always yields at least two
                ' quote characters. After a load, the callers' String.Empty check therefore always
                ' passes and the filter is always appended; an empty key set becomes IN ('').
                m_LiegSqlIN = "'" & Join(m_LiegList.Select(Function(key) key.Replace("'", "''")).ToArray, "','") & "'"
            End If
        End Function

    End Class
End Namespace

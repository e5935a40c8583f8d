Imports System.Data.Common
Imports ISH.XMLStructure

Namespace ModuleLayers.ITDoc

    ''' <summary>
    ''' Inventar und Inventur: inventory numbers, the inventory of a room, stock-takings
    ''' (PIDX_INVENTORY_HEADER) with their elements (PIDX_INVENTORY_ELEMENTS), and the QR-code scan
    ''' data (PIDX_INVENTORY_SCAN) with its import protocol (PIDX_INVENTORY_PROTOCOL).
    ''' </summary>
    Public Class DBLayerInventar
        Inherits Data

        ''' <summary>
        ''' State of an open stock-taking; CloseInventur sets Closed.
        ''' </summary>
        Public Const InventurOpen As Integer = 10
        Public Const InventurClosed As Integer = 20

        ''' <summary>
        ''' The number after the numerically highest inventory HID "INV-n" ("INV-10" follows
        ''' "INV-9"), keeping its width ("0010" follows "0009"); "1" for the first one.
        ''' </summary>
        Public Shared Function GetNextInventarHID(ds As ISHDataSource) As String
            Dim numbers = ds.RunQuery(PrepareSql("SELECT HID FROM @schema.PIDX WHERE HID LIKE 'INV-%' AND INTEND=1")).Rows.Cast(Of DataRow) _
                .Select(Function(row) New HID(row("HID").ToString).Part).Where(Function(part) IsNumeric(part)).ToList
            If numbers.Count = 0 Then Return "1"
            Dim last = numbers.OrderBy(Function(part) CLng(part)).Last
            Return (CLng(last) + 1).ToString.PadLeft(last.Length, "0"c)
        End Function

        ''' <summary>
        ''' The inventory's main list (InventarMainList): every active inventory element that is no template,
        ''' with its store, room and the names of its property, building and floor.
        ''' </summary>
        Public Shared Function SelectInventarMainList(ds As ISHDataSource) As DataTable
            ' Location names come from prefixes of the room's RKV id: the first 6 characters match a
            ' property, the first 10 a building (stored as liegid + '-' + objid), and the first 14 a
            ' floor. ROW_NUMBER keeps one name per rkv_id where sources overlap; UNION alone only
            ' drops identical pairs. Only rows with STATE=10 and a hid not starting with '@' are
            ' listed.
            Dim sqlStr = "
declare @tabLiegNames table ( rkv_id nvarchar(100) index ix1, name nvarchar(500))

insert into @tabLiegNames
select rkv_id,name from
(
	select *, ROW_NUMBER() over (partition by rkv_id order by rkv_id) rownum from
	(
		select l.liegid as RKV_ID, l.Wirtschaftskoerper as [NAME] from T_LIEGENSCHAFT l
		union 
		select o.liegid + '-' + o.OBJID as RKV_ID, o.BEZ as [NAME] from T_OBJEKT o
		union
		select RKV_KEY as RKV_ID,Name as [NAME] from fmsProject f where f.ClassId=2
		union
		select RKV_KEY as RKV_ID,Name as [NAME] from fmsProject f where f.ClassId=3
		union
		select RKV_KEY as RKV_ID,Name as [NAME] from fmsProject f where f.ClassId=4
	) as x1
) as x2 where x2.rownum=1


select 
invlag.Name as LagerName,
--isnull(lieg.Wirtschaftskoerper,fmsProjLieg.Name) ASSIGN_Liegenschaft,
--isnull(obj.BEZ,fmsProjObj.Name) ASSIGN_Objekt,
--fmsProjGes.Name ASSIGN_Geschoss,
tabLieg.name ASSIGN_Liegenschaft,
tabobj.name ASSIGN_Objekt,
tabGes.name ASSIGN_Geschoss,
qrr.TUERSNR ASSIGN_Raum,
inv.Bezeichnung,
inv.Inventarnummer,
inv.Anlagennummer,
inv.Kostenstelle,
inv.Anforderungsnummer,
inv.Typ,
inv.AnschaffKosten,
inv.AnschaffDatum,
inv.Laenge,
inv.Breite,
inv.Hoehe,
inv.hid,
inv.uid,
pasg.id2 as ASSIGN_RKV_ID,
inv.LagerID,
p.TYPE_UID,
p.COMMENT
from ish_torranor.OT_INVENTAR inv
inner join ish_Torranor.pidx p on inv.UID = p.UID
left join ish_torranor.PIDX_ASSIGNS pasg on inv.HID = pasg.id1 and pasg.XID = 'BA1843A6-66B5-42FA-B232-005B224181C7'
left join rkv.QRR_RAUM qrr on pasg.ID2 = qrr.RKV_ID
left join ish_torranor.OT_IT_LAGER invlag on inv.LagerID = invlag.ID

left join @tabLiegNames tabLieg on left(pasg.ID2,6) = tabLieg.rkv_id
left join @tabLiegNames tabObj on left(pasg.ID2,10) = tabObj.rkv_id
left join @tabLiegNames tabGes on left(pasg.ID2,14) = tabGes.rkv_id

--left join T_LIEGENSCHAFT lieg on lieg.LIEGID = left(pasg.ID2,6)
--left join T_OBJEKT obj on obj.LIEGID + '-' + obj.OBJID = left(pasg.ID2,10)
--left join fmsProject fmsProjLieg on fmsProjLieg.RKV_KEY = left(pasg.ID2,6)
--left join fmsProject fmsProjObj on fmsProjObj.RKV_KEY = left(pasg.ID2,10)
--left join fmsProject fmsProjGes on fmsProjGes.RKV_KEY = left(pasg.ID2,14)
where p.STATE=10 and not p.hid like '@%'"

            Return ds.RunQuery(sqlStr)
        End Function

        ''' <summary>
        ''' The inventory elements assigned to a room.
        ''' </summary>
        Public Shared Function SelectInventoryList(ds As ISHDataSource, rkvId As String) As DataTable
            Dim sql As String = "SELECT PIDX.*, INV.Inventarnummer, ASG.ID2 AS RKV_ID FROM @schema.PIDX AS PIDX" & vbCrLf
            sql &= "INNER JOIN @schema.OT_INVENTAR AS INV ON PIDX.UID = INV.UID" & vbCrLf
            sql &= "INNER JOIN @schema.PIDX_ASSIGNS AS ASG ON ASG.ID1 = PIDX.HID AND ASG.XID = @xid" & vbCrLf
            sql &= "WHERE ASG.ID2 = @rkvid AND PIDX.STATE <> @deleted ORDER BY INV.Inventarnummer"
            Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@xid", FixedGUIDs.INV_RaumzuweisungAssignUID), ds.GetNewParameter("@rkvid", rkvId),
                               ds.GetNewParameter("@deleted", CInt(PIDXEntryState.Deleted)))
        End Function

        ''' <summary>
        ''' The inventory elements of the rooms whose id starts with the object key, as the scan
        ''' import compares them: each marked "020" (not scanned) until a scan says otherwise.
        ''' </summary>
        Public Shared Function SelectInventoryForRKVID(ds As ISHDataSource, objectKey As String) As DataTable
            Dim sql As String = "SELECT PIDX.UID, PIDX.HID AS ORIG_HID, PIDX.NAME, INV.Inventarnummer, ASG.ID2 AS RKV_ID," & vbCrLf
            sql &= "1 AS Import, '020' AS SORT, 'nicht gescannt' AS Action FROM @schema.PIDX AS PIDX" & vbCrLf
            sql &= "INNER JOIN @schema.OT_INVENTAR AS INV ON PIDX.UID = INV.UID" & vbCrLf
            sql &= "INNER JOIN @schema.PIDX_ASSIGNS AS ASG ON ASG.ID1 = PIDX.HID AND ASG.XID = @xid" & vbCrLf
            sql &= "WHERE ASG.ID2 LIKE @key AND PIDX.STATE <> @deleted"
            Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@xid", FixedGUIDs.INV_RaumzuweisungAssignUID), ds.GetNewParameter("@key", objectKey & "%"),
                               ds.GetNewParameter("@deleted", CInt(PIDXEntryState.Deleted)))
        End Function

#Region "Inventur"

        ''' <summary>
        ''' The stock-takings, newest first; only the open ones unless showClosed.
        ''' </summary>
        Public Shared Function LoadInventur(ds As ISHDataSource, showClosed As Boolean) As DataTable
            Dim sql As String = "SELECT * FROM @schema.PIDX_INVENTORY_HEADER WHERE @closed = 1 OR STATE = @open ORDER BY DATE_BEGINN DESC"
            Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@closed", If(showClosed, 1, 0)), ds.GetNewParameter("@open", InventurOpen))
        End Function

        Public Shared Function LoadInventurElements(ds As ISHDataSource, inventoryUid As Guid) As DataTable
            Dim sql As String = "SELECT E.*, PIDX.HID, PIDX.NAME, INV.Inventarnummer FROM @schema.PIDX_INVENTORY_ELEMENTS AS E" & vbCrLf
            sql &= "INNER JOIN @schema.PIDX AS PIDX ON E.PIDX_UID = PIDX.UID" & vbCrLf
            sql &= "LEFT JOIN @schema.OT_INVENTAR AS INV ON INV.UID = PIDX.UID" & vbCrLf
            sql &= "WHERE E.INVENTORY_UID = @uid ORDER BY PIDX.HID"
            Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@uid", inventoryUid))
        End Function

        ''' <summary>
        ''' The scans of the element's inventory number, newest first.
        ''' </summary>
        Public Shared Function LoadInventurElementChanges(ds As ISHDataSource, elementUid As Guid) As DataTable
            Dim sql As String = "SELECT SCAN.* FROM @schema.PIDX_INVENTORY_SCAN AS SCAN" & vbCrLf
            sql &= "INNER JOIN @schema.OT_INVENTAR AS INV ON SCAN.INVENTARNUMMER = INV.Inventarnummer" & vbCrLf
            sql &= "WHERE INV.UID = @uid ORDER BY SCAN.SCAN_DATE DESC"
            Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@uid", elementUid))
        End Function

        ''' <summary>
        ''' Stores a new, open stock-taking from the row of the creation dialog.
        ''' </summary>
        Public Shared Sub InsertInventur(ds As ISHDataSource, row As DataRow, userId As Integer)
            Dim sql As String = "INSERT INTO @schema.PIDX_INVENTORY_HEADER (INVENTORY_UID,APPSPACE_UID,NAME,DATE_BEGINN,ALLOW_NEW_ELEMENTS,STATE,CRUID,CRDAT,CHUID,CHDAT)" & vbCrLf
            sql &= "VALUES (@uid,@appspace,@name,@begin,@allownew,@state,@user,@now,@user,@now)"
            ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@uid", row("INVENTORY_UID")), ds.GetNewParameter("@appspace", row("APPSPACE_UID")),
                                ds.GetNewParameter("@name", If(row.Table.Columns.Contains("NAME"), row("NAME"), DBNull.Value)), ds.GetNewParameter("@begin", row("DATE_BEGINN")),
                                ds.GetNewParameter("@allownew", row("ALLOW_NEW_ELEMENTS")), ds.GetNewParameter("@state", InventurOpen),
                                ds.GetNewParameter("@user", userId), ds.GetNewParameter("@now", Now))
        End Sub

        ''' <summary>
        ''' Stores the planned elements of a stock-taking; each row names its element by UID.
        ''' </summary>
        Public Shared Sub InsertInventurElements(ds As ISHDataSource, elements As DataTable, inventoryUid As Guid)
            Dim sql As String = PrepareSql("INSERT INTO @schema.PIDX_INVENTORY_ELEMENTS (INVENTORY_ELEMENT_UID,INVENTORY_UID,PIDX_UID,IS_PLANNED,CRUID,CRDAT,CHUID,CHDAT) VALUES (@uid,@inventory,@pidx,@planned,@cruid,@crdat,@chuid,@chdat)")
            For Each row As DataRow In elements.Rows
                ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@uid", row("INVENTORY_ELEMENT_UID")), ds.GetNewParameter("@inventory", inventoryUid),
                                    ds.GetNewParameter("@pidx", row("UID")), ds.GetNewParameter("@planned", row("IS_PLANNED")),
                                    ds.GetNewParameter("@cruid", row("CRUID")), ds.GetNewParameter("@crdat", row("CRDAT")),
                                    ds.GetNewParameter("@chuid", row("CHUID")), ds.GetNewParameter("@chdat", row("CHDAT")))
            Next
        End Sub

        ''' <summary>
        ''' Marks each element of the stock-taking with its latest scan since the stock-taking
        ''' began; an element not scanned keeps no scan date.
        ''' </summary>
        Public Shared Function ApplyInventoryScanDataChanges(ds As ISHDataSource, inventoryUid As Guid, infrastructureContainer As InfrastructureContainer) As Boolean
            Dim sql As String = "UPDATE @schema.PIDX_INVENTORY_ELEMENTS SET SCAN_DATE = (SELECT MAX(SCAN.SCAN_DATE) FROM @schema.PIDX_INVENTORY_SCAN AS SCAN" & vbCrLf
            sql &= "INNER JOIN @schema.OT_INVENTAR AS INV ON SCAN.INVENTARNUMMER = INV.Inventarnummer" & vbCrLf
            sql &= "INNER JOIN @schema.PIDX_INVENTORY_HEADER AS H ON H.INVENTORY_UID = @uid" & vbCrLf
            sql &= "WHERE INV.UID = PIDX_INVENTORY_ELEMENTS.PIDX_UID AND SCAN.SCAN_DATE >= H.DATE_BEGINN)" & vbCrLf
            sql &= "WHERE INVENTORY_UID = @uid"
            Return ds.ExcecuteNonQuery(PrepareSql(sql), ds.GetNewParameter("@uid", inventoryUid))
        End Function

        Public Shared Sub CloseInventur(ds As ISHDataSource, inventoryUid As Guid, userId As Integer)
            ds.ExcecuteNonQuery(PrepareSql("UPDATE @schema.PIDX_INVENTORY_HEADER SET STATE=@state, DATE_END=@now, CHUID=@user, CHDAT=@now WHERE INVENTORY_UID=@uid"),
                                ds.GetNewParameter("@state", InventurClosed), ds.GetNewParameter("@now", Now), ds.GetNewParameter("@user", userId),
                                ds.GetNewParameter("@uid", inventoryUid))
        End Sub

#End Region

#Region "Scan data"

        ''' <summary>
        ''' Stores one line of a scan file: the scanned code (an inventory number or a room), the
        ''' line's further information and when it was scanned.
        ''' </summary>
        Public Shared Sub InsertScanRow(ds As ISHDataSource, inventarnummer As String, info As String, scanDate As Date, fileName As String, importId As Guid)
            ds.ExcecuteNonQuery(PrepareSql("INSERT INTO @schema.PIDX_INVENTORY_SCAN (IMPORT_ID,INVENTARNUMMER,SCAN_INFO,SCAN_DATE,FILENAME) VALUES (@import,@nr,@info,@date,@file)"),
                                ds.GetNewParameter("@import", importId), ds.GetNewParameter("@nr", inventarnummer), ds.GetNewParameter("@info", info),
                                ds.GetNewParameter("@date", scanDate), ds.GetNewParameter("@file", fileName))
        End Sub

        ''' <summary>
        ''' Stores the analysed rows of an import: what was recorded, what was scanned and what
        ''' the import does with it.
        ''' </summary>
        Public Shared Sub SaveProtocol(ds As ISHDataSource, protocol As DataTable, importId As Guid)
            Dim sql As String = PrepareSql("INSERT INTO @schema.PIDX_INVENTORY_PROTOCOL (IMPORT_ID,INVENTARNUMMER,RKV_ID,SCANNED_RKV_ID,ACTION,IMPORT,FILENAME) VALUES (@import,@nr,@rkv,@scanned,@action,@doimport,@file)")
            For Each row As DataRow In protocol.Rows
                ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@import", importId), ds.GetNewParameter("@nr", row("Inventarnummer")),
                                    ds.GetNewParameter("@rkv", row("RKV_ID")), ds.GetNewParameter("@scanned", row("ScannedRoomID")),
                                    ds.GetNewParameter("@action", row("Action")), ds.GetNewParameter("@doimport", row("Import")),
                                    ds.GetNewParameter("@file", row("Filename")))
            Next
        End Sub

#End Region

    End Class

End Namespace

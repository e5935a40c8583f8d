' Shared data-access helpers that run SQL through an ISHDataSource. One copies a template
' Liegenschaft's missing element rows and their common attribute rows into temporary tables for a
' target. One returns the field-level change history of an element, and one lists stocktaking
' items for export. The template sync runs two batches in a fixed order, because the second joins
' the rows the first produced.
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure

Public Class DBLayer

    Public Shared Sub QuadrigaElementUpdateRKVID(ds As ISHDataSource, HID As String, RKVID As String, AppSpace As ApplicationSpace, typeUid As Guid)
    End Sub

    ''' <summary>
    ''' Both batches insert only into #Sync_PIDX and #Sync_ot_wi_common. Neither batch creates these
    ''' temporary tables, so they must already exist on the connection ds uses; no ISH_TORRANOR
    ''' table is written here.
    ''' </summary>
    Public Shared Sub SyncLiegenschaftFromTemplate(ds As ISHDataSource, template As HID, targetLiegID As String, targetObjID As String)
        ' Copies each template PIDX row whose HID has no counterpart under the target. The EXCEPT
        ' maps existing target HIDs back into template form and removes them, so a rerun only adds
        ' what is still missing. Copies get a new UID, user 0 and the current time. RKV_ID is set
        ' for the two listed type UIDs and is NULL otherwise, and for the first type NAME comes
        ' from T_LIEGENSCHAFT.
        Dim SyncPidx As String = "
		DECLARE @templateRKVID NVARCHAR(100) = @templateLiegID + '-' + @templateObjID
		DECLARE @targetRKVID NVARCHAR(100) = '01-' + @liegID + '-' + @objID

		INSERT INTO #Sync_PIDX (
			[UID]
			, [RKV_ID]
			, [GEWERK_ID]
			, [HID]
			, [HID_TYPEID]
			, [TYPEID]
			, [STATE]
			, [CHILDS]
			, [INTEND]
			, [NAME]
			, [DESCRIPTION]
			, [COMMENT]
			, [SERIALNR]
			, [SERIALNR2]
			, [AMOUNT]
			, [CHUID]
			, [CHDAT]
			, [CRUID]
			, [CRDAT]
			, [SORT_EXPRESSION]
			, [SORT_TYPE]
			, [SORT_VALUE]
			, [PREDECESSOR]
			, [AUSDAT]
			, [TYPE_UID]
			, [REF_TEMPLATE_UID]
			)
		SELECT NEWID() uid
			, CASE type_uid
				WHEN '29B8B402-AC84-4369-B203-6BD46A06FB15'
					THEN @liegid
				WHEN 'C833182E-6602-4318-BC18-71D2EBC9B141'
					THEN @liegid + '-' + @objid
				END rkv_id
			, [GEWERK_ID]
			, CASE type_uid
				WHEN '29B8B402-AC84-4369-B203-6BD46A06FB15'
					THEN replace(hid, @templateliegid, '01-' + @liegid)
				WHEN 'C833182E-6602-4318-BC18-71D2EBC9B141'
					THEN replace(hid, @templaterkvid, @targetrkvid)
				ELSE replace(hid, @templaterkvid + '-', @targetrkvid + '-')
				END hid
			, [HID_TYPEID]
			, [TYPEID]
			, [STATE]
			, [CHILDS]
			, [INTEND]
			, CASE type_uid
				WHEN '29B8B402-AC84-4369-B203-6BD46A06FB15'
					THEN (
							SELECT TOP 1 wirtschaftskoerper
							FROM T_LIEGENSCHAFT
							WHERE liegid = @liegid
							)
					else [NAME]
				END name
			, [DESCRIPTION]
			, [COMMENT]
			, [SERIALNR]
			, [SERIALNR2]
			, [AMOUNT]
			, 0 CHUID
			, getdate() CHDAT
			, 0 CRUID
			,getdate() CRDAT
			, [SORT_EXPRESSION]
			, [SORT_TYPE]
			, [SORT_VALUE]
			, [PREDECESSOR]
			, [AUSDAT]
			, [TYPE_UID]
			, [REF_TEMPLATE_UID]
		FROM ISH_TORRANOR.pidx
		WHERE hid IN (
				SELECT hid
				FROM ISH_TORRANOR.pidx
				WHERE hid = @templateLiegID
					OR left(hid, 13) = @templaterkvid
		
				EXCEPT -- Bei HIDs der Liegenschaft die LIEG-ID durch die der Templates ersetzen und durch den EXCEPT die noch fehlenden HIDs ermitteln
		
				SELECT CASE type_uid
						WHEN '29B8B402-AC84-4369-B203-6BD46A06FB15'
							THEN replace(hid, '01-' + @liegid, @templateliegid)
						WHEN 'C833182E-6602-4318-BC18-71D2EBC9B141'
							THEN replace(hid, @targetrkvid, @templaterkvid)
						ELSE replace(hid, @targetrkvid + '-', @templaterkvid + '-')
						END hid
				FROM ISH_TORRANOR.PIDX
				WHERE hid = '01-' + @liegid
					OR left(hid, 13) = @targetrkvid
				)

select @@rowcount
				"

        ' Copies the template's missing OT_WI_COMMON rows, taking UID and HID from the matching
        ' #Sync_PIDX row; a row without a match gets NULL for both. With liegid 123456 and objid
        ' 007, the target HIDs are 01-123456 and 01-123456-007, which are the nine and thirteen
        ' characters that len(hid) and left(hid, 13) test.
        Dim SyncWiCommon As String = "
DECLARE @templateRKVID NVARCHAR(100) = @templateLiegID + '-' + @templateObjID
DECLARE @targetRKVID NVARCHAR(100) = '01-' + @liegID + '-' + @objID

INSERT INTO #Sync_ot_wi_common (
	[UID]
	, [HID]
	, [HID_TYPEID]
	, [GLTKEY]
	, [GLTBEZ]
	, [INTEND]
	, [ANGEW_NORMEN]
	, [Barcode]
	, [ELEM_BEZ_KURZ]
	, [Eigentuemer]
	, [Betreiber]
	, [Alarmierung]
	, [Hersteller]
	, [Lieferant]
	, [GeraeteVerantwortlicher_PNR]
	, [GeraeteVerantwortlicher_NAME]
	, [Ansprechpartner_NAME]
	, [Ansprechpartner_PNR]
	, [Betriebsstatus]
	, [Anschaffungsdatum]
	, [Baujahr]
	, [Inbetriebname]
	, [TechLebensende]
	, [Typenbezeichnung]
	, [PRUEFNUMMER]
	, [GEW_BEGINN]
	, [GEW_ENDE]
	, [Funktionstraeger_PNR]
	, [Funktionstraeger_NAME]
	, [Errichtungsgrundlage]
	, [Gueltig]
	, [Kostenstelle]
	, [Durchfuehrender_PNR]
	, [Durchfuehrender_NAME]
	, [Type]
	, [Heizungsart]
	, [Brennstoff]
	, [Regelung]
	, [Visualisierung]
	, [Eichfaehig]
	, [Nennleistung]
	, [Volumen]
	)
SELECT pidx.uid
	, pidx.hid
	, wi.[HID_TYPEID]
	, [GLTKEY]
	, [GLTBEZ]
	, wi.[INTEND]
	, [ANGEW_NORMEN]
	, [Barcode]
	, [ELEM_BEZ_KURZ]
	, [Eigentuemer]
	, [Betreiber]
	, [Alarmierung]
	, [Hersteller]
	, [Lieferant]
	, [GeraeteVerantwortlicher_PNR]
	, [GeraeteVerantwortlicher_NAME]
	, [Ansprechpartner_NAME]
	, [Ansprechpartner_PNR]
	, [Betriebsstatus]
	, [Anschaffungsdatum]
	, [Baujahr]
	, [Inbetriebname]
	, [TechLebensende]
	, [Typenbezeichnung]
	, [PRUEFNUMMER]
	, [GEW_BEGINN]
	, [GEW_ENDE]
	, [Funktionstraeger_PNR]
	, [Funktionstraeger_NAME]
	, [Errichtungsgrundlage]
	, [Gueltig]
	, [Kostenstelle]
	, [Durchfuehrender_PNR]
	, [Durchfuehrender_NAME]
	, [Type]
	, [Heizungsart]
	, [Brennstoff]
	, [Regelung]
	, [Visualisierung]
	, [Eichfaehig]
	, [Nennleistung]
	, [Volumen]
FROM ISH_TORRANOR.OT_WI_COMMON wi
LEFT JOIN #Sync_PIDX pidx ON (pidx.hid = replace(wi.hid, @templateliegid, '01-' + @liegid))
	OR pidx.hid = replace(wi.hid, @templaterkvid, @targetrkvid)
WHERE wi.hid IN (
		SELECT hid
		FROM ISH_TORRANOR.OT_WI_COMMON
		WHERE hid = @templateLiegID
			OR left(hid, 13) = @templaterkvid
		
		EXCEPT -- Bei HIDs der Liegenschaft die LIEG-ID durch die der Templates ersetzen und durch den EXCEPT die noch fehlenden HIDs ermitteln
		
		SELECT CASE len(hid)
				WHEN 9
					THEN replace(hid, '01-' + @liegid, @templateliegid)
				WHEN 13
					THEN replace(hid, @targetrkvid, @templaterkvid)
				ELSE replace(hid, @targetrkvid + '-', @templaterkvid + '-')
				END hid
		FROM ISH_TORRANOR.OT_WI_COMMON
		WHERE hid = '01-' + @liegid
			OR left(hid, 13) = @targetrkvid
		)

select @@rowcount
"

        ' SyncPidx must run first because SyncWiCommon reads #Sync_PIDX.
        Dim SyncQueries() As String = New String() {SyncPidx, SyncWiCommon}

        For Each query In SyncQueries
            ' The template's Liegenschaft ID comes from template.Parent(1) and its object ID from
            ' template.Part. Each batch ends with select @@rowcount, so cell (0)(0) holds the
            ' number of rows it inserted.
            Dim rowCount = ds.RunQueryTimeOut(query, 300,
                ds.GetNewParameter("liegid", targetLiegID),
                ds.GetNewParameter("templateLiegID", template.Parent(1).ToString),
                ds.GetNewParameter("templateObjID", template.Part.ToString),
                ds.GetNewParameter("objid", targetObjID)
                              ).AsEnumerable()(0)(0)
        Next
    End Sub

    ''' <summary>
    ''' Returns one row per recorded change to the element with this UID in the given table, newest
    ''' first. Changes with equal old and new values are dropped, with NULL counting as empty, and
    ''' the field name falls back to the raw FieldName when TYPE_FIELDS has no display name.
    ''' </summary>
    Public Shared Function QueryDataHistory(ds As ISHDataSource, UID As String, TableName As String) As DataTable
        ' Styles 104 and 108 give dd.mm.yyyy and hh:mi:ss. The raw UpdateDate is returned as well.
        Dim sql = "select ISNULL(f.DISPLAY_NAME,c.FieldName) as Feldname,c.OldValue as [Alter Wert],c.NewValue as [Neuer Wert],convert(nvarchar,c.UpdateDate, 104) + ' ' + convert(nvarchar,c.UpdateDate,108) as Zeitpunkt,c.UserName as Benutzer, c.UpdateDate" & vbCrLf
        sql += "from @schema.PIDX as p" & vbCrLf
        sql += "inner join T_FM_CHANGETRACKING as c on p.UID = c.PrimaryKeyValue" & vbCrLf
        sql += "left join @schema.TYPE_FIELDS as f on c.FieldName = f.NAME and p.TYPE_UID = f.TYPE_UID" & vbCrLf
        sql += "WHERE p.UID = @uid and c.TableName = @tablename and ISNULL(c.OldValue,'') <> ISNULL(c.NewValue,'')" & vbCrLf
        sql += "order by c.UpdateDate desc" & vbCrLf

        ' @schema is not bound; the text goes through PrepareSql first, and only @uid and
        ' @tablename are parameters.
        Return ds.RunQuery(Framework.Core.Data.PrepareSql(sql), ds.GetNewParameter("@uid", UID), ds.GetNewParameter("@tablename", TableName))
    End Function

    ''' <summary>The items of the selected stocktakings (their UIDs, each followed by a comma) as the Excel export writes them.</summary>
    Public Shared Function SelectInventurExport(ds As ISHDataSource, inventurHeaderIds As String) As DataTable
        ' Standort is the literal Lager when LagerID is set, and otherwise the door number of the
        ' room linked through PIDX_ASSIGNS with the fixed XID. Items with no such link still
        ' appear, with a NULL Standort.
        Dim Query = "
select inv.Anforderungsnummer Rechnungsnummer,inv.BANFE Positionsnummer,ish_torranor.GetHIDPart(inv.hid,1,1) Inventarnummer,
p.Name,inv.AnschaffDatum Rechnungsdatum, inv.BANFB [BA-Nummer],case when inv.LagerID is null then qrr.TUERSNR else 'Lager' end Standort,
inv.Kostenstelle
from ish_torranor.PIDX_INVENTORY_HEADER invHead
inner join ish_torranor.PIDX_INVENTORY_ELEMENTS invElem on invHead.INVENTORY_UID = invElem.INVENTORY_UID
inner join ish_torranor.PIDX p on invElem.PIDX_UID = p.UID
inner join ish_torranor.OT_INVENTAR inv on invElem.PIDX_UID = inv.UID
left join ish_torranor.PIDX_ASSIGNS pasg on p.HID = pasg.ID1 and pasg.XID='BA1843A6-66B5-42FA-B232-005B224181C7'
--left join ish_torranor.OT_IT_LAGER lager on inv.LagerID = lager.ID
left join rkv.QRR_RAUM qrr on pasg.id2 = qrr.RKV_ID
where invHead.INVENTORY_UID in (select pnr from dbo.spSplitString(@invHeaderIds,','))"
        ' The whole ID list is bound as one string and split on commas inside SQL by
        ' spSplitString.
        Return ds.RunQuery(Query, ds.GetNewParameter("@invHeaderIds", inventurHeaderIds))
    End Function
End Class

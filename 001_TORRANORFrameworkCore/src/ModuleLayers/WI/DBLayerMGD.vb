' Reads and writes MGD device data in the ISH_TORRANOR tables (OT_MGD, PIDX, test heads and
' positions, defects, instructions and reserved numbers) by building SQL text and running it
' through an ISHDataSource, which returns DataTables, single values or rows. Several selections
' share one pattern: a subtree is the root HID plus HIDs that begin with the root followed by "-",
' optionally widened by elements that reference matrix-flagged templates and whose HID begins with
' another HID sharing the root's RKV_ID. Writes go through InsertUpateManager: data parameters are
' collected first, then a where parameter is added before PerformUpdate, or PerformInsert is
' called without one. The import path runs InsertUpdateGeraet for each device before its test
' heads and positions are upserted through the Exists* lookups. Statements that carry the @schema
' token are passed through the inherited PrepareSql before they run.
Imports System.Data.Common
Imports ISH.XMLStructure
Imports ISH.BLL
Imports ISH.PlugInLib

Namespace ModuleLayers.WI
''' <summary>
''' All members are Shared and the class keeps no state of its own; each call gets the data source
''' it works on as a parameter.
''' </summary>
Public Class DBLayerMGD
    Inherits Data


    ''' <summary>
    ''' Returns export rows for devices of one fixed TYPE_UID with STATE 10 whose HID is the root or
    ''' begins with root + "-". For rootHID "10-2" this matches "10-2" and "10-2-5" but not "10-20".
    ''' When the root has an RKV_ID, rows for matrix-referenced elements are added through an extra
    ''' OR branch.
    ''' </summary>
    Public Shared Function SelectMGDItemsForTuevExport(ds As ISHDataSource, rootHID As String) As DataTable
        ' Stays empty when the root has no RKV_ID, so {0} in the main query expands to nothing and
        ' only the prefix test on mgd.HID applies.
        Dim whereRoot As String = ""

        'Teilbaum (MGD-Ordner)
        Dim rootElement As PIDXEntry = DataElements.SelectElement(ds, New HID(rootHID), "")
        ' Only a root with an RKV_ID can pull in matrix-referenced elements; the other HIDs that
        ' share this RKV_ID define where those elements may sit.
        If rootElement.RkvId <> String.Empty Then
            ' Every element carrying the root's RKV_ID is returned here, the root included; the
            ' loop below leaves the root out.
            Dim subtreeElements As DataTable = DataElements.SelectElementsByRKV_ID(ds, rootElement.RkvId)
            Dim subtreeHidsString As String = ""
            For Each dr In subtreeElements.Rows
                ' The Contains test checks the whole clause text built so far, so any HID that
                ' already occurs somewhere inside that text is not added a second time.
                If dr("HID").ToString <> rootElement.HID AndAlso Not subtreeHidsString.Contains(dr("HID").ToString) Then
                    ' Each HID becomes a prefix match, so anything below it matches as well. HIDs
                    ' "A" and "B" produce "pRef.HID like 'A%' or pRef.HID like 'B%' or ".
                    subtreeHidsString &= "pRef.HID like '" & dr("HID").ToString & "%' or "
                End If
            Next
            ' This cuts off the trailing " or " (4 characters). With no subtree row other than the
            ' root, a clause that matches nothing is used instead.
            If subtreeHidsString = "" Then subtreeHidsString = "1=0 or "
            subtreeHidsString = subtreeHidsString.Substring(0, subtreeHidsString.Length - 4)
            ' The text starts with " or", so it extends the parenthesised condition of the main
            ' query. The inner query keeps PIDX elements whose REF_TEMPLATE_UID is a template with
            ' VALUE 'True' for the given assign type and TOP_VALUE. The template UID is
            ' lower-cased before it is compared with LEFT_VALUE.
            whereRoot = String.Format(" or
					p.UID in 
					(
						Select pRef.UID
						From ish_torranor.PIDX pRef
						Where pRef.REF_TEMPLATE_UID In
						(
							Select pMat.UID from ISH_torranor.MATRIX_DATA m
							inner Join ish_torranor.PIDX pMat on lower(pMat.UID) = m.LEFT_VALUE
							where m.ASSIGN_TYPE_UID = '{0}'
							And m.TOP_VALUE = '{1}'
							And m.VALUE = 'True'
						) And 
						({2})
					)", FixedGUIDs.MatrixTemplateElementOptions.AssignTypeUid, FixedGUIDs.MatrixTemplateElementOptions.ReferenceAsMGDElement.ToString, subtreeHidsString)
        End If

        ' Manufacturer and supplier take the GEELDAT text first and fall back to the company name.
        ' ce_kennz joins the set marks with leading spaces and then trims: KZ_CE=1, KZ_VDE=1 and
        ' KZ_CE_NUMMER '0123' give "CE VDE 0123". letztePruef is the latest FKENN_139 per
        ' FKENN_ID, parsed as dd.mm.yyyy (style 104) and written back as text. One impossible
        ' leap-day value is mapped to the day before so the conversion does not fail.
        Dim sql As String = String.Format("SELECT 
mgd.hid,
mgd.tuv_id,
isnull(eldat.EL_HERSTELLER, fiHersteller.Firma) as hersteller,
isnull(eldat.EL_LIEFERANT, fiLiefer.Firma) as lieferant,
eldat.EL_TYPE as [type],
eldat.EL_FABNR as fabr_nr,
eldat.EL_INVNR as inv_nr,
mgd.kst,
mgd.abteilung,
qrr.tuersnr as raum,
mgd.letztprf,
mgd.bewertg,
mgd.prufer,
mgd.ger_stat,
eldat.EL_SPG as spg,
eldat.EL_LEISTUNG_W as lstg,
eldat.SK_WERT as klasse,
eldat.SK_SCHUTZART as grad,
eldat.SK_ANWENDUNGSTEIL as bewegl,
case when eldat.EX_SCHUTZ = 1 then 'Ja' else '' end as ex,
mgd.kombi_id,
mgd.blatt_nr,
mgd.teil_bl,
eldat.EL_STROM as strom,

ltrim(rtrim(
case when eldat.KZ_CE=1 then 'CE' else '' end +
case when eldat.KZ_OVE=1 then ' ÖVE' else '' end +
case when eldat.KZ_VDE=1 then ' VDE' else '' end +
case when eldat.KZ_TUV=1 then ' TÜV' else '' end +
case when eldat.KZ_GS=1 then ' GS' else '' end +
case when len(eldat.KZ_SONST_TEXT)>0 then ' ' + eldat.KZ_SONST_TEXT else '' end +
case when len(eldat.KZ_CE_NUMMER)>0 then ' ' + eldat.KZ_CE_NUMMER else '' end)) as ce_kennz,

mgd.anschlltg_fest,
mgd.anl_ortsfest,
eldat.KZ_KON_RL93_42_EWG as konform_rl_9342_ewg,
eldat.EL_FREQUENZ as frequenz

,p.Name,lp.letztePruef
FROM ISH_TORRANOR.OT_MGD as mgd
INNER JOIN ISH_TORRANOR.PIDX as P on mgd.UID=p.UID
left join ISH_TORRANOR.OT_WI_COMMON wi on wi.UID = p.UID
left JOIN ISH_TORRANOR.OT_WI_GEELDAT as eldat on p.UID = eldat.PIDX_UID
left join T_FIRMENVERWALTUNG fiHersteller on wi.Hersteller = fiHersteller.AutoId
left join T_FIRMENVERWALTUNG fiLiefer on wi.Lieferant = fiLiefer.AutoId
left join ISH_TORRANOR.PIDX_ASSIGNS as asg on p.HID=asg.ID1 and asg.XID in ('B7C825A2-19CC-4140-98AD-F9706326CD2E', '916F1703-4AFD-43BE-BDFE-568BC22603D4') --# MGD Assign, TGA Assign
left join QRR_RAUM as qrr on asg.ID2 = qrr.RKV_ID
LEFT JOIN (
		select convert(nvarchar(100),max( convert(datetime,iif(fkenn_139 = '29.02.2009','28.02.2009',fkenn_139),104)),104) as letztePruef, k.FKENN_ID 
		from ish_torranor.OT_MGD_PRUEFKOPF as k
		group by k.FKENN_ID
) as lp on mgd.tuv_id = lp.fkenn_id
WHERE p.STATE=10 and 
(
	(p.TYPE_UID = '6ECCF16A-9D24-42CA-BFF1-9711B118DBF2' and (mgd.HID = @roothid or Left(mgd.HID,len(@roothid)+1)=@roothid + '-'))

	{0}		
	
)
ORDER BY mgd.HID", whereRoot)

        ' Only rootHID travels as a parameter. The matrix clause and the fixed GUIDs are already
        ' part of the SQL text.
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@roothid", rootHID))

    End Function


    ''' <summary>
    ''' Returns the HIDs of STATE 10 OT_MGD rows whose HID starts with rootHID. No "-" separator is
    ''' required, so the root itself and siblings such as "10-20" for root "10-2" are included.
    ''' </summary>
    Public Shared Function SelectMGDHIDList(ByVal ds As ISHDataSource, rootHID As String) As List(Of String)

        Dim sql As String = ""
        sql = sql & "SELECT " & vbCrLf
        sql = sql & "mgd.hid" & vbCrLf
        sql = sql & "FROM ISH_TORRANOR.OT_MGD as mgd" & vbCrLf
        sql = sql & "INNER JOIN ISH_TORRANOR.PIDX as P on mgd.UID=p.UID" & vbCrLf
        ' Everything after "--" is an SQL comment, so the TYPE_UID filter on this line has no
        ' effect.
        sql = sql & "WHERE Left(mgd.HID,len(@roothid))=@roothid AND p.STATE=10 --and p.TYPE_UID = '6ECCF16A-9D24-42CA-BFF1-9711B118DBF2'" & vbCrLf
        sql = sql & "ORDER BY mgd.HID" & vbCrLf

        ' Each row is reduced to its HID text. The list keeps the ORDER BY mgd.HID order of the
        ' query.
        Return (From dr As DataRow In ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@roothid", rootHID)).Rows
                Select HID = dr("HID").ToString).ToList

    End Function

    ''' <summary>
    ''' Builds a DataSet with two tables. "Stammdaten" holds the devices strictly below the root,
    ''' followed by the matrix-referenced elements. "Pruefdaten" holds the OT_WI_GEPRUEF test rows
    ''' of the root and its subtree.
    ''' </summary>
    Public Shared Function SelectMGDExportTables(ByVal ds As ISHDataSource, rootHID As String) As DataSet

        Dim dataset As New DataSet

        ' raumtext falls back from TUERSNR to RAUMBUCHNUMMER to RKV_ID, and an empty string counts
        ' as missing: TUERSNR '' with RAUMBUCHNUMMER 'R12' gives 'R12'. Site, object and floor are
        ' matched on the first 6, 10 and 14 characters of the assignment ID2. The test dates
        ' prefer the head-table values and fall back to the converted MT_INSLIST dates, which join
        ' only for the two listed TYPE_UIDs.
        Dim sqlstammdaten As String =
            "" &
            " " & vbCrLf &
            "						SELECT mgd.*" & vbCrLf &
            "							, p.*" & vbCrLf &
            "							, geeldat.*" & vbCrLf &
            "							, lieg.Wirtschaftskoerper AS Liegenschaft" & vbCrLf &
            "							, obj.BEZ AS Objekt" & vbCrLf &
            "							, gesch.[Name] AS Geschoss" & vbCrLf &
            "							, typ.NAME AS MGD_TYPE" & vbCrLf &
            "							, CASE " & vbCrLf &
            "								WHEN ISNULL(qrr.TUERSNR, '') <> ''" & vbCrLf &
            "									THEN qrr.TUERSNR" & vbCrLf &
            "								ELSE CASE " & vbCrLf &
            "										WHEN ISNULL(qrr.RAUMBUCHNUMMER, '') <> ''" & vbCrLf &
            "											THEN qrr.RAUMBUCHNUMMER" & vbCrLf &
            "										ELSE qrr.RKV_ID" & vbCrLf &
            "										END" & vbCrLf &
            "								END raumtext" & vbCrLf &
            "							, CASE " & vbCrLf &
            "								WHEN isnull(mgd.tuv_id, '') = ''" & vbCrLf &
            "									THEN mgd.externe_id" & vbCrLf &
            "								ELSE mgd.tuv_id" & vbCrLf &
            "								END AS externe_id_combined" & vbCrLf &
            "							, qrr.TUERSNR + ' ' + qrr.nutzung as raumNutzText" & vbCrLf &
            "							, coalesce(lastfkenn.prevKenn_68, dbo.FromX14Date(inslist.INS_DATELAST)) LetztePruefung" & vbCrLf &
            "							, coalesce(lastfkenn.nextKenn_68, dbo.FromX14Date(inslist.INS_DATEMT)) NaechstePruefung" & vbCrLf &
            "						FROM ISH_TORRANOR.OT_MGD AS mgd" & vbCrLf &
            "						INNER JOIN ISH_TORRANOR.PIDX AS P ON mgd.UID = p.UID" & vbCrLf &
            "						LEFT JOIN ISH_TORRANOR.OT_WI_GEELDAT AS geeldat ON p.UID = geeldat.PIDX_UID" & vbCrLf &
            "						INNER JOIN ISH_TORRANOR.[TYPES] AS typ ON p.TYPE_UID = typ.TYPE_UID" & vbCrLf &
            "						LEFT JOIN (" & vbCrLf &
            "							SELECT *" & vbCrLf &
            "							FROM ISH_TORRANOR.PIDX_ASSIGNS" & vbCrLf &
            "							WHERE XID = 'B7C825A2-19CC-4140-98AD-F9706326CD2E'" & vbCrLf &
            "							) AS asg ON p.HID = asg.ID1" & vbCrLf &
            "						LEFT JOIN T_LIEGENSCHAFT AS lieg ON LEFT(asg.ID2, 6) = lieg.LIEGID" & vbCrLf &
            "						LEFT JOIN T_OBJEKT AS obj ON LEFT(asg.ID2, 10) = obj.LIEGID + '-' + obj.[OBJID]" & vbCrLf &
            "						LEFT JOIN fmsProject AS gesch ON LEFT(asg.id2, 14) = gesch.RKV_KEY" & vbCrLf &
            "						LEFT JOIN QRR_RAUM AS qrr ON asg.ID2 = qrr.RKV_ID" & vbCrLf &
            "						LEFT JOIN (" & vbCrLf &
            "							SELECT ins.INS_DATEMT,ins.INS_DATELAST,ins.PIDX_UID" & vbCrLf &
            "							FROM ish_torranor.MT_INSLIST ins" & vbCrLf &
            "							WHERE ins.ins_id IS NOT NULL" & vbCrLf &
            "								AND ins.DEF_UID IN (" & vbCrLf &
            "									'88af32ff-645c-4841-98a2-80b5e52176dd'" & vbCrLf &
            "									, '25c3429f-7421-4fe1-b47f-802ef4480fd2'" & vbCrLf &
            "									, '0de33c22-3b84-4b65-a1f6-9e7d9f48712f'" & vbCrLf &
            "									, '90046c60-96c7-481e-b8ec-ae3977fa92a8'" & vbCrLf &
            "									)" & vbCrLf &
            "							) inslist ON inslist.PIDX_UID = p.UID" & vbCrLf &
            "							AND p.TYPE_UID IN (" & vbCrLf &
            "								'c93566ac-130d-48d7-87a9-8155d1f81d00'" & vbCrLf &
            "								, '727221ad-ed1a-49a5-a0e1-d3de02f4adef'" & vbCrLf &
            "								)" & vbCrLf &
            "						LEFT JOIN (" & vbCrLf &
            "							SELECT mgd.tuv_id" & vbCrLf &
            "								, max(RIGHT(kopf.FKENN_139, 4)) AS lastFKENN_139" & vbCrLf &
            "								, max(CONVERT(DATE, iif(fkenn_71 = '29.02.2009', '28.02.2009', fkenn_71), 104)) nextKenn_68" & vbCrLf &
            "								, max(CONVERT(DATE, iif(FKENN_139 = '29.02.2009', '28.02.2009', FKENN_139), 104)) prevKenn_68" & vbCrLf &
            "							FROM ish_torranor.OT_MGD_PRUEFKOPF AS kopf" & vbCrLf &
            "							INNER JOIN ish_torranor.OT_MGD AS mgd ON kopf.FKENN_ID = mgd.tuv_id" & vbCrLf &
            "							LEFT JOIN ISH_TORRANOR.OT_MGD_TERMINE term ON term.fkenn_id = mgd.tuv_id" & vbCrLf &
            "							GROUP BY mgd.tuv_id" & vbCrLf &
            "							) AS lastfkenn ON mgd.tuv_id = lastfkenn.tuv_id" & vbCrLf &
            "						WHERE LEFT(mgd.HID, len(@roothid)  + 1 ) = @roothid + '-'" & vbCrLf &
            "							AND p.STATE = 10" & vbCrLf &
            "						ORDER BY p.NAME" & vbCrLf &
            "" & vbCrLf &
            "						"

        ' The WHERE clause requires root + "-", so the root row itself is not part of Stammdaten.
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sqlstammdaten), ds.GetNewParameter("@roothid", rootHID))
        ' Consumers find this table in the returned DataSet under this name.
        dt.TableName = "Stammdaten"

        ' Returns Nothing when the root has no RKV_ID, and the test below skips the merge in that
        ' case.
        Dim dt2 As DataTable = SelectMGDExportTablesMatrixOptions(ds, rootHID)

        If Not dt2 Is Nothing Then
            For Each dr2 As DataRow In dt2.Rows
                ' Rows are appended by column name: a column of OT_MGD, PIDX or OT_WI_GEELDAT that
                ' SelectMGDExportTablesMatrixOptions does not list (such as MGD_OBERGRUPPE) stays
                ' empty in the appended rows.
                Dim dr As DataRow = dt.NewRow
                ' Values are copied by column name, so every column of dt2 must exist in dt under
                ' the same name; the DataRow indexer throws for an unknown name.
                For Each col As DataColumn In dt2.Columns
                    dr(col.ColumnName) = dr2(col)
                Next
                dt.Rows.Add(dr)
            Next
            ' Marks the appended rows as Unchanged, so the table handed out carries no pending
            ' Added rows.
            dt.AcceptChanges()
        End If



        ' The table is added before dt is reused, so the variable can then point to the second
        ' table without affecting the first.
        dataset.Tables.Add(dt)
        sqlstammdaten = ""
        ' externe_id_combined follows the same rule as in Stammdaten: tuv_id when it is non-empty,
        ' externe_id otherwise.
        sqlstammdaten = sqlstammdaten & "select pr.*,p.*,ot.externe_id,ot.tuv_id,case when isnull(ot.tuv_id,'') = '' then ot.externe_id else ot.tuv_id end as externe_id_combined  from ish_torranor.OT_WI_GEPRUEF as pr" & vbCrLf
        sqlstammdaten = sqlstammdaten & "inner join ish_torranor.PIDX as p on pr.HID = p.HID" & vbCrLf
        sqlstammdaten = sqlstammdaten & "inner join ish_torranor.OT_MGD as ot on p.UID = ot.UID" & vbCrLf
        ' Unlike Stammdaten, this filter also includes the root itself.
        sqlstammdaten = sqlstammdaten & "WHERE (p.HID = @roothid OR Left(p.HID,len(@roothid)+1)=@roothid + '-') AND p.STATE=10" & vbCrLf
        sqlstammdaten = sqlstammdaten & "order by p.HID" & vbCrLf
        ' The same @roothid value is used as for Stammdaten, so both tables describe the same
        ' subtree, apart from the root rule.
        dt = ds.RunQuery(PrepareSql(sqlstammdaten), ds.GetNewParameter("@roothid", rootHID))
        dt.TableName = "Pruefdaten"
        dataset.Tables.Add(dt)

        Return dataset
    End Function

    ''' <summary>
    ''' Returns the elements that reference matrix-flagged templates and whose HID starts with
    ''' another HID carrying the root's RKV_ID. The columns mirror Stammdaten so the rows can be
    ''' merged into it. Returns Nothing when the root has no RKV_ID.
    ''' </summary>
    Public Shared Function SelectMGDExportTablesMatrixOptions(ByVal ds As ISHDataSource, rootHID As String) As DataTable

        'Teilbaum (MGD-Ordner)
        Dim rootElement As PIDXEntry = DataElements.SelectElement(ds, New HID(rootHID), "")
        ' Same subtree gathering as in SelectMGDItemsForTuevExport, here built on the pidx alias.
        If rootElement.RkvId <> String.Empty Then
            Dim subtreeElements As DataTable = DataElements.SelectElementsByRKV_ID(ds, rootElement.RkvId)
            Dim subtreeHidsString As String = ""
            For Each dr In subtreeElements.Rows
                If dr("HID").ToString <> rootElement.HID AndAlso Not subtreeHidsString.Contains(dr("HID").ToString) Then
                    subtreeHidsString &= "pidx.HID like '" & dr("HID").ToString & "%' or "
                End If
            Next
            ' Same as above: with no HID besides the root, a clause that matches nothing is used.
            If subtreeHidsString = "" Then subtreeHidsString = "1=0 or "
            subtreeHidsString = subtreeHidsString.Substring(0, subtreeHidsString.Length - 4)
            ' LetztePruefung and NaechstePruefung are NULL. Manufacturer and supplier come from
            ' T_FIRMENVERWALTUNG, not from OT_WI_GEELDAT.
            Dim sql As String = String.Format("select 

pidx.[UID],pidx.[HID],mgd.[tuv_id],mgd.[hersteller],mgd.[lieferant],mgd.[type],mgd.[fabr_nr],mgd.[inv_nr],mgd.[kst],mgd.[abteilung]
,mgd.[raum],mgd.[letztprf],mgd.[bewertg],mgd.[prufer],mgd.[ger_stat],mgd.[spg],mgd.[lstg],mgd.[klasse],mgd.[grad]
,mgd.[bewegl],mgd.[ex],mgd.[kombi_id],mgd.[blatt_nr],mgd.[teil_bl],mgd.[strom],mgd.[ce_kennz],mgd.[anschlltg_fest]
,mgd.[anl_ortsfest],mgd.[konform_rl_9342_ewg],mgd.[frequenz],mgd.[Anschaffungsdatum],mgd.[Ausmusterungsdatum]
,mgd.[Ausmusterungsgrund],mgd.[externe_id],mgd.[ROW_ID],

pidx.*

,geeldat.[PIDX_UID],fiHersteller.Firma [EL_HERSTELLER],fiLiefer.Firma [EL_LIEFERANT],geeldat.[EL_TYPE],geeldat.[EL_FABNR],geeldat.[EL_INVNR],geeldat.[KZ_CE],geeldat.[KZ_CE_NUMMER]
,geeldat.[KZ_TUV],geeldat.[KZ_OVE],geeldat.[KZ_VDE],geeldat.[KZ_GS],geeldat.[KZ_KON_RL93_42_EWG],geeldat.[KZ_SONST],geeldat.[KZ_SONST_TEXT],geeldat.[SK_WERT],geeldat.[SK_SCHUTZART]
,geeldat.[SK_ANWENDUNGSTEIL],geeldat.[EL_SPG],geeldat.[EL_STROM],geeldat.[EL_FREQUENZ],geeldat.[EL_LEISTUNG_W],geeldat.[EL_LEISTUNG_VA],geeldat.[EX_SCHUTZ],geeldat.[EX_GRUPPE]
,geeldat.[EX_KATEGORIE],geeldat.[EX_ZUENDSCHUTZ],geeldat.[EX_TEMPKLASSE],geeldat.[EL_BAUJAHR],geeldat.[EL_LEBENSDAUER],geeldat.[EL_ENERGIEEFFIZIENZKLASSE]

, lieg.Wirtschaftskoerper AS Liegenschaft
, obj.BEZ AS Objekt
, gesch.[Name] AS Geschoss
, typ.NAME AS MGD_TYPE
, CASE 
		WHEN ISNULL(qrr.TUERSNR, '') <> ''
				THEN qrr.TUERSNR
		ELSE CASE 
						WHEN ISNULL(qrr.RAUMBUCHNUMMER, '') <> ''
								THEN qrr.RAUMBUCHNUMMER
						ELSE qrr.RKV_ID
						END
		END raumtext
, CASE 
		WHEN isnull(mgd.tuv_id, '') = ''
				THEN mgd.externe_id
		ELSE mgd.tuv_id
		END AS externe_id_combined
, qrr.TUERSNR + ' ' + qrr.nutzung as raumNutzText
, NULL LetztePruefung
, NULL NaechstePruefung


from ISH_TORRANOR.pidx as pidx
INNER JOIN ISH_TORRANOR.[TYPES] AS typ ON pidx.TYPE_UID = typ.TYPE_UID
left join ISH_TORRANOR.ot_mgd as mgd on mgd.uid = pidx.uid
LEFT JOIN ISH_TORRANOR.OT_WI_GEELDAT AS geeldat ON pidx.UID = geeldat.PIDX_UID
left join ISH_TORRANOR.OT_WI_COMMON wi on wi.UID = pidx.UID
left join T_FIRMENVERWALTUNG fiHersteller on wi.Hersteller = fiHersteller.AutoId
left join T_FIRMENVERWALTUNG fiLiefer on wi.Lieferant = fiLiefer.AutoId
left join ISH_TORRANOR.PIDX_ASSIGNS as asg on pidx.HID=asg.ID1 and asg.XID = '916F1703-4AFD-43BE-BDFE-568BC22603D4'
LEFT JOIN T_LIEGENSCHAFT AS lieg ON LEFT(asg.ID2, 6) = lieg.LIEGID
LEFT JOIN T_OBJEKT AS obj ON LEFT(asg.ID2, 10) = obj.LIEGID + '-' + obj.[OBJID]
LEFT JOIN fmsProject AS gesch ON LEFT(asg.id2, 14) = gesch.RKV_KEY
left join QRR_RAUM as qrr on asg.ID2 = qrr.RKV_ID
left join ISH_TORRANOR.OT_WI_GEELDAT as eldat on pidx.uid = eldat.pidx_uid

left join (select hid,count(hid) as doc_count from ixdoc where hid <> '' group by hid) doccnt on mgd.hid = doccnt.hid

where pidx.UID in 
(
	select p.UID
	from ish_torranor.PIDX p
	where p.REF_TEMPLATE_UID in
	(
		select p.UID from ISH_torranor.MATRIX_DATA m
		inner join ish_torranor.PIDX p on lower(p.UID) = m.LEFT_VALUE
		where m.ASSIGN_TYPE_UID = '{0}'
		and m.TOP_VALUE = '{1}'
		and m.VALUE = 'True'
	) and 
	({2})
)

order by pidx.name desc", FixedGUIDs.MatrixTemplateElementOptions.AssignTypeUid, FixedGUIDs.MatrixTemplateElementOptions.ReferenceAsMGDElement.ToString, subtreeHidsString)
            ' No parameters are passed, because the statement uses no @roothid; the HID filter is
            ' the inlined prefix list.
            Return ds.RunQuery(PrepareSql(sql))
        Else
            ' Callers must check for Nothing; SelectMGDExportTables does this before merging.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the HID of an OT_MGD row under rootHID (plain prefix, no separator required) with
    ''' the given externe_id, or String.Empty when there is none. The query has no ORDER BY, so with
    ''' several matches which one is returned is not fixed.
    ''' </summary>
    Public Shared Function ExistsMGDItemByExternalId(ds As ISHDataSource, extId As String, rootHID As String) As String
        Dim sql As String = "SELECT * FROM @schema.OT_MGD WHERE Left(HID,len(@roothid))=@roothid AND externe_id=@extid"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@roothid", rootHID), ds.GetNewParameter("@extid", extId))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)("HID").ToString
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Counts rows with this tuv_id, and the count is converted to the Boolean result: 0 gives
    ''' False, 1 or more gives True. Passing excludeUid lets an element that is being edited skip
    ''' its own row.
    ''' </summary>
    Public Shared Function ExistsMGDItem(ds As ISHDataSource, tuvid As String, excludeUid As Nullable(Of Guid)) As Boolean
        Dim sql As String = "SELECT IsNull(count(tuv_id),0) FROM @schema.OT_MGD WHERE tuv_id=@tuvid"
        Dim paramList As New List(Of DbParameter)
        paramList.Add(ds.GetNewParameter("@tuvid", tuvid))
        If excludeUid.HasValue Then
            sql &= " AND UID <> @uid"
            paramList.Add(ds.GetNewParameter("@uid", excludeUid))
        End If
        Return ds.GetValue(PrepareSql(sql), paramList.ToArray)
    End Function

    ''' <summary>
    ''' The join goes through HID, so a row is returned only when PIDX has an element with the same
    ''' HID. The first row is returned, or Nothing.
    ''' </summary>
    Public Shared Function SelectMGDItemByTuvId(ds As ISHDataSource, tuvid As String) As DataRow
        Dim sql As String = "SELECT * FROM @schema.OT_MGD as m inner join ish_torranor.pidx p on m.hid = p.hid WHERE m.tuv_id=@tuvid"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@tuvid", tuvid))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Joins PIDX on UID and returns the first row, or Nothing when the UID has no OT_MGD row;
    ''' InsertUpdateMgdElementTuevId relies on that Nothing.
    ''' </summary>
    Public Shared Function SelectMGDItemByPidxUid(ds As ISHDataSource, pidxUid As Guid) As DataRow
        Dim sql As String = "SELECT * FROM @schema.OT_MGD as m inner join ish_torranor.pidx p on m.uid = p.uid WHERE m.uid=@uid"
        Dim dt As DataTable = ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@uid", pidxUid))
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Looks up a head by FKENN_ID, start text FKENN_138 and end text FKENN_139, all compared as
    ''' given. The result is the head GUID, and InsertUpdatePruefKopf treats Nothing as no match.
    ''' </summary>
    Public Shared Function ExistsPruefKopf(ds As ISHDataSource, tuvid As String, kopfdatBeginn As String, kopfdatEnde As String)
        Dim sql As String = "select guid from @schema.OT_MGD_PRUEFKOPF where FKENN_ID=@tuvid and FKENN_138=@datb and FKENN_139=@date"
        Return ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@tuvid", tuvid), ds.GetNewParameter("@datb", kopfdatBeginn), ds.GetNewParameter("@date", kopfdatEnde))
    End Function

    ''' <summary>
    ''' A position counts as existing only when FKENN_ID, KOPF_DAT, GUID_KOPF and the FKENN_11 text
    ''' all match.
    ''' </summary>
    Public Shared Function ExistsPruefPos(ds As ISHDataSource, tuvid As String, kopfdat As String, fkenn11 As String, guidKopf As Guid)
        Dim sql As String = "select guid from @schema.OT_MGD_PRUEFPOS where FKENN_ID=@tuvid and KOPF_DAT=@dat AND GUID_KOPF=@guidkopf AND FKENN_11=@fkenn11"
        Dim paramList As New List(Of DbParameter)
        paramList.Add(ds.GetNewParameter("@tuvid", tuvid))
        paramList.Add(ds.GetNewParameter("@dat", kopfdat))
        paramList.Add(ds.GetNewParameter("@guidkopf", guidKopf))
        paramList.Add(ds.GetNewParameter("@fkenn11", fkenn11))
        Return ds.GetValue(PrepareSql(sql), paramList.ToArray)
    End Function

    ''' <summary>
    ''' Takes the last four characters of FKENN_139, which is the year for dd.mm.yyyy text:
    ''' '15.03.2021' gives '2021'. Four-digit years also sort correctly as text. The "-%" pattern
    ''' leaves the root's own HID out.
    ''' </summary>
    Public Shared Function SelectMaxProefKopfEndDate(ds As ISHDataSource, rootHID As String) As String
        Dim sql As String = "select MAX(right(fkenn_139,4)) from ISH_TORRANOR.OT_MGD_PRUEFKOPF as k" & vbCrLf
        sql &= "inner join ish_torranor.OT_MGD as mgd on k.FKENN_ID = mgd.tuv_id" & vbCrLf
        sql &= "where mgd.HID like @hid" & vbCrLf

        Return ds.GetValue(sql, ds.GetNewParameter("@hid", String.Concat(rootHID, "-%"))).ToString
    End Function

    ''' <summary>
    ''' Imports one device row whose source fields are named FKENN_*, keyed by tuv_id (FKENN_5). An
    ''' existing element is updated when updateEnabled is set, and a missing one is created under
    ''' rootHid when insertEnabled is set. Otherwise the method returns with nothing written.
    ''' inserted is only ever set to True, so the caller must start it at False.
    ''' </summary>
    Public Shared Sub InsertUpdateGeraet(ByVal ds As ISHDataSource, dr As DataRow, rootHid As String, objectTypeUid As Guid, ByRef inserted As Boolean, insertEnabled As Boolean, updateEnabled As Boolean, userId As Integer)

        ' The same parameter set serves both paths; only a where parameter (update) or HID and UID
        ' (insert) are added later.
        Dim gerateInsUp As New ISH.BLL.InsertUpateManager(ds, PrepareSql("@schema.OT_MGD"))
        gerateInsUp.AddDataParameter("tuv_id", dr("FKENN_5"))
        gerateInsUp.AddDataParameter("raum", dr("FKENN_106"))
        gerateInsUp.AddDataParameter("abteilung", dr("FKENN_33"))
        gerateInsUp.AddDataParameter("ger_stat", dr("FKENN_13"))
        gerateInsUp.AddDataParameter("kst", dr("FKENN_54"))
        gerateInsUp.AddDataParameter("anschlltg_fest", dr("FKENN_711"))
        gerateInsUp.AddDataParameter("anl_ortsfest", dr("FKENN_712"))

        ' Finds the existing OT_MGD row for this tuv_id. Without a match the nullable has no value
        ' and the insert path applies.
        Dim mgdUid As Nullable(Of Guid) = ds.GetValue(PrepareSql("SELECT UID FROM @schema.OT_MGD WHERE tuv_id = @tuvid"), ds.GetNewParameter("@tuvid", dr("FKENN_5").ToString))

        If updateEnabled AndAlso mgdUid.HasValue AndAlso mgdUid.ToString <> String.Empty Then
            'update mgd
            DataElements.UpdateElement(ds, mgdUid.Value, dr("FKENN_11").ToString, Nothing, Nothing, Nothing, Nothing, Nothing)
            gerateInsUp.AddWhereParameter("UID", mgdUid)
            gerateInsUp.PerformUpdate()
        Else
            If insertEnabled AndAlso (Not mgdUid.HasValue OrElse mgdUid.ToString = String.Empty) Then
                'insert mgd
                Dim newhid As String = HID.NewHIDGuid(rootHid, "_")
                ' The PIDX element is created first. The first string in the returned set is
                ' parsed as its UID, and the OT_MGD row then reuses that UID and HID.
                Dim newuid As HashSet(Of String) = DataElements.InsertElement(ds, newhid, objectTypeUid, dr("FKENN_11").ToString, String.Empty, userId)
                mgdUid = New Nullable(Of Guid)(New Guid(newuid.ToArray(0)))
                gerateInsUp.AddDataParameter("HID", newhid)
                gerateInsUp.AddDataParameter("UID", mgdUid)
                gerateInsUp.PerformInsert()
                inserted = True
            Else
                ' This covers an existing device with updates disabled and a missing device with
                ' inserts disabled; the electrical data below is skipped as well.
                Exit Sub
            End If
        End If


        If insertEnabled OrElse updateEnabled Then
            ' Trimmed and upper-cased before the tests below: " ce 0123 " becomes "CE 0123", and
            ' lower-case "tüv" or "öve" also match.
            Dim kz As String = dr("FKENN_708").ToString.Trim.ToUpper
            'Schutzklasse
            Dim elDat As DataRow = DBlayerGEPruef.SelectGePruefEmptyRow(ds)
            ' Maps the import codes to protection classes: "1" or "I" give SKI, "2" or "II" give
            ' SKII, "3" gives SKIII, and "B", "Batterie" or "int. el. Quelle" give internal
            ' supply. "" and "-" leave SK_WERT unset, as do unlisted values. Matching is exact, so
            ' "i" is not recognised.
            Select Case dr("FKENN_705").ToString()
                Case "1"
                    elDat(GeEldatFields.SK_WERT) = Schutzklassen.SKI
                Case "2"
                    elDat(GeEldatFields.SK_WERT) = Schutzklassen.SKII
                Case "3"
                    elDat(GeEldatFields.SK_WERT) = Schutzklassen.SKIII
                Case "B"
                    elDat(GeEldatFields.SK_WERT) = Schutzklassen.InterneStromversorgung
                Case "Batterie"
                    elDat(GeEldatFields.SK_WERT) = Schutzklassen.InterneStromversorgung
                Case "int. el. Quelle"
                    elDat(GeEldatFields.SK_WERT) = Schutzklassen.InterneStromversorgung
                Case "I"
                    elDat(GeEldatFields.SK_WERT) = Schutzklassen.SKI
                Case "II"
                    elDat(GeEldatFields.SK_WERT) = Schutzklassen.SKII
                Case "", "-"

                Case Schutzklassen.SKI,
                     Schutzklassen.SKII,
                     Schutzklassen.SKIII,
                     Schutzklassen.InterneStromversorgung
                    ' Values that already equal one of the Schutzklassen constants are stored
                    ' unchanged.
                    elDat(GeEldatFields.SK_WERT) = dr("FKENN_705")
            End Select

            'KZ    
            If kz <> String.Empty Then
                ' Only the first matching branch sets a mark. "CE 0123" sets KZ_CE with
                ' KZ_CE_NUMMER "0123"; "GS TÜV" sets only KZ_GS; any other text except "-" and
                ' "-_" becomes KZ_SONST with that text.
                If kz.StartsWith("CE") Then
                    elDat(GeEldatFields.KZ_CE) = True
                    If kz.Length > 2 Then elDat(GeEldatFields.KZ_CE_NUMMER) = kz.Substring(2).Trim
                ElseIf kz.Contains("GS") Then
                    elDat(GeEldatFields.KZ_GS) = True
                ElseIf kz.Contains("TÜV") Then
                    elDat(GeEldatFields.KZ_TUV) = True
                ElseIf kz.Contains("VDE") Then
                    elDat(GeEldatFields.KZ_VDE) = True
                ElseIf kz.Contains("ÖVE") Then
                    elDat(GeEldatFields.KZ_OVE) = True
                ElseIf kz.Contains("DEKRA") Then
                    elDat(GeEldatFields.KZ_SONST) = True
                    elDat(GeEldatFields.KZ_SONST_TEXT) = "DEKRA"
                ElseIf kz <> "-" AndAlso kz <> "-_" Then
                    elDat(GeEldatFields.KZ_SONST) = True
                    elDat(GeEldatFields.KZ_SONST_TEXT) = kz
                End If
            End If

            ' These fields are copied from the import columns as they are, without conversion.
            elDat(GeEldatFields.EL_HERSTELLER) = dr("FKENN_18")
            elDat(GeEldatFields.EL_TYPE) = dr("FKENN_23")
            elDat(GeEldatFields.EL_FABNR) = dr("FKENN_53")
            elDat(GeEldatFields.EL_INVNR) = dr("FKENN_700")
            elDat(GeEldatFields.EL_SPG) = dr("FKENN_58")
            elDat(GeEldatFields.EL_STROM) = dr("FKENN_701")
            elDat(GeEldatFields.EL_LEISTUNG_W) = dr("FKENN_702")
            elDat(GeEldatFields.SK_ANWENDUNGSTEIL) = dr("FKENN_707")
            ' By this point mgdUid holds a value on both paths, the looked-up UID or the newly
            ' created one. The enable flags are passed on to the electrical-data upsert.
            DBlayerGEPruef.InsertUpdateGePruefElData(ds, elDat, mgdUid.Value, insertEnabled, updateEnabled)
        End If

    End Sub

    ''' <summary>
    ''' Writes tuev_id to the OT_MGD row with this UID. When no row exists, one is created with that
    ''' uid and hid. Returns True after an insert and False after an update.
    ''' </summary>
    Public Shared Function InsertUpdateMgdElementTuevId(ds As ISHDataSource, pidxUid As Guid, hid As String, tuevId As String) As Boolean
        Dim mgdDr As DataRow = SelectMGDItemByPidxUid(ds, pidxUid)

        Dim mgdInsUp As New InsertUpateManager(ds, "ISH_TORRANOR.OT_MGD")
        mgdInsUp.AddDataParameter("tuv_id", tuevId)
        If mgdDr Is Nothing Then
            mgdInsUp.AddDataParameter("uid", pidxUid)
            mgdInsUp.AddDataParameter("hid", hid)
            mgdInsUp.PerformInsert()
            Return True
        Else
            mgdInsUp.AddWhereParameter("uid", pidxUid)
            mgdInsUp.PerformUpdate()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Upserts a test head. The match uses FKENN_ID with the start and end texts, not the row's own
    ''' GUID. Every column is sent as text through ToString, so DBNull becomes an empty string.
    ''' Returns True after an insert.
    ''' </summary>
    Public Shared Function InsertUpdatePruefKopf(ds As ISHDataSource, dr As DataRow) As Boolean
        Dim erstprufInsUp As New ISH.BLL.InsertUpateManager(ds, PrepareSql("@schema.OT_MGD_PRUEFKOPF"))
        Dim x As Object = ExistsPruefKopf(ds, dr("FKENN_ID"), dr("FKENN_138"), dr("FKENN_139"))

        For Each c As DataColumn In dr.Table.Columns
            erstprufInsUp.AddDataParameter(c.ColumnName, dr(c.ColumnName).ToString)
        Next


        If Not x Is Nothing Then
            ' On update the incoming guid must not overwrite the stored one; the where parameter
            ' targets the GUID found by the lookup.
            erstprufInsUp.DataParameters.Remove("guid")
            erstprufInsUp.AddWhereParameter("GUID", x)
            erstprufInsUp.PerformUpdate()
            Return False
        Else
            x = dr("GUID")
            erstprufInsUp.PerformInsert()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Inserts every column as text without any existence check, so each call adds a new row.
    ''' </summary>
    Public Shared Sub InsertTermin(ds As ISHDataSource, dr As DataRow)
        Dim terminInsUp As New ISH.BLL.InsertUpateManager(ds, PrepareSql("@schema.OT_MGD_TERMINE"))
        For Each c As DataColumn In dr.Table.Columns
            terminInsUp.AddDataParameter(c.ColumnName, dr(c.ColumnName).ToString)
        Next
        terminInsUp.PerformInsert()
    End Sub

    ''' <summary>
    ''' Unlike InsertTermin, values are passed as the raw objects, so DBNull and typed values reach
    ''' the insert unchanged.
    ''' </summary>
    Public Shared Sub InsertPruefPos(ds As ISHDataSource, dr As DataRow)
        Dim pruefposInsUp As New ISH.BLL.InsertUpateManager(ds, PrepareSql("@schema.OT_MGD_PRUEFPOS"))
        For Each c As DataColumn In dr.Table.Columns
            pruefposInsUp.AddDataParameter(c.ColumnName, dr(c.ColumnName))
        Next

        pruefposInsUp.PerformInsert()
    End Sub

    ''' <summary>
    ''' Upserts a position keyed by its guid column, which is excluded from the data parameters
    ''' whichever case the name uses. An empty guid means a new row: a fresh Guid is written back
    ''' into dr so the caller can see the new key.
    ''' </summary>
    Public Shared Sub InsertUpdatePruefPos(ds As ISHDataSource, dr As DataRow)
        Dim pruefposInsUp As New ISH.BLL.InsertUpateManager(ds, PrepareSql("@schema.OT_MGD_PRUEFPOS"))
        For Each c As DataColumn In dr.Table.Columns
            If c.ColumnName.ToLower <> "guid" Then
                pruefposInsUp.AddDataParameter(c.ColumnName, dr(c.ColumnName))
            End If
        Next

        If dr("guid").ToString = String.Empty Then
            dr("guid") = Guid.NewGuid
            pruefposInsUp.AddDataParameter("guid", dr("guid"))
            pruefposInsUp.PerformInsert()
        Else
            pruefposInsUp.AddWhereParameter("guid", dr("guid"))
            pruefposInsUp.PerformUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Writes a position from single values, mapping each to its FKENN_* column. Guid.Empty for
    ''' guidPos means insert with a new GUID, which is not returned to the caller; any other guidPos
    ''' updates that row.
    ''' </summary>
    Public Shared Sub InsertUpdatePruefPos(ds As ISHDataSource, guidKopf As Guid, guidPos As Guid, fkennid As String, bezeichnung As String, typ As String, gruppe As String, einheit As String, sollwert As String, maxgrenzwert As String, mingrenzwert As String, erfolgreich As String, messwert As String, kopfdat As String)
        Dim pruefposInsUp As New ISH.BLL.InsertUpateManager(ds, PrepareSql("@schema.OT_MGD_PRUEFPOS"))
        pruefposInsUp.AddDataParameter("GUID_KOPF", guidKopf)
        pruefposInsUp.AddDataParameter("FKENN_11", bezeichnung)
        pruefposInsUp.AddDataParameter("FKENN_417", typ)
        pruefposInsUp.AddDataParameter("FKENN_429", gruppe)
        pruefposInsUp.AddDataParameter("FKENN_424", einheit)
        pruefposInsUp.AddDataParameter("FKENN_414", sollwert)
        pruefposInsUp.AddDataParameter("FKENN_412", maxgrenzwert)
        pruefposInsUp.AddDataParameter("FKENN_413", mingrenzwert)
        pruefposInsUp.AddDataParameter("FKENN_434", erfolgreich)
        pruefposInsUp.AddDataParameter("FKENN_435", messwert)
        pruefposInsUp.AddDataParameter("KOPF_DAT", kopfdat)
        pruefposInsUp.AddDataParameter("FKENN_ID", fkennid)
        If guidPos = Guid.Empty Then
            pruefposInsUp.AddDataParameter("GUID", Guid.NewGuid)
            pruefposInsUp.PerformInsert()
        Else
            pruefposInsUp.AddWhereParameter("GUID", guidPos)
            pruefposInsUp.PerformUpdate()
        End If
    End Sub


    Public Shared Sub CopyPruefPos(ds As ISHDataSource, typeUid As Guid, fkennId As String, guidKopf As Guid)
        Dim sql As String = "INSERT INTO [ISH_TORRANOR].[OT_MGD_PRUEFPOS] ([GUID],[GUID_KOPF],[FKENN_11],[FKENN_417],[FKENN_429],[FKENN_424]," & vbCrLf
        sql &= "[FKENN_414],[FKENN_412],[FKENN_413],[FKENN_434],[FKENN_435],[FKENN_CD],[FKENN_KP],[FKENN_ID],[KOPF_DAT])" & vbCrLf
        sql &= "SELECT newid(),@guidkopf,[FKENN_11],[FKENN_417],[FKENN_429],[FKENN_424],[FKENN_414],[FKENN_412],[FKENN_413],[FKENN_434],[FKENN_435],[FKENN_CD],[FKENN_KP],@fkennid,[KOPF_DAT]  " & vbCrLf
        sql &= "FROM [ISH_TORRANOR].[OT_MGD_PRUEFPOS]" & vbCrLf
        sql &= "where FKENN_ID = @typeid" & vbCrLf
        Dim paramList As New List(Of DbParameter)
        ' "@typeid_" is part of the value, not a parameter name. The Guid is formatted with
        ' ToString's default form, so stored template keys must use the same form.
        paramList.Add(ds.GetNewParameter("@typeid", "@typeid_" & typeUid.ToString))
        paramList.Add(ds.GetNewParameter("@fkennid", fkennId))
        paramList.Add(ds.GetNewParameter("@guidkopf", guidKopf))

        ds.ExcecuteNonQuery(sql, paramList.ToArray)
    End Sub

    ''' <summary>
    ''' Deletes exactly the position with this GUID; the head and other positions are left
    ''' untouched.
    ''' </summary>
    Public Shared Sub DeletePruefPos(ds As ISHDataSource, guid As Guid)
        ds.ExcecuteNonQuery("DELETE FROM [ISH_TORRANOR].[OT_MGD_PRUEFPOS] where guid=@guid", ds.GetNewParameter("@guid", guid))
    End Sub


    ''' <summary>
    ''' Lists devices strictly below rootHID, one row per device and test head because
    ''' OT_MGD_PRUEFKOPF is left-joined; a device without heads gives one row with null head
    ''' columns. The tester and defect text come from the latest OT_WI_GEPRUEF row when tuv_id is
    ''' empty and from the head otherwise. Rows are sorted by name, tuv_id and then head start year,
    ''' newest first.
    ''' </summary>
    Public Shared Function SelectMGDList(ByVal ds As ISHDataSource, rootHID As String) As DataTable
        Dim sql As String = "select pidx.type_uid,pidx.uid as pidx_uid,pidx.hid as pidx_hid,mgd.tuv_id,pidx.NAME," & vbCrLf
        sql &= "eldat.EL_HERSTELLER as hersteller,eldat.EL_TYPE as type,eldat.EL_FABNR as fabr_nr,eldat.EL_INVNR as inv_nr,eldat.MGD_OBERGRUPPE mgd_obergruppe," 'mgd merkmal
        ' Each defect row of a head in OT_MGD_MAENGEL repeats that head row, with patched telling
        ' them apart.
        sql &= "mgd.abteilung,qrr.TUERSNR + ' ' + qrr.nutzung as raum, k.fkenn_138,k.fkenn_139,k.guid," & vbCrLf
        sql &= "CASE WHEN ISNULL(mgd.tuv_id, '') = '' THEN dbo.PnrsToNames(gepruef.Pruefer,';',',','') ELSE k.fkenn_3021 END AS fkenn_3021, --Pruefer" & vbCrLf
        ' Only strings accepted by isdate are parsed with style 104; anything else gives NULL
        ' instead of a conversion error.
        sql &= "case when isdate(fkenn_139)=1 then convert(datetime,fkenn_139,104) else null end as endeAm_Date," & vbCrLf
        ' Lines without vbCrLf rely on their trailing comma or space to keep them apart from the
        ' next SQL token.
        sql &= "isnull(ma.patched,0) as patched,nextKenn_68, "
        ' CHAR(23) in the stored defect text becomes a line feed, the same conversion
        ' SelectMaengel applies.
        sql &= "Case WHEN ISNULL(mgd.tuv_id, '') = '' THEN gepruef.TEXT_MAENGEL ELSE REPLACE(k.FKENN_209, CHAR(23), CHAR(10)) END AS fkenn_209, --Mangel" & vbCrLf
        sql &= "k.fkenn_147,lastfkenn.lastFKENN_139,pidx.state as pidx_state," & vbCrLf
        sql &= "doccnt.doc_count, mgd.Anschaffungsdatum, mgd.Ausmusterungsdatum,mgd.externe_id" & vbCrLf
        sql &= "from @schema.ot_mgd as mgd" & vbCrLf
        sql &= "inner join @schema.pidx as pidx on mgd.uid = pidx.uid" & vbCrLf
        sql &= "left join @schema.PIDX_ASSIGNS as asg on pidx.HID=asg.ID1 and asg.XID = 'B7C825A2-19CC-4140-98AD-F9706326CD2E'" & vbCrLf
        sql &= "left join QRR_RAUM as qrr on asg.ID2 = qrr.RKV_ID" & vbCrLf
        sql &= "left join @schema.OT_WI_GEELDAT as eldat on pidx.uid = eldat.pidx_uid" & vbCrLf
        sql &= "left join @schema.ot_mgd_pruefkopf as k on mgd.tuv_id = k.fkenn_id" & vbCrLf
        sql &= "left join @schema.ot_mgd_maengel as ma on k.guid = ma.kopf_guid" & vbCrLf
        ' doc_count adds the ixDoc rows and the T_DOC_ASSIGN rows per HID, empty keys excluded, so
        ' a HID with 2 and 1 entries gets 3.
        sql &= "left join (select hid, count(*) as doc_count from (select HID as hid from ixDoc where HID <> '' " & vbCrLf
        sql &= "union all " & vbCrLf
        sql &= "select ASSIGN_KEY_STR as hid from T_DOC_ASSIGN where ASSIGN_KEY_STR <> '') as all_docs " & vbCrLf
        sql &= "group by hid " & vbCrLf
        sql &= ") doccnt on mgd.hid = doccnt.hid " & vbCrLf
        sql &= "left join (" & vbCrLf
        ' Per tuv_id, the latest end year as text and the latest next date (fkenn_71, style 104),
        ' with the same leap-day mapping as above.
        sql &= "select mgd.tuv_id,max(right(kopf.FKENN_139,4))  as lastFKENN_139 , max(convert(date,iif(fkenn_71 = '29.02.2009','28.02.2009',fkenn_71),104)) nextKenn_68 from ish_torranor.OT_MGD_PRUEFKOPF as kopf" & vbCrLf
        sql &= "inner join ish_torranor.OT_MGD as mgd on kopf.FKENN_ID = mgd.tuv_id
						left join ISH_TORRANOR.OT_MGD_TERMINE term on term.fkenn_id = mgd.tuv_id
						" & vbCrLf
        sql &= "group by  mgd.tuv_id" & vbCrLf
        sql &= ") as lastfkenn on mgd.tuv_id = lastfkenn.tuv_id "
        sql &= "Left join (" 'letzte gerateprüfung
        ' ROW_NUMBER ordered by PRUEF_DAT descending numbers each HID's tests, and rownum = 1
        ' keeps only the most recent one.
        sql &= "select *, ROW_NUMBER() OVER (PARTITION BY HID ORDER BY PRUEF_DAT DESC) rownum from ish_Torranor.OT_WI_GEPRUEF) as gepruef on mgd.HID = gepruef.HID and gepruef.rownum = 1" & vbCrLf
        sql &= "where mgd.hid like @roothid " & vbCrLf
        sql &= "order by pidx.name,mgd.tuv_id,right(k.fkenn_138,4) desc" & vbCrLf
        ' The "-%" pattern leaves the root's own row out of the list.
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@roothid", rootHID & "-%"))
    End Function

    ''' <summary>
    ''' All positions of one head, sorted by the FKENN_11 text.
    ''' </summary>
    Public Shared Function SelectMGDListPos(ds As ISHDataSource, kopfGuid As Guid) As DataTable
        Dim sql As String = "select * from @schema.OT_MGD_PRUEFPOS" & vbCrLf
        sql &= "WHERE GUID_KOPF=@kopfguid" & vbCrLf
        sql &= "ORDER BY FKENN_11"
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@kopfguid", kopfGuid))
    End Function

    Public Shared Function SelectMGDListPosByTypeId(ds As ISHDataSource, typeUid As Guid) As DataTable
        Dim sql As String = "select * from @schema.OT_MGD_PRUEFPOS" & vbCrLf
        sql &= "WHERE FKENN_ID=@typeid" & vbCrLf
        sql &= "ORDER BY FKENN_11"
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@typeid", "@typeid_" & typeUid.ToString))
    End Function

    Public Shared Function SelectMGDListFromMatrixOptions(ds As ISHDataSource, rootHids As HashSet(Of String)) As DataTable
        Dim subtreeHidsString As String = String.Empty
        Dim paramList As New List(Of DbParameter)
        For Each subtreeHid As String In rootHids
            ' paramList.Count is read before Add, so the number in the clause matches the
            ' parameter added on the next line.
            subtreeHidsString &= "p.HID like @subhid" & paramList.Count & " + '%' or "
            paramList.Add(ds.GetNewParameter("@subhid" & paramList.Count, subtreeHid))
        Next

        ' rootHids must not be empty: with no clause built, Substring gets a negative length and
        ' throws.
        subtreeHidsString = subtreeHidsString.Substring(0, subtreeHidsString.Length - 4)
        ' Manufacturer comes from the company table and Anschaffungsdatum from OT_WI_COMMON, not
        ' from OT_MGD. The room uses the second assignment XID.
        Dim sql As String = String.Format("select pidx.type_uid,pidx.uid as pidx_uid,pidx.hid as pidx_hid,mgd.tuv_id,pidx.NAME,
fiHersteller.Firma as hersteller,eldat.EL_TYPE as type,eldat.EL_FABNR as fabr_nr,eldat.EL_INVNR as inv_nr,eldat.MGD_OBERGRUPPE mgd_obergruppe,mgd.abteilung,
qrr.TUERSNR + ' ' + qrr.nutzung as raum, null fkenn_138,null fkenn_139,null guid,null fkenn_3021,
null  as endeAm_Date,
0 patched,null nextKenn_68,null as fkenn_209,null fkenn_147,null  lastFKENN_139,
pidx.state as pidx_state,
doccnt.doc_count, wi.Anschaffungsdatum, mgd.Ausmusterungsdatum,mgd.externe_id
from ISH_TORRANOR.pidx as pidx
left join ISH_TORRANOR.ot_mgd as mgd on mgd.uid = pidx.uid
left join ISH_TORRANOR.OT_WI_COMMON wi on wi.UID = pidx.UID
left join T_FIRMENVERWALTUNG fiHersteller on wi.Hersteller = fiHersteller.AutoId
left join T_FIRMENVERWALTUNG fiLiefer on wi.Lieferant = fiLiefer.AutoId
--left join ISH_TORRANOR.PIDX_ASSIGNS as asg on pidx.HID=asg.ID1 and asg.XID = 'B7C825A2-19CC-4140-98AD-F9706326CD2E'
left join ISH_TORRANOR.PIDX_ASSIGNS as asg on pidx.HID=asg.ID1 and asg.XID = '916F1703-4AFD-43BE-BDFE-568BC22603D4'
left join QRR_RAUM as qrr on asg.ID2 = qrr.RKV_ID
left join ISH_TORRANOR.OT_WI_GEELDAT as eldat on pidx.uid = eldat.pidx_uid
--left join ISH_TORRANOR.ot_mgd_pruefkopf as k on mgd.tuv_id = k.fkenn_id
--left join ISH_TORRANOR.ot_mgd_maengel as ma on k.guid = ma.kopf_guid
left join (select hid,count(hid) as doc_count from ixdoc where hid <> '' group by hid) doccnt on mgd.hid = doccnt.hid
--left join (
--	select mgd.tuv_id,max(right(kopf.FKENN_139,4))  as lastFKENN_139 , max(convert(date,iif(fkenn_71 = '29.02.2009','28.02.2009',fkenn_71),104)) nextKenn_68 
--	from ish_torranor.OT_MGD_PRUEFKOPF as kopf
--	inner join ish_torranor.OT_MGD as mgd on kopf.FKENN_ID = mgd.tuv_id
--	left join ISH_TORRANOR.OT_MGD_TERMINE term on term.fkenn_id = mgd.tuv_id						
--	group by  mgd.tuv_id
--) as lastfkenn on mgd.tuv_id = lastfkenn.tuv_id where mgd.hid like @roothid 

where pidx.UID in 
(
	select p.UID
	from ish_torranor.PIDX p
	where p.REF_TEMPLATE_UID in
	(
		select p.UID from ISH_torranor.MATRIX_DATA m
		inner join ish_torranor.PIDX p on lower(p.UID) = m.LEFT_VALUE
		where m.ASSIGN_TYPE_UID = '{0}'
		and m.TOP_VALUE = '{1}'
		and m.VALUE = 'True'
	) and 
	({2})
)

order by pidx.name,mgd.tuv_id--,right(k.fkenn_138,4) desc", FixedGUIDs.MatrixTemplateElementOptions.AssignTypeUid, FixedGUIDs.MatrixTemplateElementOptions.ReferenceAsMGDElement.ToString, subtreeHidsString)
        Return ds.RunQuery(PrepareSql(sql), paramList.ToArray)
    End Function

    ''' <summary>
    ''' Lists heads of one FKENN_ID that either have FKENN_147 other than 'a' or carry defect text.
    ''' A NULL FKENN_147 fails the &lt;&gt; test, so only the length test can keep such rows. Each
    ''' head appears once per defect row, with the linked GEPRUEF test and person names, newest year
    ''' first.
    ''' </summary>
    Public Shared Function SelectMaengel(ByVal ds As ISHDataSource, fkennId As String) As DataTable

        ' ChrW(23) is placed into the SQL text as a literal, and the replace turns it into
        ' char(10). jahr is the last four characters of FKENN_139.
        Dim sql As String = "select pidx.NAME,kopf.fkenn_id,replace(kopf.FKENN_209,'" & ChrW(23) & "',char(10)) as maengel,kopf.fkenn_147,RIGHT(kopf.fkenn_139,4) as jahr," & vbCrLf
        sql &= "isnull(mangel.patched,0) as patched,mangel.id as mangel_id,mangel.patched_date,mangel.comment," & vbCrLf
        sql &= "ep.pruef_dat,ep.comment as ep_comment,ep.pruefer,ep.pruefer_dvernr," & vbCrLf
        sql &= "fmsMangel.IDENT as mangel_ident,fmsErst.IDENT as mangel_erstpruef,kopf.[GUID] as kopf_uid" & vbCrLf
        sql &= "from @schema.OT_MGD_PRUEFKOPF as kopf" & vbCrLf
        sql &= "inner join @schema.OT_MGD as mgd on kopf.FKENN_ID = mgd.tuv_id" & vbCrLf
        sql &= "inner join @schema.pidx as pidx on mgd.UID = pidx.UID" & vbCrLf
        sql &= "left join @schema.OT_MGD_MAENGEL as mangel on kopf.[GUID]=mangel.kopf_guid" & vbCrLf
        sql &= "left join @schema.OT_WI_GEPRUEF as ep on mangel.gepruef_uid = ep.id" & vbCrLf
        sql &= "left join T_FMS_Person as fmsMangel on mangel.pnr = fmsMangel.PNR and mangel.dvernr = fmsMangel.DVERNR" & vbCrLf
        sql &= "left join T_FMS_Person as fmsErst on ep.pruefer = fmsErst.PNR and ep.pruefer_dvernr = fmsErst.DVERNR" & vbCrLf
        sql &= "where (kopf.FKENN_147 <> 'a' or LEN(kopf.fkenn_209)>0) AND Kopf.fkenn_id=@fkennid" & vbCrLf
        sql &= "order by kopf.FKENN_ID,RIGHT(kopf.fkenn_139,4) desc,kopf.FKENN_209" & vbCrLf
        Return ds.RunQuery(PrepareSql(sql), ds.GetNewParameter("@fkennid", fkennId))
    End Function

    ''' <summary>
    ''' Records a defect as patched by always inserting a new row with PATCHED True and DVERNR "1".
    ''' Repeated calls give a head several rows, and SelectMaengel returns each of them.
    ''' </summary>
    Public Shared Sub InsertMangelPatch(ds As ISHDataSource, kopfGuid As String, fkennId As String, pnr As String, vonDat As Date, comment As String)
        Dim mgdMangelInsUp As New ISH.BLL.InsertUpateManager(ds, "ISH_TORRANOR.OT_MGD_MAENGEL")
        mgdMangelInsUp.AddDataParameter("KOPF_GUID", kopfGuid)
        mgdMangelInsUp.AddDataParameter("PATCHED", True)
        mgdMangelInsUp.AddDataParameter("PATCHED_DATE", vonDat)
        mgdMangelInsUp.AddDataParameter("COMMENT", comment)
        mgdMangelInsUp.AddDataParameter("PNR", pnr)
        mgdMangelInsUp.AddDataParameter("DVERNR", "1")
        mgdMangelInsUp.AddDataParameter("FKENN_ID", fkennId)
        mgdMangelInsUp.PerformInsert()
    End Sub

    ''' <summary>
    ''' Links an existing defect row by ID to a GEPRUEF test; SelectMaengel reads the test's date
    ''' and tester through this link.
    ''' </summary>
    Public Shared Sub UpdateMangelEPruef(ds As ISHDataSource, mangelId As Integer, gePruefId As Guid)
        Dim mgdMangelInsUp As New ISH.BLL.InsertUpateManager(ds, "ISH_TORRANOR.OT_MGD_MAENGEL")
        mgdMangelInsUp.AddDataParameter("GEPRUEF_UID", gePruefId)
        mgdMangelInsUp.AddWhereParameter("ID", mangelId)
        mgdMangelInsUp.PerformUpdate()
    End Sub


    ''' <summary>
    ''' TOP 0 returns no rows but the table's full column set, which gives callers an empty table to
    ''' fill for InsertPruefung.
    ''' </summary>
    Public Shared Function SelectPruefungTable(ds As ISHDataSource) As DataTable
        Return ds.RunQuery("SELECT TOP 0 * FROM ISH_TORRANOR.OT_DRALAZO_MEDG_PRUEFUNG")
    End Function

    ''' <summary>
    ''' Returns every test row of one head, without an ORDER BY.
    ''' </summary>
    Public Shared Function SelectPruefungByKopfGUID(ds As ISHDataSource, KopfGUID As Guid) As DataTable
        Dim sql As String = "SELECT * FROM ISH_TORRANOR.OT_DRALAZO_MEDG_PRUEFUNG" & vbCrLf
        sql &= "WHERE PRUEFKOPF_GUID = @guid"
        Return ds.RunQuery(sql, ds.GetNewParameter("@guid", KopfGUID))
    End Function

    ''' <summary>
    ''' Returns the stored guid for an existing row; InsertPruefung treats Nothing as no match.
    ''' </summary>
    Public Shared Function ExistsPruefung(ds As ISHDataSource, guid As String)
        Dim sql As String = "select guid from @schema.OT_DRALAZO_MEDG_PRUEFUNG where GUID=@guid"
        Return ds.GetValue(PrepareSql(sql), ds.GetNewParameter("@guid", guid))
    End Function

    ''' <summary>
    ''' Upserts by GUID despite its name: an existing GUID leads to an update without touching the
    ''' guid column, otherwise every column is inserted. Values are passed as raw objects.
    ''' </summary>
    Public Shared Sub InsertPruefung(ds As ISHDataSource, dr As DataRow)
        Dim elInsUp As New ISH.BLL.InsertUpateManager(ds, PrepareSql("@schema.OT_DRALAZO_MEDG_PRUEFUNG"))
        Dim x As Object = ExistsPruefung(ds, dr("GUID").ToString)

        For Each c As DataColumn In dr.Table.Columns
            elInsUp.AddDataParameter(c.ColumnName, dr(c.ColumnName))
        Next

        If Not x Is Nothing Then
            elInsUp.DataParameters.Remove("guid")
            elInsUp.AddWhereParameter("GUID", x)
            elInsUp.PerformUpdate()
        Else
            x = dr("GUID")
            elInsUp.PerformInsert()
        End If
    End Sub

    ''' <summary>
    ''' The uid arrives as a string and is bound as a parameter against PIDX_UID.
    ''' </summary>
    Public Shared Function SelectEinweisungen(ds As ISHDataSource, uid As String) As DataTable
        Return ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_MGD_EINWEISUNGEN WHERE PIDX_UID = @uid", ds.GetNewParameter("@uid", uid))
    End Function

    ''' <summary>
    ''' Upserts an instruction keyed by id. The id column and any column whose lower-case name
    ''' contains "_name" are never written. An empty id means insert: a new Guid is placed in dr so
    ''' the caller sees the key.
    ''' </summary>
    Public Shared Sub InsertUpdateEinweisung(ds As ISHDataSource, dr As DataRow)
        Dim einweisungInsUp As New ISH.BLL.InsertUpateManager(ds, PrepareSql("@schema.OT_MGD_EINWEISUNGEN"))
        For Each c As DataColumn In dr.Table.Columns
            If c.ColumnName.ToLower <> "id" AndAlso Not c.ColumnName.ToLower Like "*_name*" Then
                einweisungInsUp.AddDataParameter(c.ColumnName, dr(c.ColumnName))
            End If
        Next

        If dr("id").ToString = String.Empty Then
            dr("id") = Guid.NewGuid
            einweisungInsUp.AddDataParameter("id", dr("id"))
            einweisungInsUp.PerformInsert()
        Else
            einweisungInsUp.AddWhereParameter("id", dr("id"))
            einweisungInsUp.PerformUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Deletes only the instruction with this ID.
    ''' </summary>
    Public Shared Sub DeleteEinweisung(ds As ISHDataSource, id As Guid)
        ds.ExcecuteNonQuery("DELETE FROM ISH_TORRANOR.OT_MGD_EINWEISUNGEN WHERE ID=@id", ds.GetNewParameter("@id", id))
    End Sub


    ''' <summary>
    ''' All reservations that apply are returned, used and deactivated ones included.
    ''' </summary>
    Public Shared Function SelectReservedTuevNumberByHID(ds As ISHDataSource, hid As String) As DataTable
        ' The LIKE is reversed: a reservation applies to its own HID and the HIDs below it. A
        ' reservation on "10-2" therefore matches "10-2-7", but not "10-20".
        Dim sql As String = "SELECT * FROM ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED WHERE (@hid = HID OR @hid like HID + '-%')"
        Return ds.RunQuery(sql, ds.GetNewParameter("@hid", hid))
    End Function


    ''' <summary>
    ''' Returns the smallest TUV_ID that applies to this HID or an ancestor, that is unused and that
    ''' is not deactivated. DEACTIVATED NULL counts as active.
    ''' </summary>
    Public Shared Function SelectNextFreeReservedTuevNumber(ds As ISHDataSource, hid As String) As String
        Dim sql As String = "SELECT MIN(TUV_ID) FROM ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED WHERE (@hid = HID OR @hid like HID + '-%') AND USED_FROM IS NULL AND ISNULL(DEACTIVATED,0) <> 1"
        Return ds.GetValue(sql, ds.GetNewParameter("@hid", hid))
    End Function

    ''' <summary>
    ''' A usedBy value stores that user and the current time; Nothing sets both USED_FROM and
    ''' USED_DATE back to DBNull, which makes the number free again.
    ''' </summary>
    Public Shared Sub UpdateReservedTuevNumberUsed(ds As ISHDataSource, tuevid As String, usedBy As Nullable(Of Integer))
        Dim insUp As New ISH.BLL.InsertUpateManager(ds, "ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED")
        insUp.AddDataParameter("USED_FROM", If(usedBy.HasValue, usedBy.Value, DBNull.Value))
        insUp.AddDataParameter("USED_DATE", If(usedBy.HasValue, DateTime.Now, DBNull.Value))
        insUp.AddWhereParameter("TUV_ID", tuevid)
        insUp.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Lists reservations with their element's full name and the user who took each one;
    ''' DEACTIVATED NULL is reported as 0. A non-empty HID must match tuv.HID exactly, with no
    ''' subtree rule as in SelectReservedTuevNumberByHID.
    ''' </summary>
    Public Shared Function SelectReservedTuevNumbers(ds As ISHDataSource, showUsed As Boolean, Optional ByVal HID As String = "") As DataTable
        Dim sql As String = "SELECT ish_torranor.GetFullElementName(p.hid,' - ',0) as FULL_NAME," & vbCrLf
        sql &= "tuv.[TUV_ID],tuv.[HID],tuv.[USED_FROM],tuv.[USED_DATE],tuv.[CRUID],tuv.[CRDAT],tuv.[CHUID],tuv.[CHDAT],isnull(tuv.[DEACTIVATED],0) as [DEACTIVATED]," & vbCrLf
        sql &= "p.NAME, ix.NAME as USER_NAME FROM ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED as tuv" & vbCrLf
        sql &= "LEFT JOIN ISH_TORRANOR.PIDX as p on tuv.HID = p.HID" & vbCrLf
        sql &= "LEFT JOIN ixUser As ix On tuv.used_from = ix.id" & vbCrLf
        sql &= "WHERE 1=1" & vbCrLf
        Dim paramList As New List(Of DbParameter)
        ' With showUsed False only numbers with no USED_FROM are listed; deactivated ones are
        ' still shown.
        If Not showUsed Then sql &= "And USED_FROM Is NULL" & vbCrLf
        If HID <> "" Then
            sql &= "And tuv.HID = @hid" & vbCrLf
            paramList.Add(ds.GetNewParameter("@hid", HID))
        End If
        sql &= "ORDER BY p.NAME,tuv.TUV_ID" & vbCrLf
        Return ds.RunQuery(sql, paramList.ToArray)
    End Function

    ''' <summary>
    ''' Both the creation and the change fields get the current user and the current time.
    ''' </summary>
    Public Shared Sub InsertReservedTuevNumber(ds As ISHDataSource, tuevid As String, hid As String)
        Dim inSUp As New ISH.BLL.InsertUpateManager(ds, "ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED")
        inSUp.AddDataParameter("TUV_ID", tuevid)
        inSUp.AddDataParameter("HID", hid)
        inSUp.AddDataParameter("CRUID", ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        inSUp.AddDataParameter("CRDAT", DateTime.Now)
        inSUp.AddDataParameter("CHUID", ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        inSUp.AddDataParameter("CHDAT", DateTime.Now)
        inSUp.PerformInsert()
    End Sub

    ''' <summary>
    ''' Sets or clears DEACTIVATED for one number whether or not it is in use. Numbers with
    ''' DEACTIVATED 1 are skipped by SelectNextFreeReservedTuevNumber.
    ''' </summary>
    Public Shared Sub ReDeactivateTuevNumber(ds As ISHDataSource, tuevid As String, deactivated As Boolean)
        ds.ExcecuteNonQuery("update ish_torranor.OT_MGD_TUEV_NR_PRESERVED set DEACTIVATED=@deact where TUV_ID=@tuevid",
                            ds.GetNewParameter("@deact", deactivated),
                            ds.GetNewParameter("@tuevid", tuevid))
    End Sub


    ''' <summary>
    ''' Returns one row per HID that has at least one non-deactivated reservation. FreeNumbers
    ''' counts every unused number of that HID, deactivated ones excluded, and is 0 when all are
    ''' used or deactivated.
    ''' </summary>
    Public Shared Function SelectFreeReservedTuevNumbers(ds As ISHDataSource) As DataTable
        ' DISTINCT folds the reservations of one HID into one row, because FULL_NAME and
        ' FreeNumbers depend only on the HID.
        Dim sql As String = ""
        sql &= "select distinct tuv.HID,ish_torranor.GetFullElementName(tuv.hid,' - ',0) as FULL_NAME," & vbCrLf
        sql &= "isnull(xx.FreeNumbers,0) as FreeNumbers" & vbCrLf
        sql &= "from [ISH_TORRANOR].[OT_MGD_TUEV_NR_PRESERVED] as tuv" & vbCrLf
        sql &= "left join " & vbCrLf
        sql &= "(" & vbCrLf
        sql &= "	select HID,count(tuv_id) as FreeNumbers" & vbCrLf
        sql &= "	from [ISH_TORRANOR].[OT_MGD_TUEV_NR_PRESERVED]" & vbCrLf
        sql &= "	where USED_FROM Is null and isnull(deactivated,0) <> 1" & vbCrLf
        sql &= "	group by HID" & vbCrLf
        sql &= ") as xx on tuv.HID = xx.HID" & vbCrLf
        sql &= "where isnull(tuv.deactivated,0) <> 1" & vbCrLf
        Return ds.RunQuery(sql)
    End Function
    ''' <summary>
    ''' Finds the HID of the element of the fixed MGD_Geraet_Uebersicht type that carries the given
    ''' RKV_ID.
    ''' </summary>
    Public Shared Function SelectMgdListPidxElement(ByVal ds As ISHDataSource, rkvId As String) As String
        Dim sql As String = String.Format("select HID from ish_torranor.pidx p where p.TYPE_UID = '{0}' and RKV_ID = @rkvid", FixedGUIDs.MGD_Geraet_Uebersicht)
        Return ds.GetValue(sql, ds.GetNewParameter("@rkvid", rkvId))
    End Function
End Class
End Namespace

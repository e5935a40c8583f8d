Public Module SQLs
	''' <summary>
	''' Creates the two session-local temp tables that the insert batches fill. Both use HID as
	''' primary key, so a batch that produces the same HID twice fails as a whole. Running this
	''' twice on one connection fails because the tables already exist. The UID column of #Sync_PIDX
	''' later supplies the UID for the rows of the second table.
	''' </summary>
	Public Const CREATE_SYNC_TEMP_TABLES As String = "CREATE TABLE #Sync_PIDX (
	[UID] [uniqueidentifier] NOT NULL,
	[RKV_ID] [varchar](50) NULL,
	[GEWERK_ID] [smallint] NULL,
	[HID] [varchar](150) primary key NOT NULL,
	[HID_TYPEID] [smallint] NOT NULL,
	[TYPEID] [int] NULL,
	[STATE] [smallint] NULL,
	[CHILDS] [int] NOT NULL,
	[INTEND] [smallint] NOT NULL,
	[NAME] [nvarchar](250) NULL,
	[DESCRIPTION] [nvarchar](300) NULL,
	[COMMENT] [nvarchar](300) NULL,
	[SERIALNR] [nvarchar](100) NULL,
	[SERIALNR2] [nvarchar](100) NULL,
	[AMOUNT] [int] NULL,
	[CHUID] [smallint] NOT NULL,
	[CHDAT] [smalldatetime] NOT NULL,
	[CRUID] [smallint] NOT NULL,
	[CRDAT] [smalldatetime] NOT NULL,
	[SORT_EXPRESSION] [nvarchar](2000) NULL,
	[SORT_TYPE] [smallint] NULL,
	[SORT_VALUE] [nvarchar](20) NULL,
	[PREDECESSOR] [varchar](150) NULL,
	[AUSDAT] [smalldatetime] NULL,
	[TYPE_UID] [uniqueidentifier] NULL,
	[REF_TEMPLATE_UID] [uniqueidentifier] NULL)


CREATE TABLE #Sync_OT_WI_COMMON(
	[UID] [uniqueidentifier] NOT NULL,
	[HID] [varchar](150) primary key  NOT NULL,
	[HID_TYPEID] [int] NULL,
	[GLTKEY] [varchar](300) NULL,
	[GLTBEZ] [nvarchar](300) NULL,
	[INTEND] [int] NULL,
	[ANGEW_NORMEN] [nvarchar](1000) NULL,
	[Barcode] [nvarchar](300) NULL,
	[ELEM_BEZ_KURZ] [nvarchar](300) NULL,
	[Eigentuemer] [nvarchar](max) NULL,
	[Betreiber] [nvarchar](max) NULL,
	[Alarmierung] [nvarchar](max) NULL,
	[Hersteller] [nvarchar](max) NULL,
	[Lieferant] [nvarchar](max) NULL,
	[GeraeteVerantwortlicher_PNR] [nvarchar](max) NULL,
	[GeraeteVerantwortlicher_NAME] [nvarchar](max) NULL,
	[Ansprechpartner_NAME] [nvarchar](max) NULL,
	[Ansprechpartner_PNR] [nvarchar](max) NULL,
	[Betriebsstatus] [nvarchar](max) NULL,
	[Anschaffungsdatum] [nvarchar](max) NULL,
	[Baujahr] [nvarchar](max) NULL,
	[Inbetriebname] [nvarchar](max) NULL,
	[TechLebensende] [nvarchar](max) NULL,
	[Typenbezeichnung] [nvarchar](max) NULL,
	[PRUEFNUMMER] [nvarchar](300) NULL,
	[GEW_BEGINN] [datetime] NULL,
	[GEW_ENDE] [datetime] NULL,
	[Funktionstraeger_PNR] [nvarchar](200) NULL,
	[Funktionstraeger_NAME] [nvarchar](500) NULL,
	[Errichtungsgrundlage] [nvarchar](200) NULL,
	[Gueltig] [nvarchar](max) NULL,
	[Kostenstelle] [nvarchar](max) NULL,
	[Durchfuehrender_PNR] [nvarchar](200) NULL,
	[Durchfuehrender_NAME] [nvarchar](500) NULL,
	[Type] [nvarchar](max) NULL,
	[Heizungsart] [nvarchar](max) NULL,
	[Brennstoff] [nvarchar](max) NULL,
	[Regelung] [nvarchar](max) NULL,
	[Visualisierung] [nvarchar](max) NULL,
	[Eichfaehig] [nvarchar](max) NULL,
	[Nennleistung] [nvarchar](max) NULL,
	[Volumen] [nvarchar](max) NULL)"

	Public Const INSERT_PIDX_HID_TREE_FROM_TEMPLATE =
"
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
	''' <summary>
	''' Run only after INSERT_PIDX_HID_TREE_FROM_TEMPLATE in the same session. UID and HID come from
	''' the #Sync_PIDX row whose HID equals the template HID with either the template LIEG ID or the
	''' template RKV ID replaced. Without such a row the LEFT JOIN yields NULL for both, and the NOT
	''' NULL columns reject it. Unlike the PIDX batch, the EXCEPT picks the reverse mapping by HID
	''' length rather than by type_uid: a length of 9 maps the LIEG prefix, 13 maps the whole RKV
	''' ID, and any other length maps the RKV prefix with its trailing dash. The final SELECT
	''' returns the inserted row count.
	''' </summary>
	Public Const INSERT_OTWICOMMON_HID_TREE_FROM_TEMPLATE =
"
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
End Module

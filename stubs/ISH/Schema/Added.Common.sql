-- Host tables that part 005 (TORRANOR.Module.Common) reads beside the host stand-in's script: the order states, the environmental register's catalogues,
-- the drawing references of the elements (dates and times as the host writes them: yyyyMMdd, HHmmss, yyyyMMddHHmmss) and the water register's plants.
CREATE TABLE dbo.ATV_Status (StatusNum INT, StatusText NVARCHAR(100));
CREATE TABLE dbo.T_UMW_KATALOG (AUTOID INTEGER PRIMARY KEY, NAME NVARCHAR(200), LIEGID NVARCHAR(20), CATALOGIDREF INT, GUELTIGBIS DATETIME);
CREATE TABLE dbo.Q_ITEMS_DRAWING_REF (ID INTEGER PRIMARY KEY, HID NVARCHAR(200), GEWERK_ID INT, CONFIG_ID INT, RKV_ID NVARCHAR(50), DWF_NAME NVARCHAR(260), DWG_NAME NVARCHAR(260), HANDLE NVARCHAR(50), LAYOUT_QUAL NVARCHAR(100), LAYOUT NVARCHAR(100), ITEM_ID NVARCHAR(50), UPDATE_DATE NVARCHAR(8), UPDATE_TIME NVARCHAR(6), UPDATE_USER NVARCHAR(50), END_DATE NVARCHAR(14));
CREATE TABLE dbo.GBMAnlagenWIS (GANR INT, WANR INT, WATNR INT, Wasserbuch NVARCHAR(100), Anlagename NVARCHAR(200), Anlagetyp NVARCHAR(100), Anlageteilname NVARCHAR(200), Anlageteiltyp NVARCHAR(100));
CREATE TABLE dbo.GBMAnlagenWIS_Bearbeitung (GANR INT, WANR INT, WATNR INT, Anlagetyp NVARCHAR(100), Anlageteiltyp NVARCHAR(100), fam_name NVARCHAR(200), liegid NVARCHAR(20), wirtschaftskoerper NVARCHAR(100), notwendig INT);

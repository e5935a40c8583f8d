-- Host tables that part 005 (TORRANOR.Module.Common) reads beside the host stand-in's script: the order states and the environmental register's catalogues.
CREATE TABLE dbo.ATV_Status (StatusNum INT, StatusText NVARCHAR(100));
CREATE TABLE dbo.T_UMW_KATALOG (AUTOID INTEGER PRIMARY KEY, NAME NVARCHAR(200), LIEGID NVARCHAR(20), CATALOGIDREF INT, GUELTIGBIS DATETIME);

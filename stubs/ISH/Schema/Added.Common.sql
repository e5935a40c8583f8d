-- Host tables that part 005 (TORRANOR.Module.Common) reads beside the host stand-in's script: the order states.
CREATE TABLE dbo.ATV_Status (StatusNum INT, StatusText NVARCHAR(100));

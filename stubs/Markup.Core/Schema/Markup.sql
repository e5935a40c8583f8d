-- Stand-in for the host's markup module: its tables of markup headers (one markup of a drawing each) and of the layers drawn in them, with only the columns that DBLayer uses.
CREATE TABLE dbo.MARKUP_HEADER (UID UNIQUEIDENTIFIER, DWF_NAME NVARCHAR(260), DESCRIPTION NVARCHAR(200), STATE NVARCHAR(20), CHUID INT);
CREATE TABLE dbo.MARKUP_LAYER (UID UNIQUEIDENTIFIER, HEADER_UID UNIQUEIDENTIFIER);

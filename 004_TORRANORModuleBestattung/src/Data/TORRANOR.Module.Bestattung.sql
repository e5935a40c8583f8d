-- Start data of TORRANOR.Module.Bestattung: its application space, whose layout (CONTENT) places the core's object tree, data sheet and
-- selection panel and the module's regions. The start program runs it on a new database; the tests build their own rows.
INSERT INTO ISH_TORRANOR.APPSPACES (APPSPACE_UID, NAME, TABNAME, COMMENT, CONTENT, IsGlobal, TemplateType, WEBCONTENT)
VALUES ('5b0a3c2e-0004-4d6e-9a51-7c1f00000004', 'Friedhof', 'Friedhof', '', '<UserControl xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation" xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml" xmlns:prism="clr-namespace:Microsoft.Practices.Prism.Regions;assembly=Microsoft.Practices.Prism"><DockPanel><ToolBar DockPanel.Dock="Top" prism:RegionManager.RegionName="MainToolBar"/><Grid><Grid.ColumnDefinitions><ColumnDefinition Width="300"/><ColumnDefinition Width="*"/><ColumnDefinition Width="300"/></Grid.ColumnDefinitions><DockPanel Grid.Column="0"><TabControl DockPanel.Dock="Bottom" Height="250" prism:RegionManager.RegionName="TemplateObjectTreeTabControl"/><ContentPresenter Tag="TORRANOR.Framework.Core.UI.ObjectTree"/></DockPanel><TabControl Grid.Column="1"><TabItem Header="Datenblatt"><ContentPresenter Tag="TORRANOR.Framework.Core.UI.ObjectEditingPanel"/></TabItem><TabItem Header="Bestattung_Main"><ContentControl prism:RegionManager.RegionName="Bestattung_Main"/></TabItem></TabControl><ContentPresenter Grid.Column="2" Tag="TORRANOR.Framework.Core.UI.SelectionPanel"/></Grid></DockPanel></UserControl>', 0, '', 0);

-- The object type that the module addresses by its fixed id (DBLayer.PersonTypeID), in this module's application space.
INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID, NAME, TABLENAME) VALUES
('55db4d3d-4db5-490f-bb7f-d7c50f485260', 'Person', 'OT_BEST_PERSONS');

INSERT INTO ISH_TORRANOR.SEC_ASSIGN (XID, ID1, ID2) VALUES
(4, '55db4d3d-4db5-490f-bb7f-d7c50f485260', '5b0a3c2e-0004-4d6e-9a51-7c1f00000004');

-- The assign types that the person list addresses by their fixed ids (AssignTypes), in this module's application space:
-- a person as customer, prospect or deceased of a grave, from the person's HID to the grave's RKV_ID.
INSERT INTO ISH_TORRANOR.PIDX_ASSIGN_TYPES (ID, NAME, DISPLAY_NAME, LEFT_KEY, RIGHT_KEY) VALUES
('00000000-0000-0000-0009-000000000040', 'Kunde', 'Kunde', 'HID', 'RKV'),
('00000000-0000-0000-0009-000000000050', 'Interessent', 'Interessent', 'HID', 'RKV'),
('00000000-0000-0000-0009-000000000060', 'Bestatteter', 'Bestatteter', 'HID', 'RKV');

INSERT INTO ISH_TORRANOR.SEC_ASSIGN (XID, ID1, ID2) VALUES
(6, '00000000-0000-0000-0009-000000000040', '5b0a3c2e-0004-4d6e-9a51-7c1f00000004'),
(6, '00000000-0000-0000-0009-000000000050', '5b0a3c2e-0004-4d6e-9a51-7c1f00000004'),
(6, '00000000-0000-0000-0009-000000000060', '5b0a3c2e-0004-4d6e-9a51-7c1f00000004');

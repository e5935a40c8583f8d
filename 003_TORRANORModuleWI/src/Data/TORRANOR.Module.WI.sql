-- Start data of TORRANOR.Module.WI: its application space, whose layout (CONTENT) places the core's object tree, data sheet and
-- selection panel and the module's regions. The start program runs it on a new database; the tests build their own rows.
INSERT INTO ISH_TORRANOR.APPSPACES (APPSPACE_UID, NAME, TABNAME, COMMENT, CONTENT, IsGlobal, TemplateType, WEBCONTENT)
VALUES ('5b0a3c2e-0003-4d6e-9a51-7c1f00000003', 'Wartung und Instandhaltung', 'Wartung und Instandhaltung', '', '<UserControl xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation" xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml" xmlns:prism="clr-namespace:Microsoft.Practices.Prism.Regions;assembly=Microsoft.Practices.Prism"><DockPanel><ToolBar DockPanel.Dock="Top" prism:RegionManager.RegionName="MainToolBar"/><Grid><Grid.ColumnDefinitions><ColumnDefinition Width="300"/><ColumnDefinition Width="*"/><ColumnDefinition Width="300"/></Grid.ColumnDefinitions><DockPanel Grid.Column="0"><TabControl DockPanel.Dock="Bottom" Height="250" prism:RegionManager.RegionName="TemplateObjectTreeTabControl"/><ContentPresenter Tag="TORRANOR.Framework.Core.UI.ObjectTree"/></DockPanel><TabControl Grid.Column="1"><TabItem Header="Datenblatt"><ContentPresenter Tag="TORRANOR.Framework.Core.UI.ObjectEditingPanel"/></TabItem><TabItem Header="WI_MTList"><ContentControl prism:RegionManager.RegionName="WI_MTList"/></TabItem><TabItem Header="WI_MGDMain"><ContentControl prism:RegionManager.RegionName="WI_MGDMain"/></TabItem><TabItem Header="WI_MGDList"><ContentControl prism:RegionManager.RegionName="WI_MGDList"/></TabItem><TabItem Header="WI_MGDJump"><ContentControl prism:RegionManager.RegionName="WI_MGDJump"/></TabItem><TabItem Header="WI_GePruefList"><ContentControl prism:RegionManager.RegionName="WI_GePruefList"/></TabItem><TabItem Header="WI_GePruefList_Static"><ContentControl prism:RegionManager.RegionName="WI_GePruefList_Static"/></TabItem><TabItem Header="WI_GEPRUEF_Data_Static"><ContentControl prism:RegionManager.RegionName="WI_GEPRUEF_Data_Static"/></TabItem><TabItem Header="Geraeteliste"><ContentControl prism:RegionManager.RegionName="Geraeteliste"/></TabItem><TabItem Header="IGP_GeraetePruefung"><ContentControl prism:RegionManager.RegionName="IGP_GeraetePruefung"/></TabItem><TabItem Header="IGP_GeraetAusscheiden"><ContentControl prism:RegionManager.RegionName="IGP_GeraetAusscheiden"/></TabItem><TabItem Header="IGP_GeraeteFreigabe"><ContentControl prism:RegionManager.RegionName="IGP_GeraeteFreigabe"/></TabItem><TabItem Header="RKVI_Main"><ContentControl prism:RegionManager.RegionName="RKVI_Main"/></TabItem><TabItem Header="RKVI_Version"><ContentControl prism:RegionManager.RegionName="RKVI_Version"/></TabItem><TabItem Header="RKVI_Merkmal"><ContentControl prism:RegionManager.RegionName="RKVI_Merkmal"/></TabItem><TabItem Header="RKVI_Item"><ContentControl prism:RegionManager.RegionName="RKVI_Item"/></TabItem><TabItem Header="RKVI_Gruppe"><ContentControl prism:RegionManager.RegionName="RKVI_Gruppe"/></TabItem></TabControl><ContentPresenter Grid.Column="2" Tag="TORRANOR.Framework.Core.UI.SelectionPanel"/></Grid></DockPanel></UserControl>', 0, '', 0);

-- The object types that the module addresses by their fixed ids (FixedGUIDs.MGD_Geraet_*, IGP_*, RKVI_TypeID_*), in this
-- module's application space.
INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID, NAME, TABLENAME) VALUES
('6eccf16a-9d24-42ca-bff1-9711b118dbf2', 'Medizingerät TÜV', 'OT_MGD'),
('c93566ac-130d-48d7-87a9-8155d1f81d00', 'Medizingerät elektrisch', 'OT_MGD'),
('727221ad-ed1a-49a5-a0e1-d3de02f4adef', 'Medizingerät mechanisch', 'OT_MGD'),
('45078f79-668b-4c42-8c9d-2ea0ee476ef2', 'Privatgerät', 'OT_INTERNE_ELPRUEF'),
('a0a08da3-3072-41c0-bdbc-50dd0fca8275', 'Hausgerät', 'OT_INTERNE_ELPRUEF'),
('53bad4d7-6bb9-422f-9224-eb451f4ba954', 'Version', NULL),
('92a4cc5a-b1b5-426b-b5bd-8d3018dbae73', 'Gruppe', NULL),
('2e237ee8-2aa0-4a08-8fcf-6f68aca2fd7a', 'Item', 'OT_RKVI'),
('fc42f70c-d695-4cb3-8a41-5fc0e93923fc', 'Merkmal', NULL);

INSERT INTO ISH_TORRANOR.SEC_ASSIGN (XID, ID1, ID2) VALUES
(4, '6eccf16a-9d24-42ca-bff1-9711b118dbf2', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003'),
(4, 'c93566ac-130d-48d7-87a9-8155d1f81d00', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003'),
(4, '727221ad-ed1a-49a5-a0e1-d3de02f4adef', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003'),
(4, '45078f79-668b-4c42-8c9d-2ea0ee476ef2', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003'),
(4, 'a0a08da3-3072-41c0-bdbc-50dd0fca8275', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003'),
(4, '53bad4d7-6bb9-422f-9224-eb451f4ba954', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003'),
(4, '92a4cc5a-b1b5-426b-b5bd-8d3018dbae73', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003'),
(4, '2e237ee8-2aa0-4a08-8fcf-6f68aca2fd7a', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003'),
(4, 'fc42f70c-d695-4cb3-8a41-5fc0e93923fc', '5b0a3c2e-0003-4d6e-9a51-7c1f00000003');

-- The maintenance that the in-house device list starts and closes by its fixed ids (FixedGUIDs.IGP_Internes_Geraet_Pruefung_DEFUID
-- and _ASGUID): the private device's test, due five years after the last one (as the list hands it over).
INSERT INTO ISH_TORRANOR.OT_MT_DEFINITIONS (DEF_UID, IS_GROUP, IS_GLOBAL, NAME, DESCRIPTION, COMMENT, NUMBER, CATEGORY, GRUNDLAGE_ID, INTERVALL, INTERVALL_TYPE_ID) VALUES
('014313a9-8967-4d7f-ae76-7d34c099a7b9', 0, 1, 'Geräteprüfung', '', '', '', '', 0, 5, 6);

INSERT INTO ISH_TORRANOR.OT_MT_ASSIGN (ASSIGN_UID, DEF_UID, TYPE_UID) VALUES
('691829af-be39-48ec-891e-44eae1551751', '014313a9-8967-4d7f-ae76-7d34c099a7b9', '45078f79-668b-4c42-8c9d-2ea0ee476ef2');

-- The maintenances that the medical device imports close and continue by their fixed ids (FixedGUIDs.MGD_MTDefUID_WartungMPBV_*
-- and MGD_MTDefAssignUID_WartungMPBV_*): every one, two and three years, each assigned to the TÜV and the electrical device type.
INSERT INTO ISH_TORRANOR.OT_MT_DEFINITIONS (DEF_UID, IS_GROUP, IS_GLOBAL, NAME, DESCRIPTION, COMMENT, NUMBER, CATEGORY, GRUNDLAGE_ID, INTERVALL, INTERVALL_TYPE_ID) VALUES
('88af32ff-645c-4841-98a2-80b5e52176dd', 0, 1, 'Wartung MPBV 1-jährig', '', '', '', '', 0, 1, 6),
('0de33c22-3b84-4b65-a1f6-9e7d9f48712f', 0, 1, 'Wartung MPBV 2-jährig', '', '', '', '', 0, 2, 6),
('25c3429f-7421-4fe1-b47f-802ef4480fd2', 0, 1, 'Wartung MPBV 3-jährig', '', '', '', '', 0, 3, 6);

INSERT INTO ISH_TORRANOR.OT_MT_ASSIGN (ASSIGN_UID, DEF_UID, TYPE_UID) VALUES
('8dd0268d-a15f-4057-ac6d-9a5285bd7b29', '88af32ff-645c-4841-98a2-80b5e52176dd', '6eccf16a-9d24-42ca-bff1-9711b118dbf2'),
('a9cf03f5-919c-469c-b807-60f6c60bdad0', '0de33c22-3b84-4b65-a1f6-9e7d9f48712f', '6eccf16a-9d24-42ca-bff1-9711b118dbf2'),
('c915e0d2-29f1-4f7a-a23a-3464b0b128b0', '25c3429f-7421-4fe1-b47f-802ef4480fd2', '6eccf16a-9d24-42ca-bff1-9711b118dbf2'),
('79e395b7-f87a-4234-be32-0a0da458c72d', '88af32ff-645c-4841-98a2-80b5e52176dd', 'c93566ac-130d-48d7-87a9-8155d1f81d00'),
('daef03b8-009a-4b16-b89f-f81bb0499432', '0de33c22-3b84-4b65-a1f6-9e7d9f48712f', 'c93566ac-130d-48d7-87a9-8155d1f81d00'),
('0f9c352b-0b6a-4d78-bf23-d6ff34c33efa', '25c3429f-7421-4fe1-b47f-802ef4480fd2', 'c93566ac-130d-48d7-87a9-8155d1f81d00');

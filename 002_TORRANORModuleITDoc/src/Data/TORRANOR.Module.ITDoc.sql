-- Start data of TORRANOR.Module.ITDoc: its two application spaces under the ids that the code tells them by
-- (FixedGUIDs.IT_AppSpaceUid, INV_AppSpaceUid), whose layouts (CONTENT) place the core's object tree, data sheet and
-- selection panel and the module's regions (its edit regions stand in the types' edit masks below).
-- The start program runs it on a new database; the tests build their own rows.
INSERT INTO ISH_TORRANOR.APPSPACES (APPSPACE_UID, NAME, TABNAME, COMMENT, CONTENT, IsGlobal, TemplateType, WEBCONTENT) VALUES
('8140a7d5-43b5-446d-a843-365e11e707d6', 'IT-Dokumentation', 'IT-Dokumentation', '', '<UserControl xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation" xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml" xmlns:prism="clr-namespace:Microsoft.Practices.Prism.Regions;assembly=Microsoft.Practices.Prism"><DockPanel><ToolBar DockPanel.Dock="Top" prism:RegionManager.RegionName="MainToolBar"/><Grid><Grid.ColumnDefinitions><ColumnDefinition Width="300"/><ColumnDefinition Width="*"/><ColumnDefinition Width="300"/></Grid.ColumnDefinitions><DockPanel Grid.Column="0"><TabControl DockPanel.Dock="Bottom" Height="250" prism:RegionManager.RegionName="TemplateObjectTreeTabControl"/><ContentPresenter Tag="TORRANOR.Framework.Core.UI.ObjectTree"/></DockPanel><TabControl Grid.Column="1"><TabItem Header="Datenblatt"><ContentPresenter Tag="TORRANOR.Framework.Core.UI.ObjectEditingPanel"/></TabItem><TabItem Header="ITDoc_ObjectList"><ContentControl prism:RegionManager.RegionName="ITDoc_ObjectList"/></TabItem><TabItem Header="ITDoc_ChangeComponent"><ContentControl prism:RegionManager.RegionName="ITDoc_ChangeComponent"/></TabItem><TabItem Header="ITDoc_MultiChangeComponent"><ContentControl prism:RegionManager.RegionName="ITDoc_MultiChangeComponent"/></TabItem><TabItem Header="ITDoc_ImportExport"><ContentControl prism:RegionManager.RegionName="ITDoc_ImportExport"/></TabItem><TabItem Header="ITDoc_Summary"><ContentControl prism:RegionManager.RegionName="ITDoc_Summary"/></TabItem><TabItem Header="ITInf_IPVerwaltung"><ContentControl prism:RegionManager.RegionName="ITInf_IPVerwaltung"/></TabItem><TabItem Header="ITDoc_IPCalculator"><ContentControl prism:RegionManager.RegionName="ITDoc_IPCalculator"/></TabItem><TabItem Header="ITDoc_DefaultComponents"><ContentControl prism:RegionManager.RegionName="ITDoc_DefaultComponents"/></TabItem><TabItem Header="ITDoc_PersonenListe"><ContentControl prism:RegionManager.RegionName="ITDoc_PersonenListe"/></TabItem><TabItem Header="ITDoc_RunReport"><ContentControl prism:RegionManager.RegionName="ITDoc_RunReport"/></TabItem></TabControl><ContentPresenter Grid.Column="2" Tag="TORRANOR.Framework.Core.UI.SelectionPanel"/></Grid></DockPanel></UserControl>', 0, '', 0),
('32796d50-26bc-4308-a3c6-0fca33df33d9', 'Inventar', 'Inventar', '', '<UserControl xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation" xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml" xmlns:prism="clr-namespace:Microsoft.Practices.Prism.Regions;assembly=Microsoft.Practices.Prism"><DockPanel><ToolBar DockPanel.Dock="Top" prism:RegionManager.RegionName="MainToolBar"/><Grid><Grid.ColumnDefinitions><ColumnDefinition Width="300"/><ColumnDefinition Width="*"/><ColumnDefinition Width="300"/></Grid.ColumnDefinitions><DockPanel Grid.Column="0"><TabControl DockPanel.Dock="Bottom" Height="250" prism:RegionManager.RegionName="TemplateObjectTreeTabControl"/><ContentPresenter Tag="TORRANOR.Framework.Core.UI.ObjectTree"/></DockPanel><TabControl Grid.Column="1"><TabItem Header="Datenblatt"><ContentPresenter Tag="TORRANOR.Framework.Core.UI.ObjectEditingPanel"/></TabItem><TabItem Header="Inventar_MainList"><ContentControl prism:RegionManager.RegionName="Inventar_MainList"/></TabItem><TabItem Header="Inventar_ImportExport"><ContentControl prism:RegionManager.RegionName="Inventar_ImportExport"/></TabItem><TabItem Header="ITDoc_Summary"><ContentControl prism:RegionManager.RegionName="ITDoc_Summary"/></TabItem><TabItem Header="ITDoc_ObjectList"><ContentControl prism:RegionManager.RegionName="ITDoc_ObjectList"/></TabItem></TabControl><ContentPresenter Grid.Column="2" Tag="TORRANOR.Framework.Core.UI.SelectionPanel"/></Grid></DockPanel></UserControl>', 0, '', 0);


-- The object types that the module addresses by their fixed ids (FixedGUIDs.INV_InventarTypeUID, in this module's application space;
-- the standard device groups, HIDs @Standardgeraete-..., that the API import offers as template parents, ImportDataTemplateEdit),
-- and the IT component (the type of the table OT_IT_KOMPONENTE, which the IT jobs look for) in the IT space. Each type's
-- edit mask (EDIT_UID) is the form that the data sheet (UI.ObjectEditingPanel) opens for its elements: the module's mask
-- with the location selector's region, and the regions that ITDoc fills with its edit views.
INSERT INTO ISH_TORRANOR.TYPE_EDITS (EDIT_UID, NAME, CONTENT) VALUES
('7b62796e-3a7f-437c-b468-58f930e9559c', 'IT-Komponente', '<UserControl xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation" xmlns:prism="clr-namespace:Microsoft.Practices.Prism.Regions;assembly=Microsoft.Practices.Prism" xmlns:itdoc="clr-namespace:TORRANOR.Module.ITDoc;assembly=TORRANOR.Module.ITDoc"><StackPanel><itdoc:ucITMaske/><ContentControl prism:RegionManager.RegionName="ITDoc_Edit_Component"/><ContentControl prism:RegionManager.RegionName="ITDoc_Edit_Article"/><ContentControl prism:RegionManager.RegionName="ITDoc_Edit_Assignment"/><ContentControl prism:RegionManager.RegionName="ITDoc_Edit_Suppliers"/><ContentControl prism:RegionManager.RegionName="ITDoc_Edit_AdditionalField"/><Label Content="Hersteller:"/><ContentControl prism:RegionManager.RegionName="ITDoc_Edit_LookupField__kom_hersteller"/></StackPanel></UserControl>'),
('09853066-4b13-4b4e-8f06-6a895f3032f6', 'Inventar', '<UserControl xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation" xmlns:prism="clr-namespace:Microsoft.Practices.Prism.Regions;assembly=Microsoft.Practices.Prism" xmlns:itdoc="clr-namespace:TORRANOR.Module.ITDoc;assembly=TORRANOR.Module.ITDoc"><StackPanel><itdoc:ucInventarMaske/><ContentControl prism:RegionManager.RegionName="Inventar_Edit_Suppliers"/></StackPanel></UserControl>');

INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID, NAME, TABLENAME, EDIT_UID) VALUES
('506734cf-2d9b-4f49-be3d-65de3ed46521', 'Inventar', 'OT_INVENTAR', '09853066-4b13-4b4e-8f06-6a895f3032f6'),
('73acaeb4-ab11-4169-a669-b986c76e936a', 'IT-Komponente', 'OT_IT_KOMPONENTE', '7b62796e-3a7f-437c-b468-58f930e9559c'),
('ecabf95d-2b4d-496c-a1af-c4bae86eb453', 'Standardgerätegruppe', NULL, NULL);

INSERT INTO ISH_TORRANOR.SEC_ASSIGN (XID, ID1, ID2) VALUES
(4, '506734cf-2d9b-4f49-be3d-65de3ed46521', '8140a7d5-43b5-446d-a843-365e11e707d6'),
(4, '506734cf-2d9b-4f49-be3d-65de3ed46521', '32796d50-26bc-4308-a3c6-0fca33df33d9'),
(4, '73acaeb4-ab11-4169-a669-b986c76e936a', '8140a7d5-43b5-446d-a843-365e11e707d6'),
(4, 'ecabf95d-2b4d-496c-a1af-c4bae86eb453', '8140a7d5-43b5-446d-a843-365e11e707d6');

-- The fields of the two tables (TYPE_TABLE_FIELDS, read by DataTypes.SelectObjectTypeFields): a column that the edit masks'
-- views bind (ucITMaske, ucInventarMaske, ucComponent, ucArticle, ucAssignment, ucSuppliers, ucAdditionalField, ucInvSuppliers), which the data sheet's
-- save (DataElements.UpdateDataElements) writes only when the element's type has a field of that name.
INSERT INTO ISH_TORRANOR.TYPE_TABLE_FIELDS (ID, TABLE_NAME, NAME, TYPE, CATEGORY, IS_PROPERTY, IS_VIRTUAL, IS_VISIBLE, SORTBYVALUE, SORTORDER) VALUES
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_komponente', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_hersteller', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Model', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_konfiguration', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Inventarnummer', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'CPU', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'RAM', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Festplatte', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Zoll', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'DruckerTyp', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Anwender_PNR', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Abteilung', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_kostenstelle', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'LagerName', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_lieferant', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_ansprechp', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_asd', 'System.DateTime', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_garantie', 'System.Int32', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_endegarantie', 'System.DateTime', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'kom_finanzierung', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'IPAdresse', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'MAC', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Netzwerkname', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Telefonnummer', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Switch', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_IT_KOMPONENTE', 'Switchport', 'System.String', 'IT-Komponente', 0, 0, 1, 0, 0),
(NEWID(), 'OT_INVENTAR', 'Anwender_PNR', 'System.String', 'Inventar', 0, 0, 1, 0, 0),
(NEWID(), 'OT_INVENTAR', 'AnschaffDatum', 'System.DateTime', 'Inventar', 0, 0, 1, 0, 0),
(NEWID(), 'OT_INVENTAR', 'Lieferdatum', 'System.DateTime', 'Inventar', 0, 0, 1, 0, 0),
(NEWID(), 'OT_INVENTAR', 'Garantie', 'System.Int32', 'Inventar', 0, 0, 1, 0, 0),
(NEWID(), 'OT_INVENTAR', 'G_frist_kurz', 'System.String', 'Inventar', 0, 0, 1, 0, 0),
(NEWID(), 'OT_INVENTAR', 'Endegarantie', 'System.DateTime', 'Inventar', 0, 0, 1, 0, 0),
(NEWID(), 'OT_INVENTAR', 'Ausgabedatum', 'System.DateTime', 'Inventar', 0, 0, 1, 0, 0),
(NEWID(), 'OT_INVENTAR', 'AnschaffKosten', 'System.Decimal', 'Inventar', 0, 0, 1, 0, 0);

-- The assign types that the module addresses by their fixed ids, each in its space: a component's location
-- (FixedGUIDs.QuadrigaStandortAssignType) and an inventory item's room (INV_RaumzuweisungAssignUID), from the
-- element's HID to the room's RKV_ID, under the name that the location jobs look for (AssignTypeNames.Standort).
INSERT INTO ISH_TORRANOR.PIDX_ASSIGN_TYPES (ID, NAME, DISPLAY_NAME, LEFT_KEY, RIGHT_KEY) VALUES
('00000000-0000-0000-0004-000000000050', 'HID2ROOM', 'Standort', 'HID', 'RKV'),
('ba1843a6-66b5-42fa-b232-005b224181c7', 'HID2ROOM', 'Raum', 'HID', 'RKV');

INSERT INTO ISH_TORRANOR.SEC_ASSIGN (XID, ID1, ID2) VALUES
(6, '00000000-0000-0000-0004-000000000050', '8140a7d5-43b5-446d-a843-365e11e707d6'),
(6, 'ba1843a6-66b5-42fa-b232-005b224181c7', '32796d50-26bc-4308-a3c6-0fca33df33d9');

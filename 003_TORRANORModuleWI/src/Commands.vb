Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

''' <summary>
''' Keys of the maintenance commands. RegisterCommands writes each one into COMMAND (once) and
''' registers it with the app space, so buttons, rights and vetoes find it by name.
''' </summary>
Public Structure Commands
    ''' <summary>
    ''' The text of each key equals its field name. MTTreeViewModel passes these same fields to
    ''' CanCommandExecute and IsCommandAviable, so the key it checks there is the string that
    ''' RegisterCommands registers.
    ''' </summary>
    Public Shared WI_Edit_Responsibles As String = "WI_Edit_Responsibles"
    ''' <summary>
    ''' Key strings are used exactly as written, including their spelling. Because of that, the
    ''' registered key and the checked key match only while both sides read the same field.
    ''' </summary>
    Public Shared WI_Edit_MaintenaceDefs As String = "WI_Edit_MaintenaceDefs"
    Public Shared WI_Reports As String = "WI_Reports"
    Public Shared WI_Qualifications As String = "WI_Qualifications"
    ''' <summary>
    ''' Starting, closing and aborting a maintenance have their own keys here. These are separate
    ''' from the WI_Request_* keys below, which other parts run with an MTCommandParameter.
    ''' </summary>
    Public Shared WI_Start_Maintain As String = "WI_Start_Maintain"
    Public Shared WI_Close_Maintain As String = "WI_Close_Maintain"
    Public Shared WI_Abort_Maintain As String = "WI_Abort_Maintain"
    Public Shared WI_Edit_Maintain As String = "WI_Edit_Maintain"
    ''' <summary>
    ''' MTTreeViewModel checks WI_Create_Maintain before it creates a maintenance. It checks
    ''' WI_Delete_Maintain against the one selected node's HID before it deletes.
    ''' </summary>
    Public Shared WI_Create_Maintain As String = "WI_Create_Maintain"
    Public Shared WI_Delete_Maintain As String = "WI_Delete_Maintain"
    ''' <summary>
    ''' The tree's enable checks test deactivate and reactivate separately for each selected node's
    ''' HID. If any node fails, the command is disabled.
    ''' </summary>
    Public Shared WI_Deactivate_Maintain As String = "WI_Deactivate_Maintain"
    Public Shared WI_Reactivate_Maintain As String = "WI_Reactivate_Maintain"
    Public Shared WI_Edit_Maintain_Category As String = "WI_Edit_Maintain_Category"
    Public Shared WI_ExtendedAssigns As String = "WI_ExtendedAssigns"
    Public Shared WI_Create_Auftrag As String = "WI_Create_Auftrag"
    Public Shared WI_AssignTemplateAuftrag As String = "WI_AssignTemplateAuftrag"
    ''' <summary>
    ''' These four keys are spelled "GePruef" and "GEPruef" with different letter case. Each is
    ''' registered under its own string exactly as it stands.
    ''' </summary>
    Public Shared WI_GePruef_Write As String = "WI_GePruef_Write"
    Public Shared WI_GEPruef_CreateEPruef As String = "WI_GEPruef_CreateEPruef"
    Public Shared WI_GEPruef_EditEPruef As String = "WI_GEPruef_EditEPruef"
    Public Shared WI_GEPruef_DeleteEPruef As String = "WI_GEPruef_DeleteEPruef"

    ''' <summary>
    ''' These are the medical-device keys; their texts below start with "Medizingeräte" or "TÜV".
    ''' </summary>
    Public Shared MGD_Read As String = "MGD_Read"
    Public Shared MGD_Write As String = "MGD_Write"
    Public Shared MGD_Import As String = "MGD_Import"
    Public Shared MGD_Export As String = "MGD_Export"
    ''' <summary>
    ''' MGD_DataImported, its three sub-keys and MGD_DataExported are registered the same way as the
    ''' other keys. Their texts are worded in the past tense, for example "TÜV-Daten importiert".
    ''' </summary>
    Public Shared MGD_DataImported As String = "MGD_DataImported"
    Public Shared MGD_DataImported_CheckData As String = "MGD_DataImported_CheckData"
    Public Shared MGD_DataImported_InsertNew As String = "MGD_DataImported_InsertNew"
    Public Shared MGD_DataImported_UpdateCurrent As String = "MGD_DataImported_UpdateCurrent"
    Public Shared MGD_DataExported As String = "MGD_DataExported"
    Public Shared MGD_EditTuevNumbers As String = "MGD_EditTuevNumbers"

    ''' <summary>
    ''' The texts for this import and export pair refer to internal devices.
    ''' </summary>
    Public Shared IGP_Import As String = "IGP_Import"
    Public Shared IGP_Export As String = "IGP_Export"

    ''' <summary>
    ''' Offered to the other parts: they run these by name with an MTCommandParameter, WIModule
    ''' answers CanExecute and Execute.
    ''' </summary>
    Public Shared WI_Request_Start_MT As String = UICommand.Commands.WI_Request_Start_MT
    ''' <summary>
    ''' These keys take their values from UICommand.Commands when the structure is initialized. As a
    ''' result, a caller that uses the framework constant and this registration name the same
    ''' string.
    ''' </summary>
    Public Shared WI_Request_Close_MT As String = UICommand.Commands.WI_Request_Close_MT
    Public Shared WI_Request_Abort_MT As String = UICommand.Commands.WI_Request_Abort_MT
    Public Shared WI_Get_LastDateProcessed As String = UICommand.Commands.WI_Get_LastDateProcessed
    Public Shared WI_MGD_SelectMGDElement As String = UICommand.Commands.WI_MGD_SelectMGDElement

    ''' <summary>
    ''' This registers all 37 keys, each exactly once, in the order of the field groups above. The
    ''' same ds is passed with every call.
    ''' </summary>
    Public Shared Sub RegisterCommands(ds As ISHDataSource, appSpace As ApplicationSpace)
        ' Each key is followed by two German texts. Most keys get the same text twice. This key is
        ' one exception: it gets the short "Verantwortliche" and the longer "Verantwortliche
        ' Personen bearbeiten".
        appSpace.InsertAndRegisterCommand(ds, WI_Edit_Responsibles, "Verantwortliche", "Verantwortliche Personen bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, WI_Edit_MaintenaceDefs, "Wartungsdefinitionen", "Wartungsdefinitionen bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, WI_Reports, "Berichte", "Berichte Wartung / Instandhaltung")
        appSpace.InsertAndRegisterCommand(ds, WI_Qualifications, "Qualifikationen", "Qualifikationen bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, WI_Start_Maintain, "Wartung starten", "Wartung starten")
        appSpace.InsertAndRegisterCommand(ds, WI_Close_Maintain, "Wartung abschließen", "Wartung abschließen")
        appSpace.InsertAndRegisterCommand(ds, WI_Abort_Maintain, "Wartung abbrechen", "Wartung abbrechen")
        appSpace.InsertAndRegisterCommand(ds, WI_Edit_Maintain, "Wartung bearbeiten", "Wartung bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, WI_Create_Maintain, "Wartung anlegen", "Wartung anlegen")
        appSpace.InsertAndRegisterCommand(ds, WI_Delete_Maintain, "Wartung löschen", "Wartung löschen")
        appSpace.InsertAndRegisterCommand(ds, WI_Deactivate_Maintain, "Wartung deaktivieren", "Wartung deaktivieren")
        appSpace.InsertAndRegisterCommand(ds, WI_Reactivate_Maintain, "Wartung reaktivieren", "Wartung reaktivieren")
        appSpace.InsertAndRegisterCommand(ds, WI_Edit_Maintain_Category, "Wartungskategorie bearbeiten", "Wartungskategorie bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, WI_ExtendedAssigns, "Erweiterte Zuweisungen", "Erweiterte Zuweisungen")
        appSpace.InsertAndRegisterCommand(ds, WI_Create_Auftrag, "Auftrag erstellen", "Auftrag erstellen")
        appSpace.InsertAndRegisterCommand(ds, WI_AssignTemplateAuftrag, "Auftragsvorlage zuweisen", "Auftragsvorlage zuweisen")
        appSpace.InsertAndRegisterCommand(ds, WI_GePruef_Write, "Geräteprüfung bearbeiten", "Geräteprüfung bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, WI_GEPruef_CreateEPruef, "E-Prüfung anlegen", "E-Prüfung anlegen")
        appSpace.InsertAndRegisterCommand(ds, WI_GEPruef_EditEPruef, "E-Prüfung bearbeiten", "E-Prüfung bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, WI_GEPruef_DeleteEPruef, "E-Prüfung löschen", "E-Prüfung löschen")

        appSpace.InsertAndRegisterCommand(ds, MGD_Read, "Medizingeräte lesen", "Medizingeräte lesen")
        appSpace.InsertAndRegisterCommand(ds, MGD_Write, "Medizingeräte bearbeiten", "Medizingeräte bearbeiten")
        ' Import and export get short texts here ("TÜV-Import", "TÜV-Export") and longer ones that
        ' name the TÜV data.
        appSpace.InsertAndRegisterCommand(ds, MGD_Import, "TÜV-Import", "TÜV-Daten importieren")
        appSpace.InsertAndRegisterCommand(ds, MGD_Export, "TÜV-Export", "TÜV-Daten exportieren")
        appSpace.InsertAndRegisterCommand(ds, MGD_DataImported, "TÜV-Daten importiert", "TÜV-Daten importiert")
        appSpace.InsertAndRegisterCommand(ds, MGD_DataImported_CheckData, "Prüfdaten importieren", "Prüfdaten importieren")
        appSpace.InsertAndRegisterCommand(ds, MGD_DataImported_InsertNew, "Neue Geräte importieren", "Neue Geräte importieren")
        appSpace.InsertAndRegisterCommand(ds, MGD_DataImported_UpdateCurrent, "Bestehende Geräte aktualisieren", "Bestehende Geräte aktualisieren")
        appSpace.InsertAndRegisterCommand(ds, MGD_DataExported, "TÜV-Daten exportiert", "TÜV-Daten exportiert")
        appSpace.InsertAndRegisterCommand(ds, MGD_EditTuevNumbers, "TÜV-Nummern bearbeiten", "TÜV-Nummern bearbeiten")

        appSpace.InsertAndRegisterCommand(ds, IGP_Import, "Geräte importieren", "Interne Geräte importieren")
        appSpace.InsertAndRegisterCommand(ds, IGP_Export, "Geräte exportieren", "Interne Geräte exportieren")

        ' The request keys are registered in this module as well. Their texts end in "(Anfrage)",
        ' which tells them apart from the direct start, close and abort keys.
        appSpace.InsertAndRegisterCommand(ds, WI_Request_Start_MT, "Wartung starten (Anfrage)", "Wartung starten (Anfrage)")
        appSpace.InsertAndRegisterCommand(ds, WI_Request_Close_MT, "Wartung abschließen (Anfrage)", "Wartung abschließen (Anfrage)")
        appSpace.InsertAndRegisterCommand(ds, WI_Request_Abort_MT, "Wartung abbrechen (Anfrage)", "Wartung abbrechen (Anfrage)")
        ' These two keys get plain texts without the "(Anfrage)" suffix.
        appSpace.InsertAndRegisterCommand(ds, WI_Get_LastDateProcessed, "Letzte Durchführung", "Letzte Durchführung")
        appSpace.InsertAndRegisterCommand(ds, WI_MGD_SelectMGDElement, "Medizingerät auswählen", "Medizingerät auswählen")
    End Sub

End Structure

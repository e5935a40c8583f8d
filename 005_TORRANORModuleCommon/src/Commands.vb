' Defines one string identifier per application command and registers them all in a single pass.
' Each identifier is a shared field, so callers can refer to a command without holding an
' instance. RegisterCommands reads the current value of every field and hands it to
' appSpace.InsertAndRegisterCommand, together with the data source and two German texts. There are
' 36 fields, and the method registers each one exactly once. So a command added here needs both a
' new field and a matching call inside RegisterCommands.
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

''' <summary>
''' The structure has only shared members and no instance state, so it acts as a namespace for the
''' identifiers. The registration call is Commands.RegisterCommands(ds, appSpace).
''' </summary>
Public Structure Commands

    ''' <summary>
    ''' These fields are Public Shared variables rather than constants. RegisterCommands uses
    ''' whatever value a field holds at the moment it runs, so assigning to one beforehand changes
    ''' the identifier that gets registered.
    ''' </summary>
    Public Shared IGP_Reports As String = "IGP_Reports"
    Public Shared UWM_RegItemsSelector As String = "UWM_RegItemsSelector"
    Public Shared Documents_Show As String = "Documents_Show"
    Public Shared Documents_Add As String = "Documents_Add"
    Public Shared Documents_Edit As String = "Documents_Edit"
    Public Shared Documents_Delete As String = "Documents_Delete"
    Public Shared CAM_Reports As String = "CAM_Reports"
    Public Shared TORRANOR_ShowAssignHistory As String = "TORRANOR_ShowAssignHistory"
    Public Shared TORRANOR_SchildTypConfig As String = "TORRANOR_SchildTypConfig"
    Public Shared Hinweisschilder_Uebernahme As String = "Hinweisschilder_Uebernahme"
    Public Shared BestandnehmerConfig As String = "BestandnehmerConfig"
    Public Shared Hinweispfeiler_Report As String = "Hinweispfeiler_Report"
    Public Shared ShowMatrixAssign As String = "ShowMatrixAssign"
    Public Shared ShowWasserdaten As String = "ShowWasserdaten"
    Public Shared ElementHervorheben As String = "ElementHervorheben"
    Public Shared ElementHervorhebenVersorgungsbereich As String = "ElementHervorhebenVersorgungsbereich"
    ''' <summary>
    ''' The string value, not the field name, is the identifier that gets registered. For this field
    ''' and the next, the value leaves out the word "Liste" that appears in the field name. Renaming
    ''' the field is harmless as long as the value stays the same.
    ''' </summary>
    Public Shared ElementHervorhebenListeVerwalten As String = "ElementHervorhebenVerwalten"
    Public Shared ElementHervorhebenListeAnzeigen As String = "ElementHervorhebenAnzeigen"
    Public Shared ElementHervorhebenEigeneVerwalten As String = "ElementHervorhebenEigeneVerwalten"
    Public Shared ShowTreeMap As String = "ShowTreeMap"
    Public Shared ShowManageTorranorImages As String = "ShowManageTorranorImages"
    Public Shared PrintElementInfoSheet As String = "PrintElementInfoSheet"
    ''' <summary>
    ''' The value carries a TORRANOR_ prefix that the field name lacks.
    ''' </summary>
    Public Shared SyncMusterliegenschaft As String = "TORRANOR_SyncMusterliegenschaft"
    Public Shared INV_ImportQRCodeScanData As String = "INV_ImportQRCodeScanData"
    Public Shared INV_ImportQRCodeScanData_Import As String = "INV_ImportQRCodeScanData_Import"
    ''' <summary>
    ''' This field and the next end in SaveToDB and SaveToExcel, while their field names end in
    ''' ProtocolToDB and ProtocolToExcel. Anything that matches by string must use the SaveTo forms.
    ''' </summary>
    Public Shared INV_ImportQRCodeScanData_ProtocolToDB As String = "INV_ImportQRCodeScanData_SaveToDB"
    Public Shared INV_ImportQRCodeScanData_ProtocolToExcel As String = "INV_ImportQRCodeScanData_SaveToExcel"
    Public Shared INV_Reports As String = "INV_Reports"
    Public Shared ALLG_Reports As String = "ALLG_Reports"
    Public Shared RKVI_Reports As String = "RKVI_Reports"
    Public Shared HW_ShowMap As String = "HW_ShowMap"


    Public Shared INV_ShowInventory As String = "INV_ShowInventory"
    Public Shared INV_ShowAllInventory As String = "INV_ShowAllInventory"
    Public Shared INV_EditInventory As String = "INV_EditInventory"
    Public Shared INV_CreateShortInventory As String = "INV_CreateShortInventory"
    Public Shared INV_ShowAPILogs As String = "INV_ShowAPILogs"

    ''' <summary>
    ''' Each call passes the same ds and appSpace, followed by the identifier, a short text and a
    ''' longer text. All 36 identifier values are distinct, so no call repeats an identifier used by
    ''' another.
    ''' </summary>
    Public Shared Sub RegisterCommands(ds As ISHDataSource, appSpace As ApplicationSpace)
        ' Five commands share the short text "Berichte": IGP, CAM, INV, ALLG and RKVI. Only their
        ' identifier and their second text tell them apart, for example "Berichte Interne
        ' Geräteverwaltung" versus "Berichte Kameras".
        appSpace.InsertAndRegisterCommand(ds, IGP_Reports, "Berichte", "Berichte Interne Geräteverwaltung")
        appSpace.InsertAndRegisterCommand(ds, UWM_RegItemsSelector, "Rechtsregister Zuweisungen", "Rechtsregister Zuweisungen")
        appSpace.InsertAndRegisterCommand(ds, CAM_Reports, "Berichte", "Berichte Kameras")
        appSpace.InsertAndRegisterCommand(ds, Documents_Show, "Dokumente anzeigen", "Dokumente anzeige")
        appSpace.InsertAndRegisterCommand(ds, Documents_Add, "Dokumente hinzufügen", "Dokumente hinzufügen")
        appSpace.InsertAndRegisterCommand(ds, Documents_Edit, "Dokumente bearbeiten", "Dokumente bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, Documents_Delete, "Dokumente löschen", "Dokumente löschen")
        appSpace.InsertAndRegisterCommand(ds, TORRANOR_ShowAssignHistory, "Zuweisungshistorie", "Zuweisungshistorie")
        appSpace.InsertAndRegisterCommand(ds, TORRANOR_SchildTypConfig, "Schildtypen konfigurieren", "Schildtypen konfigurieren")
        appSpace.InsertAndRegisterCommand(ds, Hinweisschilder_Uebernahme, "Schilder synchronisieren", "Schilder synchronisieren")
        appSpace.InsertAndRegisterCommand(ds, BestandnehmerConfig, "Bestandnehmer konfigurieren", "Bestandnehmer konfigurieren")
        appSpace.InsertAndRegisterCommand(ds, Hinweispfeiler_Report, "Report", "Report")
        appSpace.InsertAndRegisterCommand(ds, ShowMatrixAssign, "Zuweisungmatrix", "Zuweisungmatrix")
        appSpace.InsertAndRegisterCommand(ds, ShowWasserdaten, "Wasserdaten", "Wasserdaten")
        appSpace.InsertAndRegisterCommand(ds, ElementHervorheben, "Element hervorheben", "Element hervorheben")
        appSpace.InsertAndRegisterCommand(ds, ElementHervorhebenVersorgungsbereich, "Daten hervorheben (Versorgungsbereich)", "Daten hervorheben (Versorgungsbereich)")
        appSpace.InsertAndRegisterCommand(ds, ElementHervorhebenListeVerwalten, "Daten hervorheben Liste verwalten", "Daten hervorheben Liste verwalten")
        appSpace.InsertAndRegisterCommand(ds, ElementHervorhebenListeAnzeigen, "Daten hervorheben Liste anzeigen", "Daten hervorheben Liste anzeigen")
        appSpace.InsertAndRegisterCommand(ds, ElementHervorhebenEigeneVerwalten, "Daten hervorheben eigene Verwalten", "Daten hervorheben eigene Verwalten")
        appSpace.InsertAndRegisterCommand(ds, ShowTreeMap, "Baumkataster anzeigen", "Baumkataster anzeigen")
        appSpace.InsertAndRegisterCommand(ds, ShowManageTorranorImages, "Bilder Verwalten", "Bilder Verwalten")
        appSpace.InsertAndRegisterCommand(ds, PrintElementInfoSheet, "Elementdatenblatt drucken", "Elementdatenblatt drucken")
        ' This is the only call whose second text is a full sentence rather than a copy of the
        ' short text.
        appSpace.InsertAndRegisterCommand(ds, SyncMusterliegenschaft, "Von Musterliegenschaft synchronisieren", "Synchronisiert die Musterliegenschaft mit den anderen Liegenschaften")
        appSpace.InsertAndRegisterCommand(ds, HW_ShowMap, "Hinweispfeiler anzeigen", "Hinweispfeiler anzeigen")

        'Import Scandaten Parent
        appSpace.InsertAndRegisterCommand(ds, INV_ImportQRCodeScanData, "Import Inventar QRCode Scandaten", "Import Inventar QRCode Scandaten")

        'ImportScandaten Children
        appSpace.InsertAndRegisterCommand(ds, INV_ImportQRCodeScanData_Import, "Scandaten importieren", "Scandaten importieren")
        ' These two child identifiers share the INV_ImportQRCodeScanData prefix with the parent
        ' registered just above. The Import child keeps the plain suffix pattern, but these two
        ' switch to SaveTo.
        appSpace.InsertAndRegisterCommand(ds, INV_ImportQRCodeScanData_ProtocolToDB, "Protokoll in Datenbank speichern", "Protokoll in Datenbank speichern")
        appSpace.InsertAndRegisterCommand(ds, INV_ImportQRCodeScanData_ProtocolToExcel, "Protokoll als Excel speichern", "Protokoll als Excel speichern")

        ' These three report commands continue the shared "Berichte" short text begun above. Only
        ' their second text distinguishes them.
        appSpace.InsertAndRegisterCommand(ds, INV_Reports, "Berichte", "Berichte Inventarmanagement")
        appSpace.InsertAndRegisterCommand(ds, ALLG_Reports, "Berichte", "Berichte Allgemein")
        appSpace.InsertAndRegisterCommand(ds, RKVI_Reports, "Berichte", "Berichte Teilflächen")


        ' These five inventory commands match the separately grouped fields INV_ShowInventory
        ' through INV_ShowAPILogs, and they are registered in the same order those fields are
        ' declared.
        appSpace.InsertAndRegisterCommand(ds, INV_ShowInventory, "Inventuren anzeigen", "Inventuren anzeigen")
        appSpace.InsertAndRegisterCommand(ds, INV_ShowAllInventory, "Alle Inventuren anzeigen", "Alle Inventuren anzeigen")
        appSpace.InsertAndRegisterCommand(ds, INV_EditInventory, "Inventuren bearbeiten", "Inventuren bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, INV_CreateShortInventory, "Kurzinventur erstellen", "Kurzinventur erstellen")
        appSpace.InsertAndRegisterCommand(ds, INV_ShowAPILogs, "Inventur-Api Übertragungen anzeigen", "Inventur-Api Übertragungen anzeigen")
    End Sub

End Structure

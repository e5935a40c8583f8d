Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

''' <summary>
''' Keys of the IT documentation commands. RegisterCommands writes each one into COMMAND (once) and
''' registers it with the app space, so buttons, menu items and rights find it by name.
''' </summary>
Public Structure Commands
    ''' <summary>
    ''' Each key's text equals its field name; RegisterCommands reads these fields when it is
    ''' called, and the key text is what buttons, menu items and rights look the command up by.
    ''' </summary>
    Public Shared ITDOC_Reports As String = "ITDOC_Reports"
    Public Shared ITDOC_Reports_Nutzungsvereinbarung As String = "ITDOC_Reports_Nutzungsvereinbarung"
    Public Shared ITDOC_Reports_Nutzungsvereinbarung_Abteilung As String = "ITDOC_Reports_Nutzungsvereinbarung_Abteilung"
    Public Shared ITDOC_Lager As String = "ITDOC_Lager"
    Public Shared ITDOC_APIImportManual As String = "ITDOC_APIImportManual"
    Public Shared ITDOC_APIImportEdit As String = "ITDOC_APIImportEdit"
    Public Shared ITDOC_SendITDeviceMail As String = "ITDOC_SendITDeviceMail"
    Public Shared ITDOC_VELDALIXCreateInventar As String = "ITDOC_VELDALIXCreateInventar"
    Public Shared ITDOC_JALVOTIASendInventurMail As String = "ITDOC_JALVOTIASendInventurMail"
    ''' <summary>
    ''' The four ITDoc_ keys are written "ITDoc_" rather than "ITDOC_"; the text must stay exactly
    ''' as it is, because the key is the name under which the command is stored and found. Cut and
    ''' Paste come in pairs, one pair for AP and one for Komponente.
    ''' </summary>
    Public Shared ITDoc_CutAP As String = "ITDoc_CutAP"
    Public Shared ITDoc_PasteAP As String = "ITDoc_PasteAP"
    Public Shared ITDoc_CutKomponente As String = "ITDoc_CutKomponente"
    Public Shared ITDoc_PasteKomponente As String = "ITDoc_PasteKomponente"
    Public Shared ITDoc_ManageLookup As String = "ITDoc_ManageLookup"
    Public Shared ITDOC_ImportCSV As String = "ITDOC_ImportCSV"
    ''' <summary>
    ''' Unlike the others this key starts with INV_, yet it is registered by the same call below as
    ''' the ITDoc keys.
    ''' </summary>
    Public Shared INV_AllowChangesToTemplateValues As String = "INV_AllowChangesToTemplateValues"

    ''' <summary>
    ''' Every call passes the app space the data source, the key, a short caption and a longer
    ''' German description, and the commands are registered in the order written here.
    ''' </summary>
    Public Shared Sub RegisterCommands(ds As ISHDataSource, appSpace As ApplicationSpace)
        appSpace.InsertAndRegisterCommand(ds, ITDOC_Reports, "Berichte", "Berichte IT-Dokumentation")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_Reports_Nutzungsvereinbarung, "Nutzungsvereinbarung", "Nutzungsvereinbarung einer Person")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_Reports_Nutzungsvereinbarung_Abteilung, "Nutzungsvereinbarung Abteilung", "Nutzungsvereinbarungen einer Abteilung")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_Lager, "Lager", "Lagerverwaltung")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_APIImportManual, "Import starten", "Geräteimport veranlassen")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_APIImportEdit, "Importdaten", "Importdaten bearbeiten")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_SendITDeviceMail, "Geräte-Mail", "Geräteliste per Mail senden")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_VELDALIXCreateInventar, "Inventar anlegen", "Inventar aus einer Vorlage anlegen")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_JALVOTIASendInventurMail, "Inventur-Mail", "Inventur-Mail senden")
        ' The cut and paste commands for AP and Komponente are registered as two separate pairs
        ' with matching captions and descriptions.
        appSpace.InsertAndRegisterCommand(ds, ITDoc_CutAP, "AP ausschneiden", "AP ausschneiden")
        appSpace.InsertAndRegisterCommand(ds, ITDoc_PasteAP, "AP einfügen", "AP einfügen")
        appSpace.InsertAndRegisterCommand(ds, ITDoc_CutKomponente, "Komponente ausschneiden", "Komponente ausschneiden")
        appSpace.InsertAndRegisterCommand(ds, ITDoc_PasteKomponente, "Komponente einfügen", "Komponente einfügen")
        appSpace.InsertAndRegisterCommand(ds, ITDoc_ManageLookup, "Auswahllisten", "Auswahllisten verwalten")
        appSpace.InsertAndRegisterCommand(ds, ITDOC_ImportCSV, "CSV-Import", "Komponenten aus CSV importieren")
        ' Last registration; a new command needs both a field above and a call here, or it is
        ' never written to COMMAND.
        appSpace.InsertAndRegisterCommand(ds, INV_AllowChangesToTemplateValues, "Vorlagenwerte ändern", "Vorlagenwerte des Inventars ändern")
    End Sub
End Structure

' Shows the incoming inspections of the device in focus. That device comes either from a list row
' published in the region context or from the base view model's selected element. LoadEPruefungen
' reloads the rows through DBlayerGEPruef and adds readable text columns for reason and kind. This
' happens when the selection changes, after an edit or view command, and after each save or
' delete. The constructor registers commands that create, edit and delete inspections through the
' FEPruef dialog, open a document dialog and build an inspection report. Their enablement depends
' on the chosen inspection row, write rights and commands disabled on the view.
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports TORRANOR.Framework.Core
Imports System.Windows.Input
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.ModuleLayers
Imports TORRANOR.Framework.Core.ModuleLayers.WI.DBlayerGEPruef
Imports ISH.XMLStructure
Imports System.Data
Imports ISH.Types
Imports System.Windows.Forms
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.BLL.Reporting
Imports Microsoft.Practices.Unity

''' <summary>
''' The selection-dependent handlers read the device through SelectedHID and SelectedTypeUid. The
''' fields m_SelectedElement, m_ds, m_AppSpace, m_Container and m_View are inherited from
''' ViewModelBase.
''' </summary>
Public Class GePruefListViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Region-context key whose change carries the selected list row as a DataRowView; see
    ''' OnRegionContextPropertyChanged.
    ''' </summary>
    Private Const Prop_SelectedItem As String = "SelectedItem"
    ''' <summary>
    ''' When this key changes in the region context, the create command runs with this constant as
    ''' its parameter, which also tells the handler to publish the new inspection id.
    ''' </summary>
    Private Const Prop_ShowGePruef As String = "SHOW_GEPRUEF"
    ''' <summary>
    ''' Region-context key under which the id returned by InsertUpdateEPruef is published when the
    ''' dialog was started through SHOW_GEPRUEF.
    ''' </summary>
    Private Const Prop_GePruefResultId As String = "GEPRUEF_RESULT"

#Region "Props"

    ''' <summary>
    ''' Die in der Liste augewählte Datenzeile
    ''' </summary>
    Private m_SelectedMGDListRow As DataRowView

    ''' <summary>
    ''' Default view of the inspections loaded for SelectedHID; it is replaced as a whole on each
    ''' reload and is Nothing when no device is in focus.
    ''' </summary>
    Private m_EPruef As DataView
    Private m_SelectedEPruefRow As DataRowView
    ''' <summary>
    ''' Multi-selection from the view, held as Object and enumerated as DataRowView items by
    ''' ShowReportEPruef.
    ''' </summary>
    Private m_SelectedEPruefRows As Object

    Public Property EPruefungen() As DataView
        Get
            Return m_EPruef
        End Get
        Set(value As DataView)
            m_EPruef = value
            OnPropertyChanged("EPruefungen")
        End Set
    End Property

    ''' <summary>
    ''' The setter refreshes command enablement first, because edit, delete and report depend on a
    ''' chosen row. It then publishes the row to the region context.
    ''' </summary>
    Public Property SelectedEPruefRow() As DataRowView
        Get
            Return m_SelectedEPruefRow
        End Get
        Set(value As DataRowView)
            m_SelectedEPruefRow = value
            RaiseCanExecuteChanged()
            SetRegionContextProperty("SelectedEPruefRow", value)
            OnPropertyChanged("SelectedEPruefRow")
        End Set
    End Property

    Public Property SelectedEPruefRows() As Object
        Get
            Return m_SelectedEPruefRows
        End Get
        Set(value As Object)
            m_SelectedEPruefRows = value
            SetRegionContextProperty("SelectedEPruefRows", value)
            OnPropertyChanged("SelectedEPruefRows")
        End Set
    End Property

    ''' <summary>
    ''' Resolves the HID of the device in focus. A list row's PIDX_HID wins over the selected
    ''' element, and for a PIDXViewEntry a non-empty OriginalHID is preferred to its own HID. With
    ''' no selection it returns Nothing, which VB string comparison treats as equal to String.Empty.
    ''' </summary>
    Private ReadOnly Property SelectedHID() As String
        Get
            If m_SelectedMGDListRow IsNot Nothing Then
                Return CStr(m_SelectedMGDListRow.Item("PIDX_HID"))
            ElseIf m_SelectedElement IsNot Nothing Then
                If TypeOf m_SelectedElement Is PIDXViewEntry AndAlso CType(m_SelectedElement, PIDXViewEntry).OriginalHID <> String.Empty Then
                    Return CType(m_SelectedElement, PIDXViewEntry).OriginalHID
                Else
                    Return m_SelectedElement.HID.ToString
                End If
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Device type, resolved with the same precedence as SelectedHID. The list row's TYPE_UID must
    ''' hold a Guid for the DirectCast to succeed.
    ''' </summary>
    Private ReadOnly Property SelectedTypeUid() As Guid?
        Get
            If m_SelectedMGDListRow IsNot Nothing Then
                Return DirectCast(m_SelectedMGDListRow.Item("TYPE_UID"), Guid?)
            ElseIf m_SelectedElement IsNot Nothing Then
                Return m_SelectedElement.TypeId
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Write access is granted by either the general MGD write right or the inspection-specific
    ''' write right.
    ''' </summary>
    Private ReadOnly Property CanWrite() As Boolean
        Get
            Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write) OrElse
                   m_AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_GePruef_Write)
        End Get
    End Property

    ''' <summary>
    ''' Each of these checks requires the specific right and that the command is not listed in the
    ''' view's DisableCommands attached property, so a view can switch off an action the user is
    ''' otherwise allowed.
    ''' </summary>
    Private ReadOnly Property CanCreateEPruef() As Boolean
        Get
            Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_GEPruef_CreateEPruef) AndAlso
                   Not AttachedProperties.GetDisableCommands(m_View).Contains(Commands.WI_GEPruef_CreateEPruef)
        End Get
    End Property

    Private ReadOnly Property CanEditEPruef() As Boolean
        Get
            Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_GEPruef_EditEPruef) AndAlso
                   Not AttachedProperties.GetDisableCommands(m_View).Contains(Commands.WI_GEPruef_EditEPruef)
        End Get
    End Property

    Private ReadOnly Property CanDeleteEPruef() As Boolean
        Get
            Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.WI_GEPruef_DeleteEPruef) AndAlso
                   Not AttachedProperties.GetDisableCommands(m_View).Contains(Commands.WI_GEPruef_DeleteEPruef)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The command names registered here are the keys used by bindings and CMD. Each pairs an
    ''' execute handler with a can-execute check that RaiseCanExecuteChanged re-queries.
    ''' </summary>
    Public Sub New(ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        RegisterCommand(Of Object)("CommandCreateEPruef", AddressOf OnCreateEPruef, AddressOf OnCanCreateEPruef)
        RegisterCommand(Of Object)("CommandEditEPruef", AddressOf OnEditEPruef, AddressOf OnCanEditEPruef)
        RegisterCommand(Of Object)("CommandDeleteEPruef", AddressOf OnDeleteEPruef, AddressOf OnCanDeleteEPruef)

        RegisterCommand(Of Object)("CommandShowReportEPruef", AddressOf OnShowReportEPruef,
                       AddressOf OnCanShowReportEPruef)

        RegisterCommand(Of Object)("CommandDocumentsEPruef", AddressOf OnDocumentsEPruef, AddressOf OnCanDocumentsEPruef)
    End Sub

    ''' <summary>
    ''' Sorgt für ein Update der Prüfliste, falls eine MGD/IGP-Struktur geändert wird
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Editing or viewing an object can change the inspections of the selected element. The
        ' list is therefore reloaded only when no list row drives the selection, while enablement
        ' is refreshed either way.
        Select Case e.Command.Name
            Case "TORRANOR_Object_Edit", "TORRANOR_Object_View"
                If m_SelectedMGDListRow Is Nothing Then LoadEPruefungen()
                RaiseCanExecuteChanged()
        End Select
    End Sub

    Public Overrides Sub OnRegionContextPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case Prop_SelectedItem
                ' Region.Context must be a TORRANORRegionContext, otherwise the cast throws.
                m_SelectedMGDListRow = CType(CType(Region.Context, TORRANORRegionContext)(e.PropertyName), DataRowView)
                LoadEPruefungen()
            Case Prop_ShowGePruef
                ' Wenn im Context der Prop ShowGePruef auftaucht dann wird der Dialog für Geraeteneuanrlage angezeigt
                CMD("CommandCreateEPruef").Execute(Prop_ShowGePruef)
        End Select
    End Sub

    ''' <summary>
    ''' Reloads the inspection list for SelectedHID. With no device, the list and the selected row
    ''' are cleared, which also disables edit, delete and report through the SelectedEPruefRow
    ''' setter.
    ''' </summary>
    Private Sub LoadEPruefungen()
        If SelectedHID = String.Empty Then
            EPruefungen = Nothing
            SelectedEPruefRow = Nothing
            Return
        End If

        ' The text columns are added after the view is assigned. SelectEPruef must return a table
        ' without PRUEF_GRUND_TEXT and PRUEF_ART_TEXT, since Columns.Add throws
        ' DuplicateNameException for an existing name.
        EPruefungen = DBlayerGEPruef.SelectEPruef(m_ds, SelectedHID).DefaultView


        EPruefungen.Table.Columns.Add("PRUEF_GRUND_TEXT", GetType(String))
        EPruefungen.Table.Columns.Add("PRUEF_ART_TEXT", GetType(String))

        ' DataTable column lookup ignores case, so the lower-case names reach the columns added
        ' above. A DBNull reason or kind leaves its text column DBNull. For example, pruef_grund 2
        ' becomes the name of GePruefGrund value 2, or "2" if the enum defines no such value.
        For Each row In EPruefungen.Table.Rows
            If (Not IsDBNull(row("pruef_grund"))) Then row("pruef_grund_text") = CType(CInt(row("pruef_grund")), GePruefGrund).ToString()
            If (Not IsDBNull(row("pruef_art"))) Then row("pruef_art_text") = CType(CInt(row("pruef_art")), GePruefArt).ToString()
        Next
    End Sub

    ''' <summary>
    ''' Opens an empty FEPruef dialog for the device in focus and saves a new inspection, passing
    ''' Nothing as the id. SelectedTypeUid.Value throws InvalidOperationException when no type is
    ''' known, so this handler needs a selected device.
    ''' </summary>
    Private Sub OnCreateEPruef(ByVal param As Object)
        Dim dlg As New FEPruef
        Dim currentHID As String
        Dim selectedTypUid As Guid

        selectedTypUid = SelectedTypeUid.Value
        currentHID = SelectedHID

        ' Devices of type MGD_Geraet_MECH get the mechanical kind preselected; other types keep
        ' the dialog's default kind.
        If selectedTypUid = TORRANOR.Framework.Core.FixedGUIDs.MGD_Geraet_MECH Then
            dlg.PruefArt = GePruefArt.Mechanisch
        End If

        If dlg.ShowDialog Then
            Dim id = DBlayerGEPruef.InsertUpdateEPruef(m_ds, Nothing, currentHID, dlg.PNR, dlg.PrueferText, dlg.DurchgefuehrtAm, dlg.Comment, dlg.PruefArt,
                                                       dlg.PruefGrund, dlg.Gehaeuse, dlg.Kabel, dlg.Stecker, dlg.Drahknoepfe, dlg.Schalter, dlg.Sicherung,
                                                       dlg.Zubehoer, dlg.Anleitung, dlg.Unterlagen, dlg.CheckFunktionspruefung, dlg.CheckPruefungAufschrift, dlg.CheckZustandIO, dlg.KontrollLeuchten,
                                                       False, String.Empty, dlg.Maengel, dlg.Taetigkeit, dlg.CheckRpe, dlg.CheckRiso, dlg.CheckIge, dlg.CheckIae, dlg.Rpe, dlg.Riso, dlg.Ige, dlg.Iae)

            ' When the dialog was started through the SHOW_GEPRUEF key, the returned id is written
            ' back to the region context for the requesting view. Other callers pass a different
            ' parameter and skip this.
            If param = Prop_ShowGePruef Then
                SetRegionContextProperty(Prop_GePruefResultId, id)
            End If

            LoadEPruefungen()
        End If
    End Sub

    ''' <summary>
    ''' Creation needs a device in focus (a Nothing HID counts as empty) plus write and create
    ''' rights.
    ''' </summary>
    Private Function OnCanCreateEPruef(ByVal param As Object) As Boolean
        If SelectedHID <> String.Empty Then
            Return Me.CanWrite AndAlso CanCreateEPruef
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Prefills FEPruef from the selected inspection row. It then saves through the same
    ''' InsertUpdateEPruef call as creation but with the row's ID, taking the HID from the row
    ''' rather than from the current device.
    ''' </summary>
    Private Sub OnEditEPruef(ByVal param As Object)
        Dim dlg As New FEPruef
        Dim pruefHID As String = CStr(SelectedEPruefRow(GeEPruefFields.HID))

        dlg.PNR = SelectedEPruefRow(GeEPruefFields.PRUEFER).ToString
        ' The free-text examiner is loaded only when no personnel number is stored; with a PNR it
        ' stays empty.
        dlg.PrueferText = If(dlg.PNR = String.Empty, SelectedEPruefRow(GeEPruefFields.PRUEFER_TEXT).ToString, "")

        ' PRUEF_DAT, PRUEF_ART and PRUEF_GRUND are cast directly and must not be DBNull; the check
        ' flags go through CorrectDBNullToBoolean instead.
        dlg.DurchgefuehrtAm = CType(SelectedEPruefRow(GeEPruefFields.PRUEF_DAT), DateTime)
        dlg.Comment = SelectedEPruefRow(GeEPruefFields.COMMENT).ToString
        dlg.PruefArt = CType(SelectedEPruefRow(GeEPruefFields.PRUEF_ART), GePruefArt)
        dlg.PruefGrund = CType(SelectedEPruefRow(GeEPruefFields.PRUEF_GRUND), GePruefGrund)


        dlg.Gehaeuse = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_GEHAEUSE))
        dlg.Kabel = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_KABELLEITUNGEN))
        dlg.Stecker = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_STECKER))
        dlg.Drahknoepfe = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_DREHKNOPF))
        dlg.Schalter = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_SCHALTER))
        dlg.Sicherung = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_SICHERUNGSWERTE_OK))
        dlg.Zubehoer = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_ZUBEHOERTEILE))
        dlg.Anleitung = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_BEDIENUNGSANLEITUNG))
        dlg.Unterlagen = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_TECHUNTERLAGEN))
        dlg.KontrollLeuchten = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_KONTROLLLEUCHTEN))
        dlg.CheckFunktionspruefung = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_FUNKTION))
        dlg.CheckPruefungAufschrift = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_AUFSCHRIFT))
        dlg.CheckZustandIO = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.ZUSTAND_IN_ORDNUNG))

        ' Texts and measured values use ToString, so a DBNull shows as an empty string in the
        ' dialog.
        dlg.Maengel = SelectedEPruefRow(GeEPruefFields.TEXT_MAENGEL).ToString
        dlg.Taetigkeit = SelectedEPruefRow(GeEPruefFields.TEXT_TAETIGKEIT).ToString

        dlg.CheckRpe = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_RPE))
        dlg.Rpe = SelectedEPruefRow(GeEPruefFields.VAL_RPE).ToString

        dlg.CheckRiso = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_RISO))
        dlg.Riso = SelectedEPruefRow(GeEPruefFields.VAL_RISO).ToString

        dlg.CheckIge = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_IGE))
        dlg.Ige = SelectedEPruefRow(GeEPruefFields.VAL_IGE).ToString

        dlg.CheckIae = CorrectDBNullToBoolean(SelectedEPruefRow(GeEPruefFields.CHECK_IAE))
        dlg.Iae = SelectedEPruefRow(GeEPruefFields.VAL_IAE).ToString

        If dlg.ShowDialog Then
            ' The row's ID must hold a Guid for the DirectCast; that id selects the record to
            ' update.
            Dim id = DBlayerGEPruef.InsertUpdateEPruef(m_ds, DirectCast(SelectedEPruefRow(GeEPruefFields.ID), Guid?), pruefHID, dlg.PNR, dlg.PrueferText, dlg.DurchgefuehrtAm, dlg.Comment, dlg.PruefArt,
                                                       dlg.PruefGrund, dlg.Gehaeuse, dlg.Kabel, dlg.Stecker, dlg.Drahknoepfe, dlg.Schalter, dlg.Sicherung,
                                                       dlg.Zubehoer, dlg.Anleitung, dlg.Unterlagen, dlg.CheckFunktionspruefung, dlg.CheckPruefungAufschrift, dlg.CheckZustandIO, dlg.KontrollLeuchten,
                                                       False, String.Empty, dlg.Maengel, dlg.Taetigkeit, dlg.CheckRpe, dlg.CheckRiso, dlg.CheckIge, dlg.CheckIae, dlg.Rpe, dlg.Riso, dlg.Ige, dlg.Iae)

            ' Publishes the id the same way as the create path.
            If param = Prop_ShowGePruef Then
                SetRegionContextProperty(Prop_GePruefResultId, id)
            End If

            LoadEPruefungen()
        End If
    End Sub

    ''' <summary>
    ''' Maps DBNull to False and converts other values with CBool; for example, 1 gives True and 0
    ''' gives False.
    ''' </summary>
    Private Function CorrectDBNullToBoolean(ByVal val As Object) As Boolean
        Return If(IsDBNull(val), False, CBool(val))
    End Function

    ''' <summary>
    ''' Editing requires a chosen inspection row plus write and edit rights.
    ''' </summary>
    Private Function OnCanEditEPruef(ByVal param As Object) As Boolean
        Return m_SelectedEPruefRow IsNot Nothing AndAlso CanWrite AndAlso CanEditEPruef
    End Function

    ''' <summary>
    ''' Builds and opens the inspection report. It copies the selected inspection rows into a new
    ''' table and adds device, location, owner and contact columns filled from element data. It then
    ''' registers the table and SQL parameters with ucReports and picks the electrical or mechanical
    ''' report. Being Shared, it depends only on its arguments.
    ''' </summary>
    Friend Shared Sub ShowReportEPruef(ds As ISHDataSource, appSpace As ApplicationSpace, dialog As FDialog, ucReports As ISH.BLL.Reporting.ucReports, selectedEPruefRows As Object, selectedEPruefRow As DataRowView, selectedHID As String, selectedElementUID As Guid, selectedTypeUid As Guid)
        Dim dtTarget As DataTable

        ' With a multi-selection, a row filter of OR-joined IDs is built. For example, IDs a and b
        ' give "ID='a';ID='b';", which is trimmed and joined to "ID='a' OR ID='b'". Both branches
        ' read the table behind selectedEPruefRow, so that row must be set.
        If selectedEPruefRows IsNot Nothing Then
            Dim tmp As String = ""
            For Each rowView As DataRowView In CType(selectedEPruefRows, IEnumerable)
                tmp &= String.Format("ID='{0}';", rowView("ID").ToString())
            Next
            tmp = tmp.TrimEnd(";"c).Replace(";", " OR ")

            ' ToTable copies the matching rows, so the columns added below do not touch the list's
            ' table.
            dtTarget = New DataView(selectedEPruefRow.Row.Table, tmp, "", DataViewRowState.CurrentRows).ToTable()
        Else
            dtTarget = New DataView(selectedEPruefRow.Row.Table, String.Format("ID='{0}'", selectedEPruefRow("ID").ToString()), "", DataViewRowState.CurrentRows).ToTable()
        End If

        ' After this rename the copy has no ID column; the inspection id is exposed as PRUEF_ID.
        dtTarget.Columns("ID").ColumnName = "PRUEF_ID"

        ' Columns added without a type are string columns; the loop further down fills them per
        ' row.
        dtTarget.Columns.Add("NAME")
        dtTarget.Columns.Add("abteilung")
        dtTarget.Columns.Add("raum")

        dtTarget.Columns.Add("hersteller")
        dtTarget.Columns.Add("type")
        dtTarget.Columns.Add("serialnr")
        dtTarget.Columns.Add("klasse")

        dtTarget.Columns.Add("bewegl")
        dtTarget.Columns.Add("ce_kennz")
        dtTarget.Columns.Add("konform_rl_9342_ewg")

        dtTarget.Columns.Add("Lieferant")
        dtTarget.Columns.Add("inv_nr")
        dtTarget.Columns.Add("spg")
        dtTarget.Columns.Add("frequenz")
        dtTarget.Columns.Add("strom")
        dtTarget.Columns.Add("lstg")
        dtTarget.Columns.Add("lstg_va")

        dtTarget.Columns.Add("lieg")
        dtTarget.Columns.Add("lieg_telnr")
        dtTarget.Columns.Add("lieg_faxnr")

        dtTarget.Columns.Add("besitzer")

        ' Typed copy of PRUEF_DAT, filled in the loop below.
        dtTarget.Columns.Add("pruef_date", GetType(System.DateTime))
        'damit ein Feld für die editierbaren Snippets bleibt,
        '  Respektive BenutzerkurzText drüberdrücken können.
        dtTarget.Columns.Add("Show_TSB_Freigabe", GetType(Boolean)).DefaultValue = False

        dtTarget.Columns.Add("EL_ENERGIEEFFIZIENZKLASSE")

        Dim elementHID As New HID(selectedHID)
        Dim typeUid = selectedTypeUid
        ' The full element row supplies name, owner and department fields; the device-type switch
        ' below decides which of its columns are read.
        Dim elem = TORRANOR.Framework.Core.DataElements.SelectElement(ds, elementHID, "")
        Dim elemRow = TORRANOR.Framework.Core.DataElements.SelectFullElement(ds, elem)

        Dim Liegenschaft As TORRANOR.Framework.Core.PIDXEntry
        Dim LiegNr As String
        Dim LiegFirma As String
        Dim LiegTel As String
        Dim LiegFax As String
        Dim LiegKontDatatable As DataTable
        Dim GeElDataDatatable As DataTable
        Dim GezeDataRow As DataRow
        Dim Normtext As String
        Dim ListeText As String
        Dim showTSBFreigabe As Boolean
        Dim standortAssignTypeId As Guid

        Dim besitzer As String
        Dim abteilung As String
        Dim raum As String

        ' The site is the grandparent of the element HID. Its Name becomes the site number and its
        ' RkvId is the key for the contact lookup.
        Liegenschaft = TORRANOR.Framework.Core.DataElements.SelectElement(ds, elementHID.Parent.Parent, "")
        LiegNr = Liegenschaft.Name
        LiegFirma = Liegenschaft.RkvId
        LiegTel = ""
        LiegFax = ""
        LiegKontDatatable = ModuleLayers.WI.DBlayerGEPruef.SelectLiegKontakt(ds, LiegFirma)
        ' Only the first contact row is used. Phone and fax join the main number and the
        ' extension, and a trailing dash is trimmed, so "0123" & "-" & "" becomes "0123".
        If LiegKontDatatable IsNot Nothing AndAlso LiegKontDatatable.Rows.Count > 0 Then
            Dim LiegNrBez = LiegKontDatatable(0)("HauptNrBez")
            LiegTel = (LiegNrBez & "-" & LiegKontDatatable(0)("Klappe")).ToString.TrimEnd("-"c)
            LiegFax = (LiegNrBez & "-" & LiegKontDatatable(0)("Fax")).ToString.TrimEnd("-"c)

        End If
        GeElDataDatatable = ModuleLayers.WI.DBlayerGEPruef.SelectGeElData(ds, selectedElementUID)
        GezeDataRow = Nothing
        ' Device data comes from the first row only; without it, hersteller and the related
        ' columns stay empty.
        If GeElDataDatatable IsNot Nothing AndAlso GeElDataDatatable.Rows.Count > 0 Then
            GezeDataRow = GeElDataDatatable.Rows(0)
        End If

        ListeText = String.Empty

        Normtext = "Elektrische Messungen oder Prüfprotokoll durch die Lieferfirma nach ÖVE/ÖNORM EN 8701:"

        showTSBFreigabe = False

        ' MGD device types enable the TSB approval field and switch to the 62353 norm text. IGP
        ' household and private devices keep the 8701 text but get a report heading. Other types
        ' keep all defaults.
        Select Case typeUid
            Case TORRANOR.Framework.Core.FixedGUIDs.MGD_Geraet_TUV, TORRANOR.Framework.Core.FixedGUIDs.MGD_Geraet_EL, TORRANOR.Framework.Core.FixedGUIDs.MGD_Geraet_MECH
                showTSBFreigabe = True
                Normtext = "Elektrische Messungen oder Prüfprotokoll durch die Lieferfirma nach ÖVE/ÖNORM EN 62353:"

            Case TORRANOR.Framework.Core.FixedGUIDs.IGP_Hausgeraet
                ListeText = "Haushaltsgeräte"

            Case TORRANOR.Framework.Core.FixedGUIDs.IGP_Internes_Geraet
                ListeText = "Privates Elektrogerät"

        End Select

        ' These defaults remain for types that match neither switch; standortAssignTypeId then
        ' stays Guid.Empty for the assignment lookup.
        standortAssignTypeId = System.Guid.Empty
        besitzer = String.Empty
        abteilung = String.Empty
        raum = String.Empty

        ' For MGD types, both owner and department come from the element's abteilung column. For
        ' IGP types, the owner is the person name and the department the workplace. The location
        ' assignment type chosen here drives the room lookup.
        Select Case typeUid
            Case TORRANOR.Framework.Core.FixedGUIDs.MGD_Geraet_TUV, TORRANOR.Framework.Core.FixedGUIDs.MGD_Geraet_EL, TORRANOR.Framework.Core.FixedGUIDs.MGD_Geraet_MECH

                besitzer = elemRow.Item("abteilung").ToString
                abteilung = elemRow.Item("abteilung").ToString
                standortAssignTypeId = TORRANOR.Framework.Core.FixedGUIDs.MGD_PIDX_ASSIGN_TYPE_Standort

            Case TORRANOR.Framework.Core.FixedGUIDs.IGP_Hausgeraet, TORRANOR.Framework.Core.FixedGUIDs.IGP_Internes_Geraet

                besitzer = elemRow.Item("PERS_NAME").ToString
                abteilung = elemRow.Item("AORT_ARBEITSSTAETTE").ToString
                standortAssignTypeId = TORRANOR.Framework.Core.FixedGUIDs.IGP_PIDX_ASSIGN_TYPE_Standort


        End Select

        ' Looks up elements assigned to the device under the location assignment type. The room
        ' name is taken from the first match's ID2; otherwise raum stays empty.
        Dim assignedElements = TORRANOR.Framework.Core.DataElements.SelectAssignedElements(ds, appSpace, standortAssignTypeId,
                                                                                                             New String() {elementHID.ToString()},
                                                                                                             DataElements.Side.Left, False)

        If assignedElements IsNot Nothing AndAlso assignedElements.Rows.Count > 0 Then
            raum = ISH.BLL.FMRKVLayer.GetRoomName(ds, assignedElements.Rows(0).Item("ID2").ToString, True, "")
        End If

        ' Every copied inspection row receives the same device, location and contact values.
        For Each dr As DataRow In dtTarget.Rows
            dr("Show_TSB_Freigabe") = showTSBFreigabe
            dr("besitzer") = besitzer
            dr("abteilung") = abteilung
            dr("raum") = raum

            ' The display name prefers the user-entered type text, then the first set flag among
            ' coffee machine, kettle, fridge, radio and desk lamp, and falls back to the element's
            ' NAME. Each column is checked with Contains before it is read.
            If elemRow.Table.Columns.Contains("ELART_BENUTZER_TEXT") AndAlso
                Not IsDBNull(elemRow("ELART_BENUTZER_TEXT")) Then
                dr("NAME") = elemRow("ELART_BENUTZER_TEXT")
            ElseIf elemRow.Table.Columns.Contains("ELART_KAFFEE") AndAlso
                    Not IsDBNull(elemRow("ELART_KAFFEE")) AndAlso elemRow("ELART_KAFFEE") = True Then
                dr("NAME") = "Kaffeemaschine"
            ElseIf elemRow.Table.Columns.Contains("ELART_WASSERKOCHER") AndAlso
                    Not IsDBNull(elemRow("ELART_WASSERKOCHER")) AndAlso elemRow("ELART_WASSERKOCHER") = True Then
                dr("NAME") = "Wasserkocher"
            ElseIf elemRow.Table.Columns.Contains("ELART_KUEHLSCHRANK") AndAlso
                    Not IsDBNull(elemRow("ELART_KUEHLSCHRANK")) AndAlso elemRow("ELART_KUEHLSCHRANK") = True Then
                dr("NAME") = "Kühlschrank"
            ElseIf elemRow.Table.Columns.Contains("ELART_RADIO") AndAlso
                    Not IsDBNull(elemRow("ELART_RADIO")) AndAlso elemRow("ELART_RADIO") = True Then
                dr("NAME") = "Radio"
            ElseIf elemRow.Table.Columns.Contains("ELART_TISCHLAMPE") AndAlso
                    Not IsDBNull(elemRow("ELART_TISCHLAMPE")) AndAlso elemRow("ELART_TISCHLAMPE") = True Then
                dr("NAME") = "Tischlampe"
            Else
                dr("NAME") = elemRow("NAME")
            End If

            ' Relies on PRUEF_DAT being present in the copied inspection table.
            dr("pruef_date") = dr("PRUEF_DAT")

            If GezeDataRow IsNot Nothing Then
                dr("hersteller") = GezeDataRow("EL_HERSTELLER")
                dr("Lieferant") = GezeDataRow("EL_LIEFERANT")
                dr("type") = GezeDataRow("EL_TYPE")
                dr("klasse") = GezeDataRow("SK_WERT")
                dr("bewegl") = GezeDataRow("SK_ANWENDUNGSTEIL")
                ' For example, kz_ce 1 with number 0123 gives "CE 0123", while kz_ce 0 or DBNull
                ' gives " 0123".
                dr("ce_kennz") = (If((Not IsDBNull(GezeDataRow("kz_ce"))) AndAlso (GezeDataRow("kz_ce") <> 0), "CE", "") & " " & GezeDataRow("kz_ce_nummer").ToString())
                ' Yields "Ja" only when the flag is set and not DBNull; otherwise it yields an
                ' empty string.
                dr("konform_rl_9342_ewg") = If(Not IsDBNull(GezeDataRow("KZ_KON_RL93_42_EWG")) AndAlso CType(GezeDataRow("KZ_KON_RL93_42_EWG"), Boolean), "Ja", "")
                dr("inv_nr") = GezeDataRow("EL_INVNR")
                dr("spg") = GezeDataRow("EL_SPG")
                dr("frequenz") = GezeDataRow("EL_FREQUENZ")
                dr("strom") = GezeDataRow("EL_STROM")
                dr("lstg") = GezeDataRow("EL_LEISTUNG_W")
                dr("lstg_va") = GezeDataRow("EL_LEISTUNG_VA")
                dr("serialnr") = GezeDataRow("EL_FABNR")
                dr("EL_ENERGIEEFFIZIENZKLASSE") = GezeDataRow("EL_ENERGIEEFFIZIENZKLASSE")
                ' CHECK_SONST_TEXT is not added above, so it must already exist in the inspection
                ' table.
                dr("CHECK_SONST_TEXT") = GezeDataRow("KZ_SONST_TEXT")
            End If

            dr("lieg") = LiegNr
            dr("lieg_telnr") = LiegTel
            dr("lieg_faxnr") = LiegFax
            ' pruefer is overwritten with the same row's ident value; both columns must exist in
            ' the inspection table.
            dr("pruefer") = dr("ident")
        Next

        ' Single quotes are doubled so the HID stays one literal inside the SQL text below.
        Dim sqlHID As String = Replace(selectedHID, "'", "''")

        ucReports.DataSources.Add("TORRANOR_WI_GEPRUEF", dtTarget)
        ucReports.SQLParameters("@rootHids") = "(SELECT HID FROM ISH_TORRANOR.PIDX WHERE (HID='" & sqlHID & "'))"
        ' @selectedHids covers the device and every HID that starts with it. Len uses the
        ' unescaped HID, so for "A.B" it tests LEFT(HID,3)='A.B', which also matches "A.B.C".
        ucReports.SQLParameters("@selectedHids") = "(SELECT HID FROM ISH_TORRANOR.PIDX WHERE (HID='" & sqlHID & "' OR LEFT(HID," & Len(selectedHID) & ")='" & sqlHID & "'))"


        ' The heading parameter is added only for the IGP types that set ListeText.
        If ListeText <> String.Empty Then
            ucReports.ReportParameters.Add(New Microsoft.Reporting.WinForms.ReportParameter("Ueberschrift", ListeText))
        End If

        ' The report selection area is hidden, since FilterReports chooses the report.
        CType(dialog.UIPart, Reports).HideAuswahl()
        ' The report choice follows the kind of the single selected row, even when several rows
        ' are selected. The norm text is passed only to the electrical report.
        If selectedEPruefRow.Item("PRUEF_ART") = GePruefArt.Elektrisch Then
            ucReports.ReportParameters.Add(New Microsoft.Reporting.WinForms.ReportParameter("NormText", Normtext))
            ucReports.FilterReports("PruefzettelElektrisch")
        Else
            ucReports.FilterReports("PruefzettelMechanisch")
        End If
        ucReports.RunReport()
        dialog.Show()
    End Sub

    Private Sub OnShowReportEPruef(ByVal param As String)
        ' Try to get the corresponding command from the registering viewmodel
        Dim cmd As ICommand = GetRegionContextProperty("CommandShowReportEPruef")

        ' if one was found it shows the report
        If cmd IsNot Nothing Then
            cmd.Execute(param)
            Return
        End If

        ' CallingModule is registered before the report window is created. It is reset to an empty
        ' string after the Try, even when an error was logged, so later report windows start
        ' without it.
        Try
            m_Container.RegisterInstance("CallingModule", "WI_IM_MGD")
            Dim dlg As FDialog = Reports.CreateReportWindow("Berichte Elektroprüfdaten...", m_Container)
            ' ucReports is the report content of the window's view model; ShowReportEPruef fills
            ' it before the window is shown.
            Dim ucReports As ISH.BLL.Reporting.ucReports = CType(CType(dlg.UIPart, Reports).DataContext, ReportsViewModel).ReportContent
            ' Uses the list row's device when a row is selected, otherwise the selected element,
            ' whose GUID must be a parseable GUID string.
            If m_SelectedMGDListRow IsNot Nothing Then
                Dim rowElement = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, New HID(SelectedHID), "")
                ShowReportEPruef(m_ds, m_AppSpace, dlg, ucReports, SelectedEPruefRows, SelectedEPruefRow, SelectedHID, New Guid(rowElement.GUID), SelectedTypeUid.Value)
            Else
                ShowReportEPruef(m_ds, m_AppSpace, dlg, ucReports, SelectedEPruefRows, SelectedEPruefRow, m_SelectedElement.HID.ToString(), New Guid(m_SelectedElement.GUID), SelectedTypeUid.Value)
            End If
        Catch ex As Exception
            ' Errors are shown through LogHandler instead of propagating, so the reset below still
            ' runs.
            ISH.LogHandler.ShowError(GetType(MGDListViewModel), "Fehler beim Öffnen des Berichts.", ex)
        End Try
        m_Container.RegisterInstance("CallingModule", "")
    End Sub

    ''' <summary>
    ''' The report needs only a selected inspection row, not write rights.
    ''' </summary>
    Private Function OnCanShowReportEPruef(ByVal param As Object) As Boolean
        Return (m_SelectedEPruefRow IsNot Nothing)
    End Function

    ''' <summary>
    ''' After a Yes confirmation, deletes the selected inspection, reloads the list and reports
    ''' success; answering No changes nothing.
    ''' </summary>
    Private Sub OnDeleteEPruef(ByVal param As Object)
        If MsgBox("Wollen Sie diese Eingangsprüfung wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Eingangsprüfung löschen") = MsgBoxResult.Yes Then
            ' ID must hold a Guid; the assignment from Object relies on runtime conversion.
            Dim PruefId As Guid = m_SelectedEPruefRow.Item("ID")

            DBlayerGEPruef.DeleteEPruef(m_ds, PruefId)
            LoadEPruefungen()

            MsgBox("Eingangsprüfung erfolgreich gelöscht.", MsgBoxStyle.Information, "Eingangsprüfung löschen...")
        End If
    End Sub

    Private Function OnCanDeleteEPruef(ByVal param As Object) As Boolean
        Return (m_SelectedEPruefRow IsNot Nothing) AndAlso CanWrite AndAlso CanDeleteEPruef
    End Function

    ''' <summary>
    ''' Schaltet in den DocumentManagement Dialog
    ''' </summary>
    ''' <param name="param"></param>
    ''' <remarks></remarks>
    Private Sub OnDocumentsEPruef(ByVal param As Object)
        ' The category and its word are created on every call, before the dialog opens, so FDoc
        ' can file documents under them.
        Dim categoryID As Integer = 1110
        Dim dokwordID As Integer = 1

        ' Create temp Category for IDX - this is normally done with Document Mgt and Categories
        ISH.BLL.FMDocuments.CreateCategory(m_ds, CStr(categoryID), "Elektrisches Gerät", "GERAETE", "TORRANOR_WI")

        ' create dokword
        ISH.BLL.FMDocuments.CreateWord(m_ds, categoryID, dokwordID, "Prüfung")

        ' OpenDialog
        Dim edmswhere As String = "MGD_ID__" & DirectCast(param, DataRowView)("ID").ToString
        ' param must be an inspection DataRowView; for example, ID x gives the filter "MGD_ID__x".
        ' Files go below the ElektrischePruefzettel subfolder of the document root.
        Dim docDialog As New ISH.BLL.DRARALIO.FDoc(m_ds, ISH.PlugInLib.PlugInManager.Instance, categoryID, dokwordID, edmswhere, True, Path.Combine(m_AppSpace.DocumentRootFolder, "ElektrischePruefzettel"))
        docDialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Test ob Commando Dokumente genutzt werden kann
    ''' </summary>
    ''' <param name="param"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnCanDocumentsEPruef(ByVal param As Object) As Boolean
        ' Always enabled; OnDocumentsEPruef still needs a DataRowView parameter to build its
        ' filter.
        Return True
    End Function

    ''' <summary>
    ''' Do RaiseCanExecutedChanged if a region changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub GePruefListViewModel_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
        ' The comparison ignores case, so "Region" also matches; the Can... checks read the view,
        ' so enablement is re-queried.
        If e.PropertyName.ToLower() = "region" Then
            RaiseCanExecuteChanged()
        End If
    End Sub
End Class

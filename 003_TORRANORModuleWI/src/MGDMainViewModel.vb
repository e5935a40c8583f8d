' Drives the medical-device screen: it tracks the selected element, works out which TÜV import
' options may be used, and exposes Prism commands for CSV export, TÜV text-file import, Excel
' export and import, and two dialogs. OnCommandExecuted sets m_SelectedElement and calls
' CheckRights, and the export and import handlers then work relative to that element's HID. The
' TÜV import first parses the file into in-memory tables built by the Create*Tab functions, then
' writes them to the database in one transaction. The Excel path uses GetStammdatenTable,
' GetPruefdatenTable and UpdateRow in both directions, and its import collects errors per sheet
' row and rolls everything back if any exist.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH
Imports ISH.BLL
Imports ISH.Utilites.Clipboard
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Unity
Imports OfficeOpenXml
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Forms

''' <summary>
''' The state the handlers share is the selected element and the six option flags below. Each
''' handler reads them, and the security provider, at the moment it runs rather than caching results
''' between commands.
''' </summary>
Public Class MGDMainViewModel
    Inherits ViewModelBase

#Region "Class level variables"

    ''' <summary>
    ''' ImportTUVOptionsImportPruefdaten
    ''' </summary>
    Private m_ImportTUVOptionsImportPruefdaten As Boolean
    ''' <summary>
    ''' When true, the TÜV file's inspection data is imported. Each setter raises PropertyChanged
    ''' with the property name so bound controls refresh. OnImport refuses to start unless at least
    ''' one of the three option values is true.
    ''' </summary>
    Public Property ImportTUVOptionsImportPruefdaten() As Boolean
        Get
            Return m_ImportTUVOptionsImportPruefdaten
        End Get
        Set(ByVal value As Boolean)
            m_ImportTUVOptionsImportPruefdaten = value
            OnPropertyChanged("ImportTUVOptionsImportPruefdaten")
        End Set
    End Property


    ''' <summary>
    ''' ImportTUVOptionsImportPruefdatenEnabled
    ''' </summary>
    Private m_ImportTUVOptionsImportPruefdatenEnabled As Boolean

    ''' <summary>
    ''' Whether the check-data option may be changed. CheckRights derives it from the
    ''' MGD_DataImported_CheckData permission for the selected HID.
    ''' </summary>
    Public Property ImportTUVOptionsImportPruefdatenEnabled() As Boolean
        Get
            Return m_ImportTUVOptionsImportPruefdatenEnabled
        End Get
        Set(ByVal value As Boolean)
            m_ImportTUVOptionsImportPruefdatenEnabled = value
            OnPropertyChanged("ImportTUVOptionsImportPruefdatenEnabled")
        End Set
    End Property


    ''' <summary>
    ''' ImportTUVOptionsImportNew
    ''' </summary>
    Private m_ImportTUVOptionsImportNew As Boolean

    ''' <summary>
    ''' When true, OnImport skips the check that every device in the file already exists. The flag
    ''' is also passed to InsertUpdateGeraet, so devices not yet known can be created.
    ''' </summary>
    Public Property ImportTUVOptionsImportNew() As Boolean
        Get
            Return m_ImportTUVOptionsImportNew
        End Get
        Set(ByVal value As Boolean)
            m_ImportTUVOptionsImportNew = value
            OnPropertyChanged("ImportTUVOptionsImportNew")
        End Set
    End Property


    ''' <summary>
    ''' ImportTUVOptionsImportNewEnabled
    ''' </summary>
    Private m_ImportTUVOptionsImportNewEnabled As Boolean

    ''' <summary>
    ''' Whether new devices may be inserted. CheckRights derives it from the
    ''' MGD_DataImported_InsertNew permission for the selected HID.
    ''' </summary>
    Public Property ImportTUVOptionsImportNewEnabled() As Boolean
        Get
            Return m_ImportTUVOptionsImportNewEnabled
        End Get
        Set(ByVal value As Boolean)
            m_ImportTUVOptionsImportNewEnabled = value
            OnPropertyChanged("ImportTUVOptionsImportNewEnabled")
        End Set
    End Property


    ''' <summary>
    ''' ImportTUVOptionsUpdateCurrent
    ''' </summary>
    Private m_ImportTUVOptionsUpdateCurrent As Boolean

    ''' <summary>
    ''' When this flag or ImportTUVOptionsImportNew is true, master data rows are written through
    ''' InsertUpdateGeraet. Otherwise only inspection headers, positions and dates are stored.
    ''' </summary>
    Public Property ImportTUVOptionsUpdateCurrent() As Boolean
        Get
            Return m_ImportTUVOptionsUpdateCurrent
        End Get
        Set(ByVal value As Boolean)
            m_ImportTUVOptionsUpdateCurrent = value
            OnPropertyChanged("ImportTUVOptionsUpdateCurrent")
        End Set
    End Property


    ''' <summary>
    ''' ImportTUVOptionsUpdateCurrentEnabled
    ''' </summary>
    Private m_ImportTUVOptionsUpdateCurrentEnabled As Boolean

    ''' <summary>
    ''' Whether existing devices may be updated. CheckRights derives it from the
    ''' MGD_DataImported_UpdateCurrent permission for the selected HID.
    ''' </summary>
    Public Property ImportTUVOptionsUpdateCurrentEnabled() As Boolean
        Get
            Return m_ImportTUVOptionsUpdateCurrentEnabled
        End Get
        Set(ByVal value As Boolean)
            m_ImportTUVOptionsUpdateCurrentEnabled = value
            OnPropertyChanged("ImportTUVOptionsUpdateCurrentEnabled")
        End Set
    End Property

    ''' <summary>
    ''' One delimited line of the TÜV text file, held as pairs of field number and value. The first
    ''' two fields of the line are skipped. Each remaining field is either a key~value token or a
    ''' token that starts with ID.
    ''' </summary>
    Private Class ExportLine
        Public Property LHDef As String
        Public Property Values As Dictionary(Of String, String)

        Public Sub New(ByVal line As String, ByVal delimiter As String)
            Values = New Dictionary(Of String, String)

            Dim splitted As String() = line.Split(delimiter)
            For i As Integer = 2 To splitted.Length - 1
                Dim v As String = splitted(i)
                If v.Contains("~") Then
                    Dim key As String = v.Substring(0, v.IndexOf("~"))
                    Dim value As String = v.Substring(v.IndexOf("~") + 1)
                    Values.Add(key, value)
                ElseIf v.StartsWith("ID") Then
                    Values.Add("ID", v.Substring(2))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copies each value into the column named FKenn_ plus its key, so key 138 goes to
        ''' FKenn_138, and field numbers without a column are ignored. The row is then added to its
        ''' own table. Callers must not add it again, but they can still set further columns
        ''' afterwards, as OnImport does for the GUID and link columns.
        ''' </summary>
        Public Sub FillRowValue(ByVal dr As DataRow)
            For Each k As String In Values.Keys
                If dr.Table.Columns.Contains(FKenn & k) Then
                    dr(FKenn & k) = Values(k)
                End If
            Next
            dr.Table.Rows.Add(dr)
        End Sub

    End Class

#End Region
#Region "Constructors"


    ''' <summary>
    ''' Hands the services to the base class and then creates the command objects. Until
    ''' InitializeCommands has run, the command properties return Nothing.
    ''' </summary>
    Public Sub New(ByVal eventaggregator As IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As IUnityContainer, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        InitializeCommands()
    End Sub


#End Region
#Region "Event Handling"

    ''' <summary>
    ''' Reacts to application-wide command events. For viewing or editing an object, it resolves the
    ''' element from the GUID in the parameter and recalculates the import option flags; all other
    ''' command names are ignored. The parameter is cast to SingleEntryCommandParameter, so any
    ''' other parameter type raises an exception that is logged and shown rather than passed on.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        Try
            LogHandler.LogDebug(GetType(MGDMainViewModel), "CommandExecuted: " & e.Command.Name)
            Select Case e.Command.Name
                Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"

                    Dim GUID = CType(e.Param, SingleEntryCommandParameter).GUID
                    m_SelectedElement = DataElements.SelectElement(m_ds, GUID, "")

                    CheckRights()

            End Select
        Catch ex As Exception
            LogHandler.ShowError(GetType(MGDMainViewModel), "Fehler beim prüfen des Befehls.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' With no element selected, all six flags become false. Otherwise each Enabled flag comes from
    ''' the security provider for the selected HID, and options whose Enabled flag is false are
    ''' cleared.
    ''' </summary>
    Private Sub CheckRights()
        If m_SelectedElement Is Nothing Then
            Me.ImportTUVOptionsImportPruefdaten = False
            Me.ImportTUVOptionsImportPruefdatenEnabled = False
            Me.ImportTUVOptionsUpdateCurrent = False
            Me.ImportTUVOptionsUpdateCurrentEnabled = False
            ImportTUVOptionsImportNew = False
            ImportTUVOptionsImportNewEnabled = False
        Else
            ImportTUVOptionsImportPruefdatenEnabled = m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_DataImported_CheckData, m_SelectedElement.HID.ToString)
            ImportTUVOptionsUpdateCurrentEnabled = m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_DataImported_UpdateCurrent, m_SelectedElement.HID.ToString)
            ImportTUVOptionsImportNewEnabled = m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_DataImported_InsertNew, m_SelectedElement.HID.ToString)

            ' Together with the block at the end of the method, this leaves the check-data option
            ' true for every selected element. When it is not enabled it is set here, and when it
            ' is enabled it is set below, so only its Enabled flag differs.
            If Not ImportTUVOptionsImportPruefdatenEnabled Then
                ImportTUVOptionsImportPruefdaten = True
            End If

            ' The option values are read directly by OnImport. Clearing an option here means a
            ' value set while the right existed no longer takes effect once the right is gone.
            If Not ImportTUVOptionsUpdateCurrentEnabled Then
                ImportTUVOptionsUpdateCurrent = False
            End If

            If Not ImportTUVOptionsImportNewEnabled Then
                ImportTUVOptionsImportNew = False
            End If


            If ImportTUVOptionsImportPruefdatenEnabled Then
                If Not ImportTUVOptionsImportPruefdaten Then
                    ImportTUVOptionsImportPruefdaten = True
                End If
            End If

        End If
    End Sub
#End Region
#Region "Commands and their handling"

    ''' <summary>
    ''' Starts the CSV export. Each command property is backed by a field that is assigned only in
    ''' InitializeCommands.
    ''' </summary>
    Private m_ExportCommand As DelegateCommand(Of Object)
    Public ReadOnly Property ExportCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_ExportCommand
        End Get
    End Property

    Private m_ImportCommand As DelegateCommand(Of Object)
    Public ReadOnly Property ImportCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_ImportCommand
        End Get
    End Property

    Private m_ArbeitsschritteCommand As DelegateCommand(Of Object)
    Public ReadOnly Property ArbeitsschritteCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_ArbeitsschritteCommand
        End Get
    End Property


    Private m_EditTuevNumbersCommand As DelegateCommand(Of Object)
    Public ReadOnly Property EditTuevNumbersCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_EditTuevNumbersCommand
        End Get
    End Property

    Private m_CleanUpCommand As DelegateCommand(Of Object)
    Public ReadOnly Property CleanUpCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_CleanUpCommand
        End Get
    End Property


    Private m_ExcelExportCommand As DelegateCommand(Of Object)
    Public ReadOnly Property ExcelExportCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_ExcelExportCommand
        End Get
    End Property

    Private m_ExcelImportCommand As DelegateCommand(Of Object)
    Public ReadOnly Property ExcelImportCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_ExcelImportCommand
        End Get
    End Property


    ''' <summary>
    ''' Initializes the commands.
    ''' </summary>
    Private Sub InitializeCommands()
        ' Each command pairs an execute handler with a CanExecute function that asks the security
        ' provider. Prism's DelegateCommand calls that function when the UI queries whether the
        ' command may run.
        Me.m_ExportCommand = New DelegateCommand(Of Object)(AddressOf OnExport, AddressOf OnCanExport)
        Me.m_ImportCommand = New DelegateCommand(Of Object)(AddressOf OnImport, AddressOf OnCanImport)
        Me.m_ArbeitsschritteCommand = New DelegateCommand(Of Object)(AddressOf OnArbeitsschritte, AddressOf OnCanArbeitsschritte)
        Me.m_EditTuevNumbersCommand = New DelegateCommand(Of Object)(AddressOf OnEditTuevNumbers, AddressOf OnCanEditTuevNumbers)
        Me.m_ExcelExportCommand = New DelegateCommand(Of Object)(AddressOf OnExcelExport, AddressOf OnCanExcelExport)
        Me.m_ExcelImportCommand = New DelegateCommand(Of Object)(AddressOf OnExcelImport, AddressOf OnCanExcelImport)
    End Sub

    ''' <summary>
    ''' Handles the Export command.
    ''' </summary>
    Private Sub OnExport(ByVal param As Object)
        ' Without a selected element there is nothing to anchor the export to, so the command does
        ' nothing.
        If m_SelectedElement Is Nothing Then
            Return
        End If

        ' The element one level above the selected HID supplies the name in the suggested file
        ' name, giving yyyyMMdd_MedExportTÜV_<parent name>.csv.
        Dim pidx As PIDXEntry = DataElements.SelectElement(m_ds, New HID(HID.GetHIDParent(m_SelectedElement.HID)), "")

        Dim saveFileDialog As New SaveFileDialog()
        saveFileDialog.Filter = "Kommagetrennte Daten (*.csv)|*.csv"
        saveFileDialog.FileName = DateTime.Now.ToString("yyyyMMdd") & "_MedExportTÜV_" & pidx.Name & ".csv"

        If (saveFileDialog.ShowDialog() = DialogResult.OK) Then

            ' Starts at the selected HID. If the user answers yes, the loop follows Parent links
            ' up to the top, so the export covers the whole tree instead of the selected branch.
            Dim h As HID = m_SelectedElement.HID

            If (MsgBox("Wollen Sie alle Geräte dieser Liegenschaft exportieren?", vbQuestion + vbYesNo, "Geräte exportieren...") = MsgBoxResult.Yes) Then
                While h.Parent IsNot Nothing
                    h = h.Parent
                End While
            End If

            Dim dt As DataTable = ModuleLayers.WI.DBLayerMGD.SelectMGDItemsForTuevExport(m_ds, h)

            'Eintrag für Tabellenkopf
            Dim sExport As String = ""
            ' The header line lists every column except one named hid. The test looks for the
            ' lower-case name plus a semicolon inside "hid;", so a column named id or d, or one
            ' with an empty name, is also left out. Data rows apply the same test, which keeps
            ' headers and values aligned.
            For Each c As DataColumn In dt.Columns
                If Not "hid;".Contains(c.ColumnName.ToLower() & ";") Then
                    sExport &= c.ColumnName & ";"
                End If
            Next
            sExport &= vbCrLf

            ' Every row writes its values in the same column order, each followed by a semicolon,
            ' so each line ends with a trailing delimiter. Values are written as their ToString
            ' text without quoting.
            For Each dr As DataRow In dt.Rows
                For Each dc As DataColumn In dt.Columns
                    If Not "hid;".Contains(dc.ColumnName.ToLower() & ";") Then
                        sExport &= dr(dc.ColumnName).ToString & ";"
                    End If
                Next
                sExport &= vbCrLf
            Next

            '--Exportdaten in Datei schreiben'---
            System.IO.File.WriteAllText(saveFileDialog.FileName, sExport, System.Text.Encoding.UTF8)
            Dim res = MsgBox("Daten wurden erfolgreich exportiert." & vbCrLf & "Wollen Sie die Datei öffnen?", vbYesNo + vbInformation, "Export...")

            ' The file has already been written as UTF-8. On yes, Process.Start opens it with the
            ' program the shell associates with .csv.
            If (res = MsgBoxResult.Yes) Then
                Process.Start(saveFileDialog.FileName)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Export is offered to users who have either the general write permission or the explicit
    ''' export right.
    ''' </summary>
    Private Function OnCanExport(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write) OrElse
                m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_DataExported)
    End Function


    ''' <summary>
    ''' Prefix that turns a field number from the TÜV file into a column name of the Create*Tab
    ''' tables. ExportLine.FillRowValue and OnImport both rely on it.
    ''' </summary>
    Private Const FKenn As String = "FKenn_"

    ''' <summary>
    ''' Handles the TUVImport command.
    ''' </summary>
    Private Sub OnImport(ByVal param As Object)
        ' Declared outside the Try so that the Catch rolls back only when a transaction was
        ' actually started.
        Dim tx As DbTransaction = Nothing

        ' At least one import option must be set. Otherwise the user is warned before any file
        ' dialog opens.
        If Not (ImportTUVOptionsImportPruefdaten OrElse ImportTUVOptionsUpdateCurrent OrElse ImportTUVOptionsImportNew) Then
            MsgBox("Bitte wählen Sie mindestens eine Importoption aus.", vbExclamation, "Import...")
            Return
        End If

        Try

            CheckCommandHistory(m_AppSpace)

            Dim dlgOpen As New System.Windows.Forms.OpenFileDialog()
            dlgOpen.Filter = "TÜV Datenexport|*.txt"

            If dlgOpen.ShowDialog = DialogResult.OK Then

                Dim ImportErrors As String = ""

                ' Reads the whole file with Encoding.Default. An empty file makes exportData(0)
                ' throw, and a file with fewer than three lines fails at exportData(2). Both cases
                ' end in the Catch and are shown as import errors.
                Dim exportData() As String = System.IO.File.ReadAllLines(dlgOpen.FileName, System.Text.Encoding.Default)

                'Check if Votar-File
                If exportData(0).ToString.ToLower = "#lhv7.0" Then

#Region "Import process ..."

                    'Create tables
                    Dim tabStammdaten As DataTable = CreateStammdatenTab()
                    ' Four staging tables receive the parsed records: record type 1 goes to master
                    ' data, type 3 to dates, type 6 to inspection headers, and the lines after a
                    ' header to that header's positions. Nothing reaches the database until every
                    ' line has been parsed.
                    Dim tabTermine As DataTable = CreateTerminTab()
                    Dim tabPruefKopf As DataTable = CreatePruefKopfTab()
                    Dim tabPruefPos As DataTable = CreatePruefPosTab()

                    ' The first two lines are the signature and one more header line. An optional
                    ' third line starting with #delimiter replaces the default semicolon with its
                    ' last character, and data then starts one line later.
                    Dim defDelimiter As String = ";"
                    Dim firstRowLine As Integer = 2
                    If exportData(2).ToLower.StartsWith("#delimiter") Then
                        defDelimiter = Right(exportData(2), 1)
                        firstRowLine = 3
                    End If

                    Dim drKopf As DataRow = Nothing
                    ' Lines are classified by their record type followed by the delimiter, such as
                    ' "6;". Lines with any other prefix are ignored.
                    For linecounter As Integer = firstRowLine To exportData.Length - 1
                        Dim data As String = exportData(linecounter)
                        ' A header takes every following line, up to the next header or the end of
                        ' the file, as one of its positions. The Do body runs before its condition
                        ' is tested, so the line directly after a header is always read as a
                        ' position.
                        If data.StartsWith("6" & defDelimiter) Then
                            Dim el As New ExportLine(data, defDelimiter)
                            drKopf = tabPruefKopf.NewRow
                            drKopf("GUID") = Guid.NewGuid
                            el.FillRowValue(drKopf)
                            Do
                                linecounter += 1
                                If linecounter >= exportData.Length Then
                                    Exit Do
                                End If
                                Dim ell As New ExportLine(exportData(linecounter), defDelimiter)
                                Dim drPos As DataRow = tabPruefPos.NewRow
                                ell.FillRowValue(drPos)
                                ' Each position copies the header's ID and its start date
                                ' FKenn_138. It is linked to the header through GUID_KOPF, which
                                ' holds the header's generated GUID; this link is how positions
                                ' are selected per header later. These values go into a row that
                                ' FillRowValue has already added to tabPruefPos.
                                drPos("FKenn_ID") = drKopf("FKenn_ID")
                                drPos("KOPF_DAT") = drKopf("FKenn_138")
                                drPos("GUID") = Guid.NewGuid
                                drPos("GUID_KOPF") = drKopf("GUID")

                            Loop While linecounter + 1 < exportData.Length AndAlso Not exportData(linecounter + 1).StartsWith("6" & defDelimiter)
                            ' Trace with a header at index 5, positions at 6 and 7, and the next
                            ' header at 8. The Do loop leaves linecounter at 7, the decrement
                            ' makes it 6, and Next makes it 7. The last position line is therefore
                            ' also tested against the type 1 and 3 branches before the header at 8
                            ' is reached.
                            linecounter -= 1 'Um eins zurückstellen, damit nicht ein Stammdatum übersprungen wird
                        ElseIf data.StartsWith("1" & defDelimiter) Then
                            ' Master data lines (type 1) and date lines (type 3) each become one
                            ' row, which FillRowValue adds to its table.
                            Dim el As New ExportLine(data, defDelimiter)
                            Dim dr As DataRow = tabStammdaten.NewRow
                            el.FillRowValue(dr)
                        ElseIf data.StartsWith("3" & defDelimiter) Then
                            Dim el As New ExportLine(data, defDelimiter)
                            Dim dr As DataRow = tabTermine.NewRow
                            el.FillRowValue(dr)
                        End If
                    Next

                    'Create Elements
                    Dim objTypes = From o In m_AppSpace.ObjectTypes.Values Where (o.TypeId = FixedGUIDs.MGD_Geraet_TUV)

                    ' Devices are created with the first object type whose TypeId equals the fixed
                    ' TÜV device type. If no such type exists, nothing is imported and the user is
                    ' told that no element template was found.
                    If objTypes.Count > 0 Then
                        ' The view sorts master data by FKENN_11, FKENN_106 and FKENN_33.
                        ' DataTable column lookups ignore case, so these names match the FKenn_
                        ' columns. Unless new devices are allowed, every FKENN_5 must already
                        ' exist as a device, and each missing one adds a line to ImportErrors.
                        Dim dv As DataView = New DataView(tabStammdaten, "", "FKENN_11,FKENN_106,FKENN_33", DataViewRowState.CurrentRows)

                        'Does the device exists ...
                        Dim cancelBeforCommit As Boolean = False
                        If Not ImportTUVOptionsImportNew Then
                            For Each drv As DataRowView In dv
                                If Not DBLayerMGD.ExistsMGDItem(m_ds, drv("FKENN_5").ToString, Nothing) Then
                                    ImportErrors &= String.Format("Es existiert kein Gerät ({0} | {1} | {2} | {3} | {4}) mit der TÜV-Id {5}.", drv("FKENN_11").ToString, drv("FKENN_23").ToString, drv("FKENN_53").ToString, drv("FKENN_106").ToString, drv("FKENN_33").ToString, drv("FKENN_5").ToString) & vbCrLf
                                End If
                            Next
                        End If


                        ' If any device is missing, the import stops before a transaction is
                        ' opened. Nothing is written, and cancelBeforCommit puts "nicht" into the
                        ' final message.
                        If ImportErrors = String.Empty Then

                            ' From here on, all writes share one transaction. An exception rolls
                            ' it back in the Catch. Problems found below are only added to
                            ' ImportErrors, and the data is still committed.
                            tx = m_ds.BeginTransaction

                            'Dev. stammdaten Import
                            If ImportTUVOptionsUpdateCurrent OrElse ImportTUVOptionsImportNew Then
                                ' Each master row is inserted or updated below the selected
                                ' element with the TÜV type. The two option flags tell
                                ' InsertUpdateGeraet whether it may insert, update, or both.
                                For Each drv As DataRowView In dv
                                    Dim cancel As Boolean = False
                                    DBLayerMGD.InsertUpdateGeraet(m_ds, drv.Row, m_SelectedElement.HID, objTypes(0).TypeId, cancel, ImportTUVOptionsImportNew, ImportTUVOptionsUpdateCurrent, m_AppSpace.SecurityProvider.UID)
                                Next
                            End If

                            'Update Prüfdaten --> Prüfkopf
                            For Each dr_kopf As DataRow In tabPruefKopf.Rows
                                ' Positions and the maintenance step run only for headers that
                                ' InsertUpdatePruefKopf accepts. Positions are picked by the GUID
                                ' generated during parsing.
                                If DBLayerMGD.InsertUpdatePruefKopf(m_ds, dr_kopf) Then
                                    'Get prüfpos für prüfkopf
                                    Dim pos_drs As DataRow() = tabPruefPos.Select("GUID_KOPF='" & dr_kopf("GUID").ToString & "'")
                                    For Each pos_dr As DataRow In pos_drs
                                        DBLayerMGD.InsertPruefPos(m_ds, pos_dr)
                                    Next

                                    'Maintain Calculation
                                    Dim dr_dev As DataRow = DBLayerMGD.SelectMGDItemByTuvId(m_ds, CStr(dr_kopf("FKENN_ID")))
                                    ' Looks up the device by the header's TÜV id and the date rows
                                    ' with the same FKENN_ID. Only the first date row is used, and
                                    ' its FKENN_68 is the new date.
                                    Dim stammdaten_drs As DataRow() = tabTermine.Select("FKENN_ID='" & dr_kopf("FKENN_ID") & "'")

                                    If dr_dev IsNot Nothing AndAlso stammdaten_drs IsNot Nothing AndAlso stammdaten_drs.Length > 0 AndAlso Not stammdaten_drs(0)("FKENN_68").ToString = String.Empty Then
                                        'There exists a date and maintain ...
                                        Dim mai_dt As DataTable = DBLayerWI.SelectMaintainInstances(m_ds, CStr(dr_dev("HID")), Guid.Empty, MTStates.Opened, False, True, False)
                                        Dim date_import As DateTime = FMCommon.FromReadableDate(stammdaten_drs(0)("FKENN_68"))

                                        If Not mai_dt Is Nothing AndAlso mai_dt.Rows.Count > 0 Then
                                            'Maintain exists
                                            For Each mai_dr As DataRow In mai_dt?.Rows
                                                'Acutal date older than new one?
                                                Dim date_maintain As DateTime = FMCommon.FromX14Date(mai_dr("INS_DATEMT"))

                                                ' An instance is closed only if the imported date is
                                                ' later and in a different year, and only if it
                                                ' belongs to one of the three TÜV maintenance
                                                ' definitions. A later date in the same year leaves
                                                ' it open. The instance is closed with the header's
                                                ' end date FKenn_139, and the loop stops after the
                                                ' first instance closed.
                                                If date_import.Year <> date_maintain.Year AndAlso date_import > date_maintain Then
                                                    'Actual one is older "werden" als New one ...
                                                    Select Case mai_dr("ASSIGN_UID").ToString.ToLower()
                                                        Case FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_1_Jaehrig_TUV.ToString.ToLower, FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_2_Jaehrig_TUV.ToString.ToLower, FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_3_Jaehrig_TUV.ToString.ToLower
                                                            DBLayerWI.CloseMaintainInstance(m_ds, CInt(mai_dr("INS_ID")), True, True, FMCommon.FromReadableDate(dr_kopf("FKENN_139")), Nothing, m_AppSpace.SecurityProvider.UID)
                                                            Exit For
                                                    End Select

                                                End If
                                            Next
                                        Else
                                            'Create maintain
                                            Dim maintianAssignUID As Guid = Guid.Empty
                                            ' Without an opened instance, the interval in months
                                            ' (FKenn_72) selects the definition: 12, 24 or 36. Any
                                            ' other value leaves Guid.Empty, and nothing is
                                            ' created.
                                            Select Case stammdaten_drs(0)("FKENN_72")
                                                Case 12 'jährlich
                                                    maintianAssignUID = FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_1_Jaehrig_TUV
                                                Case 24
                                                    maintianAssignUID = FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_2_Jaehrig_TUV
                                                Case 36
                                                    maintianAssignUID = FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_3_Jaehrig_TUV
                                            End Select

                                            If (maintianAssignUID <> Guid.Empty) Then
                                                ' The new instance starts one interval before the
                                                ' imported date, is due on that date, and has a lead
                                                ' date 14 days earlier. With an interval of 24, for
                                                ' example, it starts two years before the imported
                                                ' date.
                                                DBLayerWI.InsertMaintainInstance(m_ds, maintianAssignUID, CStr(dr_dev("HID")), date_import.AddMonths(-stammdaten_drs(0)("FKENN_72")), date_import, date_import.AddDays(-14), String.Empty, String.Empty, String.Empty, 0, "MAN", CStr(0), m_AppSpace.SecurityProvider.UID)
                                            End If
                                        End If
                                    ElseIf dr_dev Is Nothing Then
                                        ' The ElseIf chain reports only the first reason that
                                        ' applies, checked in the same order as the condition
                                        ' above: missing device, then missing date row, then empty
                                        ' date.
                                        ImportErrors &= String.Format("Med. Gerät mit der TüV-Id {0} konnte nicht gefunden werden.", dr_kopf("FKENN_ID")) & vbCrLf
                                    ElseIf stammdaten_drs Is Nothing OrElse stammdaten_drs.Length = 0 Then
                                        ImportErrors &= String.Format("Für das Med. Gerät mit der TüV-Id {0} konnte kein Termin gefunden werden - Wartung wurde nicht erstellt.", dr_kopf("FKENN_ID")) & vbCrLf
                                    ElseIf stammdaten_drs(0)("FKENN_68").ToString = String.Empty Then
                                        ImportErrors &= String.Format("Für das Med. Gerät mit der TüV-Id {0} wurde kein gültiger neuer Termin / Datum gefunden - Wartung wurde nicht erstellt / abgeschlossen.", dr_kopf("FKENN_ID")) & vbCrLf

                                    End If
                                End If
                            Next

                            'Termin zu Wartung dazu fügen ....
                            For Each dr_term As DataRow In tabTermine.Rows
                                ' Date rows are stored after all headers, whether or not their
                                ' header was accepted.
                                DBLayerMGD.InsertTermin(m_ds, dr_term)
                            Next

                            m_ds.CommitTransaction()

                        Else

                            'Mit Fehlern abgebrochen ...
                            cancelBeforCommit = True

                        End If


                        ' ImportErrors holds both blocking and non-blocking messages. Any text is
                        ' copied to the clipboard, and the message reads "nicht erfolgreich" only
                        ' when the import was stopped before the transaction.
                        If ImportErrors = String.Empty Then
                            MsgBox("Import wurde erfolgreich abgeschlossen.", vbInformation, "TÜV Datenimport...")
                        Else
                            Utilites.Clipboard.SetText(ImportErrors)
                            MsgBox($"Import wurde mit Warnungen {If(cancelBeforCommit, "nicht", "")} erfolgreich abgeschlossen." & vbCrLf & "Das Protokoll befinden sich in der Zwischenablage.", vbExclamation, "TÜV Datenimport...")
                        End If

                        ' MGD_DataImported is published whenever the object type was found,
                        ' including after a stopped import, so listeners are notified in each of
                        ' these cases.
                        m_Eventaggregator.GetEvent(Of CommandExecutedEvent)().Publish(New CommandExecutedEventArgs(Nothing, m_AppSpace.GetCommand(Commands.MGD_DataImported)))

                    Else
                        MsgBox("Es konnte leider keine Elementvorlage für die Medizingeräte ermittelt werden.", vbExclamation, "Import Medizingeräte (TÜV Daten)...")

                    End If
#End Region

                Else
                    MsgBox("Keine gültige Exportdatei. Bitte prüfen Sie die Daten!", vbExclamation, "Datenimport...")
                End If

            End If

        Catch ex As Exception

            ' Rolls back only if the transaction was opened, then shows the exception to the user.
            If tx IsNot Nothing Then
                m_ds.RollbackTransaction()
            End If
            LogHandler.ShowError(GetType(MGDMainViewModel), "Fehler beim Import.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Import is offered to users who have either the general write permission or the explicit
    ''' import right.
    ''' </summary>
    Private Function OnCanImport(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write) OrElse
          m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_DataImported)

    End Function

    ''' <summary>
    ''' Handles the Arbeitsschritte command.
    ''' </summary>
    Private Sub OnArbeitsschritte(ByVal param As Object)
        ' Opens a modal dialog hosting MGDArbeitsschritteToType at a fixed size of 600 by 500. The
        ' region manager resolved from the container is attached to the dialog before it is shown.
        Try
            CheckCommandHistory(m_AppSpace)

            Dim dlg As FDialog = FDialog.CreateDialog(Of MGDArbeitsschritteToType)("Arbeitsschritte verwalten...", m_Container, True)

            Dim rm As TORRANORRegionManager = m_Container.Resolve(Of TORRANORRegionManager)
            TORRANORRegionManager.SetRegionManager(dlg, rm)

            dlg.Width = 600
            dlg.Height = 500

            dlg.ShowDialog()


        Catch ex As Exception
            LogHandler.ShowError(GetType(MGDMainViewModel), "Fehler beim Import.", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Managing work steps requires the general write permission.
    ''' </summary>
    Private Function OnCanArbeitsschritte(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Write)
    End Function

    ''' <summary>
    ''' Handles the EditTuevNumbers command.
    ''' </summary>
    Private Sub OnEditTuevNumbers(ByVal param As Object)
        ' Opens the TÜV number editor as a modal dialog, pairing the view with its view model
        ' through the container. Unlike the other handlers it has no Try, so exceptions reach the
        ' caller.
        Dim dlg As FDialog = FDialog.CreateDialog(Of MGDEditTuevNumbers, MGDEditTuevNumbersViewModel)("TÜV-Nummern verwalten...", m_Container, True)
        dlg.ShowDialog()

    End Sub


    ''' <summary>
    ''' Requires the dedicated permission for editing TÜV numbers.
    ''' </summary>
    Private Function OnCanEditTuevNumbers(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_EditTuevNumbers)
    End Function


    ''' <summary>
    ''' Writes the master data and inspections of the selected element into a copy of an Excel
    ''' template, one sheet each, and then opens the file.
    ''' </summary>
    Private Sub OnExcelExport(ByVal param As Object)
        Try
            If m_SelectedElement Is Nothing Then
                Return
            End If

            Dim saveFileDialog As New SaveFileDialog()
            saveFileDialog.Filter = "Excel|*.xlsx"

            ' The file name uses the name of ElementSelection.SelectedElement, with every invalid
            ' path character replaced by an underscore, plus a timestamp to the second:
            ' MGD_Export_<name>_yyyyMMddHHmmss.xlsx.
            Dim name As String = ElementSelection.SelectedElement.Name
            Dim invalidChars As Char() = System.IO.Path.GetInvalidPathChars()

            For Each c As Char In invalidChars
                If name.Contains(c) Then
                    name = name.Replace(c, "_"c)
                End If
            Next

            saveFileDialog.FileName = $"MGD_Export_{name}_{DateTime.Now.ToString("yyyyMMddHHmmss")}.xlsx"

            If (saveFileDialog.ShowDialog() = DialogResult.OK) Then

                ' Export layouts (forImport False) start with externe_id_combined and carry extra
                ' columns at the end. Their column order is the order in which columns are written
                ' to the sheets.
                Dim tabStammdaten As DataTable = GetStammdatenTable(False)
                Dim tabPruefung As DataTable = GetPruefdatenTable(False)
                Dim templateFileName As String = System.IO.Path.Combine(PlugInLib.PlugInManager.AppDataPath, "Templates\MGD_Pruefdaten_Vorlage.xltx")


                ' Without the template file nothing is written, and a warning names the missing
                ' file.
                If (System.IO.File.Exists(templateFileName)) Then

                    Dim elementHid As HID = m_SelectedElement.HID

                    ' Collects conversion messages from UpdateRow, keyed by row number.
                    Dim tr As New Dictionary(Of Integer, List(Of String))
                    Dim ds As DataSet = DBLayerMGD.SelectMGDExportTables(m_ds, elementHid.ToString)

                    ' Each source row is copied through UpdateRow, which matches columns by name.
                    ' Columns of the query result with no counterpart in the export table are
                    ' dropped.
                    If ds.Tables.Contains("Stammdaten") Then
                        For Each dr As DataRow In ds.Tables("Stammdaten").Rows
                            Dim tableRow As DataRow = tabStammdaten.NewRow()
                            UpdateRow(dr, tableRow, tr)
                            tabStammdaten.Rows.Add(tableRow)
                        Next
                    End If

                    If ds.Tables.Contains("Pruefdaten") Then
                        Dim tab = ds.Tables("Pruefdaten")

                        ' The numeric codes are kept as PRUEF_ART_NUM and PRUEF_GRUND_NUM, and new
                        ' text columns take the original names. UpdateRow therefore copies the
                        ' enum member names instead of numbers. Enum.GetName returns Nothing for a
                        ' code that has no member.
                        If tab.Columns.Contains("PRUEF_ART") Then
                            tab.Columns("PRUEF_ART").ColumnName = "PRUEF_ART_NUM"
                            tab.Columns.Add("PRUEF_ART")
                        End If

                        If tab.Columns.Contains("PRUEF_GRUND") Then
                            tab.Columns("PRUEF_GRUND").ColumnName = "PRUEF_GRUND_NUM"
                            tab.Columns.Add("PRUEF_GRUND")
                        End If

                        Dim cnv As PNRNameConverter = New PNRNameConverter

                        For Each dr As DataRow In tab.Rows
                            dr("PRUEF_ART") = System.Enum.GetName(GetType(ModuleLayers.WI.GePruefArt), dr("PRUEF_ART_NUM"))
                            dr("PRUEF_GRUND") = System.Enum.GetName(GetType(ModuleLayers.WI.GePruefGrund), dr("PRUEF_GRUND_NUM"))

                            ' The tester text is replaced by the converter's result only when that
                            ' result is not empty; otherwise the stored text stays.
                            If Not IsDBNull(dr("PRUEFER_TEXT")) Then
                                Dim test = cnv.Convert(dr("PRUEFER_TEXT"), GetType(String), Nothing, Nothing)
                                If test <> String.Empty Then
                                    dr("PRUEFER_TEXT") = test
                                End If
                            End If

                            Dim tableRow As DataRow = tabPruefung.NewRow()
                            UpdateRow(dr, tableRow, tr)
                            tabPruefung.Rows.Add(tableRow)

                        Next

                    End If

                    tabStammdaten.AcceptChanges()
                    tabPruefung.AcceptChanges()

                    ' The package is created at the chosen path from the template, so the
                    ' template's formatting and header rows are kept. Both tables are loaded at A3
                    ' without header rows, leaving rows 1 and 2 to the template. This matches the
                    ' import, which reads data from row 3. The sheets Stammdaten and Prüfungen
                    ' must exist in the template.
                    Using myPackage As New ExcelPackage(New IO.FileInfo(saveFileDialog.FileName), New IO.FileInfo(templateFileName))

                        Dim sheet1 As ExcelWorksheet = myPackage.Workbook.Worksheets("Stammdaten")

                        'WORKSHEET Stammdaten: save table
                        sheet1.Cells("A3").LoadFromDataTable(tabStammdaten, False)

                        Dim sheet2 As ExcelWorksheet = myPackage.Workbook.Worksheets("Prüfungen")

                        'WORKSHEET Prüfungen: save table
                        sheet2.Cells("A3").LoadFromDataTable(tabPruefung, False)

                        myPackage.Save()
                    End Using

                    ' Opens the saved workbook with the shell's associated program.
                    Process.Start(saveFileDialog.FileName)
                Else
                    LogHandler.ShowWarn(GetType(MGDMainViewModel), "Die Vorlagedatei ""MGD_Pruefdaten_Vorlage.xltx"" ist nicht vorhanden.", Nothing)
                End If

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MGDMainViewModel), "Fehler beim Exportieren.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the full overload, with no excluded columns.
    ''' </summary>
    Private Sub UpdateRow(ByVal sourceRow As DataRow, ByVal sinkRow As DataRow, ByVal errors As Dictionary(Of Integer, List(Of String)))
        UpdateRow(sourceRow, sinkRow, errors, "")
    End Sub

    ''' <summary>
    ''' Copies every sink column that also exists in the source, converting the value according to
    ''' the sink column's type. Conversion problems are added to errors under the source row's
    ''' ExcelRow value. They are not raised as exceptions, and the loop continues with the next
    ''' column.
    ''' </summary>
    Private Sub UpdateRow(ByVal sourceRow As DataRow, ByVal sinkRow As DataRow, ByVal errors As Dictionary(Of Integer, List(Of String)), excludeColumns As String)
        For Each dc As DataColumn In sinkRow.Table.Columns
            ' excludeColumns is a list of semicolon-terminated names matched as a substring. With
            ' "hid;", the columns HID, ID and D are all skipped.
            If Not excludeColumns.ToLower.Contains(dc.ColumnName.ToLower & ";") AndAlso sourceRow.Table.Columns.Contains(dc.ColumnName) Then
                ' Both the literal text NULL and DBNull give DBNull.
                If sourceRow(dc.ColumnName).ToString = "NULL" OrElse IsDBNull(sourceRow(dc.ColumnName)) Then
                    sinkRow(dc.ColumnName) = DBNull.Value

                ElseIf dc.DataType = GetType(Date) Then

                    ' Blank text gives DBNull. A 14-character value goes through
                    ' FMCommon.FromX14Date, and other values are parsed with a format info whose
                    ' full pattern is dd.MM.yyyy. Values that cannot be parsed leave the sink
                    ' column unchanged and add a message.
                    Dim strValue As String = sourceRow(dc.ColumnName).ToString

                    If Trim(strValue) = String.Empty Then
                        sinkRow(dc.ColumnName) = DBNull.Value
                    Else

                        Dim parseErrors As Boolean = False
                        Dim ddmmyyyy As New Globalization.DateTimeFormatInfo With {.FullDateTimePattern = "dd.MM.yyyy"}
                        Dim yyyymmdd As New Globalization.DateTimeFormatInfo With {.FullDateTimePattern = "yyyy.MM.dd"}
                        Dim parsedDate As Date

                        If strValue.Length = 14 Then
                            Try
                                Dim arvDate As Date = FMCommon.FromX14Date(strValue)
                                sinkRow(dc.ColumnName) = arvDate
                            Catch ex As Exception
                                parseErrors = True
                            End Try
                        ElseIf Date.TryParse(strValue, ddmmyyyy, Globalization.DateTimeStyles.None, parsedDate) Then
                            sinkRow(dc.ColumnName) = parsedDate
                        ElseIf Date.TryParse(strValue, ddmmyyyy, Globalization.DateTimeStyles.None, parsedDate) Then
                            sinkRow(dc.ColumnName) = parsedDate
                        Else
                            parseErrors = True
                        End If

                        If parseErrors Then
                            If Not errors.ContainsKey(sourceRow("ExcelRow")) Then
                                errors.Add(sourceRow("ExcelRow"), New List(Of String))
                            End If

                            errors(sourceRow("ExcelRow")).Add($"Der Wert '{strValue}' in der Spalte '{dc.ColumnName}' kann nicht in ein Datum umgewandelt werden.")

                        End If
                    End If
                ElseIf dc.DataType = GetType(Boolean) Then
                    Dim b As String = sourceRow(dc.ColumnName).ToString

                    ' Text starting with j becomes True, and text starting with n or empty text
                    ' becomes False, ignoring case. Ja gives True and nein gives False, while 1 or
                    ' x leaves the column unchanged and records a message.
                    If b.ToLower.StartsWith("j") OrElse b.ToLower.StartsWith("n") OrElse b = String.Empty Then
                        sinkRow(dc.ColumnName) = b.ToLower.StartsWith("j")
                    Else
                        If Not errors.ContainsKey(sourceRow("ExcelRow")) Then
                            errors.Add(sourceRow("ExcelRow"), New List(Of String))
                        End If

                        errors(sourceRow("ExcelRow")).Add($"Der Wert '{b}' in der Spalte '{dc.ColumnName}' kann nicht in einen Boolschen Wert umgewandelt werden.")

                    End If
                ElseIf sourceRow.Table.Columns.Item(dc.ColumnName).DataType Is GetType(Boolean) Then
                    sinkRow(dc.ColumnName) = If(CType(sourceRow(dc.ColumnName), Boolean), "Ja", "Nein")
                Else
                    ' Any other value that parses as a date under the de-AT culture is stored as a
                    ' short date string in the current culture. Everything else is assigned as it
                    ' is. If that assignment fails, for example text into a numeric column, the
                    ' exception message is recorded.
                    Dim dateValue As DateTime
                    Dim de As Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("de-at") ' or any other format where DD.MM.YYY is accepted
                    If DateTime.TryParse(CStr(sourceRow(dc.ColumnName)), de, Globalization.DateTimeStyles.None, dateValue) Then
                        sinkRow(dc.ColumnName) = dateValue.ToString("d")
                    Else
                        Try
                            sinkRow(dc.ColumnName) = sourceRow(dc.ColumnName)
                        Catch ex As Exception
                            If Not errors.ContainsKey(sourceRow("ExcelRow")) Then
                                errors.Add(sourceRow("ExcelRow"), New List(Of String))
                            End If

                            errors(sourceRow("ExcelRow")).Add(ex.Message)
                        End Try
                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same j/n rules as UpdateRow but returns Nothing for text it does not recognise. The
    ''' message is recorded only when an error dictionary is passed and excelRow is above zero. For
    ''' example, ja gives True, empty text gives False, and x gives Nothing plus a message for that
    ''' row.
    ''' </summary>
    Private Function GetBoolValue(ByVal value As String, ByVal errors As Dictionary(Of Integer, List(Of String)), ByVal excelRow As Integer) As Boolean?

        Dim result As Boolean? = Nothing

        If value.ToLower.StartsWith("j") OrElse value.ToLower.StartsWith("n") OrElse value = String.Empty Then
            result = value.ToLower.StartsWith("j")
        ElseIf errors IsNot Nothing And excelRow > 0 Then
            If Not errors.ContainsKey(excelRow) Then
                errors.Add(excelRow, New List(Of String))
            End If

            errors(excelRow).Add($"Der Wert '{value}' kann nicht in einen Boolschen Wert umgewandelt werden.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Excel export requires the dedicated export permission.
    ''' </summary>
    Private Function OnCanExcelExport(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Export)
    End Function


    ''' <summary>
    ''' Reads both sheets, resolves each device row's location, and writes devices, electrical data,
    ''' inspections and maintenance in one transaction. Any recorded error rolls the whole
    ''' transaction back and shows all messages in a grid.
    ''' </summary>
    Private Sub OnExcelImport(ByVal param As Object)

        Dim tx As DbTransaction = Nothing
        Try

            If m_SelectedElement Is Nothing Then
                Return
            End If

            ' The selected HID is both the scope for finding existing devices by external id and
            ' the parent of newly created devices.
            Dim liegSNR As String = m_SelectedElement.HID.ToString

            Dim openFileDialog As New OpenFileDialog()
            openFileDialog.Filter = "Excel|*.xlsx"

            If (openFileDialog.ShowDialog() = DialogResult.OK) Then

                ' Import layouts start with externe_id and lack the export-only columns. Cells are
                ' matched by position, so the sheet columns must follow this order.
                Dim tabStammdaten As DataTable = GetStammdatenTable(True)
                Dim tabPruefdaten As DataTable = GetPruefdatenTable(True)

                ' Both sheets are read from row 3, matching the export, and the package is
                ' released before any database work starts.
                Using myPackage As New ExcelPackage(New IO.FileInfo(openFileDialog.FileName))
                    ExcelSheetToTable(myPackage, "Stammdaten", tabStammdaten, 3)
                    ExcelSheetToTable(myPackage, "Prüfungen", tabPruefdaten, 3)
                End Using


                ' Errors per sheet, keyed by sheet row number. Any entry blocks writing for that
                ' row and causes the final rollback.
                Dim errorsStammdaten As New Dictionary(Of Integer, List(Of String))
                Dim errorsPrüfdaten As New Dictionary(Of Integer, List(Of String))

                ' Location names are resolved once per import. The object cache key includes the
                ' property number because the same object name can exist under different
                ' properties.
                Dim cachedLiegenschaftsnummern As New Dictionary(Of String, String)
                Dim cachedObjektNummern As New Dictionary(Of Tuple(Of String, String), String)
                Dim cachedRaumnummern As New Dictionary(Of String, String)

                ' Becomes true once the user accepts a property that differs from the import node.
                ' After that, later rows are not asked again.
                Dim useImportedSNRCheck As Boolean = False

                ' Opened before the first write. All rows are written inside it, and it is
                ' committed only if no row recorded an error.
                tx = m_ds.BeginTransaction

                For Each drStamm As DataRow In tabStammdaten.Rows
                    ' A row without an external id only gets an error. If a device with that id
                    ' exists under the selected HID it is updated; otherwise a new one is created.
                    If drStamm("externe_id").ToString.Trim <> String.Empty Then
                        Dim externeID As String = drStamm("externe_id").ToString.Trim
                        Dim updateItem As Boolean = False

                        Dim itemGuid As String = DBLayerMGD.ExistsMGDItemByExternalId(m_ds, externeID, liegSNR)
                        If itemGuid <> String.Empty Then
                            updateItem = True
                        End If

                        'Geraetetyp ermitteln (mechanisch/elektrisch)
                        If drStamm("MGD_TYPE").ToString.Trim <> String.Empty Then
                            Dim typeString As String = drStamm("MGD_TYPE").ToString
                            Dim tid As Guid = Guid.Empty

                            Select Case typeString.ToLower
                                Case "e", "elektrisch", "medizingerät elektrisch"
                                    tid = FixedGUIDs.MGD_Geraet_EL
                                Case "m", "mechanisch", "medizingerät mechanisch"
                                    tid = FixedGUIDs.MGD_Geraet_MECH
                                Case Else
                                    If Not errorsStammdaten.ContainsKey(drStamm("ExcelRow")) Then
                                        errorsStammdaten.Add(drStamm("ExcelRow"), New List(Of String))
                                    End If

                                    errorsStammdaten(drStamm("ExcelRow")).Add($"Kein korrekter Gerätetyp angegeben")
                            End Select

                            If m_AppSpace.ObjectTypes.ContainsKey(tid) Then
                                Dim oType As ObjectType = m_AppSpace.ObjectTypes(tid)

                                If oType Is Nothing Then
                                    If Not errorsStammdaten.ContainsKey(drStamm("ExcelRow")) Then
                                        errorsStammdaten.Add(drStamm("ExcelRow"), New List(Of String))
                                    End If

                                    errorsStammdaten(drStamm("ExcelRow")).Add($"Elementvorlage nicht vorhanden")
                                End If

                                ' A new device gets the selected HID combined with a new GUID
                                ' whose dashes are turned into underscores, and it is inserted
                                ' immediately. If the row or any later row fails, the final
                                ' rollback removes it again.
                                If Not updateItem Then
                                    itemGuid = HID.Combine(liegSNR, Guid.NewGuid.ToString.Replace("-", "_"))
                                    DataElements.InsertElement(m_ds, itemGuid, tid, drStamm("NAME").ToString, oType.TableName, m_AppSpace.SecurityProvider.UID)
                                End If

                                ' The element is read back so that UpdateRow can fill its full
                                ' data row, which UpdateDataElements saves later.
                                Dim pidx As PIDXEntry = DataElements.SelectElement(m_ds, New HID(itemGuid), "")
                                Dim drPidx As DataRow = DataElements.SelectFullElement(m_ds, pidx)

                                Dim liegString As String = drStamm("Liegenschaft").ToString
                                Dim objString As String = drStamm("Objekt").ToString
                                Dim raumString As String = drStamm("RaumText").ToString

                                Dim liegSNRNew As String = String.Empty
                                Dim objSNRNew As String = String.Empty
                                Dim raumSNRNew As String = String.Empty
                                Dim liegHidImportRoot As String = DataElements.SelectRKVIDByHID(m_ds, m_SelectedElement.HID, True, "")

                                'Liegenschaft prüfen
                                If liegString.Trim = String.Empty Then
                                    ' An empty property cell means the import node's own property.
                                    ' A property name is resolved once and cached, and a name that
                                    ' cannot be resolved yields an empty string.
                                    liegSNRNew = liegHidImportRoot
                                Else
                                    If Not cachedLiegenschaftsnummern.ContainsKey(liegString) Then
                                        cachedLiegenschaftsnummern.Add(liegString, FMLiegenschaftsLayer.GetLiegIDByName(m_ds, liegString))
                                    End If

                                    liegSNRNew = cachedLiegenschaftsnummern(liegString)
                                End If

                                ' When the property cannot be resolved, the location checks are
                                ' skipped entirely. No error is added, and the existing location
                                ' assignment stays because raumSNRNew remains empty.
                                If liegSNRNew <> String.Empty Then
                                    ' A property that differs from the import node triggers a
                                    ' yes/no prompt. Yes accepts all later differences too. No
                                    ' makes this row fail with "Die Liegenschaft stimmt nicht
                                    ' überein", and the next differing row asks again.
                                    If Not useImportedSNRCheck AndAlso liegSNRNew.ToLower <> liegHidImportRoot.ToLower Then
                                        If MsgBox("Achtung die angegebene Liegenschaft stimmt nicht mit der Liegenschaft des Importknotens überein. Wollen Sie die Daten dennoch importieren?", vbQuestion + vbCritical + vbYesNo, "Import...") = MsgBoxResult.Yes Then
                                            useImportedSNRCheck = True
                                        End If
                                    End If

                                    If liegSNRNew.ToLower = liegHidImportRoot.ToLower OrElse useImportedSNRCheck Then
                                        'LIEGENSCHAFT OK, Objekt pruefen
                                        If objString.Trim = String.Empty Then
                                            ' $empty$ marks a missing object or room so that the
                                            ' following non-empty tests pass.
                                            objSNRNew = "$empty$" 'Kein ObjektKNZ
                                        Else
                                            Dim objektKey = Tuple.Create(liegSNRNew, objString)
                                            If Not cachedObjektNummern.ContainsKey(objektKey) Then
                                                cachedObjektNummern.Add(objektKey, FMObjektLayer.GetObjIDByName(m_ds, objString, liegSNRNew))
                                            End If

                                            objSNRNew = cachedObjektNummern(objektKey)
                                        End If

                                        If objSNRNew <> String.Empty Then
                                            'OBJEKT OK, Raum prüfen
                                            If raumString.Trim = String.Empty Then
                                                raumSNRNew = "$empty$" 'Kein Raum übergeben ...
                                            Else
                                                ' The room is looked up by door sign number within
                                                ' the property and object pair. TUERSNR_not_unique
                                                ' signals several matches and an empty result
                                                ' signals none; both skip the rest of the row with
                                                ' an error.
                                                raumSNRNew = FMRKVLayer.GetRoomRkvIDByTuerSNR(m_ds, raumString, liegSNRNew & "-" & objSNRNew)

                                                If raumSNRNew <> String.Empty AndAlso raumSNRNew <> "TUERSNR_not_unique" Then
                                                    'RAUM OK, mail imort

                                                ElseIf raumSNRNew = "TUERSNR_not_unique" Then
                                                    If Not errorsStammdaten.ContainsKey(drStamm("ExcelRow")) Then
                                                        errorsStammdaten.Add(drStamm("ExcelRow"), New List(Of String))
                                                    End If

                                                    errorsStammdaten(drStamm("ExcelRow")).Add($"Türschildnummer ist nicht eindeutig")

                                                    Continue For
                                                Else
                                                    If Not errorsStammdaten.ContainsKey(drStamm("ExcelRow")) Then
                                                        errorsStammdaten.Add(drStamm("ExcelRow"), New List(Of String))
                                                    End If

                                                    errorsStammdaten(drStamm("ExcelRow")).Add($"Kein Raum gefunden")
                                                    Continue For
                                                End If
                                            End If
                                        Else
                                            If Not errorsStammdaten.ContainsKey(drStamm("ExcelRow")) Then
                                                errorsStammdaten.Add(drStamm("ExcelRow"), New List(Of String))
                                            End If

                                            errorsStammdaten(drStamm("ExcelRow")).Add($"Das Objekt wurde nicht gefunden")
                                            Continue For
                                        End If


                                    Else
                                        If Not errorsStammdaten.ContainsKey(drStamm("ExcelRow")) Then
                                            errorsStammdaten.Add(drStamm("ExcelRow"), New List(Of String))
                                        End If

                                        errorsStammdaten(drStamm("ExcelRow")).Add($"Die Liegenschaft stimmt nicht überein")
                                        Continue For
                                    End If

                                End If


                                'Alles OK --> Update gerät ...
                                UpdateRow(drStamm, drPidx, errorsStammdaten, "hid;")

                                ' The element row and its electrical data row both receive the
                                ' sheet values except HID, and, through the substring test, ID.
                                ' The electrical data row is either the existing one or a new row
                                ' that has not been added to its table.
                                Dim tab As DataTable = DBlayerGEPruef.SelectGeElData(m_ds, drPidx("UID"))
                                Dim dr As DataRow

                                If tab.Rows.Count > 0 Then
                                    dr = tab.Rows(0)
                                Else
                                    dr = tab.NewRow()
                                End If

                                UpdateRow(drStamm, dr, errorsStammdaten, "hid;")

                                ' Writing happens only if the row has no errors so far, including
                                ' conversion errors from the two UpdateRow calls.
                                If Not errorsStammdaten.ContainsKey(drStamm("ExcelRow")) Then
                                    'Stammdaten importieren
                                    DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, drPidx.Table, False, m_AppSpace.SecurityProvider.UID)

                                    'ASSIGN Liegenschaft und Raum neu setzen ...
                                    'also delete und insert
                                    If raumSNRNew <> String.Empty Then
                                        ' The location assignment is replaced by deleting the old
                                        ' one and inserting the new one. Any non-empty value
                                        ' triggers this, including the $empty$ marker.
                                        DataElements.DeleteAssigns(m_ds, FixedGUIDs.MGD_PIDX_ASSIGN_TYPE_Standort, itemGuid, DataElements.Side.Left, m_AppSpace.SecurityProvider.UID)
                                        DataElements.InsertAssign(m_AppSpace.SecurityProvider.UID, m_ds, FixedGUIDs.MGD_PIDX_ASSIGN_TYPE_Standort, itemGuid, raumSNRNew, Nothing, Nothing)
                                    End If


                                    If Not dr Is Nothing Then
                                        ' Passes the electrical data row together with the
                                        ' element's UID so the layer can insert or update it.
                                        DBlayerGEPruef.InsertUpdateGePruefElData(m_ds, dr, drPidx("UID"), True, True)
                                    End If

                                    'Laufende Daten updaten ....
                                    'selektieren, pruefen und einfügen.
                                    Dim pruefDatenForDevice As DataRow() = tabPruefdaten.Select("externe_id = '" & drStamm("externe_id").ToString.Trim & "'")

                                    ' Inspection rows are matched to the device by the trimmed
                                    ' external id. Each one is validated and written on its own.
                                    For Each drPruef As DataRow In pruefDatenForDevice
                                        'Testen ob es eine Prüfung mit dem selben Datum gibt
                                        Dim prueDat_Str_tmp As String = drPruef("PRUEF_DAT").ToString
                                        Dim prueDat_Date As Date? = Nothing
                                        Dim pruefDat_Err As Boolean = False

                                        ' PRUEF_DAT is accepted as a 14-character value for
                                        ' FMCommon.FromX14Date, or as ##.##.#### text parsed with
                                        ' the current culture. Anything else, including an empty
                                        ' cell, is an error.
                                        If prueDat_Str_tmp.Length = 14 Then
                                            Try
                                                Dim arvDate As Date = FMCommon.FromX14Date(prueDat_Str_tmp)
                                                prueDat_Date = arvDate
                                            Catch ex As Exception
                                                pruefDat_Err = True
                                            End Try
                                        ElseIf prueDat_Str_tmp Like "##.##.####" Then
                                            Dim datPrue As Date
                                            Try
                                                If Date.TryParse(prueDat_Str_tmp, datPrue) Then
                                                    prueDat_Date = datPrue
                                                Else
                                                    pruefDat_Err = True

                                                End If
                                            Catch ex As Exception
                                                pruefDat_Err = True
                                            End Try
                                        Else
                                            pruefDat_Err = True

                                        End If

                                        'Datum vorhanden?
                                        If pruefDat_Err Then
                                            If Not errorsPrüfdaten.ContainsKey(drPruef("ExcelRow")) Then
                                                errorsPrüfdaten.Add(drPruef("ExcelRow"), New List(Of String))
                                            End If

                                            errorsPrüfdaten(drPruef("ExcelRow")).Add($"Der Wert '{prueDat_Str_tmp}' kann nicht in ein Datum umgewandelt werden.")
                                        Else
                                            'Prüfung existiert bereits ...
                                            Dim dtPruefVorh As DataTable = DBlayerGEPruef.SelectEPruef(m_ds, itemGuid)
                                            Dim drPV As DataRow

                                            ' An existing inspection of the device on the same
                                            ' day, comparing dates only, is an error. Importing
                                            ' the same sheet twice therefore fails instead of
                                            ' adding inspections a second time.
                                            For Each drPV In dtPruefVorh.Rows
                                                Dim tmpDate As DateTime = prueDat_Date

                                                If tmpDate.Date = CDate(drPV("PRUEF_DAT")).Date Then
                                                    If Not errorsPrüfdaten.ContainsKey(drPruef("ExcelRow")) Then
                                                        errorsPrüfdaten.Add(drPruef("ExcelRow"), New List(Of String))
                                                    End If

                                                    errorsPrüfdaten(drPruef("ExcelRow")).Add($"Auf dem Gerät existiert bereits eine Prüfung mit dem angegebenen Datum.")
                                                    Exit For
                                                End If
                                            Next
                                        End If


                                        'Prüfart
                                        Dim pruefart_str As String = drPruef("PRUEF_ART").ToString

                                        Dim pruefart_int As ModuleLayers.WI.GePruefArt

                                        ' Prüfart and Prüfgrund are matched ignoring case. For the
                                        ' reason, ü is first replaced by ue, so Eingangsprüfung
                                        ' and Eingangspruefung both match. Unknown text records an
                                        ' error.
                                        Select Case pruefart_str.ToLower
                                            Case "Elektrisch".ToLower
                                                pruefart_int = ModuleLayers.WI.GePruefArt.elektrisch
                                            Case "Mechanisch".ToLower
                                                pruefart_int = ModuleLayers.WI.GePruefArt.mechanisch
                                            Case Else
                                                If Not errorsPrüfdaten.ContainsKey(drPruef("ExcelRow")) Then
                                                    errorsPrüfdaten.Add(drPruef("ExcelRow"), New List(Of String))
                                                End If

                                                errorsPrüfdaten(drPruef("ExcelRow")).Add($"Der Wert '{pruefart_str}' ist keine gültige Prüfart.")
                                        End Select

                                        Dim pruefgrund_str As String = drPruef("PRUEF_GRUND").ToString

                                        Dim pruefgrund_int As ModuleLayers.WI.GePruefGrund

                                        Select Case pruefgrund_str.ToLower.Replace("ü", "ue")
                                            Case "Eingangspruefung".ToLower
                                                pruefgrund_int = ModuleLayers.WI.GePruefGrund.Eingangspruefung
                                            Case "Instandsetzung".ToLower
                                                pruefgrund_int = ModuleLayers.WI.GePruefGrund.instandsetzung
                                            Case "Wiederkehrend".ToLower
                                                pruefgrund_int = ModuleLayers.WI.GePruefGrund.Wiederkehrend
                                            Case Else
                                                If Not errorsPrüfdaten.ContainsKey(drPruef("ExcelRow")) Then
                                                    errorsPrüfdaten.Add(drPruef("ExcelRow"), New List(Of String))
                                                End If

                                                errorsPrüfdaten(drPruef("ExcelRow")).Add($"Der Wert '{pruefgrund_str}' ist kein gültiger Prüfgrund.")
                                        End Select

                                        ' Each check column goes through GetBoolValue. Text it
                                        ' cannot read gives Nothing plus an error for this row.
                                        Dim check_Gehaeuse As Boolean? = GetBoolValue(drPruef("CHECK_GEHAEUSE").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Kabel As Boolean? = GetBoolValue(drPruef("CHECK_KABELLEITUNGEN").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Stecker As Boolean? = GetBoolValue(drPruef("CHECK_STECKER").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Drehknopf As Boolean? = GetBoolValue(drPruef("CHECK_DREHKNOPF").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Schalter As Boolean? = GetBoolValue(drPruef("CHECK_SCHALTER").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Sicherung As Boolean? = GetBoolValue(drPruef("CHECK_SICHERUNGSWERTE_OK").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Zubehoer As Boolean? = GetBoolValue(drPruef("CHECK_ZUBEHOERTEILE").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Bedienungsanleitung As Boolean? = GetBoolValue(drPruef("CHECK_BEDIENUNGSANLEITUNG").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Techunterlage As Boolean? = GetBoolValue(drPruef("CHECK_TECHUNTERLAGEN").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Funktion As Boolean? = GetBoolValue(drPruef("CHECK_FUNKTION").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Aufschrift As Boolean? = GetBoolValue(drPruef("CHECK_AUFSCHRIFT").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Control_Leuchten As Boolean? = GetBoolValue(drPruef("CHECK_KONTROLLLEUCHTEN").ToString, errorsPrüfdaten, drPruef("ExcelRow"))
                                        Dim check_Ordnung As Boolean? = GetBoolValue(drPruef("ZUSTAND_IN_ORDNUNG").ToString, errorsPrüfdaten, drPruef("ExcelRow"))

                                        ' A measurement counts as present when its text is not
                                        ' empty. The presence flags and the raw texts are passed
                                        ' together to InsertUpdateEPruef.
                                        Dim val_rpe As String = drPruef("VAL_RPE").ToString
                                        Dim val_rup As String = drPruef("VAL_RISO").ToString
                                        Dim val_ige As String = drPruef("VAL_IGE").ToString
                                        Dim val_iae As String = drPruef("VAL_IAE").ToString

                                        ' The inspection is inserted only when no check, on this
                                        ' or an earlier step, recorded an error for its sheet row.
                                        If Not errorsPrüfdaten.ContainsKey(drPruef("ExcelRow")) Then
                                            DBlayerGEPruef.InsertUpdateEPruef(m_ds, Nothing, itemGuid, String.Empty, drPruef("PRUEFER_TEXT"), prueDat_Date, drPruef("COMMENT"), pruefart_int, pruefgrund_int,
                                                                        check_Gehaeuse, check_Kabel, check_Stecker, check_Drehknopf, check_Schalter, check_Sicherung,
                                                                        check_Zubehoer, check_Bedienungsanleitung, check_Techunterlage,
                                                                        check_Funktion, check_Aufschrift, check_Ordnung, check_Control_Leuchten,
                                                                        False, String.Empty, drPruef("TEXT_MAENGEL").ToString, drPruef("TEXT_TAETIGKEIT").ToString,
                                                                        (val_rpe <> String.Empty), (val_rup <> String.Empty), (val_ige <> String.Empty), (val_iae <> String.Empty), val_rpe, val_rup, val_ige, val_iae)

                                            ' Maintenance is handled only for electrical devices
                                            ' whose interval type is Jährlich and whose interval
                                            ' is numeric. An interval of 1, 2 or 3 years selects a
                                            ' definition; any other number leaves
                                            ' maintianAssignUID at Guid.Empty for the comparison
                                            ' below.
                                            If tid = FixedGUIDs.MGD_Geraet_EL AndAlso drPruef("MT_IntervallType").ToString.ToLower = "Jährlich".ToLower AndAlso drPruef("MT_Intervall").ToString <> String.Empty AndAlso IsNumeric(drPruef("MT_Intervall")) Then
                                                Dim mTimeIntervall As Integer = drPruef("MT_Intervall")
                                                Dim maintianAssignUID As Guid = Guid.Empty

                                                'Hier nach der MT prüfen ...
                                                Select Case mTimeIntervall
                                                    Case 1
                                                        maintianAssignUID = FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_1_Jaehrig_EL
                                                    Case 2
                                                        maintianAssignUID = FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_2_Jaehrig_EL
                                                    Case 3
                                                        maintianAssignUID = FixedGUIDs.MGD_MTDefAssignUID_WartungMPBV_3_Jaehrig_EL
                                                End Select

                                                Dim dtMTs As DataTable = DBLayerWI.SelectMaintainList(m_ds, tid, itemGuid, False, False, False, False, False)
                                                Dim drMT As DataRow
                                                Dim pruefDate As Date
                                                Dim pDate As Date? = Nothing

                                                ' For each maintenance entry of the device with the
                                                ' chosen definition, the inspection date is parsed
                                                ' again with Date.TryParse. Only a successful parse
                                                ' leads to CalculateNextDate, which works out the
                                                ' next date from the entry's interval and interval
                                                ' type.
                                                For Each drMT In dtMTs.Rows
                                                    If CType(drMT("ASSIGN_UID"), Guid) = maintianAssignUID Then
                                                        If pruefDatenForDevice.Length > 0 AndAlso Date.TryParse(drPruef("PRUEF_DAT"), pruefDate) Then
                                                            pDate = pruefDate
                                                        End If

                                                        If pDate.HasValue = True Then
                                                            Dim nextdate As Date? = DBLayerWI.CalculateNextDate(m_ds, CSng(drMT("INTERVALL")), drMT("ITYPE_ID"), pDate, "", "")
                                                            ' An open instance is closed with the
                                                            ' inspection date and the next date. Otherwise a new
                                                            ' instance is inserted with a lead date 14 days
                                                            ' before the inspection date.
                                                            If Not IsDBNull(drMT("INS_STATE")) AndAlso drMT("INS_STATE") = ModuleLayers.WI.MTStates.Opened Then
                                                                DBLayerWI.CloseMaintainInstance(m_ds, CInt(drMT("INS_ID")), True, True, pDate, nextdate, ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID, False)
                                                            Else
                                                                DBLayerWI.InsertMaintainInstance(m_ds, drMT("ASSIGN_UID"), itemGuid, pDate, nextdate, pDate.Value.AddDays(-14), "", "", "", 0, "MAN", 0, ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                                            End If
                                                        End If

                                                    End If
                                                Next
                                            End If

                                        End If

                                    Next
                                End If

                            End If
                        End If
                    Else
                        If Not errorsStammdaten.ContainsKey(drStamm("ExcelRow")) Then
                            errorsStammdaten.Add(drStamm("ExcelRow"), New List(Of String))
                            errorsStammdaten(drStamm("ExcelRow")).Add($"Keine Geräte ID angegeben")
                            Continue For
                        End If

                    End If
                Next

                ' Any error on either sheet discards every change made in this import.
                If errorsStammdaten.Count > 0 Or errorsPrüfdaten.Count > 0 Then
                    m_ds.RollbackTransaction()

                    ' Messages are flattened into sheet, row and text so the user can find each
                    ' cell. Zeile is the sheet row stored in ExcelRow, and Stammdaten messages are
                    ' listed before Prüfungen messages.
                    Dim tabErrors As New DataTable()
                    tabErrors.Columns.Add("Blatt")
                    tabErrors.Columns.Add("Zeile")
                    tabErrors.Columns.Add("Fehler")

                    For Each row As Integer In errorsStammdaten.Keys
                        For Each e As String In errorsStammdaten(row)
                            tabErrors.Rows.Add("Stammdaten", row, e)
                        Next
                    Next

                    For Each row As Integer In errorsPrüfdaten.Keys
                        For Each e As String In errorsPrüfdaten(row)
                            tabErrors.Rows.Add("Prüfungen", row, e)
                        Next
                    Next

                    ' A plain read-only data grid in a window built in code and shown modally,
                    ' centred on its owner.
                    Dim wnd As New Window With {.Title = "Import Fehler...", .Width = 800, .Height = 600, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
                    Dim grid As New System.Windows.Controls.Grid
                    Dim dgErrors As New System.Windows.Controls.DataGrid
                    dgErrors.CanUserAddRows = False
                    dgErrors.CanUserDeleteRows = False
                    dgErrors.CanUserReorderColumns = False
                    dgErrors.ItemsSource = tabErrors.DefaultView
                    grid.Children.Add(dgErrors)
                    wnd.Content = grid
                    wnd.ShowDialog()
                Else
                    ' Commits only when both error dictionaries are empty.
                    m_ds.CommitTransaction()
                    LogHandler.ShowInfo(GetType(MGDMainViewModel), "Import erfolgreich abgeschlossen")
                End If
            End If

        Catch ex As Exception
            ' Rolls back only if the transaction was opened, then shows the exception.
            If Not tx Is Nothing Then
                m_ds.RollbackTransaction()
            End If
            LogHandler.ShowError(GetType(MGDMainViewModel), "Fehler beim Importieren.", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Excel import requires the dedicated import permission.
    ''' </summary>
    Private Function OnCanExcelImport(ByVal param As Object) As Boolean
        Return m_AppSpace.SecurityProvider.IsCommandAviable(Commands.MGD_Import)
    End Function


    ''' <summary>
    ''' Column order defines the sheet layout in both directions: the export writes columns in this
    ''' order starting at column A, and the import maps sheet column n to table column n-1. All
    ''' columns are String columns. The import layout has 41 columns; the export renames the first
    ''' one and appends two, giving 43.
    ''' </summary>
    Private Function GetStammdatenTable(forImport As Boolean) As DataTable
        Dim tab = New DataTable

        tab.Columns.Add(If(forImport, "externe_id", "externe_id_combined"))

        tab.Columns.Add("NAME")
        tab.Columns.Add("EL_HERSTELLER")
        tab.Columns.Add("EL_LIEFERANT")
        tab.Columns.Add("EL_TYPE")

        tab.Columns.Add("EL_FABNR")
        tab.Columns.Add("EL_INVNR")
        tab.Columns.Add("EL_BAUJAHR")

        tab.Columns.Add("raumnutztext")

        tab.Columns.Add("abteilung")

        tab.Columns.Add("Liegenschaft")
        tab.Columns.Add("Objekt")
        tab.Columns.Add("Geschoss")
        tab.Columns.Add("RaumText")

        tab.Columns.Add("Anschaffungsdatum")
        tab.Columns.Add("Ausmusterungsdatum")
        tab.Columns.Add("Ausmusterungsgrund")

        tab.Columns.Add("COMMENT")

        tab.Columns.Add("MGD_TYPE")
        tab.Columns.Add("HID")

        tab.Columns.Add("EL_SPG")
        tab.Columns.Add("EL_STROM")
        tab.Columns.Add("EL_FREQUENZ")
        tab.Columns.Add("EL_LEISTUNG_W")
        tab.Columns.Add("EL_LEISTUNG_VA")

        tab.Columns.Add("KZ_CE")
        tab.Columns.Add("KZ_CE_NUMMER")
        tab.Columns.Add("KZ_TUV")
        tab.Columns.Add("KZ_VDE")
        tab.Columns.Add("KZ_GS")
        tab.Columns.Add("KZ_KON_RL93_42_EWG")
        tab.Columns.Add("KZ_SONST_TEXT")

        tab.Columns.Add("EL_ENERGIEEFFIZIENZKLASSE")

        tab.Columns.Add("SK_WERT")
        tab.Columns.Add("SK_SCHUTZART")
        tab.Columns.Add("SK_ANWENDUNGSTEIL")

        tab.Columns.Add("EX_SCHUTZ")
        tab.Columns.Add("EX_GRUPPE")
        tab.Columns.Add("EX_KATEGORIE")
        tab.Columns.Add("EX_ZUENDSCHUTZ")
        tab.Columns.Add("EX_TEMPKLASSE")

        ' The export-only columns come last, so the import layout lines up with the export sheet
        ' column for column up to this point.
        If Not forImport Then
            tab.Columns.Add("LetztePruefung")
            tab.Columns.Add("NaechstePruefung")
        End If

        tab.AcceptChanges()
        Return tab
    End Function

    ''' <summary>
    ''' The same positional layout rule applies to the Prüfungen sheet, with 29 columns for import
    ''' and 31 for export once externe_id and TUV_ID are appended. The names must match what
    ''' OnExcelImport reads, such as PRUEF_DAT, CHECK_GEHAEUSE and MT_Intervall.
    ''' </summary>
    Private Function GetPruefdatenTable(forImport As Boolean) As DataTable
        Dim tab = New DataTable

        tab.Columns.Add(If(forImport, "externe_id", "externe_id_combined"))
        tab.Columns.Add("NAME")
        tab.Columns.Add("HID")
        tab.Columns.Add("PRUEFER_TEXT")
        tab.Columns.Add("PRUEF_DAT")
        tab.Columns.Add("COMMENT")

        tab.Columns.Add("PRUEF_GRUND")
        tab.Columns.Add("PRUEF_ART")

        tab.Columns.Add("CHECK_GEHAEUSE")
        tab.Columns.Add("CHECK_KABELLEITUNGEN")
        tab.Columns.Add("CHECK_STECKER")
        tab.Columns.Add("CHECK_KONTROLLLEUCHTEN")
        tab.Columns.Add("CHECK_DREHKNOPF")
        tab.Columns.Add("CHECK_SCHALTER")
        tab.Columns.Add("CHECK_SICHERUNGSWERTE_OK")
        tab.Columns.Add("CHECK_ZUBEHOERTEILE")
        tab.Columns.Add("CHECK_BEDIENUNGSANLEITUNG")
        tab.Columns.Add("CHECK_TECHUNTERLAGEN")
        tab.Columns.Add("CHECK_FUNKTION")
        tab.Columns.Add("CHECK_AUFSCHRIFT")
        tab.Columns.Add("ZUSTAND_IN_ORDNUNG")

        tab.Columns.Add("VAL_RPE")
        tab.Columns.Add("VAL_RISO")
        tab.Columns.Add("VAL_IGE")
        tab.Columns.Add("VAL_IAE")

        tab.Columns.Add("TEXT_MAENGEL")
        tab.Columns.Add("TEXT_TAETIGKEIT")

        tab.Columns.Add("MT_IntervallType")
        tab.Columns.Add("MT_Intervall")

        If Not forImport Then
            tab.Columns.Add("externe_id")
            tab.Columns.Add("TUV_ID")
        End If

        tab.AcceptChanges()
        Return tab
    End Function

    ''' <summary>
    ''' Builds a new table whose column names come from the texts in headerRow. It then copies every
    ''' row from firstDataRow to the sheet's last used row, putting sheet column n in table column
    ''' n-1 as displayed text. A repeated header text makes Columns.Add throw.
    ''' </summary>
    Private Function ExcelSheetToTable(ByVal excelPackage As ExcelPackage, ByVal sheetName As String, ByVal headerRow As Integer, ByVal firstDataRow As Integer) As DataTable
        Dim tab = New DataTable

        Dim sheet = excelPackage.Workbook.Worksheets(sheetName)

        For Each hr As ExcelRangeBase In sheet.Cells(headerRow, 1, headerRow, sheet.Dimension.End.Column)
            tab.Columns.Add(hr.Text)
        Next

        For row As Integer = firstDataRow To sheet.Dimension.End.Row
            Dim rg = sheet.Cells(row, 1, row, sheet.Dimension.End.Column)
            Dim dr As DataRow = tab.NewRow

            For Each c As ExcelRangeBase In rg
                dr(c.Start.Column - 1) = c.Text
            Next

            tab.Rows.Add(dr)
        Next

        Return tab
    End Function

    ''' <summary>
    ''' Fills a prepared table by position. ExcelRow is appended last and receives the sheet row
    ''' number, which every error message uses.
    ''' </summary>
    Private Sub ExcelSheetToTable(ByVal excelPackage As ExcelPackage, ByVal sheetName As String, ByVal table As DataTable, ByVal firstDataRow As Integer)
        If Not table.Columns.Contains("ExcelRow") Then
            table.Columns.Add("ExcelRow")
        End If

        Dim sheet = excelPackage.Workbook.Worksheets(sheetName)

        For row As Integer = firstDataRow To sheet.Dimension.End.Row
            Dim rg = sheet.Cells(row, 1, row, sheet.Dimension.End.Column)
            Dim dr As DataRow = table.NewRow

            For Each c As ExcelRangeBase In rg
                ' The Count test keeps cells within the prepared columns. With 41 data columns
                ' plus ExcelRow, Count is 42, so sheet columns 1 to 41 are copied, and columns 42
                ' and beyond are ignored instead of overwriting ExcelRow.
                If table.Columns.Count > c.Start.Column Then
                    dr(c.Start.Column - 1) = c.Text
                End If
            Next

            dr("ExcelRow") = row

            table.Rows.Add(dr)
        Next

        table.AcceptChanges()
    End Sub


#End Region

#Region "TUV Import"


    ''' <summary>
    ''' Column names are FKenn_ plus the field number used in the TÜV file, so ExportLine fills them
    ''' directly; the captions only label them. Fields that the file contains but this table lacks
    ''' are dropped by FillRowValue.
    ''' </summary>
    Private Function CreateStammdatenTab() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("FKenn_11").Caption = "MP-Bez."
        dt.Columns.Add("FKenn_23").Caption = "Type/Modell"
        dt.Columns.Add("FKenn_53").Caption = "Serien-Nr."
        dt.Columns.Add("FKenn_5").Caption = "MP-ID"
        dt.Columns.Add("FKenn_20").Caption = "Gehört zu"
        dt.Columns.Add("FKenn_106").Caption = "Raum-ID"
        dt.Columns.Add("FKenn_33").Caption = "Abteilung"
        dt.Columns.Add("FKenn_18").Caption = "Hersteller"
        dt.Columns.Add("FKenn_13").Caption = "Status"
        dt.Columns.Add("FKenn_1639").Caption = "undefiniert"
        dt.Columns.Add("FKenn_54").Caption = "Kostenstelle"
        dt.Columns.Add("FKenn_700").Caption = "Inventar-Nr."
        dt.Columns.Add("FKenn_58").Caption = "Spannung"
        dt.Columns.Add("FKenn_701").Caption = "Strom"
        dt.Columns.Add("FKenn_702").Caption = "Leistung"
        dt.Columns.Add("FKenn_705").Caption = "Schutzklasse"
        dt.Columns.Add("FKenn_707").Caption = "Anwendungstyp"
        dt.Columns.Add("FKenn_708").Caption = "CE-Kennzeichnung"
        dt.Columns.Add("FKenn_711").Caption = "Anschlussleitung fest"
        dt.Columns.Add("FKenn_712").Caption = "Anlage Ortsfest"
        dt.Columns.Add("FKenn_CD").Caption = "kein Katalogeintrag"
        dt.Columns.Add("FKenn_KP").Caption = "keine Pflichtfeldkontrolle"

        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' FKenn_68 (Ende am) and FKenn_72 (Intervall) drive the maintenance step in OnImport, and
    ''' FKenn_ID links a date to its device and header.
    ''' </summary>
    Private Function CreateTerminTab() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("FKenn_11").Caption = "Terminart"
        dt.Columns.Add("FKenn_71").Caption = "Beginn am"
        dt.Columns.Add("FKenn_68").Caption = "Ende am"
        dt.Columns.Add("FKenn_72").Caption = "Intervall"
        dt.Columns.Add("FKenn_73").Caption = "Intervallart"
        dt.Columns.Add("FKenn_74").Caption = "Fortschreibung"
        dt.Columns.Add("FKenn_75").Caption = "E/F-Leistung"
        dt.Columns.Add("FKenn_76").Caption = "Ausführ. Stelle"
        dt.Columns.Add("FKenn_ID").Caption = "ID"

        dt.AcceptChanges()
        Return dt
    End Function


    ''' <summary>
    ''' Declared Friend Shared so it can be called without an instance. GUID is typed Guid and is
    ''' generated for each header during parsing; positions refer to it.
    ''' </summary>
    Friend Shared Function CreatePruefKopfTab() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("GUID", GetType(Guid))
        dt.Columns.Add("FKenn_11").Caption = "Tätigkeit"
        dt.Columns.Add("FKenn_138").Caption = "Beginn am"
        dt.Columns.Add("FKenn_139").Caption = "Ende am"
        dt.Columns.Add("FKenn_141").Caption = "E/F-Leistung"
        dt.Columns.Add("FKenn_142").Caption = "Ausführ. Stelle"
        dt.Columns.Add("FKenn_3021").Caption = "Ausführ. ex"
        dt.Columns.Add("FKenn_209").Caption = "Mängel"
        dt.Columns.Add("FKenn_147").Caption = "Mängelklasse"
        dt.Columns.Add("FKenn_13").Caption = "Tätigkeitsstatus"
        dt.Columns.Add("FKenn_CD").Caption = "kein Katalogeintrag"
        dt.Columns.Add("FKenn_KP").Caption = "keine Pflichtfeldkontrolle"
        dt.Columns.Add("FKenn_ID").Caption = "ID"

        dt.AcceptChanges()
        Return dt
    End Function


    ''' <summary>
    ''' GUID_KOPF and KOPF_DAT are not read from the file. OnImport sets them from the header so
    ''' that positions can be selected per header.
    ''' </summary>
    Private Function CreatePruefPosTab() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("GUID", GetType(Guid))
        dt.Columns.Add("GUID_KOPF", GetType(Guid))
        dt.Columns.Add("FKenn_11").Caption = "Arbeitsschrittbez."
        dt.Columns.Add("FKenn_417").Caption = "Type"
        dt.Columns.Add("FKenn_429").Caption = "Gruppe"
        dt.Columns.Add("FKenn_424").Caption = "Einheit"
        dt.Columns.Add("FKenn_414").Caption = "Sollwert"
        dt.Columns.Add("FKenn_412").Caption = "Max. Grenzwert"
        dt.Columns.Add("FKenn_413").Caption = "Min. Grenzwert"
        dt.Columns.Add("FKenn_434").Caption = "Erfolgreich"
        dt.Columns.Add("FKenn_435").Caption = "Messwert"
        dt.Columns.Add("FKenn_CD").Caption = "kein Katalogeintrag"
        dt.Columns.Add("FKenn_KP").Caption = "keine Pflichtfeldkontrolle"
        dt.Columns.Add("FKenn_ID").Caption = "ID"
        dt.Columns.Add("KOPF_DAT").Caption = "Datum der Prüfung"

        dt.AcceptChanges()
        Return dt
    End Function


    ''' <summary>
    ''' Maps a record type and field number to a caption: type 6 for inspection headers and 1261 for
    ''' positions. Unknown types or fields give an empty string. For example, 6 with 7 gives "Beginn
    ''' am", while 1261 with 7 gives an empty string.
    ''' </summary>
    Private Function FieldNameFromNumbers(ByVal defNr As String, ByVal fieldNr As String) As String
        Dim result As String

        Select Case defNr
            Case "6"
                Select Case fieldNr
                    Case "1"
                        result = "Tätigkeit"
                    Case "7"
                        result = "Beginn am"
                    Case "9"
                        result = "Ende am"
                    Case "11"
                        result = "E/F-Leistung"
                    Case "12"
                        result = "Ausführ. Stelle"
                    Case "13"
                        result = "Ausführ. ext"
                    Case "16"
                        result = "Mängel"
                    Case "19"
                        result = "Mangelklasse"
                    Case "20"
                        result = "Tätigkeitstatus"
                    Case "CD"
                        result = "kein Katalogeintrag"
                    Case "ID"
                        result = "ID"
                    Case "KP"
                        result = "keine Pflichtfeldkontrolle"
                    Case "TU"
                        result = "Termin fortschreiben"
                    Case Else
                        result = String.Empty
                End Select
            Case "1261"

                Select Case fieldNr
                    Case "11"
                        result = "Arbeitsschrittbez."
                    Case "417"
                        result = "Typ"
                    Case "429"
                        result = "Gruppe"
                    Case "424"
                        result = "Einheit"
                    Case "414"
                        result = "Sollwert"
                    Case "412"
                        result = "Max. Genzwert"
                    Case "413"
                        result = "Min. Grenzwert"
                    Case "434"
                        result = "Erfolgreich"
                    Case "435"
                        result = "Messwert"
                    Case "CD"
                        result = "kein Katalogeintrag"
                    Case "KP"
                        result = "keine Pflichtfeldkontrolle"
                    Case Else
                        result = String.Empty
                End Select

            Case Else
                result = String.Empty
        End Select

        Return result
    End Function

#End Region


End Class

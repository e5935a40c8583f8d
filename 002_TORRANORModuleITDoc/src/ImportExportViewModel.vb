' Imports and exports IT component or inventory records as CSV, and prints labels for the records
' of one import run. A view binds to its properties and to three registered commands. Importing
' reads a CSV into a DataTable and adds helper columns. It then checks each row against lookups,
' locations, companies, serial numbers and required type fields, collecting failures keyed by row
' number. Any recorded failure shows a report instead of writing; otherwise all rows are imported
' in one transaction and logged under a new log header. Art selects which kind of record each step
' handles; selecting a log header loads that run's log rows and enables label printing.
Imports Microsoft.Practices.Unity
Imports ISH.XMLStructure
Imports System.IO
Imports System.Drawing
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports System.ComponentModel
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc
Imports Microsoft.Win32
Imports System.Globalization
Imports ISH.BLL
Imports Spire.DataExport.TXT
Imports Spire.DataExport.Common

''' <summary>
''' View model for the import/export view. It inherits command registration, m_ds, m_AppSpace and
''' m_Container from ViewModelBase, which receives them through the constructor.
''' </summary>
Public Class ImportExportViewModel
    Inherits ViewModelBase


    ''' <summary>
    ''' Import kind chosen by the view. The history query, the log join, the validation branches and
    ''' the export all switch on it between IT components and inventory records.
    ''' </summary>
    Private m_Art As DBLayerITDoc.ImportType
    ''' <summary>
    ''' When True, a row without HID whose number already exists in the database is reported as an
    ''' error instead of just becoming an UPDATE. It is set from the ITDOC_UNIQUE_NUMBER setting in
    ''' the constructor and stays bindable afterwards.
    ''' </summary>
    Private m_UniqueInventarNr As Boolean
    ''' <summary>
    ''' Passed to the export selection so that deleted records can be included in the CSV.
    ''' </summary>
    Private m_ExportDeleted As Boolean = False
    ''' <summary>
    ''' When True, a company named in the CSV but absent from the database is created during
    ''' validation instead of being reported as missing.
    ''' </summary>
    Private m_CreateNewFirmen = False

    Public Sub New(ByVal container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal ds As ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)


        ' Each command pairs an execute handler with a CanExecute check. CanExecute is
        ' re-evaluated after every executed command and whenever the selected log header changes.
        RegisterCommand(Of Object)("CommandLabelPrint", AddressOf OnLabelPrint, AddressOf OnCanLabelPrint)
        RegisterCommand(Of Object)("CommandImportCSV", AddressOf OnImportCSV, AddressOf OnCanImportCSV)
        RegisterCommand(Of Object)("CommandExportCSV", AddressOf OnExportCSV, AddressOf OnCanExportCSV)

        ' Loads the header list for the initial import kind, which is the default value of m_Art
        ' until the view assigns Art.
        QueryHistory()
        Dim res As String = TORRANOR.Framework.Core.DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_UNIQUE_NUMBER", m_AppSpace.Id)
        ' The setting is compared in lower case, so "True" and "TRUE" also count. A missing
        ' setting gives Nothing through ?., which does not equal "true", so the flag stays False.
        If (res?.ToLower() = "true") Then
            UniqueInventarNr = True
        End If
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        ' Refreshes CanExecute of all commands after any command has run, so buttons follow state
        ' that the command changed.
        RaiseCanExecuteChanged()
    End Sub

    Public Property Art As DBLayerITDoc.ImportType
        Get
            Return m_Art
        End Get
        Set(value As DBLayerITDoc.ImportType)
            m_Art = value
            ' Changing the kind immediately reloads the history headers filtered by the new kind.
            QueryHistory()
        End Set
    End Property

    Public Property UniqueInventarNr As Boolean
        Get
            Return m_UniqueInventarNr
        End Get
        Set(value As Boolean)
            m_UniqueInventarNr = value
            ' Raises PropertyChanged so a bound check box follows both the constructor's setting
            ' and later changes.
            OnPropertyChanged("UniqueInventarNr")
        End Set
    End Property

    Public Property ExportDeleted As Boolean
        Get
            Return m_ExportDeleted
        End Get
        Set(value As Boolean)
            m_ExportDeleted = value
            OnPropertyChanged("ExportDeleted")
        End Set
    End Property

    Public Property CreateNewFirmen As Boolean
        Get
            Return m_CreateNewFirmen
        End Get
        Set(value As Boolean)
            m_CreateNewFirmen = value
            OnPropertyChanged("CreateNewFirmen")
        End Set
    End Property

#Region "LOG"


    Private m_ImportLogHeaders As DataView

    ''' <summary>
    ''' Headers of earlier import runs for the current Art. QueryHistory replaces it as a whole
    ''' after construction, after an Art change and at the end of every import attempt.
    ''' </summary>
    Public Property ImportLogHeaders As DataView
        Get
            Return m_ImportLogHeaders
        End Get
        Set(value As DataView)
            m_ImportLogHeaders = value
            OnPropertyChanged("ImportLogHeaders")
        End Set
    End Property

    Private m_Protokoll As DataView
    Public Property Protokoll As DataView
        Get
            Return m_Protokoll
        End Get
        Set(value As DataView)
            m_Protokoll = value
            OnPropertyChanged("Protokoll")
        End Set
    End Property

    Private m_SelectedLogHeader As DataRowView
    ''' <summary>
    ''' Setting the selection refreshes command availability, since label printing needs a header,
    ''' and reloads Protokoll with that run's log rows. Setting it to Nothing clears Protokoll.
    ''' </summary>
    Public Property SelectedLogHeader As DataRowView
        Get
            Return m_SelectedLogHeader
        End Get
        Set(value As DataRowView)
            m_SelectedLogHeader = value
            OnPropertyChanged("SelectedLogHeader")
            RaiseCanExecuteChanged()
            QueryProtokoll()
        End Set
    End Property

    Private Sub QueryHistory()

        ' The header selection is filtered by Art; its default view becomes the grid source for
        ' ImportLogHeaders.
        ImportLogHeaders = DBLayerITDoc.SelectImportLogHeaders(m_ds, Art).DefaultView

    End Sub


    Private Sub QueryProtokoll()

        ' Builds the log query for the selected header. Log rows are joined to the component or
        ' inventory table by PIDX_UID, then to PIDX and TYPES, so each row also carries its type
        ' name as TYPE_NAME.
        If Not m_SelectedLogHeader Is Nothing Then

            Dim sql As String = "SELECT log.*,p.*,ot.*,t.NAME as TYPE_NAME FROM @schema.OT_IT_IMPORTLOG log" & vbCrLf

            ' Inventory runs join OT_INVENTAR; any other kind joins OT_IT_KOMPONENTE.
            If Art = DBLayerITDoc.ImportType.Inventar Then
                sql = sql & "INNER JOIN @schema.OT_INVENTAR ot on log.PIDX_UID = ot.UID" & vbCrLf
            Else
                sql = sql & "INNER JOIN @schema.OT_IT_KOMPONENTE ot on log.PIDX_UID = ot.UID" & vbCrLf
            End If

            sql = sql & "INNER JOIN @schema.PIDX p on ot.uid = p.uid" & vbCrLf
            sql = sql & "INNER JOIN @schema.[TYPES] t on p.TYPE_UID = t.TYPE_UID" & vbCrLf


            ' The header UID is embedded as a quoted literal with single quotes doubled, so a
            ' quote inside the value cannot close the literal.
            sql = sql & "WHERE log.HEADER_UID = '" & m_SelectedLogHeader("UID").ToString.Replace("'", "''") & "'"

            ' The text with its @schema placeholders goes through Data.PrepareSql before RunQuery,
            ' the same way the label print query does.
            Protokoll = m_ds.RunQuery(Data.PrepareSql(sql)).DefaultView
        Else
            Protokoll = Nothing
        End If

    End Sub


#End Region

    ''' <summary>
    ''' Normalises a date cell in place. A non-empty value that matches one of four exact
    ''' invariant-culture patterns is rewritten as text in the form yyyy-MM-dd HH:mm:ss; anything
    ''' else records an error. An absent column or empty cell is left alone and returns False, as
    ''' does a failed parse. Example: a value in dd.MM.yyyy form without a time fails the first
    ''' three patterns, matches the fourth, and is stored with the time 00:00:00.
    ''' </summary>
    Private Function ImportCheckDate(ByVal dr As DataRow, ByVal colName As String, ByVal errorIndex As Integer, ByVal errorFailedRows As Dictionary(Of Integer, DataRow)) As Boolean


        Dim res As Boolean = False

        If dr.Table.Columns.Contains(colName) AndAlso dr(colName).ToString <> String.Empty Then

            Dim strVal As String = dr(colName).ToString
            Dim datVal As Date = Date.MinValue

            Dim format1 As String = "yyyy.MM.dd HH:mm"
            Dim format2 As String = "yyyy.MM.dd"
            Dim format4 As String = "dd.MM.yyyy HH:mm"
            Dim format5 As String = "dd.MM.yyyy"

            ' TryParseExact requires the whole string to match a pattern, so surrounding spaces or
            ' a seconds part make all four attempts fail and produce the error.
            If Date.TryParseExact(strVal, format1, CultureInfo.InvariantCulture, DateTimeStyles.None, datVal) Then
                dr(colName) = datVal.ToString("yyyy-MM-dd HH:mm:ss")
                res = True
            ElseIf Date.TryParseExact(strVal, format2, CultureInfo.InvariantCulture, DateTimeStyles.None, datVal) Then
                dr(colName) = datVal.ToString("yyyy-MM-dd HH:mm:ss")
                res = True
            ElseIf Date.TryParseExact(strVal, format4, CultureInfo.InvariantCulture, DateTimeStyles.None, datVal) Then
                dr(colName) = datVal.ToString("yyyy-MM-dd HH:mm:ss")
                res = True
            ElseIf Date.TryParseExact(strVal, format5, CultureInfo.InvariantCulture, DateTimeStyles.None, datVal) Then
                dr(colName) = datVal.ToString("yyyy-MM-dd HH:mm:ss")
                res = True
            Else
                AddError(dr, String.Format("Das Datum ""{0}"" muss das Format yyyy.MM.dd oder dd.MM.yyyy haben.", strVal), errorIndex, errorFailedRows)
            End If


        End If

        Return res
    End Function

    ''' <summary>
    ''' Reads text from valueColName and writes the parsed number into the separate typed column
    ''' colName, which exists only when OnImportCSV created it. Double.TryParse uses the current
    ''' culture, so under a German culture "12,50" gives 12.5. An unparsable value records an error.
    ''' A missing target column or an empty source does nothing and returns False.
    ''' </summary>
    Private Function ImportCheckDouble(ByVal dr As DataRow, ByVal valueColName As String, ByVal colName As String, ByVal errorIndex As Integer, ByVal errorFailedRows As Dictionary(Of Integer, DataRow)) As Boolean

        Dim res As Boolean = False
        ' The source column may be absent; that case becomes an empty string and skips the check.
        Dim strVal As String = If(dr.Table.Columns.Contains(valueColName), dr(valueColName).ToString, String.Empty)

        If dr.Table.Columns.Contains(colName) AndAlso strVal <> String.Empty Then

            Dim doubleVal As Double = 0

            If Double.TryParse(strVal, doubleVal) Then
                dr(colName) = doubleVal
                res = True
            Else
                AddError(dr, String.Format("Die Zahl ""{0}"" hat nicht das richtige Format (0,00).", strVal), errorIndex, errorFailedRows)
            End If

        End If

        Return res
    End Function

    ''' <summary>
    ''' Checks that a non-empty cell, after optional formatting and padding, is one of lookupValues.
    ''' The formatted or padded text is used only for the comparison and is not written back to the
    ''' row. Nothing and an empty string compare equal in Visual Basic, so omitted optional strings
    ''' skip their step. Example: Kostenstelle "4711" with padLeft 12 and "0" becomes "000000004711"
    ''' before the lookup. CChar uses only the first character of a longer pad string.
    ''' </summary>
    Private Function ImportCheckLookup(ByVal dr As DataRow, ByVal colName As String, ByVal lookupValues As List(Of String), ByVal errorStartText As String, ByVal errorIndex As Integer, ByVal errorFailedRows As Dictionary(Of Integer, DataRow), Optional ByVal formatValue As String = Nothing, Optional ByVal padLeft As Integer = 0, Optional ByVal padLeftStr As String = Nothing, Optional ByVal padRight As Integer = 0, Optional ByVal padRightStr As String = Nothing) As Boolean

        Dim res As Boolean = False

        If dr.Table.Columns.Contains(colName) AndAlso dr(colName).ToString <> String.Empty Then

            Dim strVal As String = dr(colName).ToString

            If formatValue <> String.Empty Then
                strVal = Format(strVal, formatValue)
            End If

            If padLeft > 0 Then
                If padLeftStr <> String.Empty Then
                    strVal = strVal.PadLeft(padLeft, CChar(padLeftStr))
                Else
                    strVal = strVal.PadLeft(padLeft)
                End If
            End If
            If padRight > 0 Then
                If padRightStr <> String.Empty Then
                    strVal = strVal.PadRight(padRight, CChar(padRightStr))
                Else
                    strVal = strVal.PadRight(padRight)
                End If
            End If

            ' List.Contains compares strings ordinally and case-sensitively, so a value that
            ' differs from a lookup entry only in case is reported as missing.
            If lookupValues.Contains(strVal) Then
                res = True
            Else
                AddError(dr, String.Format("{0} ""{1}"" ist in der Datenbank nicht vorhanden.", errorStartText, strVal), errorIndex, errorFailedRows)
            End If

        End If

        Return res
    End Function

    ''' <summary>
    ''' Resolves a company, and optionally its contact person, given by trade, company and contact
    ''' text columns, into integer ID columns. Results are cached in firmaDic under a key joined
    ''' from the non-empty parts; for example, trade "T1", company "F1" and no contact give
    ''' "T1|F1|". Repeated rows, and both the supplier and manufacturer calls, therefore share one
    ''' database lookup per combination.
    ''' </summary>
    Private Function ImportCheckFirma(ByVal dr As DataRow, ByVal gewerkValColName As String, ByVal firmaValColName As String, ByVal ansprechpersonValColName As String,
                                       ByVal firmaDic As Dictionary(Of String, Integer()), ByVal firmaColName As String, ByVal AnsprechColName As String, ByVal errorIndex As Integer, ByVal errorFailedRows As Dictionary(Of Integer, DataRow)) As Boolean


        Dim res As Boolean = False


        ' Each text column may be missing from the CSV; a missing column counts as an empty value.
        Dim firmaStr As String = If(dr.Table.Columns.Contains(firmaValColName), dr(firmaValColName).ToString, String.Empty)
        Dim gewerkStr As String = If(dr.Table.Columns.Contains(gewerkValColName), dr(gewerkValColName).ToString, String.Empty)
        Dim ansprechpersonStr As String = If(dr.Table.Columns.Contains(ansprechpersonValColName), dr(ansprechpersonValColName).ToString, String.Empty)

        Dim firmaName As String = If(Not dr.Table.Columns.Contains(firmaColName), String.Empty, dr(firmaColName).ToString)


        ' A company name is needed before any lookup. A trade or contact given without a company
        ' is an error, and a row with all three empty passes unchanged.
        If firmaStr <> String.Empty Then

            Dim dicKey As String = If(gewerkStr <> String.Empty, gewerkStr & "|", "") & If(firmaStr <> String.Empty, firmaStr & "|", "") & If(ansprechpersonStr <> String.Empty, ansprechpersonStr, "")

            If dicKey <> String.Empty Then


                ' Only uncached keys go to the database. Ambiguous or missing results are not
                ' cached, so later rows with the same key query again and each gets its own error.
                If Not firmaDic.ContainsKey(dicKey) Then
                    Dim tbl = FMFirmen.GetFirma(m_ds, firmaStr, gewerkStr, ansprechpersonStr)


                    ' When no table comes back, tbl?.Rows.Count gives Nothing and the comparison
                    ' counts as False, so control falls to the create-or-error branches. A first
                    ' row with a null FirmaID is treated like no match, and a null AnsprechID is
                    ' cached as 0, meaning no contact.
                    If tbl?.Rows.Count > 0 AndAlso Not IsDBNull(tbl.Rows(0)("FirmaID")) Then
                        If tbl.Rows.Count = 1 Then
                            Dim firmaId As Integer = CInt(tbl.Rows(0)("FirmaID"))
                            Dim ansprechId As Integer = CInt(If(IsDBNull(tbl.Rows(0)("AnsprechID")), 0, tbl.Rows(0)("AnsprechID")))

                            firmaDic.Add(dicKey, {firmaId, ansprechId})
                        Else
                            AddError(dr, String.Format("Die Firma ""{0}"" oder die Ansprechperson ""{1}"" ist ist nicht eindeutig.", firmaStr, ansprechpersonStr), errorIndex, errorFailedRows)
                        End If
                    ElseIf CreateNewFirmen Then
                        ' The new company is cached with contact 0. If the row has no ID column,
                        ' nothing is created and no error is recorded.
                        If dr.Table.Columns.Contains(firmaColName) Then
                            ' NewFirma runs during validation, before the import's transaction, so a
                            ' company created here remains even when the report later stops the
                            ' import.
                            dr(firmaColName) = FMFirmen.NewFirma(m_ds, firmaStr, gewerkStr)
                            firmaDic.Add(dicKey, {CInt(dr(firmaColName)), 0})
                        End If
                    Else
                        AddError(dr, String.Format("Die Firma ""{0}"" mit dem Gewerk ""{1}"" und der Ansprechperson ""{2}"" ist in der Datenbank nicht vorhanden.", firmaStr, gewerkStr, ansprechpersonStr), errorIndex, errorFailedRows)
                    End If

                End If

                ' Writes the cached IDs into the row's ID columns. A contact of 0 is stored as
                ' DBNull rather than 0.
                If firmaDic.ContainsKey(dicKey) Then
                    If dr.Table.Columns.Contains(firmaColName) Then
                        dr(firmaColName) = firmaDic(dicKey)(0)
                    End If
                    If dr.Table.Columns.Contains(AnsprechColName) Then
                        dr(AnsprechColName) = If(firmaDic(dicKey)(1) = 0, DBNull.Value, firmaDic(dicKey)(1))
                    End If
                End If
            End If
        ElseIf gewerkStr <> String.Empty OrElse ansprechpersonStr <> String.Empty Then
            AddError(dr, String.Format("Es wurde keine Firma angegeben! Gewerk: ""{0}"" Anpsrechperson: ""{1}""", gewerkStr, ansprechpersonStr), errorIndex, errorFailedRows)
        End If

        Return res
    End Function

    ''' <summary>
    ''' Runs the whole import: file choice and confirmation, CSV read, helper columns, the
    ''' whole-file pass in CheckCSV, per-row checks that only record errors, then either the error
    ''' report or the transactional write. Checking does not stop at the first problem. All messages
    ''' are gathered in each row's Error column and in errorFailedRows, so the report lists every
    ''' problem at once.
    ''' </summary>
    Private Sub OnImportCSV(parameter As Object)
        Try
            Dim rd As New OpenFileDialog

            rd.Filter = "CSV-Datei (*.csv)|*.csv"

            ' ShowDialog returns a Nullable(Of Boolean); Nothing and False both count as cancel in
            ' this If.
            If rd.ShowDialog Then

                ' Only the first selected file is named and read. Multiple selection is not
                ' enabled on the dialog, so FileName and the first of FileNames are the same file.
                If System.Windows.MessageBox.Show(String.Concat("Mit Import von """, rd.FileNames.FirstOrDefault, """ fortfahren?"),
                                   "Import",
                                   System.Windows.MessageBoxButton.YesNo,
                                   System.Windows.MessageBoxImage.Asterisk) = System.Windows.MessageBoxResult.Yes Then
                    Dim dt = ITDocModule.ReadCSV(rd.FileName)

                    Dim errorFailedRows As New Dictionary(Of Integer, DataRow)

                    ' Helper columns: ImportType holds INSERT or UPDATE, and Error collects
                    ' messages and stays DBNull until the first one. TYPE_UID and ParentHID carry
                    ' the resolved type to the import calls.
                    dt.Columns.Add("ImportType")
                    dt.Columns.Add("Error")
                    dt.Columns.Add("TYPE_UID")
                    dt.Columns.Add("ParentHID")


                    ' Caches each object type found, keyed by its name, so each distinct Art value
                    ' is searched in m_AppSpace.ObjectTypes only once.
                    Dim errorObjectTypes As New Dictionary(Of String, ObjectType)

                    ' IT imports need an Art column that gives each row's component type;
                    ' inventory imports use a fixed type. Any other case ends with the
                    ' not-successful message and changes nothing.
                    If (Art = ImportType.IT AndAlso dt.Columns.Contains("Art")) OrElse Art = DBLayerITDoc.ImportType.Inventar Then


                        Dim keepUUID As Boolean = True
                        ' Nummer, UID and HID are added when missing so later code can read them
                        ' on every row without column checks. An empty HID makes a row a candidate
                        ' for INSERT.
                        If Not dt.Columns.Contains("Nummer") Then
                            dt.Columns.Add("Nummer")
                        End If

                        If Not dt.Columns.Contains("UID") Then
                            dt.Columns.Add("UID")
                        End If
                        If Not dt.Columns.Contains("HID") Then
                            dt.Columns.Add("HID")
                        End If

                        ' Without an RKV_ID column every row gets the marker
                        ' "RKV_IDNichtVorhanden", which the location check below treats as no
                        ' location, so the location is then derived from Liegenschaft, Objekt and
                        ' RaumText.
                        If Not dt.Columns.Contains("RKV_ID") Then
                            keepUUID = False
                            dt.Columns.Add("RKV_ID")
                        End If

                        ' Integer ID columns receive the IDs found by ImportCheckFirma. They are
                        ' added only when the matching company text column exists; otherwise
                        ' ImportCheckFirma's own column checks skip the write.
                        If Not dt.Columns.Contains("LieferantID") AndAlso dt.Columns.Contains("FirmaLieferant") Then
                            dt.Columns.Add("LieferantID", GetType(Integer))
                        End If
                        If Not dt.Columns.Contains("AnsprechpID") AndAlso dt.Columns.Contains("LieferantAnsprech") Then
                            dt.Columns.Add("AnsprechpID", GetType(Integer))
                        End If

                        If Not dt.Columns.Contains("HerstellerID") AndAlso dt.Columns.Contains("FirmaHersteller") Then
                            dt.Columns.Add("HerstellerID", GetType(Integer))
                        End If
                        If Not dt.Columns.Contains("Hersansprech") AndAlso dt.Columns.Contains("HerstellerAnsprech") Then
                            dt.Columns.Add("Hersansprech", GetType(Integer))
                        End If


                        ' The typed target column for ImportCheckDouble is created only when an
                        ' AnschaffKosten column is present.
                        If Not dt.Columns.Contains("AnschaffungsKosten") AndAlso dt.Columns.Contains("AnschaffKosten") Then
                            ' Typed as Double so that ImportCheckDouble can store the parsed value
                            ' directly.
                            dt.Columns.Add("AnschaffungsKosten", GetType(Double))
                        End If

                        ' Row number used as the key in errorFailedRows and shown in the report.
                        ' It starts at 2 and rises by one per data row, so with a header line it
                        ' matches the row's line in the file. CheckCSV counts through the rows
                        ' too, then resets it to 2 before the row loop.
                        Dim excelIndex As Integer = 2

                        ' Per-import caches: property IDs by name, object IDs by property ID and
                        ' object name, and the serial numbers already seen in this file.
                        Dim rkvLiegIDDic As New Dictionary(Of String, String)
                        Dim rkvObjIDDic As New Dictionary(Of String, String)

                        Dim hidsInCsv As New HashSet(Of String)

                        ' Lookup lists are loaded once before the row loop and checked in memory
                        ' for every row.
                        Dim lieferanten As List(Of String) = DBLayerLookup.SelectLookupValues(m_ds, "kom_lieferant")
                        Dim firmen As List(Of String) = DBLayerLookup.SelectLookupValues(m_ds, "kom_hersteller")
                        Dim models As List(Of String) = DBLayerLookup.SelectLookupValues(m_ds, "Model")
                        Dim abteilung As List(Of String) = DBLayerLookup.SelectLookupValues(m_ds, "Abteilung")
                        Dim kategorie As List(Of String) = DBLayerLookup.SelectLookupValues(m_ds, "Anlagenklasse")
                        Dim unterkategorie As List(Of String) = DBLayerLookup.SelectLookupValues(m_ds, "Anlagenklasse_Unter")
                        ' Fixed allowed values for the financing kind and for the unit of the
                        ' warranty period.
                        Dim finanzierung As New List(Of String) From {"Kauf", "Leasing"}
                        Dim garantieFrist As New List(Of String) From {"J", "M"}
                        Dim kostenstellen As List(Of String) = FMKostenLayer.GetKostenIDs(m_ds)
                        Dim anwenderPNRs As List(Of String) = FMPerson.GetPNRs(m_ds)

                        Dim firmenDic As New Dictionary(Of String, Integer())

                        Dim importWithError As Boolean = False

                        If (Art = ImportType.IT OrElse Art = ImportType.Inventar) Then
                            ' CheckCSV fills Nummer from kom_komponente or Inventarnummer where it
                            ' is empty and records numbers repeated within the file; its result
                            ' decides whether the per-row checks run.
                            importWithError = CheckCSV(dt, excelIndex, errorFailedRows)
                        End If

                        If Not importWithError Then

                            For Each dr As DataRow In dt.Rows

                                If Not keepUUID Then
                                    dr("RKV_ID") = "RKV_IDNichtVorhanden"
                                End If
                                Dim ObjectType As ObjectType = Nothing

                                ' A row with HID updates the existing record. Without HID the
                                ' number decides: a number not yet in the database gives INSERT,
                                ' and an existing one gives UPDATE, which is an error only when
                                ' UniqueInventarNr is set.
                                If dt.Columns.Contains("HID") AndAlso dr("HID").ToString <> String.Empty Then
                                    dr("ImportType") = "UPDATE"

                                    'Für die Inventar Komponente muss das Inventar Feld gefüllt sein
                                    If Art = DBLayerITDoc.ImportType.Inventar AndAlso dr("Nummer").ToString = String.Empty Then
                                        AddError(dr, "Keine Inventarnummer angegeben.", excelIndex, errorFailedRows)
                                    End If
                                Else
                                    If Art = DBLayerITDoc.ImportType.IT Then
                                        ' For components, an empty number or the word leer in any
                                        ' letter case counts as no number and gives INSERT. An
                                        ' empty Nummer is filled from the number sequence when the
                                        ' rows are written.
                                        If dr("Nummer").ToString <> String.Empty AndAlso dr("Nummer").ToString.ToLower <> "leer" Then
                                            If DBLayerITDoc.IsKomponentennummerUnique(m_ds, Nothing, dr("Nummer")) Then
                                                dr("ImportType") = "INSERT"
                                            Else
                                                dr("ImportType") = "UPDATE"
                                                If (UniqueInventarNr) Then AddError(dr, "Komponentennummer bereits vorhanden.", excelIndex, errorFailedRows)
                                            End If
                                        Else
                                            dr("ImportType") = "INSERT"
                                        End If
                                    ElseIf Art = DBLayerITDoc.ImportType.Inventar Then
                                        ' Inventory rows need a number both for INSERT and for
                                        ' UPDATE; a missing one is an error.
                                        If dr("Nummer").ToString <> String.Empty Then
                                            If DBLayerITDoc.IsInventarnummerUnique(m_ds, Nothing, dr("Nummer")) Then
                                                dr("ImportType") = "INSERT"
                                            Else
                                                dr("ImportType") = "UPDATE"
                                                If (UniqueInventarNr) Then AddError(dr, "Inventarnummer bereits vorhanden.", excelIndex, errorFailedRows)
                                            End If
                                        Else
                                            AddError(dr, "Keine Inventarnummer angegeben.", excelIndex, errorFailedRows)
                                        End If
                                    End If
                                End If


                                ' A new component needs the Bezeichnung column and a new inventory
                                ' record needs NAME; updates may omit them.
                                If Art = DBLayerITDoc.ImportType.IT Then
                                    If dr("ImportType") = "INSERT" AndAlso Not dt.Columns.Contains("Bezeichnung") Then
                                        AddError(dr, "Die Spalte Bezeichnung fehlt.", excelIndex, errorFailedRows)
                                    End If
                                ElseIf Art = DBLayerITDoc.ImportType.Inventar Then
                                    If dr("ImportType").ToString = "INSERT" AndAlso Not dt.Columns.Contains("NAME") Then
                                        AddError(dr, "Die Spalte NAME fehlt.", excelIndex, errorFailedRows)
                                    End If
                                    ' Inventory-only checks: lookups, dates, the cost value, and
                                    ' the supplier and manufacturer companies. Each check skips
                                    ' absent columns and empty cells, so a CSV only needs the
                                    ' columns it wants to set.
                                    ImportCheckLookup(dr, "Abteilung", abteilung, "Die Abteilung", excelIndex, errorFailedRows)
                                    ImportCheckLookup(dr, "Anlagenklasse", kategorie, "Die Kategorie", excelIndex, errorFailedRows)
                                    ImportCheckLookup(dr, "Anlagenunterklasse", unterkategorie, "Das Model", excelIndex, errorFailedRows)
                                    ' Cost centres are compared after left-padding with zeros to
                                    ' 12 characters, so shorter numbers in the file still match.
                                    ImportCheckLookup(dr, "Kostenstelle", kostenstellen, "Die Kostenstelle", excelIndex, errorFailedRows, , 12, "0")
                                    ImportCheckLookup(dr, "G_frist_kurz", garantieFrist, "Die Garantiefrist", excelIndex, errorFailedRows)
                                    ImportCheckLookup(dr, "Finanzierung", finanzierung, "Die Finanzierungsart", excelIndex, errorFailedRows)
                                    ImportCheckLookup(dr, "Anwender_PNR", anwenderPNRs, "Der Hauptanwender", excelIndex, errorFailedRows)


                                    ' Date cells are rewritten in the row as yyyy-MM-dd HH:mm:ss
                                    ' text, and that rewritten text is what the import calls
                                    ' receive.
                                    ImportCheckDate(dr, "AnschaffDatum", excelIndex, errorFailedRows)
                                    ImportCheckDate(dr, "Endegarantie", excelIndex, errorFailedRows)
                                    ImportCheckDate(dr, "Lieferdatum", excelIndex, errorFailedRows)
                                    ImportCheckDate(dr, "AusDAT", excelIndex, errorFailedRows)
                                    ImportCheckDate(dr, "Ausgabedatum", excelIndex, errorFailedRows)

                                    ImportCheckDouble(dr, "AnschaffKosten", "AnschaffungsKosten", excelIndex, errorFailedRows)

                                    ' Supplier and manufacturer share firmenDic, so a company
                                    ' named in both roles with the same trade and contact is
                                    ' resolved once.
                                    ImportCheckFirma(dr, "GewerkLieferant", "FirmaLieferant", "LieferantAnsprech", firmenDic, "LieferantID", "AnsprechpID", excelIndex, errorFailedRows)
                                    ImportCheckFirma(dr, "GewerkHersteller", "FirmaHersteller", "HerstellerAnsprech", firmenDic, "HerstellerID", "Hersansprech", excelIndex, errorFailedRows)

                                End If


                                ' Type resolution runs only for rows without an error so far; a
                                ' row that already failed keeps TYPE_UID empty and gets no number
                                ' when the rows are written.
                                If IsDBNull(dr("Error")) Then


                                    'Import type checken
                                    If Art = DBLayerITDoc.ImportType.IT Then
                                        ' The Art cell is matched by exact name against the
                                        ' application's object types. A found type is cached and
                                        ' its TypeId stored; an unknown name is an error.
                                        If Not IsDBNull(dr("Art")) Then
                                            If errorObjectTypes.ContainsKey(dr("Art")) Then
                                                ObjectType = errorObjectTypes(dr("Art"))
                                                dr("TYPE_UID") = ObjectType.TypeId
                                            Else
                                                ObjectType = m_AppSpace.ObjectTypes.Values.Where(Function(OT) OT.Name = dr("Art")).FirstOrDefault
                                                If Not (ObjectType Is Nothing) Then
                                                    errorObjectTypes.Add(ObjectType.Name, ObjectType)
                                                    dr("TYPE_UID") = ObjectType.TypeId
                                                Else
                                                    AddError(dr, "Komponentenart nicht vorhanden", excelIndex, errorFailedRows)
                                                End If
                                            End If

                                            If Not IsDBNull(dr("TYPE_UID")) Then
                                                ' ParentHID is set from GetKomponentGroupHID for the
                                                ' resolved type and passed on to the import call.
                                                dr("ParentHID") = DBLayerITDoc.GetKomponentGroupHID(m_ds, dr("TYPE_UID"))
                                            End If
                                        Else
                                            AddError(dr, "Keine Komponentenart angegeben", excelIndex, errorFailedRows)
                                        End If
                                    ElseIf Art = DBLayerITDoc.ImportType.Inventar Then
                                        ' Inventory rows get the fixed inventory type and the
                                        ' parent INV. ObjectType stays Nothing for them, so the
                                        ' required-field check below runs for IT rows only.
                                        dr("TYPE_UID") = FixedGUIDs.INV_InventarTypeUID
                                        dr("ParentHID") = "INV"
                                    End If

                                End If

                                ' Location resolution has three cases. A LagerName cell names a
                                ' storage location; otherwise an RKV_ID value is kept; with
                                ' neither, the existing LagerID and LagerName cells are kept and
                                ' RKV_ID is cleared. Values are gathered in Object locals and
                                ' written back below, with Nothing becoming DBNull.
                                Dim lagerID = Nothing
                                Dim lagerName = Nothing
                                Dim rkvID = Nothing

                                If (dr.Table.Columns.Contains("RKV_ID") AndAlso dr("RKV_ID").ToString <> String.Empty) OrElse (dr.Table.Columns.Contains("LagerName") AndAlso dr("LagerName").ToString <> String.Empty) Then
                                    If dr.Table.Columns.Contains("LagerName") AndAlso dr("LagerName").ToString <> String.Empty Then

                                        ' For a virtual storage location the row keeps its own
                                        ' RKV_ID; for a real one, the location's RKV_ID replaces
                                        ' it. An unknown name is an error.
                                        Dim lagerWH = DBLayerITDoc.SelectLagerByName(m_ds, dr("LagerName").ToString)
                                        If Not (lagerWH Is Nothing) Then
                                            ' LagerID is added the first time it is needed; rows
                                            ' processed before that hold DBNull in it.
                                            If Not dr.Table.Columns.Contains("LagerID") Then dr.Table.Columns.Add("LagerID")
                                            lagerID = lagerWH("ID")
                                            lagerName = lagerWH("NAME")
                                            If CBool(lagerWH("IsVirtual")) Then
                                                If dr.Table.Columns.Contains("RKV_ID") AndAlso dr("RKV_ID").ToString <> String.Empty Then
                                                    rkvID = dr("RKV_ID")
                                                End If
                                            Else
                                                rkvID = lagerWH("RKV_ID").ToString
                                            End If
                                            If dr.Table.Columns.Contains("RKV_ID") Then

                                            End If

                                        Else
                                            AddError(dr, "Das angegebene Lager ist nicht vorhanden.", excelIndex, errorFailedRows)
                                        End If
                                    Else
                                        'wwenn in der excel datei die Spalte mit dem Lager fehlt --> die IT-Doc standard Lagerbezeichnung verwenden
                                        If (dr.Table.Columns.Contains("LagerName")) OrElse (dr("ImportType").ToString = "INSERT") Then
                                            lagerID = DBNull.Value
                                            lagerName = DBNull.Value
                                        End If
                                        rkvID = dr("RKV_ID")
                                    End If
                                Else
                                    ' With neither location source, existing cells are kept as
                                    ' text and absent columns become DBNull; rkvID stays Nothing,
                                    ' which clears RKV_ID below.
                                    lagerID = If(Not dr.Table.Columns.Contains("LagerID"), DBNull.Value, dr("LagerID").ToString)
                                    lagerName = If(Not dr.Table.Columns.Contains("LagerName"), DBNull.Value, dr("LagerName").ToString)
                                End If

                                If dr.Table.Columns.Contains("LagerID") Then
                                    ' If(x, DBNull.Value) replaces Nothing with DBNull so that the
                                    ' DataRow accepts the value.
                                    dr("LagerID") = If(lagerID, DBNull.Value)
                                End If
                                If dr.Table.Columns.Contains("LagerName") Then
                                    dr("LagerName") = If(lagerName, DBNull.Value)
                                End If
                                If dr.Table.Columns.Contains("RKV_ID") Then
                                    dr("RKV_ID") = If(rkvID, DBNull.Value)
                                End If


                                If Not dt.Columns.Contains("LagerID") OrElse IsDBNull(dr("LagerID")) Then

                                    ' RKV_ID is derived only when no storage location was set, the
                                    ' row has no usable RKV_ID or carries the marker, and all
                                    ' three columns Liegenschaft, Objekt and RaumText exist.
                                    If Not dt.Columns.Contains("RKV_ID") OrElse IsDBNull(dr("RKV_ID")) OrElse dr("RKV_ID").ToString = "RKV_IDNichtVorhanden" Then

                                        If dt.Columns.Contains("Liegenschaft") AndAlso dt.Columns.Contains("Objekt") AndAlso dt.Columns.Contains("RaumText") Then

                                            If Not dt.Columns.Contains("RKV_ID") Then dt.Columns.Add("RKV_ID")

                                            Dim liegenschaft As String = dr("Liegenschaft").ToString
                                            Dim objekt As String = dr("Objekt").ToString
                                            Dim tSNR = dr("RaumText")
                                            Dim liegID As String = String.Empty
                                            Dim objID As String = String.Empty
                                            Dim rkvStandortID = Nothing

                                            ' The RKV ID of the element in m_SelectedElement is
                                            ' used as the property when Liegenschaft is blank.
                                            Dim parentRKVID As String = DataElements.SelectRKVIDByHID(m_ds, m_SelectedElement.HID, True, "")

                                            If liegenschaft.Trim = String.Empty Then
                                                liegID = parentRKVID
                                            Else
                                                ' Property IDs are cached by name, including empty
                                                ' results. An unknown name therefore costs one query
                                                ' and yields an error on every row that uses it.
                                                If rkvLiegIDDic.ContainsKey(liegenschaft) Then
                                                    liegID = rkvLiegIDDic(liegenschaft)
                                                Else
                                                    rkvLiegIDDic.Add(liegenschaft, FMLiegenschaftsLayer.GetLiegIDByName(m_ds, liegenschaft))
                                                    liegID = rkvLiegIDDic(liegenschaft)
                                                End If
                                            End If

                                            ' An empty or Nothing ID compares equal to
                                            ' String.Empty in Visual Basic, so both mean not
                                            ' found.
                                            If liegID <> String.Empty Then
                                                If objekt.Trim <> String.Empty Then


                                                    ' Keyed by property and object name, so the ID resolved
                                                    ' for the first row with this pair is reused for
                                                    ' later rows.
                                                    Dim objKey As String = liegID & "|" & objekt
                                                    If rkvObjIDDic.ContainsKey(objKey) Then
                                                        objID = rkvObjIDDic(objKey)
                                                    Else
                                                        rkvObjIDDic.Add(objKey, FMObjektLayer.GetObjIDByName(m_ds, objekt, liegID))
                                                        objID = rkvObjIDDic(objKey)
                                                    End If


                                                    If objID <> String.Empty Then
                                                        ' With a room text, the room is searched by its door
                                                        ' sign number within the property and object, passed
                                                        ' as liegID-objID. The search gives an RKV ID, an
                                                        ' empty string for no room, or TUERSNR_not_unique
                                                        ' when several rooms match, which is an error.
                                                        ' Without a room text the location is the object
                                                        ' itself; for example, property ID L1 and object ID
                                                        ' O2 give L1-O2.
                                                        If tSNR.trim <> String.Empty Then

                                                            rkvStandortID = FMRKVLayer.GetRoomRkvIDByTuerSNR(m_ds, tSNR, $"{liegID}-{objID}")
                                                            If rkvStandortID <> String.Empty Then
                                                                If rkvStandortID = "TUERSNR_not_unique" Then
                                                                    AddError(dr, "Türschildnummer ist nicht eindeutig", excelIndex, errorFailedRows)
                                                                End If
                                                            Else
                                                                AddError(dr, "Kein Raum gefunden", excelIndex, errorFailedRows)
                                                            End If
                                                        Else
                                                            rkvStandortID = $"{liegID}-{objID}"
                                                        End If
                                                    Else
                                                        If objekt.Trim <> String.Empty Then
                                                            AddError(dr, "Das Objekt wurde nicht gefunden", excelIndex, errorFailedRows)
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                If liegenschaft.Trim <> String.Empty Then
                                                    AddError(dr, "Die Liegenschaft wurde nicht gefunden", excelIndex, errorFailedRows)
                                                End If
                                            End If


                                            ' A location left at Nothing, for example because
                                            ' Objekt is blank, clears RKV_ID.
                                            dr("RKV_ID") = If(rkvStandortID, DBNull.Value)


                                        End If

                                    End If
                                End If


                                If dt.Columns.Contains("SERIALNR") Then
                                    Dim tmpSN As String = dr("SERIALNR").ToString
                                    If tmpSN <> String.Empty Then
                                        ' HID is filled from the existing record's number only for
                                        ' the uniqueness check, which receives the whole row; the
                                        ' original value, empty or not, is restored after the check so the
                                        ' INSERT/UPDATE decision stays as it was.
                                        Dim tmpHid = dr("HID")
                                        If Not dr.Table.Columns.Contains("HID") OrElse dr("HID").ToString = String.Empty Then
                                            If Art = DBLayerITDoc.ImportType.Inventar Then
                                                dr("HID") = DBLayerITDoc.GetHIDFromInventarNummer(m_ds, dr("Nummer").ToString)
                                            Else
                                                dr("HID") = DBLayerITDoc.GetHIDFromKomponentenNummer(m_ds, dr("Nummer").ToString)
                                            End If
                                        End If
                                        If DBLayerITDoc.IsSeriennummerUnique(m_ds, dr, tmpSN) Then
                                            ' hidsInCsv holds serial numbers. Only serials that
                                            ' passed the database check are added, so the second
                                            ' occurrence within the file is the one reported.
                                            If hidsInCsv.Contains(tmpSN) Then
                                                AddError(dr, String.Format("Die Seriennummer ""{0}"" ist in der csv-Datei mehrfach vorhanden.", tmpSN), excelIndex, errorFailedRows)
                                            Else
                                                hidsInCsv.Add(tmpSN)
                                            End If
                                        Else
                                            AddError(dr, String.Format("Die Seriennummer ""{0}"" ist in der Datenbank bereits vorhanden.", tmpSN), excelIndex, errorFailedRows)
                                        End If
                                        dr("HID") = tmpHid
                                    End If
                                End If

                                ' Component lookups for supplier, manufacturer and model text
                                ' columns run for both import kinds whenever those columns exist.
                                If dt.Columns.Contains("kom_lieferant") Then
                                    Dim tmpLieferant As String = dr("kom_lieferant").ToString
                                    If tmpLieferant <> String.Empty Then
                                        If Not lieferanten.Contains(tmpLieferant) Then
                                            AddError(dr, String.Format("Der Lieferant ""{0}"" ist in der Datenbank nicht vorhanden.", tmpLieferant), excelIndex, errorFailedRows)
                                        End If
                                    End If
                                End If

                                If dt.Columns.Contains("kom_hersteller") Then
                                    Dim strFirma As String = dr("kom_hersteller").ToString
                                    If strFirma <> String.Empty Then
                                        If Not firmen.Contains(strFirma) Then
                                            AddError(dr, String.Format("Der Hersteller ""{0}"" ist in der Datenbank nicht vorhanden.", strFirma), excelIndex, errorFailedRows)
                                        End If
                                    End If
                                End If


                                If dt.Columns.Contains("Model") Then
                                    Dim model As String = dr("Model").ToString
                                    If model <> String.Empty Then
                                        If Not models.Contains(model) Then
                                            AddError(dr, String.Format("Das Model ""{0}"" ist in der Datenbank nicht vorhanden.", model), excelIndex, errorFailedRows)
                                        End If
                                    End If
                                End If

                                If Not ObjectType Is Nothing Then

                                    ' New records must supply every required field of the type,
                                    ' with the NAME field read from the Bezeichnung column.
                                    ' Updates check only the required fields whose columns are in
                                    ' the file; absent columns are not checked.
                                    If dr("ImportType") = "INSERT" Then
                                        'Prüfen ob alle Pflichtfelder ausgefüllt sind
                                        For Each tField In ObjectType.Fields.Values.Select(Function(f) f).Where(Function(f) f.IsRequired)
                                            Dim fieldName As String = tField.Name
                                            If fieldName.ToUpper = "NAME" Then
                                                fieldName = "Bezeichnung"
                                            End If
                                            If Not dt.Columns.Contains(fieldName) Then
                                                AddError(dr, String.Format("Das Pflichtfeld ""{0}"" ist nicht vorhanden.", fieldName), excelIndex, errorFailedRows)
                                            ElseIf IsDBNull(dr(fieldName)) OrElse dr(fieldName).ToString = String.Empty Then
                                                AddError(dr, String.Format("Das Pflichtfeld ""{0}"" ist nicht ausgefüllt.", fieldName), excelIndex, errorFailedRows)
                                            End If
                                        Next
                                    Else
                                        For Each mCol As DataColumn In dt.Columns
                                            ' ObjectType.Field is looked up for each CSV column
                                            ' name; a column for which it gives Nothing is
                                            ' skipped.
                                            Dim fDef As ObjectTypeFieldDefinition = ObjectType.Field(mCol.ColumnName)
                                            If Not fDef Is Nothing AndAlso fDef.IsRequired Then
                                                If IsDBNull(dr(mCol)) OrElse dr(mCol).ToString = String.Empty Then
                                                    AddError(dr, String.Format("Das Pflichtfeld ""{0}"" ist nicht ausgefüllt.", mCol.ColumnName), excelIndex, errorFailedRows)
                                                End If
                                            End If
                                        Next

                                    End If

                                End If

                                ' The counter advances for every row, failed ones included, so
                                ' report numbers stay aligned with the rows of the file.
                                excelIndex += 1
                            Next
                        End If


                        ' Any recorded error shows the report with all failed rows, and the write
                        ' below is skipped.
                        If errorFailedRows.Count > 0 Then
                            Dim win As New wImportReport(errorFailedRows)
                            win.Height = 600
                            win.Width = 800
                            win.ShowDialog()
                        Else

                            ' The log header, every row and one log entry per row are written in
                            ' one transaction. An exception in the loop reaches the Catch, which
                            ' rolls back.
                            m_ds.BeginTransaction()

                            Dim headerUID As Guid = DBLayerITDoc.InsertImportLogHeader(m_ds, rd.FileName, GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID, Art)

                            For Each dr As DataRow In dt.Rows
                                ' Only rows with a resolved type get a generated number, taken per
                                ' type and passing the ITDOC_NUMMER_PREFIX setting. The number is
                                ' drawn inside the transaction, just before that row is imported.
                                If Not IsDBNull(dr("TYPE_UID")) Then
                                    If IsDBNull(dr("Nummer")) OrElse dr("Nummer").ToString = String.Empty Then
                                        dr("Nummer") = DBLayerITDoc.GetNextKomponentNumber(m_ds, New Guid(dr("TYPE_UID").ToString), TORRANOR.Framework.Core.DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_NUMMER_PREFIX", m_AppSpace.Id))
                                    End If
                                End If

                                If Art = DBLayerITDoc.ImportType.IT Then
                                    DBLayerITDoc.Import(m_ds, dr, GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID, m_AppSpace)
                                ElseIf Art = DBLayerITDoc.ImportType.Inventar Then
                                    DBLayerITDoc.ImportInventar(m_ds, dr, GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID, m_AppSpace)
                                End If
                                ' The log entry stores the row's UID as it stands after the import
                                ' call, together with INSERT or UPDATE. These entries feed
                                ' Protokoll and the label print selection.
                                DBLayerITDoc.InsertImportLog(m_ds, headerUID, dr("UID").ToString, dr("ImportType"))
                            Next

                            m_ds.CommitTransaction()

                            ISH.LogHandler.ShowInfo(GetType(ImportExportViewModel), "Erfolgreich importiert.", "Import")

                        End If
                    Else
                        ISH.LogHandler.ShowInfo(GetType(ImportExportViewModel), "Nicht Erfolgreich.", "Import")
                    End If

                End If

            End If

            ' History is reloaded after every path through the dialogs, including cancel and the
            ' error report, so a finished import appears in the header list.
            QueryHistory()

        Catch ex As Exception
            m_ds.RollbackTransaction()
            ISH.LogHandler.ShowError(GetType(ImportExportViewModel), "Fehler beim Importieren.", ex)
        End Try


    End Sub

    ''' <summary>
    ''' First pass over all rows, before the per-row checks; it needs the Nummer column, which
    ''' OnImportCSV adds beforehand. It fills an empty Nummer from kom_komponente for IT or from
    ''' Inventarnummer for inventory, then records numbers that occur more than once. Example:
    ''' numbers A, B, A in the first three data rows give the third row, at index 4, the duplicate
    ''' error. errorIndex is ByRef, counted up per row and reset to 2 at the end.
    ''' </summary>
    Private Function CheckCSV(ByVal dt As DataTable, ByRef errorIndex As Integer, ByVal errorRows As Dictionary(Of Integer, DataRow)) As Boolean

        Dim csvDic As New HashSet(Of String)
        Dim importWithError As Boolean = False

        For Each dr As DataRow In dt.Rows
            If Art = ImportType.IT Then
                'bei Komponenten kann die Nummer auch in kom_komponente stehen
                If dr("Nummer").ToString = String.Empty AndAlso dt.Columns.Contains("kom_komponente") AndAlso dr("kom_komponente").ToString <> String.Empty Then
                    dr("Nummer") = dr("kom_komponente")
                End If
            ElseIf Art = ImportType.Inventar Then
                'bei Inventar kann die Nummer auch in Inventarnummer stehen
                If dr("Nummer").ToString = String.Empty AndAlso dt.Columns.Contains("Inventarnummer") AndAlso dr("Inventarnummer").ToString <> String.Empty Then
                    dr("Nummer") = dr("Inventarnummer")
                End If
            End If
            'prüfen ob es Nummern Duplikate in der CSV gibt  
            If dr("Nummer").ToString <> String.Empty AndAlso Not csvDic.Add(dr("Nummer").ToString) Then
                AddError(dr, String.Format("Duplikate Nummer in CSV: {0}", dr("Nummer")), errorIndex, errorRows)
                importWithError = False
            End If
            errorIndex += 1
        Next

        errorIndex = 2

        Return importWithError
    End Function

    ''' <summary>
    ''' Appends a message to the row's Error column, one message per line, and registers the row
    ''' under its index. The dictionary keeps the first registration, but the stored DataRow is the
    ''' same object, so later messages still show in the report.
    ''' </summary>
    Private Sub AddError(ByVal dr As DataRow, ByVal errorText As String, ByVal index As Integer, failedRows As Dictionary(Of Integer, DataRow))

        If IsDBNull(dr("Error")) OrElse dr("Error").ToString = String.Empty Then
            dr("Error") = errorText
        Else
            dr("Error") &= vbNewLine & errorText
        End If

        If Not failedRows.ContainsKey(index) Then
            failedRows.Add(index, dr)
        End If

    End Sub

    Private Function OnCanImportCSV(parameter As Object) As Boolean
        ' Import availability comes from the application space's permission check for the
        ' ITDOC_ImportCSV command.
        Return m_AppSpace.CanCommandExecute(Commands.ITDOC_ImportCSV, Nothing)
    End Function

    ''' <summary>
    ''' Exports all records of the current Art, including deleted ones when ExportDeleted is set, to
    ''' the chosen CSV file. Numbers use German formats, dates are written as yyyy-M-d H:mm without
    ''' leading zeros, and nulls become empty fields.
    ''' </summary>
    Private Sub OnExportCSV(parameter As Object)

        Try
            Dim wd As New SaveFileDialog()

            wd.Filter = "CSV-Datei (*.csv)|*.csv"

            ' Cancelling the dialog returns without any message.
            If Not wd.ShowDialog() Then
                Return
            End If

            Dim textExport As New TXTExport()

            'Set action after completing the export process.
            textExport.ActionAfterExport = ActionType.None

            textExport.DataFormats.CultureName = "de-DE"
            textExport.DataFormats.Currency = "#,###,##0.00"
            textExport.DataFormats.DateTime = "yyyy-M-d H:mm"
            textExport.DataFormats.Float = "#,###,##0.00"
            textExport.DataFormats.Integer = "#,###,##0"
            textExport.DataFormats.Time = "H:mm"


            textExport.ExportType = TextExportType.CSV
            textExport.DataFormats.NullString = String.Empty
            textExport.DataSource = ExportSource.DataTable

            Dim dtExport As DataTable = Nothing

            If Art = DBLayerITDoc.ImportType.IT Then
                dtExport = DBLayerITDoc.SelectAllComponents(m_ds, ExportDeleted)
                ' For component rows without a user name but with a personnel number, the name is
                ' resolved per row and set in the table being exported.
                For Each dr As DataRow In dtExport.Rows
                    If dr("Anwender_Name").ToString = String.Empty AndAlso dr("Anwender_PNR").ToString <> "" Then
                        dr("Anwender_Name") = DBLayerITDoc.ResolveNameByPNR(m_ds, dr("Anwender_PNR"))
                    End If
                Next
            ElseIf Art = DBLayerITDoc.ImportType.Inventar Then
                dtExport = DBLayerITDoc.SelectAllInventar(m_ds, ExportDeleted)
            End If

            ' For any other Art nothing is written and no message appears.
            If Not dtExport Is Nothing Then
                textExport.DataTable = dtExport

                textExport.FileName = wd.FileName

                textExport.SaveToFile(wd.FileName)

                ISH.LogHandler.ShowInfo(GetType(ImportExportViewModel), "Erfolgreich exportiert.", "Export")
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ImportExportViewModel), "Fehler beim Exportieren.", ex)
        End Try


    End Sub

    Private Function OnCanExportCSV(parameter As Object) As Boolean
        Return True
    End Function

    '--------------- LabelPrint ---------------
    Private Sub OnLabelPrint(parameter As Object)
        Try
            ' Opens the report dialog preset to the Label report for the records of the selected
            ' import run. CallingModule is registered as ITDOC while the dialog is built and the
            ' report runs, then reset to an empty string at the end.
            m_Container.RegisterInstance(Of String)("CallingModule", "ITDOC")
            Dim dlg As FDialog = FDialog.CreateDialog(Of Reports)("Berichte IT-Dokumentation", m_Container)
            Dim repC As ISH.BLL.Reporting.ucReports = (CType(CType(dlg.UIPart, Framework.Core.Reports).DataContext, Framework.Core.ReportsViewModel).ReportContent)

            CType(dlg.UIPart, Framework.Core.Reports).HideAuswahl()
            ' The handler is attached before the report runs, so the report data can be extended
            ' with QR images.
            AddHandler repC.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
            dlg.Show()

            'SQL-Parameter für die selektierten Elemente übergeben
            Dim sqlCmd As String = "(SELECT HID FROM @schema.PIDX WHERE UID in (SELECT PIDX_UID FROM @schema.OT_IT_IMPORTLOG WHERE HEADER_UID = '" & m_SelectedLogHeader("UID").ToString.Replace("'", "''") & "'))"
            repC.SQLParameters("@selectedHids") = Data.PrepareSql(sqlCmd)

            repC.SelectedReport = "Label"

            repC.RunReport()
            ' Nicht wahnsinnig elegant, aber in diesem Fall praktikabel
            m_Container.RegisterInstance(Of String)("CallingModule", String.Empty)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ITDocModule), "Fehler beim öffnen der Berichte.", ex)
        End Try
    End Sub

    Private Sub UpdateReportDataSet(sender As Object, e As ISH.BLL.Reporting.UpdateReportDataSetEventArgs)
        Try
            ' Acts only on a report whose file name without extension is Label, compared in lower
            ' case. It works on a copy of the data, replaces any existing QRCode column with a
            ' byte array column, and fills it per row with a monochrome BMP of a QR code.
            If IO.Path.GetFileNameWithoutExtension(CType(e, ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs).ReportName).ToLower = "Label".ToLower Then
                CType(e, ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs).UpdatedData = CType(e, ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs).Data.Copy
                If CType(e, ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs).UpdatedData.Columns.Contains("QRCode") = True Then
                    CType(e, ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs).UpdatedData.Columns.Remove("QRCode")
                End If
                CType(e, ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs).UpdatedData.Columns.Add("QRCode", GetType(Byte()))
                For Each dr As DataRow In CType(e, ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs).UpdatedData.Rows
                    ' The QR text is six fields joined by CR LF: name, component number,
                    ' SERIALNR2, manufacturer, model and supplier. A missing column makes the
                    ' DataRow indexer throw, which ends in the message box below.
                    Dim qrsource As Bitmap = ISH.QRCode.QRCode.GetQRCode("" & dr("NAME").ToString & vbCrLf &
                                                              dr("kom_komponente").ToString & vbCrLf &
                                                              dr("SERIALNR2").ToString & vbCrLf &
                                                              dr("kom_hersteller").ToString & vbCrLf &
                                                              dr("Model").ToString & vbCrLf &
                                                              dr("kom_lieferant").ToString, 220, ISH.QRCode.QRCode.BorderSize.none)
                    ' Cloning with Format1bppIndexed converts the image to one bit per pixel. The
                    ' source is disposed right after the clone, and the clone by Using.
                    Using qr As Bitmap = qrsource.Clone(New Rectangle(0, 0, qrsource.Width, qrsource.Height), Imaging.PixelFormat.Format1bppIndexed)
                        qrsource.Dispose()
                        Using s As New IO.MemoryStream
                            qr.Save(s, Imaging.ImageFormat.Bmp)
                            ' Visual Basic array bounds are upper indexes, hence Length - 1.
                            ' Position is set to 0 because Save leaves the stream at its end.
                            Dim res(CType(s.Length, Integer) - 1) As Byte
                            s.Position = 0
                            s.Read(res, 0, res.Length)
                            dr.Item("QRCode") = res
                        End Using
                    End Using
                Next
                ' AcceptChanges marks the rows with their added QR values as unchanged.
                CType(e, ISH.BLL.DRARALIO.UpdateReportDataSetEventArgs).UpdatedData.AcceptChanges()
            End If
        Catch ex As Exception
            MsgBox("Fehler beim ausarbeiten der Berichtsinformationen!" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    Private Function OnCanLabelPrint(parameter As Object) As Boolean
        ' Label printing needs a selected import header, because the print query reads its UID.
        Return Not m_SelectedLogHeader Is Nothing
    End Function


End Class

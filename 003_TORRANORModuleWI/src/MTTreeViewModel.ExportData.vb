' Builds the data behind the Excel export of the maintenance list shown in the tree view model:
' one DataTable of rows and a dictionary that maps each column name to its German column title.
' The rows come from InternalSelectMaintainList and are then widened step by step, each step
' controlled by an ExportExcel flag: supply-object rows, object-type field columns, follow-up
' ("continued") rows, contract columns, cost-centre sums, property data, order-template data and
' phone numbers. Every column added to the table is also given an entry in the title dictionary.
' DateFrom and DateTo are swapped for the full range during the run, and the filters and the
' follow-up loop use those widened values.
Imports System.Threading
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Agents
Imports TORRANOR.Framework.Core.Converter
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Partial Public Class MTTreeViewModel
    Inherits TORRANOR.Framework.Core.ViewModelBase

    ''' <summary>
    ''' Loads the rows and column titles of the Excel export. DateFrom and DateTo are widened to
    ''' the full DTBeginn to DTEnde span for the export and restored after the Try. The Catch does
    ''' not rethrow, so the restore also runs after a failure, and Nothing is returned.
    ''' </summary>
    Private Function LoadData(token As CancellationToken) As Tuple(Of DataTable, Dictionary(Of String, String))

        ' The widened DateFrom and DateTo are the values read by the validity filter, the
        ' follow-up loop and the date filter further down, not the range the user picked.
        Dim tmpDateFrom = DateFrom
        Dim tmpDateTo = DateTo
        ' Beim Export werden immer alle MTs unabhängig vom gewählten Zeitabschnitt exportiert
        ' Außerdem gibt es die Möglichkeit, auch die Fortschreibe-Sätze bei Intervall MTs in den Export zu übernehmen
        DateFrom = DTBeginn
        DateTo = DTEnde
        Try


            'Exportdaten in eine DataTable laden

            Dim dtExport As DataTable = InternalSelectMaintainList(Nothing, ExportExcelShowClosedAll Or ExportExcelShowClosedFromDate, False)

            ' Adds rows of other elements assigned under the same RKV id as the selected element,
            ' so that supply objects hanging off it show up in the export.
            If ExportExcelIncludeVersorgung Then

                ' cPIDXHID is filled in both branches below, so the empty-string check at the If
                ' further down only fails when the element's HID itself converts to an empty
                ' string.
                Dim cPIDXHID As String = String.Empty
                Dim cRkvId = m_SelectedElement.RkvId
                ' Builds a quoted, comma-separated list of all assign-type GUIDs for the SQL IN
                ' clause; two keys A and B give 'A','B'.
                Dim sXID = "'" & Join(AppSpace.AssignTypes.Keys.Select(Function(tAssignType As Guid) tAssignType.ToString()).ToArray(), "','") & "'"
                Dim sViewName As String = String.Empty


                ' For PIDX view entries the HID of the underlying element and the view name are
                ' used, because the RKV lookup is made against the original element.
                If TypeOf m_SelectedElement Is PIDXViewEntry Then
                    cPIDXHID = DirectCast(m_SelectedElement, PIDXViewEntry).OriginalHID.ToString()
                    sViewName = DirectCast(m_SelectedElement, PIDXViewEntry).View_Name
                Else
                    cPIDXHID = m_SelectedElement.HID.ToString()
                End If

                ' Replaces the RkvId read from the element with the one resolved for the HID; an
                ' empty result skips the whole supply-object step.
                cRkvId = DataElements.SelectRKVIDByHID(m_ds, New HID(cPIDXHID), True, sViewName)

                If cRkvId <> String.Empty AndAlso cPIDXHID <> String.Empty Then

                    ' Selects assignments of the given types whose ID2 starts with the RKV id and
                    ' whose ID1 does not start with the selected HID; single quotes are doubled so
                    ' the values stay SQL string literals.
                    Dim sSQL = "select * FROM [ISH_torranor].PIDX_ASSIGNS WHERE XID in (" & sXID & ") AND ID1 not like '" & cPIDXHID.Replace("'", "''") & "%' AND ID2 like '" & cRkvId.Replace("'", "''") & "%'"
                    Dim dt = m_ds.RunQuery(sSQL)

                    'Prüfen, ob Versorgungsobjekte an den Exportdaten dran henkt
                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        ' Each matching assignment row is used only for its ID1, which is loaded
                        ' as its own maintenance list with the same filter flags and cancellation
                        ' token as the main list.
                        For Each oMT As Object In dt.Rows

                            ' The export flags are passed as the closed-row switch, the same way
                            ' as for the main list, so both parts follow one rule for closed
                            ' entries.
                            Dim dtVV As DataTable = DBLayerWI.SelectMaintainListExtended(m_ds, m_SelectedElement.TypeId, oMT!ID1.ToString, ShowDeactivatedDefinitions, False, True, True, FilterResponsible, ShowExpiredDefinitions, ShowIntervallOnlyDaily, ExportExcelShowClosedAll Or ExportExcelShowClosedFromDate, token, False)

                            If Not dtVV Is Nothing AndAlso dtVV.Rows.Count > 0 Then
                                ' DataTable.Merge matches rows by primary key when one is defined
                                ' and appends them otherwise, so supply rows end up in the same
                                ' table as the main rows.
                                dtExport.Merge(dtVV)
                            End If
                        Next
                    End If
                End If

            End If


            'contains the titles of the columns in ExportTable
            Dim dictExportNames As New Dictionary(Of String, String)

            ' Keys are column names of dtExport and values are the titles written to Excel.
            ' Dictionary.Add throws on a key that already exists, and that exception is caught by
            ' the Catch, so no column added later may reuse a key listed here.
            dictExportNames.Add("AutoID", "AutoID")
            dictExportNames.Add("PIDX_HID", "Schlüssel")
            dictExportNames.Add("PIDX_NAME", "Element")
            dictExportNames.Add("MTTYPE_TYPENAME", "Art")
            dictExportNames.Add("NAME", "Name")
            dictExportNames.Add("DESCRIPTION", "Beschreibung")
            dictExportNames.Add("COMMENT", "Kommentar/Tätigkeit")
            dictExportNames.Add("CATEGORY", "Gewerk")
            dictExportNames.Add("NUMBER", "Nummer")
            dictExportNames.Add("MTGRUNDLAGE_Name", "Grundlage")
            dictExportNames.Add("ChoiceTypeTextShort", "Auswahltyp")
            dictExportNames.Add("CHOICE_TYPE_DESC", "Auswahltyp Beschreibung")
            dictExportNames.Add("GUELT_VON", "Gültig von")
            dictExportNames.Add("GUELT_BIS", "Gültig bis")
            dictExportNames.Add("GUELT_BEM", "Bemerkung zur Gültigkeit")
            dictExportNames.Add("INTERVALL", "Intervall")
            dictExportNames.Add("ITYPE_INTERVALLNAME", "Intervall Art")
            dictExportNames.Add("INS_STATUSTEXT", "Status")
            dictExportNames.Add("INS_DATESTARTFORMATTED", "Start Datum")
            dictExportNames.Add("INS_DATEMTFORMATTED", "Datum Instandhaltung")
            dictExportNames.Add("INS_DATEREMINDFORMATTED", "Datum Erinnerung")
            dictExportNames.Add("INS_DATELASTFORMATTED", "Datum Letzte Instandhaltung")
            dictExportNames.Add("INS_DATELASTPROCESSEDFORMATTED_DATE", "Datum letzte Durchführung")
            dictExportNames.Add("INS_REMINDPNR", "Zu Informierende Personen")
            dictExportNames.Add("INS_REMINDMAIL", "Zusätzliche E-Mail Adressen")
            dictExportNames.Add("INS_COMMENT", "Kommentar Instandhaltung")
            dictExportNames.Add("INS_CRTYPETEXT", "Erstellungstyp")
            dictExportNames.Add("INS_CRTYPEIDTEXT", "Erstellungs Referenz")
            dictExportNames.Add("AUFTRAGGEBER_NAME", "Auftraggeber")
            dictExportNames.Add("Aufgabentraeger", "Aufgabenträger")
            dictExportNames.Add("Verantwortungstraeger", "Verantwortungsträger")
            dictExportNames.Add("Funktionstraeger", "Funktionsträger")
            dictExportNames.Add("Durchfuehrender", "Durchführender")
            dictExportNames.Add("FIRMA_NAME", "Firma")
            dictExportNames.Add("DEF_INACTIVE", "Inaktiv")
            dictExportNames.Add("DEF_UID", "Definitions-Id")
            dictExportNames.Add("ASSIGN_UID", "Zuweisungs-Id")
            dictExportNames.Add("ASSIGN_TYPETEXT", "Wartungsherkunft")
            dictExportNames.Add("ExterneWartungsID", "Externe WartungsID")
            dictExportNames.Add("FirmenID", "FirmenID")
            dictExportNames.Add("AuftraggeberID", "AuftraggeberID")
            dictExportNames.Add("hidfullname", "HID Fullname")
            dictExportNames.Add("hidname0", "Ebene 0")
            dictExportNames.Add("hidname1", "Ebene 1")
            dictExportNames.Add("hidname2", "Ebene 2")
            dictExportNames.Add("hidname3", "Ebene 3")
            dictExportNames.Add("hidname4", "Ebene 4")
            dictExportNames.Add("hidname5", "Ebene 5")
            dictExportNames.Add("hidname6", "Ebene 6")
            dictExportNames.Add("hidname7", "Ebene 7")
            dictExportNames.Add("hidname8", "Ebene 8")
            dictExportNames.Add("hidname9", "Ebene 9")
            dictExportNames.Add("Typename", "Typename")
            dictExportNames.Add("QUAL_NUMBER_EB0", "Qualifikation Hauptnummer")
            dictExportNames.Add("QUAL_NUMBER_EB1", "Qualifikation Unternummer")
            dictExportNames.Add("QUAL_NAME", "Qualifikation")
            dictExportNames.Add("QUAL_DESCRIPTION", "Qualifikation Beschreibung")
            dictExportNames.Add("QUAL_MAIN_QUALIFICATION", "Hauptqualifikation")
            dictExportNames.Add("QUAL_ADDITIONAL_QUALIFICATION", "Zusatzqualifikation")
            dictExportNames.Add("MA_RANGES_NAMES", "Bereiche")

            ' INS_STATE is the numeric state that the follow-up loop and the closed filter read.
            dictExportNames.Add("INS_STATE", "Status Id")

            ' The title is registered together with the column. The column is added here, before
            ' the object-type pass, because that pass writes 0 into it for each row.
            dictExportNames.Add("INS_IS_CONTINUED", "Fortgeschrieben")
            ' The column is created empty. Rows only get 0 in the object-type pass when that
            ' option is on, and copies made by the follow-up loop are marked there.
            dtExport.Columns.Add("INS_IS_CONTINUED", GetType(Integer))


            dictExportNames.Add("INS_ID", "Instanz Id")

            dictExportNames.Add("kostenstelle", "Kostenstelle")
            dictExportNames.Add("ATV_STATUSNUM", "Statusnummer_Auftrag")
            dictExportNames.Add("ATV_STATUSBEM", "Statusbemerkung_Auftrag")
            dictExportNames.Add("ATV_AUFTRAGSNUMMER", "Auftragsnummer")

            ' cntr is reused further down as a running row index in both the follow-up loop and
            ' the AutoID loop.
            Dim cntr = 0

            ' Object-type data is added as extra columns named "<TableName>__<ColumnName>", one
            ' set for each object-type table that has rows for the exported elements.
            If ExportExcelIncludeOTData Then

                'Es die Spalten für die ObjectType-Felder aufgebaut
                Dim hashOTMTs As New HashSet(Of String)

                ' Liste der Hids mit ObjectType Data
                Dim hashHIDs As New HashSet(Of String)

                ' One pass over the export rows collects the distinct HIDs to load, and also sets
                ' INS_IS_CONTINUED to 0 on every existing row.
                For Each drRow As DataRow In dtExport.Rows ' liste der Hids mit ObjectType Data
                    Dim PIDX_TYPE_UID = drRow("PIDX_TYPE_UID")
                    Dim PIDX_HID = drRow("PIDX_HID")

                    drRow("INS_IS_CONTINUED") = 0

                    ' Only object types known to the application space are looked at; other type
                    ' ids are skipped without error.
                    If m_AppSpace.ObjectTypes.ContainsKey(PIDX_TYPE_UID) Then
                        Dim otMT As ObjectType = m_AppSpace.ObjectTypes(PIDX_TYPE_UID)
                        If Not hashOTMTs.Contains(otMT.TableName) Then hashOTMTs.Add(otMT.TableName)
                    End If

                    ' Using a HashSet means an element with several maintenance rows is loaded
                    ' only once.
                    If Not hashHIDs.Contains(PIDX_HID) Then hashHIDs.Add(PIDX_HID)
                Next

                ' Select Full Data for all HIDs
                Dim ds = DataElements.SelectFullElements(m_ds, hashHIDs.ToList(), String.Empty, True)

                ' If no DataSet comes back, no object-type columns are added and the export goes
                ' on with the base columns.
                If Not ds Is Nothing Then

                    'Liste mit Spalten, die nicht kopiert werden sollen
                    Dim stExcludeList = "uid;hid;typeid;uid1;hid1;hid_typeid1;intend1;"

                    'Liste mit Spalten, die kopiert werden sollen
                    Dim stIncludeList = "name;description;comment;serialnr;serialnr2;amount;"


                    ' Tables with no rows add no columns.
                    For Each dt As DataTable In ds.Tables
                        If dt.TableName <> "PIDX" AndAlso dt.Rows.Count > 0 Then
                            For Each dcnmt As DataColumn In dt.Columns
                                Dim dfltFieldOtMT As ObjectTypeFieldDefinition = Nothing
                                If ObjectTypeFieldDefinition.DefaultFieldsByName.ContainsKey(dcnmt.ColumnName) Then
                                    dfltFieldOtMT = ObjectTypeFieldDefinition.DefaultFieldsByName(dcnmt.ColumnName)
                                End If
                                ' A column is copied when it is not on the exclude list and it is
                                ' either not one of the default fields, or a default field on the
                                ' include list. Type-specific fields always pass, while a default
                                ' field such as serialnr passes only because it is listed.
                                If Not stExcludeList.Contains(dcnmt.ColumnName.ToLower() & ";") Then
                                    '"name;description;comment;serialnr;serialnr2;amount;"
                                    If dfltFieldOtMT Is Nothing OrElse stIncludeList.Contains(dfltFieldOtMT.Name.ToLower() & ";") Then

                                        ' The table-name prefix keeps columns of the same name
                                        ' from different object types apart, and the source data
                                        ' type is kept.
                                        dtExport.Columns.Add(dt.TableName & "__" & dcnmt.ColumnName, dcnmt.DataType)

                                        '' File the names of the column
                                        Dim dcDisplayName = ""
                                        ' Title order: the default field's display name first,
                                        ' then DISPLAY_NAME from the type-table field definition,
                                        ' and the raw column name as a last fallback.
                                        If Not dfltFieldOtMT Is Nothing Then
                                            dcDisplayName = dfltFieldOtMT.DisplayName
                                        Else
                                            '' Get the Fieldname from the Typedefinitions
                                            Dim drTMField = DataTypes.SelectTypeTableField(m_ds, dt.TableName, dcnmt.ColumnName)
                                            If drTMField Is Nothing Then
                                                dcDisplayName = dcnmt.ColumnName
                                            Else
                                                dcDisplayName = drTMField("DISPLAY_NAME").ToString
                                            End If
                                        End If
                                        ' The key is the same prefixed name as the column, so the
                                        ' title lookup lines up with the added column.
                                        dictExportNames.Add(dt.TableName & "__" & dcnmt.ColumnName, dcDisplayName)
                                    End If
                                End If
                            Next
                            'Erstellung Dictionary für Zugriff über PIDX_HID
                            Dim dict As New Dictionary(Of String, DataRow)
                            ' Element rows are indexed by HID so each export row can find its data
                            ' by PIDX_HID. If a HID appears twice, the first row is used.
                            For Each drmt As DataRow In dt.Rows
                                If Not dict.ContainsKey(drmt.Item("HID").ToString) Then dict.Add(drmt.Item("HID").ToString, drmt)
                            Next

                            ' ot is resolved from the first export row that matches this table and
                            ' is reused for all later rows of the same table.
                            Dim ot As ObjectType = Nothing

                            ' The same copy rule as in the column pass is applied again here, so
                            ' exactly the columns created above are filled.
                            For Each dr In dtExport.Rows
                                If dict.ContainsKey(dr("PIDX_HID").ToString) Then
                                    Dim drmt = dict(dr("PIDX_HID").ToString)
                                    If ot Is Nothing Then
                                        If m_AppSpace.ObjectTypes.ContainsKey(dr("PIDX_TYPE_UID")) Then
                                            ot = m_AppSpace.ObjectTypes(dr("PIDX_TYPE_UID"))
                                        End If
                                    End If
                                    For Each dcnmt As DataColumn In dt.Columns
                                        '"name;description;comment;serialnr;serialnr2;amount;"
                                        Dim dfltFieldOtMT As ObjectTypeFieldDefinition = Nothing
                                        If ObjectTypeFieldDefinition.DefaultFieldsByName.ContainsKey(dcnmt.ColumnName) Then
                                            dfltFieldOtMT = ObjectTypeFieldDefinition.DefaultFieldsByName(dcnmt.ColumnName)
                                        End If
                                        If Not stExcludeList.Contains(dcnmt.ColumnName.ToLower() & ";") Then
                                            If dfltFieldOtMT Is Nothing OrElse stIncludeList.Contains(dfltFieldOtMT.Name.ToLower() & ";") Then

                                                ' The field definition decides whether a converter
                                                ' applies. Converted values replace the raw ones,
                                                ' and a Nothing result is stored as DBNull.
                                                Dim fd = ot.Field(dcnmt.ColumnName)

                                                If Not fd Is Nothing AndAlso ot.ConverterFields.ContainsKey(fd.Id) Then
                                                    Dim objValue = ot.ConverterFields(fd.Id).ConverterInstance.Convert(drmt(dcnmt.ColumnName), Nothing, Nothing, Nothing)
                                                    dr(dt.TableName & "__" & dcnmt.ColumnName) = If(objValue Is Nothing, DBNull.Value, objValue)
                                                Else
                                                    ' Without a converter the raw value is copied as it
                                                    ' is.
                                                    dr(dt.TableName & "__" & dcnmt.ColumnName) = drmt(dcnmt.ColumnName)
                                                End If

                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
            End If

            'Löschen aller außerhalb von evtl. berücksichtigtem Startdatum und Enddatum liegenden Einträgen
            Dim dv As DataView = dtExport.DefaultView

            ' Keeps rows whose validity range overlaps DateFrom..DateTo, and treats a null
            ' GUELT_VON or GUELT_BIS as open-ended. Dates are written in invariant format between
            ' # marks, as the DataView expression syntax needs. A row that only becomes valid
            ' after DateTo is dropped.
            dv.RowFilter = "(guelt_von <=#" & DateTo.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "# or guelt_von is null) and (guelt_bis >=#" & DateFrom.ToString(Globalization.DateTimeFormatInfo.InvariantInfo) & "# or guelt_bis is null)"

            ' ToTable copies only the rows that pass the filter into a new table, so everything
            ' below works on the filtered set.
            dtExport = dv.ToTable

            ' Follow-up rows are copies of an open maintenance row, one for each later due date
            ' calculated from its interval, up to and including DateTo.
            If ExportExcelContinueMTs Then
                ' Hier die Fortschreibe-Sätze einfügen
                ' Die Idee dabei ist wie folgt:
                ' Schaue ob vorhanden, dann wie Berechnnung der Datum und einfügen
                For i = 0 To dtExport.Rows.Count - 1

                    ' Rows are addressed through cntr, not i, because copies are inserted into the
                    ' same table. The For bound is evaluated once, so the loop runs once for each
                    ' original row. Example: the row at index 2 gets two copies at indexes 3 and
                    ' 4, cntr reaches 4, then the +1 below moves it to 5, which is the next
                    ' original row.
                    Dim dr = dtExport.Rows(cntr)
                    ' Rows with DBNull in INS_STATE keep Undefined and therefore get no copies.
                    Dim curMtSate As MTStates = MTStates.Undefined
                    If Not IsDBNull(dr("INS_STATE")) Then
                        curMtSate = dr("INS_STATE")
                    End If


                    ' Only rows with a maintenance date can be carried forward, because that date
                    ' is the starting point of the calculation.
                    If dr("INS_DATEMT").ToString <> String.Empty Then
                        ' Only Opened and FollowAfterExecution rows are carried forward; closed or
                        ' other states stay as single rows.
                        If curMtSate = MTStates.Opened OrElse curMtSate = MTStates.FollowAfterExecution Then
                            Dim dtMTNext = ISH.BLL.FMCommon.FromX14Date(dr("INS_DATEMT"))
                            Dim intervTypeID As Integer = dr("ITYPE_ID")
                            Dim intevall As Single = dr("INTERVALL")

                            ' Each next date is calculated from the previous one with the row's
                            ' interval value and interval type.
                            Dim nextDate = DBLayerWI.CalculateNextDate(m_ds, intevall, intervTypeID, dtMTNext, "", "")

                            ' The loop ends when no next date is returned or when the next date
                            ' passes DateTo.
                            While nextDate.HasValue AndAlso nextDate <= DateTo
                                Dim newRow = dtExport.NewRow()

                                ' The copy takes all values of the source row, including its state
                                ' and ids, and only the fields below are changed.
                                newRow.ItemArray = dr.ItemArray

                                ' The suffix marks the copy in the element name column.
                                newRow("PIDX_NAME") &= " (Fortgeschrieben)"
                                ' INS_DATEMT is written as yyyyMMddHHmmss text. The date filter
                                ' and the sort further down compare this text, and text in this
                                ' format sorts in date order.
                                newRow("INS_DATEMT") = nextDate.Value.ToString("yyyyMMddHHmmss")
                                newRow("INS_DATEMTFORMATTED") = nextDate.Value.ToString("yyyy.MM.dd")

                                ' Last-execution and reminder dates belong to the source row only,
                                ' so they are cleared on the copy.
                                newRow("INS_DATELAST") = ""
                                newRow("INS_DATELASTFORMATTED") = ""
                                newRow("INS_DATEREMIND") = ""
                                newRow("INS_DATEREMINDFORMATTED") = ""

                                newRow("INS_IS_CONTINUED") = True


                                ' Inserting right after the previous copy keeps the copies in date
                                ' order directly below their source row.
                                dtExport.Rows.InsertAt(newRow, cntr + 1)

                                cntr += 1

                                nextDate = DBLayerWI.CalculateNextDate(m_ds, intevall, intervTypeID, nextDate, "", "")
                            End While
                        End If
                    End If
                    ' Moves past the current original row, or past its last inserted copy.
                    cntr += 1
                Next
            End If

            ' Commits the inserted and changed rows before the second DataView is built on the
            ' table.
            dtExport.AcceptChanges()

            ' Wegen fehlendem Index kann das Sortieren schon im Staging sehr langsam werden, daher hier um die Belastung des Stagings zu reduzieren im client-Side
            dv = dtExport.DefaultView
            ' The clauses below are joined into one RowFilter, and an empty filter leaves all rows
            ' in place.
            Dim sFilter = ""
            If Me.ExportExcelFilterDate Then

                ' Compares the text INS_DATEMT with day bounds: DateFrom at 000000 and DateTo at
                ' 235959, so both boundary days are fully included.
                sFilter = "(INS_DATEMT>='" & DateFrom.ToString("yyyyMMdd000000") & "' and INS_DATEMT <='" & DateTo.ToString("yyyyMMdd235959") & "')"

                ' The clause is checked against MTStates.Closed through its integer value, because
                ' INS_STATE is stored as a number.
                If ExportExcelShowClosedAll Then
                    ' With ShowClosedAll, closed rows are kept whatever
                    ' their maintenance date.
                    sFilter = "(" & sFilter & " OR (INS_STATE=" & CInt(MTStates.Closed) & "))"
                End If
            End If

            ' With no earlier clause only rows that have a maintenance date are kept. After a date
            ' clause, rows without INS_DATEMT are also let through.
            If ExportExcelShowOnlyActive Then
                If sFilter = String.Empty Then
                    sFilter = String.Format("(ISNULL({0},'') <> '')", "INS_DATEMT")
                Else
                    sFilter = "(" & sFilter & " OR INS_DATEMT IS NULL)"
                End If
            End If

            ' The space before "and" is needed because the clause is appended directly to the
            ' earlier expression. The earlier part is in parentheses, so the AND applies to all of
            ' it.
            If ExportExcelShowOnlyNonDeactivated Then
                If sFilter = String.Empty Then
                    sFilter += " def_inactive = 0"
                Else
                    sFilter += " and def_inactive = 0"
                End If
            End If

            If sFilter <> String.Empty Then
                ' The filter is only set when at least one option produced a clause.
                dv.RowFilter = sFilter
            End If

            ' Sorts by status text descending, then by INS_DATEMT ascending, which gives date
            ' order because of the text format.
            dv.Sort = "INS_STATUSTEXT desc, INS_DATEMT "

            ' Materializes the filtered, sorted view. From here on dtExport holds the final row
            ' order that AutoID numbers.
            dtExport = dv.ToTable

            ' Ten level columns, hidname0 to hidname9, take the parts of hidfullname2.
            dtExport.Columns.Add("hidname0")
            dtExport.Columns.Add("hidname1")
            dtExport.Columns.Add("hidname2")
            dtExport.Columns.Add("hidname3")
            dtExport.Columns.Add("hidname4")
            dtExport.Columns.Add("hidname5")
            dtExport.Columns.Add("hidname6")
            dtExport.Columns.Add("hidname7")
            dtExport.Columns.Add("hidname8")
            dtExport.Columns.Add("hidname9")
            ' AutoID is filled with the zero-based row position after sorting.
            dtExport.Columns.Add("AutoID", GetType(Integer))


            ' cntr is reset because it now serves as the row index and AutoID value.
            cntr = 0
            For i = 0 To dtExport.Rows.Count - 1
                Dim drMaintain As DataRow = dtExport.Rows(cntr)

                ' Column lookup in a DataTable falls back to a case-insensitive match, so "AutoId"
                ' addresses the AutoID column.
                drMaintain("AutoId") = cntr

                ' Rows whose hidfullname2 is DBNull keep all hidname columns empty.
                If Not IsDBNull(drMaintain("hidfullname2")) Then
                    Try
                        Dim spereators = New String() {"||"}

                        Dim value2 As String = drMaintain("hidfullname2").ToString

                        ' Splits the full name at "||" and drops empty parts, so "A||B" fills
                        ' hidname0 with A and hidname1 with B.
                        Dim arr() = value2.Split(spereators, StringSplitOptions.RemoveEmptyEntries)
                        Dim cntArr = 0
                        For Each stValue In arr
                            ' An eleventh part would address a hidname10 column that does not
                            ' exist. The exception is caught by the inner Catch, which keeps the
                            ' ten levels already written and moves on to the next row.
                            drMaintain("hidname" & CStr(cntArr)) = stValue
                            cntArr += 1
                        Next


                    Catch ex As Exception

                    End Try

                End If

                ' The counter advances whether or not the split succeeded.
                cntr += 1
            Next

            'Wenn Verträge ausgegeben werden sollen, das hier ausgeben
            If ExportExcelShowVertrag Then
                'Add the columns of the table
                Dim dtPMassign As DataTable = ISH.BLL.FMProzessDokumente.GetDoc_AssignDoc(m_ds)

                ' Maps "hid;assign_uid" in lower case to a contract-document row. If a key appears
                ' twice, the first row is used.
                Dim dict As New Dictionary(Of String, DataRow)

                ' If there is no contract data, no PM_ columns are added at all.
                If Not dtPMassign Is Nothing AndAlso dtPMassign.Rows.Count > 0 Then
                    For Each drAssign In dtPMassign.Rows
                        Dim key = drAssign("HID").ToString.ToLower & ";" & drAssign("ASSIGN_UID").ToString.ToLower
                        If Not dict.ContainsKey(key) Then dict.Add(key, drAssign)
                    Next
                    For Each dc As DataColumn In dtPMassign.Columns
                        ' Each column of the document table gets a "PM_" prefix; the two key
                        ' columns are left out because the export already has them.
                        If Not dtExport.Columns.Contains("PM_" & dc.ColumnName) AndAlso dc.ColumnName.ToLower <> "assign_uid" AndAlso dc.ColumnName.ToLower <> "hid" Then
                            dtExport.Columns.Add("PM_" & dc.ColumnName, dc.DataType)
                            ' The raw column name serves as the title of these columns.
                            dictExportNames.Add("PM_" & dc.ColumnName, dc.ColumnName)
                        End If
                    Next

                    ''Add the information into the data table
                    For Each dr In dtExport.Rows
                        ' The same lower-case key built from PIDX_HID and ASSIGN_UID links each
                        ' export row to its document row.
                        Dim key = dr("PIDX_HID").ToString.ToLower & ";" & dr("ASSIGN_UID").ToString.ToLower

                        If dict.ContainsKey(key) Then
                            For Each dc As DataColumn In dict(key).Table.Columns
                                If dc.ColumnName.ToLower <> "assign_uid" AndAlso dc.ColumnName.ToLower <> "hid" Then
                                    dr("PM_" & dc.ColumnName) = dict(key)(dc.ColumnName)
                                End If
                            Next
                        End If
                    Next
                End If
            End If

            'Hier die Kostenstellen aggregieren und als neue Kostenstellen an jedes Element hängen

            Dim alreadyDone As New Dictionary(Of String, List(Of DataRow))
            ' Template values per cost centre are grouped by "assign_uid@uid" in lower case, so
            ' one export row can receive several cost-centre sums.
            Dim dtTemplAtvStellen = DBLayerWI.SelectTemplateAtvValuesPerKst(m_ds)
            For Each dr As DataRow In dtTemplAtvStellen.Rows
                Dim assign_uid = (dr("ASSIGN_UID").ToString.ToLower + "@" + dr("UID").ToString.ToLower)
                If Not alreadyDone.ContainsKey(assign_uid) Then alreadyDone.Add(assign_uid, New List(Of DataRow))
                alreadyDone(assign_uid).Add(dr)
            Next

            For Each dr In dtExport.Rows
                ' The export side builds the same key from ASSIGN_UID and PIDX_UID.
                Dim assign_uid = (dr("ASSIGN_UID").ToString.ToLower + "@" + dr("PIDX_UID").ToString.ToLower)
                If alreadyDone.ContainsKey(assign_uid) Then
                    For Each dr1 As DataRow In alreadyDone(assign_uid)
                        ' A missing cost-centre id becomes "00000000000" and a missing name
                        ' becomes "nicht zugewiesen", so unassigned sums still get their own
                        ' column.
                        Dim kstid = If(dr1("KOSTENSTELLE_ID").ToString = String.Empty, "00000000000", dr1("KOSTENSTELLE_ID").ToString)
                        Dim kstname = If(dr1("KOSTENSTELLE_NAME").ToString = String.Empty, "nicht zugewiesen", dr1("KOSTENSTELLE_NAME").ToString)
                        ' One Double column is created for each distinct cost-centre id, the first
                        ' time it appears, and titled "name (id)". Rows without a value for it
                        ' stay DBNull.
                        Dim colName = "KSTID_" & kstid

                        If Not dtExport.Columns.Contains(colName) Then
                            dtExport.Columns.Add(colName, GetType(Double))
                            dictExportNames.Add(colName, kstname & " (" & kstid & ")")
                        End If

                        ' If one row has two entries with the same cost-centre id, the later
                        ' SummeWert replaces the earlier one.
                        dr(colName) = dr1.Item("SummeWert")
                    Next
                End If
            Next

            'Optional die Liegenschaftsdaten aus Import mitnehmen

            If ExportExcelIncludeLiegData = True Then
                ' Property columns are added as strings, and each one gets a title in the
                ' dictionary.
                dtExport.Columns.Add("RKV_ID", GetType(String))
                dtExport.Columns.Add("LiegenschaftsId", GetType(String))
                dtExport.Columns.Add("Wirtschaftskoerper", GetType(String))
                dtExport.Columns.Add("Strasse", GetType(String))
                dtExport.Columns.Add("HausNr", GetType(String))
                dtExport.Columns.Add("PLZ", GetType(String))
                dtExport.Columns.Add("Ort", GetType(String))
                dtExport.Columns.Add("Objekttyp", GetType(String))
                dtExport.Columns.Add("Eigentuemer", GetType(String))
                dtExport.Columns.Add("LaufendeNr", GetType(String))
                dtExport.Columns.Add("MappenNr", GetType(String))
                dtExport.Columns.Add("SapAnlagenNr", GetType(String))

                dictExportNames.Add("RKV_ID", "Rkv-Id")
                dictExportNames.Add("LiegenschaftsId", "Liegenschafts Id")
                dictExportNames.Add("Wirtschaftskoerper", "Wirtschaftskoerper")
                dictExportNames.Add("Strasse", "Strasse")
                dictExportNames.Add("HausNr", "Haus Nr")
                dictExportNames.Add("PLZ", "PLZ")
                dictExportNames.Add("Ort", "Ort")
                dictExportNames.Add("Objekttyp", "Objekttyp")
                dictExportNames.Add("Eigentuemer", "Eigentuemer")
                dictExportNames.Add("LaufendeNr", "Laufende Nr")
                dictExportNames.Add("MappenNr", "Mappen Nr")
                dictExportNames.Add("SapAnlagenNr", "SapAnlagen Nr")

                ' All properties are loaded once and then searched in memory for each row.
                Dim dtLiegCompact As DataTable = ISH.BLL.FMLiegenschaftsLayer.GetAlleLiegenschaften(m_ds, "LIEGID")


                For Each dr In dtExport.Rows
                    ' The RKV id is resolved again for each export row from its own PIDX_HID.
                    Dim rkv = DataElements.SelectRKVIDByHID(m_ds, New HID(dr("PIDX_HID").ToString()), True, "")

                    dr("RKV_ID") = rkv
                    ' The first six characters of the RKV id are used as the property id, so
                    ' shorter ids leave the property columns empty.
                    If rkv <> String.Empty AndAlso rkv.Length >= 6 Then
                        Dim drs = dtLiegCompact.Select("LIEGID='" & rkv.Substring(0, 6) & "'")

                        If Not drs Is Nothing AndAlso drs.Length > 0 Then
                            ' If several properties match, the first one is used.
                            dr("LiegenschaftsId") = drs(0).Item("LIEGID")
                            dr("Wirtschaftskoerper") = drs(0).Item("Wirtschaftskoerper")
                            dr("Strasse") = drs(0).Item("Strasse")
                            dr("HausNr") = drs(0).Item("HausNr")
                            dr("PLZ") = drs(0).Item("PLZ")
                            dr("Ort") = drs(0).Item("Ort")
                            dr("Objekttyp") = drs(0).Item("Objekttyp")
                            dr("Eigentuemer") = drs(0).Item("Eigentuemer")
                            dr("LaufendeNr") = drs(0).Item("LFNR")
                            dr("MappenNr") = drs(0).Item("MAPPEN_NR")
                            dr("SapAnlagenNr") = drs(0).Item("SAP_ANLAGEN_NR")

                        End If
                    End If

                Next
            End If

            'Optional die Tabellen aus Import mitnehmen


            If ExportExcelIncludeVorlageData Then

                ' Order-template columns are filled from the order assigned to each maintenance
                ' assignment.
                dtExport.Columns.Add("ATV_TEMPL_AUFTRAGSNUMMER", GetType(String))
                dtExport.Columns.Add("ATV_TEMPLPOS_TITEL", GetType(String))
                dtExport.Columns.Add("ATV_TEMPL_FIRMA", GetType(String))

                dictExportNames.Add("ATV_TEMPL_AUFTRAGSNUMMER", "Vorlage Auftragsnummer")
                dictExportNames.Add("ATV_TEMPLPOS_TITEL", "Positions Titel")
                dictExportNames.Add("ATV_TEMPL_FIRMA", "Vorlage Firma")

                If Not dtExport Is Nothing AndAlso dtExport.Rows.Count > 0 Then

                    ' One company converter serves all rows.
                    Dim firmenConverter As New ISH.BLL.FirmaConverter(m_ds)
                    For Each drExport In dtExport.Rows

                        ' The assignment is looked up by its ASSIGN_UID in lower case, together
                        ' with a "hid@assign_uid" key.
                        Dim dtAssignedAtvTemplate As DataTable = ISH.BLL.FMAuftragsverwaltung.GetAssignedAuftrag(m_ds, "MTASSIGNUID", drExport("ASSIGN_UID").ToString.ToLower, drExport("PIDX_HID").ToString.ToLower & "@" & drExport("ASSIGN_UID").ToString.ToLower)

                        If Not dtAssignedAtvTemplate Is Nothing AndAlso dtAssignedAtvTemplate.Rows.Count > 0 Then

                            Dim auftragsID = dtAssignedAtvTemplate.Rows(0).Item("AuftragID").ToString

                            If Not String.IsNullOrWhiteSpace(auftragsID) Then
                                ' CInt throws on text that is not an integer; that exception goes
                                ' to the outer Catch and the whole export returns Nothing.
                                Dim auftrag = ISH.BLL.FMAuftragsverwaltung.GetAuftragFromID(m_ds, CInt(auftragsID))
                                If Not auftrag Is Nothing Then

                                    Dim dtPosOfAuftrag As DataTable = ISH.BLL.FMAuftragsverwaltung.GetPositions(m_ds, auftragsID)

                                    drExport("ATV_TEMPL_AUFTRAGSNUMMER") = auftrag("AuftragsNummer").ToString
                                    If Not dtPosOfAuftrag Is Nothing AndAlso dtPosOfAuftrag.Rows.Count > 0 Then
                                        ' Title and company come from the order's first position,
                                        ' and both are only set when the order has at least one
                                        ' position.
                                        drExport("ATV_TEMPLPOS_TITEL") = dtPosOfAuftrag.Rows(0)("Kurztitel").ToString
                                        drExport("ATV_TEMPL_FIRMA") = firmenConverter.Convert(auftrag("Firma").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                                    End If
                                End If
                            End If
                        End If

                    Next
                End If
            End If


            'Add a column and export the phone number

            dtExport.Columns.Add("Auftraggeber_Tel", GetType(String))
            dtExport.Columns.Add("Durchfuehrender_Tel", GetType(String))
            dtExport.Columns.Add("Bearbeiter_Tel", GetType(String))

            dictExportNames.Add("Auftraggeber_Tel", "Auftraggeber Tel")
            dictExportNames.Add("Durchfuehrender_Tel", "Durchführender Tel")
            dictExportNames.Add("Bearbeiter_Tel", "Bearbeiter Tel")

            ' Only a title is registered for ATV_NUMMERINTERN; no column is added here.
            dictExportNames.Add("ATV_NUMMERINTERN", "zug. BS")


            ' Collects distinct person ids from rows that carry an order number, so each phone
            ' number is looked up only once.
            Dim aufgabentraeger As New List(Of String)

            For Each dr In dtExport.Rows
                If Not String.IsNullOrEmpty(dr("ATV_AUFTRAGSNUMMER").ToString()) Then
                    Dim verantwortungstraeger = dr("Verantwortungstraeger").ToString()
                    If Not String.IsNullOrEmpty(verantwortungstraeger) AndAlso Not aufgabentraeger.Contains(verantwortungstraeger) Then
                        aufgabentraeger.Add(verantwortungstraeger)
                    End If
                    Dim durchfuehrender = dr("Durchfuehrender").ToString()
                    If Not String.IsNullOrEmpty(durchfuehrender) AndAlso Not aufgabentraeger.Contains(durchfuehrender) Then
                        aufgabentraeger.Add(durchfuehrender)
                    End If
                    Dim bearbeiter = dr("Aufgabentraeger").ToString()
                    If Not String.IsNullOrEmpty(bearbeiter) AndAlso Not aufgabentraeger.Contains(bearbeiter) Then
                        aufgabentraeger.Add(bearbeiter)
                    End If
                End If
            Next


            ' If no row has an order number with people attached, the phone columns stay empty.
            If aufgabentraeger.Count > 0 Then

                Dim result As New Dictionary(Of String, String)


                For Each meid In aufgabentraeger
                    ' Ids without a phone number are left out of result, and their rows get an
                    ' empty string below.
                    Dim telNbr As String = DBLayerWI.GetTelefonnummerValue(m_ds, meid)
                    If Not String.IsNullOrEmpty(telNbr) Then
                        result.Add(meid, telNbr)
                    End If
                Next

                ' Fills the numbers only for rows with an order number. The Verantwortungstraeger
                ' number goes into Auftraggeber_Tel, and the Aufgabentraeger number into
                ' Bearbeiter_Tel.
                For Each dr In dtExport.Rows
                    If Not String.IsNullOrEmpty(dr("ATV_AUFTRAGSNUMMER").ToString()) Then
                        Dim verantwortungstraeger = dr("Verantwortungstraeger").ToString()
                        Dim durchfuehrender = dr("Durchfuehrender").ToString()
                        Dim bearbeiter = dr("Aufgabentraeger").ToString()

                        If Not String.IsNullOrEmpty(verantwortungstraeger) Then
                            Dim hasData = result.ContainsKey(verantwortungstraeger)
                            Dim telNbr As String = If(hasData, result(verantwortungstraeger), "")
                            dr("Auftraggeber_Tel") = telNbr
                        End If
                        If Not String.IsNullOrEmpty(durchfuehrender) Then
                            Dim hasData = result.ContainsKey(durchfuehrender)
                            Dim telNbr As String = If(hasData, result(durchfuehrender), "")
                            dr("Durchfuehrender_Tel") = telNbr
                        End If
                        If Not String.IsNullOrEmpty(bearbeiter) Then
                            Dim hasData = result.ContainsKey(bearbeiter)
                            Dim telNbr As String = If(hasData, result(bearbeiter), "")
                            dr("Bearbeiter_Tel") = telNbr
                        End If
                    End If
                Next
            End If


            ' Assigning to the function name sets the return value; the date restore below still
            ' runs before the function returns.
            LoadData = Tuple.Create(dtExport, dictExportNames)

        Catch ex As Exception

            ' The error is kept on the view model and shown.
            Me.lastError = ex
            ' The message is prefixed with "Fehler beim Excelexport." and the exception is passed
            ' on to the log handler.
            ISH.LogHandler.ShowError(GetType(MTTreeViewModel), "Fehler beim Excelexport." & ex.Message, ex)

        End Try
        ' Reached on success and after a caught error alike, so the user's range is always put
        ' back.
        DateFrom = tmpDateFrom
        DateTo = tmpDateTo
    End Function

End Class

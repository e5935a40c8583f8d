' Builds and shows an "ElementInfoSheet" report for a list of elements, one sheet per element.
' PrintElements opens the report window, wires its events and adds report parameters. It then has
' AddReportData fill five DataTables (header, field values, assignments, documents and maintenance
' instances), all linked by the element HID, before the report runs. In empty-sheet mode,
' AddReportData keeps only the identifying and type columns and adds five blank rows per section,
' so the printed form can be filled in by hand. ImageToBytes and ClearTable are helpers for that
' fill step.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Drawing
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports ISH.BLL.DRARALIO
Imports ISH.XMLStructure
Imports Microsoft.Reporting.WinForms
Imports System.Windows.Forms
Imports ISH

Public Class ElementInfoSheetPrinter

    ''' <summary>
    ''' Entry point: the window is built, its handlers and report parameters are set, and its data
    ''' sources are filled before Show and RunReport. The report needs its tables and parameters in
    ''' place before it runs. Any exception along the way is shown through LogHandler and not
    ''' rethrown.
    ''' </summary>
    Public Sub PrintElements(ByVal ds As ISHDataSource, appSpace As ApplicationSpace, elements As List(Of PIDXEntry), emptySheet As Boolean)
        Try
            Dim reportPath As String
            Dim reportWindow As FReports
            ' A single fixed HID array and an empty patKurz are passed to the FReports
            ' constructor; the elements to print reach the report through the data sources added
            ' below.
            Dim hids As String() = {"000000-000-000"}
            Dim patKurz As String
            patKurz = ""


                reportPath = PlugInLib.PlugInManager.ReportsPath
                reportWindow = New FReports(reportPath, "TORRANOR", hids, ds.Connection, patKurz, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.Name, ReportWindowStyle.ShowNewWindows, EnumReportAusgabe.ReportAusgabeUndefiniert)
                reportWindow.Filter = FReports.FilterScope.All
                reportWindow.SelectedReport = "ElementInfoSheet"
                AddHandler reportWindow.FormClosing, AddressOf ReportFormClosing
                AddHandler reportWindow.ArrangeReportWindows, AddressOf ArrangeReportWindows
                AddHandler reportWindow.MinimizeReportWindows, AddressOf MinimizeWindows
                AddHandler reportWindow.RestoreReportWindows, AddressOf RestoreWindows
                AddHandler reportWindow.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
                AddHandler reportWindow.ProcessSubReport, AddressOf OnProcessSubReport
                ' AppSpaceName goes into the window's own ReportParameters, while the later
                ' parameters are added to ReportControl.ReportParameters.
                reportWindow.ReportParameters.Add(New ReportParameter("AppSpaceName", appSpace.Name))

                Dim datasources = reportWindow.ReportControl.DataSources
                ' AddReportData adds its tables into this dictionary by table name, so each table
                ' name must match a dataset name the report expects.
                AddReportData(ds, appSpace, datasources, elements, emptySheet)

                ' The tab caption for the maintenance section comes from a setting for this
                ' application space; if the setting is empty, "Wartungen" is used.
                Dim mtTabName = DataSettings.SelectSetting(ds, "ELEMENTINFOSHEET_MT_TAB_NAME", "ELEMENTINFOSHEET_MT_TAB_NAME", appSpace.Id)
                If mtTabName = String.Empty Then
                    mtTabName = "Wartungen"
                End If
                reportWindow.ReportControl.ReportParameters.Add(New ReportParameter("ELEMENTINFOSHEET_MT_TAB_NAME", mtTabName))
                ' The report receives "X" in empty-sheet mode and an empty string otherwise.
                reportWindow.ReportControl.ReportParameters.Add(New ReportParameter("EMPTY_SHEET", If(emptySheet, "X", "")))

                reportWindow.StartPosition = FormStartPosition.CenterScreen
                reportWindow.Show()
                reportWindow.RunReport()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ElementInfoSheetPrinter), "Fehler beim drucken des Elementinfoblatts.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the elements in name order and appends their rows to the shared tables, so one report
    ''' can hold several elements. Every row carries the element HID so the report can group by it.
    ''' For an empty sheet, the filled tables are then cleared down to template rows.
    ''' </summary>
    Private Sub AddReportData(ds As ISHDataSource,
                              appSpace As ApplicationSpace,
                              datasources As Dictionary(Of String, DataTable),
                              elements As List(Of PIDXEntry),
                              emptySheet As Boolean)
        Dim dtHeader As New DataTable("PIDX_HEADERDATA")
        dtHeader.Columns.Add("HID", GetType(String))
        dtHeader.Columns.Add("NAME", GetType(String))
        dtHeader.Columns.Add("FULLNAME", GetType(String))
        dtHeader.Columns.Add("PARENT_NAME", GetType(String))
        dtHeader.Columns.Add("TYPE_NAME", GetType(String))
        dtHeader.Columns.Add("TYPE_DESCR", GetType(String))
        dtHeader.Columns.Add("TYPE_UID", GetType(String))
        dtHeader.Columns.Add("STATE", GetType(String))
        dtHeader.Columns.Add("CHILDS", GetType(String))
        dtHeader.Columns.Add("INTEND", GetType(String))
        dtHeader.Columns.Add("DESCRIPTION", GetType(String))
        dtHeader.Columns.Add("COMMENT", GetType(String))
        dtHeader.Columns.Add("SERIALNR", GetType(String))
        dtHeader.Columns.Add("SERIALNR2", GetType(String))
        dtHeader.Columns.Add("AMOUNT", GetType(String))
        dtHeader.Columns.Add("PREDECESSOR", GetType(String))
        dtHeader.Columns.Add("PREDECESSOR_NAME", GetType(String))
        dtHeader.Columns.Add("REF_TEMPLATE_UID", GetType(String))
        dtHeader.Columns.Add("REF_TEMPLATE_NAME", GetType(String))
        dtHeader.Columns.Add("REF_TEMPLATE_DESCRIPTION", GetType(String))
        dtHeader.Columns.Add("REF_TEMPLATE_COMMENT", GetType(String))
        dtHeader.Columns.Add("PREVIEW_IMAGE", GetType(Byte()))

        Dim dtDatas As New DataTable("PIDX_ELEMENTDATA")
        dtDatas.Columns.Add("HID", GetType(String))
        dtDatas.Columns.Add("UID", GetType(String))
        dtDatas.Columns.Add("NAME", GetType(String))
        dtDatas.Columns.Add("NAME_DB", GetType(String))
        dtDatas.Columns.Add("FIELD_UID", GetType(String))
        dtDatas.Columns.Add("VALUE", GetType(String))

        ' Left as Nothing until the first element's assignment table is loaded; that table is then
        ' adopted as the schema for all later merges.
        Dim dtAssigns As DataTable = Nothing
        Dim dtDocuments As New DataTable("PIDX_ELEMENT_DOCUMENTS")
        dtDocuments.Columns.Add("HID", GetType(String))
        dtDocuments.Columns.Add("ID", GetType(String))
        dtDocuments.Columns.Add("CATEGORY", GetType(String))
        dtDocuments.Columns.Add("WORD", GetType(String))
        dtDocuments.Columns.Add("NAME", GetType(String))
        dtDocuments.Columns.Add("COMMENT", GetType(String))
        dtDocuments.Columns.Add("EXT", GetType(String))
        dtDocuments.Columns.Add("FIRST_ASSIGNED_IMAGE", GetType(Byte()))

        Dim dtWis As New DataTable("PIDX_WI_INSTANCES")
        dtWis.Columns.Add("HID", GetType(String))
        dtWis.Columns.Add("INTERVALL", GetType(String))
        dtWis.Columns.Add("NAME", GetType(String))
        dtWis.Columns.Add("GRUNDLAGE", GetType(String))
        dtWis.Columns.Add("BESCHREIBUNG", GetType(String))
        dtWis.Columns.Add("DATE_NEXT_MT", GetType(String))
        dtWis.Columns.Add("DATE_LAST_MT", GetType(String))
        dtWis.Columns.Add("STATUS", GetType(String))
        dtWis.Columns.Add("QUALIFIKATION", GetType(String))
        dtWis.Columns.Add("KOMMENTAR", GetType(String))
        dtWis.Columns.Add("FIRMA_NAME", GetType(String))
        dtWis.Columns.Add("FIRMA_ANSPRECH_NAME", GetType(String))
        dtWis.Columns.Add("FIRMA_POST_NAME", GetType(String))

        ' Columns of the full element row that are structural or internal. The fallback branch
        ' below never prints them as field values. Matching is against the upper-cased column
        ' name, so entries must stay upper case.
        Dim receivedColumns = New HashSet(Of String)({"UID",
                                                       "RKV_ID",
                                                       "GEWERK_ID",
                                                       "HID",
                                                       "HID_TYPEID",
                                                       "TYPE_UID",
                                                       "STATE",
                                                       "CHILDS",
                                                       "INTEND",
                                                       "NAME",
                                                       "DESCRIPTION",
                                                       "COMMENT",
                                                       "SERIALNR",
                                                       "SERIALNR2",
                                                       "AMOUNT",
                                                       "SORT_TYPE",
                                                       "SORT_EXPRESSION",
                                                       "SORT_VALUE",
                                                       "REF_TEMPLATE_UID",
                                                       "PREDECESSOR",
                                                       "AUSDAT",
                                                       "UID1",
                                                       "HID1"
                                                       })

        ' Elemente sortiert nach der Befehlshierarchie in die Ausgabe
        Dim sortedElements As PIDXEntry() = elements.Select(Function(entry) entry).OrderBy(Function(entry) DataElements.SelectFullElementName(ds, entry.HID.ToString, "/", 0)).ToArray

        ' Each entry is reloaded by HID so the header uses current data and not whatever the
        ' caller's PIDXEntry held.
        For Each elementItem As PIDXEntry In sortedElements
            Dim element As PIDXEntry = DataElements.SelectElement(ds, elementItem.HID, "")
            Dim parent As PIDXEntry = DataElements.SelectElement(ds, element.HID.Parent, "")
            ' A predecessor is looked up only when one is set; otherwise the two PREDECESSOR
            ' columns get empty strings.
            Dim pred As PIDXEntry = If(element.Predecessor IsNot Nothing,
                                       DataElements.SelectElement(ds, element.Predecessor, ""),
                                       Nothing)
            Dim row As DataRow = dtHeader.NewRow
            row("HID") = element.HID.ToString()
            row("NAME") = element.Name
            row("FULLNAME") = DataElements.SelectFullElementName(ds, element.HID.ToString(), " | ", 0)
            row("PARENT_NAME") = If(parent IsNot Nothing, parent.Name, "")
            row("TYPE_NAME") = appSpace.ObjectTypes(element.TypeId).Name
            row("TYPE_DESCR") = appSpace.ObjectTypes(element.TypeId).Description
            row("TYPE_UID") = element.TypeId
            row("STATE") = element.State
            ' CHILDS is written as a constant 1, and the REF_TEMPLATE columns are written empty
            ' for every element.
            row("CHILDS") = 1
            row("INTEND") = element.Intend
            row("DESCRIPTION") = element.Desc
            row("COMMENT") = element.Comment
            row("SERIALNR") = element.SerialNr
            row("SERIALNR2") = element.SerialNr2
            row("AMOUNT") = element.Amount
            row("PREDECESSOR") = If(pred IsNot Nothing, pred.HID.ToString(), "")
            row("PREDECESSOR_NAME") = If(pred IsNot Nothing, pred.Name, "")
            row("REF_TEMPLATE_UID") = ""
            row("REF_TEMPLATE_NAME") = ""
            row("REF_TEMPLATE_DESCRIPTION") = ""
            row("REF_TEMPLATE_COMMENT") = ""

            ' Vorschaubild lesen und zuweisen
            Dim previewImages = DataDocuments.SelectPreviewImages(ds, appSpace, element.HID.ToString())
            ' Only the first entry the dictionary enumerates is used; the loop exits right after
            ' taking it.
            If previewImages IsNot Nothing AndAlso previewImages.Count > 0 Then
                Dim previewRow As DataRow
                For Each key In previewImages.Keys
                    previewRow = previewImages(key)
                    Exit For
                Next
                Try
                    ' The Image must be stored in a variable. (Prevent License error)
                    Dim _image As Image = Nothing
                    ' The document is opened as a stream by its ID. Disposing the stream and the
                    ' image at the end of the block releases both once the scaled copy is encoded.
                    Using _stream = BLL.Documents.DocumentHelper.OpenDocumentAsStream(CInt(previewRow("ID")), ds, True)
                        _image = Image.FromStream(_stream)
                        Using _image

                    ' Bild für Preview bereitstellen
                    If _image IsNot Nothing Then
                        ' The target frame is 7.5 x 6 cm at 300 dpi: 7.5 / 2.54 * 300 = 885.8,
                        ' which becomes 886 px, and 6 / 2.54 * 300 = 708.7, which becomes 709 px.
                        Dim responseSize As New SizeF(7.5F, 6)
                        Using resultBmp As Bitmap = New Bitmap(CInt(responseSize.Width / 2.54 * 300), CInt(responseSize.Height / 2.54 * 300))


                        Using graphik As Graphics = Graphics.FromImage(resultBmp)
                        ' The frame is painted white first, so the bands left beside or above the
                        ' centred picture show white in the JPEG.
                        graphik.FillRectangle(Brushes.White, 0, 0, resultBmp.Width, resultBmp.Height)

                        ' A taller-than-wide image is scaled to the frame height and centred
                        ' horizontally. For a 1000x2000 image, the factor is 709/2000 = 0.3545, so
                        ' the width is 354.5 and the left edge is 443 - 177.25, rounded to 266.
                        If _image.Height > _image.Width Then
                            Dim heightFactor As Double = resultBmp.Height / CDbl(_image.Height)
                            Dim width As Double = _image.Width * heightFactor
                            graphik.DrawImage(_image, New Rectangle(CInt(resultBmp.Width / 2 - width / 2), 0, CInt(width), resultBmp.Height))
                        Else
                            ' Otherwise the image is scaled to the frame width and centred
                            ' vertically. For a 2000x1000 image, the factor is 886/2000 = 0.443,
                            ' so the height is 443 and the top edge is 354.5 - 221.5 = 133.
                            Dim widthFactor As Double = resultBmp.Width / CDbl(_image.Width)
                            Dim height As Double = _image.Height * widthFactor
                            graphik.DrawImage(_image, New Rectangle(0, CInt(resultBmp.Height / 2 - height / 2), resultBmp.Width, CInt(height)))
                        End If
                        row("PREVIEW_IMAGE") = ImageToBytes(resultBmp, System.Drawing.Imaging.ImageFormat.Jpeg)
                        End Using
                        End Using
                    End If
                        End Using
                    End Using
                Catch ex As Exception
                End Try
            End If

            dtHeader.Rows.Add(row)


            ' The full element row supplies the raw field values, read by column name. Type
            ' definitions from appSpace supply the display names, ids and optional converters.
            Dim fullElement As DataRow = DataElements.SelectFullElement(ds, element)
            Dim assignedFields As DataTable = DataTypes.SelectAssignedTypeTableFields(ds, element.TypeId)
            Dim converterFields = appSpace.ObjectTypes(element.TypeId).ConverterFields

            ' When the type has assigned fields, they drive the list in their own order, with one
            ' row per field the object type knows. Fields the object type does not resolve are
            ' skipped.
            If assignedFields IsNot Nothing AndAlso assignedFields.Rows.Count > 0 Then
                For Each fieldRow As DataRow In assignedFields.Rows
                    Dim filedIdx As String = fieldRow.Item("NAME").ToString()
                    If appSpace.ObjectTypes(element.TypeId).Field(filedIdx) IsNot Nothing Then
                        Dim fieldUid As String = appSpace.ObjectTypes(element.TypeId).Field(filedIdx).Id
                        Dim row2 As DataRow = dtDatas.NewRow
                        row2("HID") = element.HID.ToString()
                        row2("UID") = element.GUID.ToString()
                        row2("NAME") = appSpace.ObjectTypes(element.TypeId).Field(filedIdx).DisplayName
                        row2("NAME_DB") = appSpace.ObjectTypes(element.TypeId).Field(filedIdx).Name
                        row2("FIELD_UID") = appSpace.ObjectTypes(element.TypeId).Field(filedIdx).Id
                        ' The converter dictionary is keyed by field Id, not by column name. A
                        ' converter's output replaces the raw column value.
                        If converterFields IsNot Nothing AndAlso converterFields.ContainsKey(fieldUid) Then
                            row2("VALUE") = converterFields(fieldUid).ConverterInstance.Convert(fullElement.Item(filedIdx), Nothing, Nothing, Nothing)
                        Else
                            row2("VALUE") = fullElement.Item(filedIdx)
                        End If
                        dtDatas.Rows.Add(row2)
                    End If
                Next
            Else
                ' Datenblatt ohne Feldzuweisung wird default des TypeId erstellt
                For Each col As DataColumn In fullElement.Table.Columns
                    If (Not receivedColumns.Contains(col.ColumnName.ToUpper)) AndAlso
                        (Not IsDBNull(fullElement.Item(col.ColumnName))) AndAlso
                        fullElement.Item(col.ColumnName).ToString <> String.Empty AndAlso
                        (Not appSpace.ObjectTypes(element.TypeId).Field(col.ColumnName) Is Nothing) Then
                        Dim row2 As DataRow = dtDatas.NewRow
                        row2("HID") = element.HID.ToString()
                        row2("UID") = element.GUID.ToString()
                        Dim filedIdx As String = appSpace.ObjectTypes(element.TypeId).Field(col.ColumnName).Id
                        row2("NAME") = appSpace.ObjectTypes(element.TypeId).Field(col.ColumnName).DisplayName
                        If converterFields IsNot Nothing AndAlso converterFields.ContainsKey(filedIdx) Then
                            row2("VALUE") = converterFields(filedIdx).ConverterInstance.Convert(fullElement.Item(col.ColumnName), Nothing, Nothing, Nothing)
                        Else
                            row2("VALUE") = fullElement.Item(col.ColumnName)
                        End If
                        dtDatas.Rows.Add(row2)
                    End If
                Next
            End If

            ' Datensätze alphabetisch sortieren
            dtDatas = New DataView(dtDatas, "", "NAME", DataViewRowState.CurrentRows).ToTable()

            ' Zuweisungswerte (Info) laden
            Dim assignInfos As DataTable = DBLayer_ElementSheet.SelectElementAssignInfo(ds, New String() {element.HID.ToString()})
            ' The first result is renamed to the dataset name the report uses. Later elements are
            ' merged into it, so its columns define the assignment section.
            If dtAssigns Is Nothing Then
                dtAssigns = assignInfos
                dtAssigns.TableName = "PIDX_ELEMENT_ASSIGNS"
            Else
                dtAssigns.Merge(assignInfos)
            End If

            ' Zuweisungsdokumente
            Dim assignDocs As DataTable = DataDocuments.SelectDocuments(ds, element.HID, "")
            For Each row4 In assignDocs.Rows
                Dim addRow As DataRow = dtDocuments.NewRow
                addRow("HID") = element.HID.ToString()
                addRow("ID") = row4("ID")
                addRow("CATEGORY") = row4("CATEGORY")
                addRow("WORD") = row4("WORD")
                addRow("NAME") = row4("NAME")
                ' The document's BEZEICHNUNG column fills COMMENT, and FIRST_ASSIGNED_IMAGE is
                ' never filled here.
                addRow("COMMENT") = row4("BEZEICHNUNG")
                addRow("EXT") = row4("EXT")
                dtDocuments.Rows.Add(addRow)
            Next

            ' Maintains lesen
            Dim wis As DataTable = DBLayerWI.SelectMaintainListExtended(ds, element.TypeId, element.HID.ToString, False, False, True, True, False, False, False, False, Nothing, False)
            ' Each maintenance instance becomes one row. INTERVALL reads as "count x interval
            ' name", for example 3 and "Monate" give "3 x Monate".
            For Each wi As DataRow In wis.Rows
                Dim wiRow As DataRow = dtWis.NewRow
                wiRow("HID") = element.HID.ToString()
                wiRow("INTERVALL") = wi("INTERVALL") & " x " & wi("ITYPE_INTERVALLNAME")
                wiRow("NAME") = wi("NAME")
                wiRow("GRUNDLAGE") = wi("MTGRUNDLAGE_Name")
                wiRow("BESCHREIBUNG") = wi("DESCRIPTION")
                wiRow("DATE_NEXT_MT") = wi("INS_DATEMTFORMATTED")
                wiRow("DATE_LAST_MT") = wi("INS_DATELASTFORMATTED")
                wiRow("STATUS") = wi("INS_STATUSTEXT")
                wiRow("QUALIFIKATION") = wi("QUAL_MAIN_QUALIFICATION")
                ' The instance comment is appended after " / " only when it is non-empty.
                ' Otherwise the plain comment stands alone.
                wiRow("KOMMENTAR") = wi("COMMENT") & If(wi("INS_COMMENT").ToString <> String.Empty, " / " & wi("INS_COMMENT"), "")
                wiRow("FIRMA_NAME") = wi("FIRMA_NAME")
                ' Contact and postal contact names are resolved only when their ids are present;
                ' with a null id, or no contact found, the column stays DBNull.
                If (Not IsDBNull(wi("FirmaAnsprId"))) Then
                    Dim adrResp = BLL.FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(ds, CInt(wi("FirmaAnsprId")))
                    If adrResp IsNot Nothing Then
                        wiRow("FIRMA_ANSPRECH_NAME") = adrResp("Ansprechperson")
                    End If
                End If
                If (Not IsDBNull(wi("FirmaPostId"))) Then
                    Dim adrResp = BLL.FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(ds, CInt(wi("FirmaPostId")))
                    If adrResp IsNot Nothing Then
                        wiRow("FIRMA_POST_NAME") = adrResp("Ansprechperson")
                    End If
                End If
                dtWis.Rows.Add(wiRow)
            Next
        Next

        ' Empty-sheet mode keeps only identity and type data and turns the collected rows into
        ' blank templates. Type and HID are taken from the first header row, so this mode relies
        ' on that row for the whole sheet.
        If emptySheet Then
            ClearTable(dtHeader, {"HID", "TYPE_NAME", "TYPE_DESCR", "TYPE_UID"})
            ClearTable(dtDatas, {"HID", "NAME", "NAME_DB", "FIELD_UID"})

            ' Das VALUE Feld wird durch das Einfügen des Lookup Values neu beschriftet.
            For Each row2 In dtDatas.Rows
                ' The object type is resolved from the first header row's TYPE_UID, and each data
                ' row is matched against it by FIELD_UID.
                Dim _objectType As ObjectType = appSpace.ObjectTypes(New Guid(dtHeader.Rows(0).Item("TYPE_UID").ToString()))
                If _objectType.Fields.ContainsKey(row2("FIELD_UID").ToString()) Then
                    Dim field = _objectType.Fields(row2("FIELD_UID").ToString())
                    If field.LookupBerId <> String.Empty Then

                        Dim dt_lookupvaluetable As DataTable = DataLookup.SelectLookupValues(ds, field.LookupBerId, appSpace.Id)
                        ' For a lookup field, VALUE becomes the list of allowed values. For lookup
                        ' values A and B, the loop builds "A, B, ", TrimEnd removes the trailing
                        ' comma and space, and the result is "[A, B]".
                        row2("VALUE") = ""
                        For Each r2 As DataRow In dt_lookupvaluetable.Rows
                            row2("VALUE") &= r2("VALUE").ToString() & ", "
                        Next

                        ' Damit bei der Ersetzung des Textbausteines das Lookup Feld als Ganzes ersetzt wird zwischen eckige Klammern setzen
                        row2("VALUE") = "[" & row2("VALUE").ToString().TrimEnd(", ".ToCharArray()) & "]"

                    End If
                End If
            Next

            ' Real assignments are dropped and replaced by five blank rows for each assignment
            ' type of the application space, keeping only type id and display name.
            dtAssigns.Rows.Clear()

            ' Zuordnungsgruppen neu laden (leere Datensätze)
            Dim assignTypes = DataElements.SelectAssignTypes(ds, appSpace.Id)
            For Each row3 As DataRow In assignTypes.Rows
                For i = 0 To 4
                    Dim row As DataRow = dtAssigns.NewRow
                    row("HID") = dtHeader.Rows(0)("HID")
                    row("ASSIGN_TYPE") = row3("ID")
                    row("ASSIGN_NAME") = row3("DISPLAY_NAME")
                    dtAssigns.Rows.Add(row)
                Next
            Next

            ' Documents and maintenance instances are likewise reduced to five rows that carry
            ' only the HID, giving blank lines on the printed form.
            dtDocuments.Rows.Clear()
            For i = 0 To 4
                Dim row2 As DataRow = dtDocuments.NewRow
                row2("HID") = dtHeader.Rows(0)("HID")
                dtDocuments.Rows.Add(row2)
            Next

            dtWis.Rows.Clear()
            For i = 0 To 4
                Dim row2 As DataRow = dtWis.NewRow
                row2("HID") = dtHeader.Rows(0)("HID")
                dtWis.Rows.Add(row2)
            Next
        End If

        ' The table names serve as dictionary keys. Adding a second table with the same name into
        ' the same dictionary would throw, so each table is added once.
        datasources.Add(dtHeader.TableName, dtHeader)
        datasources.Add(dtDatas.TableName, dtDatas)
        datasources.Add(dtAssigns.TableName, dtAssigns)
        datasources.Add(dtDocuments.TableName, dtDocuments)
        datasources.Add(dtWis.TableName, dtWis)
    End Sub

    ''' <summary>
    ''' Encodes the image into a memory stream in the given format and returns the stream's bytes
    ''' for the report's Byte() image columns.
    ''' </summary>
    Private Function ImageToBytes(ByVal img As Image, format As System.Drawing.Imaging.ImageFormat) As Byte()
        Dim x As Byte()
        Using m = New IO.MemoryStream()
            img.Save(m, format)
            x = m.ToArray
        End Using
        Return x
    End Function

    ''' <summary>
    ''' Sets every column not named in excludeCols to DBNull on each row. Column names are
    ''' upper-cased before the check, so excludeCols must list upper-case names.
    ''' </summary>
    Private Sub ClearTable(dt As DataTable, excludeCols As String())
        For Each row As DataRow In dt.Rows
            For Each col As DataColumn In dt.Columns
                If Not excludeCols.Contains(col.ColumnName.ToUpper) Then
                    row(col.ColumnName) = System.DBNull.Value
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' When the report name is empty, the report is handed a copy of its data with changes
    ''' accepted, so all rows appear unchanged. For any other name, UpdatedData is not set here.
    ''' </summary>
    Private Sub UpdateReportDataSet(ByVal sender As Object, ByVal e As UpdateReportDataSetEventArgs)
        If e.ReportName.ToLower = "" Then
            e.UpdatedData = e.Data.Copy
            e.UpdatedData.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Wired to the window's ProcessSubReport event in PrintElements; the body takes no action.
    ''' </summary>
    Private Sub OnProcessSubReport(ByVal sender As Object, ByVal e As SubreportProcessingEventArgs)

    End Sub

    ''' <summary>
    ''' Wired to FormClosing in PrintElements; the body is empty, so closing the window runs no
    ''' extra code from this class.
    ''' </summary>
    Private Sub ReportFormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
    End Sub

    Private Sub CloseAllReportWindows()
    End Sub

    Private Sub UpdateReportWindows()
    End Sub

    ''' <summary>
    ''' Handlers for the window's arrange, minimize and restore events, all wired in PrintElements;
    ''' their bodies are empty.
    ''' </summary>
    Private Sub ArrangeReportWindows(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub MinimizeWindows(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub RestoreWindows(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

End Class

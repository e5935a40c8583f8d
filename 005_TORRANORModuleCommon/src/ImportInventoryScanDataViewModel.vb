' Reads inventory scan CSV files, compares the scanned inventory numbers with the inventory loaded
' for the objects named in those files, and rewrites room assignments for the rows marked for
' import. OnSelectFiles parses each file once through ReadCSV into m_FileTables and pulls its
' object keys into m_FileObjekte, and GetDistinctObjekte merges these into m_Objekte. OnReadFiles
' then reloads the inventory for those objects and runs AnalyseTable per file, which sets SORT
' codes and publishes AnalysedData. It also stores every dated scan row under one new import GUID.
' Import, protocol save and Excel export all work on AnalysedData, so they only become available
' after files have been read, and import and the database protocol are each enabled once per read.
Imports ISH.XMLStructure
Imports TORRANOR.Framework
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers
Imports TORRANOR.Framework.Core.DataLayers
Imports System.IO
Imports System.Text
Imports ISH.BLL.RaumConverter

Public Class ImportInventoryScanDataViewModel
    Inherits DialogViewModel

    ''' <summary>
    ''' Full paths of the chosen CSV files in the order they were added; the same paths are the keys
    ''' of the two dictionaries below.
    ''' </summary>
    Private m_SelectedFiles As New List(Of String)
    ''' <summary>
    ''' Parsed table for each selected path, filled when the file is added, so OnReadFiles analyses
    ''' the contents as they were at selection time.
    ''' </summary>
    Private m_FileTables As New Dictionary(Of String, DataTable)
    ''' <summary>
    ''' For each file, the distinct 10-character object keys found in its first column, as found by
    ''' GetObjekteFromTable.
    ''' </summary>
    Private m_FileObjekte As New Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Sorted union of every file's object keys; it decides which inventory is loaded and which
    ''' first-column values AnalyseTable treats as room markers.
    ''' </summary>
    Private m_Objekte As New List(Of String)
    Private m_SelectedImportRows As IEnumerable(Of DataRowView)
    Private m_Scans As DataView
    ''' <summary>
    ''' Merged inventory of all objects plus the scan columns; AnalysedData is its DefaultView.
    ''' </summary>
    Private m_Inventar As DataTable
    Private m_AnalysedData As DataView


    ''' <summary>
    ''' Import flag given to SORT "020" rows, applied both when the inventory is loaded and whenever
    ''' the property changes.
    ''' </summary>
    Private m_ImportNotScanned As Boolean = True

    ''' <summary>
    ''' One GUID per OnReadFiles run, shared by the scan rows inserted in that run and by the
    ''' protocol saved from it.
    ''' </summary>
    Private m_ActualImportID As Guid
    Public Property SelectedFiles As List(Of String)
        Get
            Return Me.m_SelectedFiles
        End Get
        Set(value As List(Of String))
            Me.m_SelectedFiles = value
            OnPropertyChanged("SelectedFiles")
        End Set
    End Property

    Public ReadOnly Property ObjekteStr As String
        Get
            Dim tList As New List(Of String)
            For Each tObjekt As String In Me.m_Objekte
                ' The first six characters of the key go to GetLiegDaten and the whole key to
                ' GetObjektDaten, e.g. "ABCDEF-123" uses "ABCDEF"; keys from GetObjekteFromTable
                ' are always ten characters, so Substring has enough input.
                Dim tStr As String = ISH.BLL.FMLiegenschaftsLayer.GetLiegDaten(Me.m_ds, tObjekt.Substring(0, 6), False, False) & " - " & ISH.BLL.FMObjektLayer.GetObjektDaten(Me.m_ds, tObjekt, False)
                tList.Add(tStr)
            Next
            Return Join(tList.ToArray(), ", ")
        End Get
    End Property

    Public Property SelectedImportRows As IEnumerable(Of DataRowView)
        Get
            Return Me.m_SelectedImportRows
        End Get
        Set(value As IEnumerable(Of DataRowView))
            Me.m_SelectedImportRows = value
            ' Selection changes decide whether the check and uncheck commands may run, so their
            ' enablement is refreshed here.
            RaiseCanExecuteChanged()
            OnPropertyChanged("SelectedImportRows")
        End Set
    End Property
    Public Property Scans As DataView
        Get
            Return Me.m_Scans
        End Get
        Set(value As DataView)
            Me.m_Scans = value
            OnPropertyChanged("Scans")
        End Set
    End Property
    Public Property AnalysedData As DataView
        Get
            Return Me.m_AnalysedData
        End Get
        Set(value As DataView)
            Me.m_AnalysedData = value
            OnPropertyChanged("AnalysedData")
        End Set
    End Property

    Public ReadOnly Property Count As Integer
        Get
            ' Stays 0 until an analysis has produced AnalysedData.
            Dim tCount As Integer
            If Me.m_AnalysedData IsNot Nothing Then
                tCount = Me.m_AnalysedData.Count
            End If
            Return tCount
        End Get
    End Property

    Public ReadOnly Property CountNotFound As Integer
        Get
            Dim tCount As Integer
            If Me.m_AnalysedData IsNot Nothing Then
                ' "010" is the code AnalyseTable gives to scanned numbers with no inventory row.
                tCount = (From tRow As DataRowView In Me.m_AnalysedData
                          Where tRow("SORT") = "010"
                          Select tRow).Count
            End If
            Return tCount
        End Get
    End Property
    Public ReadOnly Property CountNotScanned As Integer
        Get
            Dim tCount As Integer
            If Me.m_AnalysedData IsNot Nothing Then
                ' AnalyseTable never writes "020"; such rows keep the code they had in the loaded
                ' inventory.
                tCount = (From tRow As DataRowView In Me.m_AnalysedData
                          Where tRow("SORT") = "020"
                          Select tRow).Count
            End If
            Return tCount
        End Get
    End Property
    Public ReadOnly Property CountRoomChanged As Integer
        Get
            Dim tCount As Integer
            If Me.m_AnalysedData IsNot Nothing Then
                ' "030" marks a matched row whose scanned room differs from RKV_ID.
                tCount = (From tRow As DataRowView In Me.m_AnalysedData
                          Where tRow("SORT") = "030"
                          Select tRow).Count
            End If
            Return tCount
        End Get
    End Property
    Public ReadOnly Property CountNothingChanged As Integer
        Get
            Dim tCount As Integer
            If Me.m_AnalysedData IsNot Nothing Then
                ' "040" marks a matched row whose scanned room equals RKV_ID.
                tCount = (From tRow As DataRowView In Me.m_AnalysedData
                          Where tRow("SORT") = "040"
                          Select tRow).Count
            End If
            Return tCount
        End Get
    End Property
    Public Property ImportNotScanned As Boolean
        Get
            Return Me.m_ImportNotScanned
        End Get
        Set(value As Boolean)
            Me.m_ImportNotScanned = value
            ' The new value is pushed onto every "020" row already analysed, so the property works
            ' as a bulk toggle for those rows.
            If Me.m_AnalysedData IsNot Nothing Then
                For Each tRow As DataRowView In Me.m_AnalysedData
                    If tRow("SORT") = "020" Then tRow("Import") = value
                Next
            End If
            OnPropertyChanged("ImportNotScanned")
        End Set
    End Property

    ''' <summary>
    ''' Aktuelles Aufgrund zurück geben 
    ''' </summary>
    Public ReadOnly Property CurrentElementText As String
        Get
            ' A PIDXViewEntry with an empty OriginalHID is shown by its own Name. Otherwise the
            ' recursive name path is built from OriginalHID for a PIDXViewEntry, or from HID for
            ' any other element, with parts joined by " - ".
            If m_SelectedElement IsNot Nothing Then
                If TypeOf m_SelectedElement Is PIDXViewEntry AndAlso CType(m_SelectedElement, PIDXViewEntry).OriginalHID = String.Empty Then  'Defekt-Abbild
                    CurrentElementText = m_SelectedElement.Name
                Else
                    CurrentElementText = DataElements.SelectRecursiveNameFromElement(m_ds, If(TypeOf m_SelectedElement Is PIDXViewEntry, CType(m_SelectedElement, PIDXViewEntry).OriginalHID, m_SelectedElement.HID), " - ")
                End If
            Else
                CurrentElementText = "(keine Auswahl)"
            End If
        End Get
    End Property

    Public Property ProtocolItems As New List(Of String)
    Private m_RoomConverter As New ISH.BLL.RaumConverter


    Public Sub New(ByVal container As Unity.IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Each key pairs an execute handler with its can-execute check; the check command reuses
        ' the uncheck command's can-execute, so both need a non-empty row selection.
        Try
            ' Kommandos laden
            CMD.Add("CommandSelectFiles", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSelectFiles, AddressOf OnCanSelectFiles))
            CMD.Add("CommandImportData", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnImportData, AddressOf OnCanImportData))
            CMD.Add("CommandClose", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnClose, AddressOf OnCanClose))
            CMD.Add("CommandSaveProtocolDB", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSaveProtocolDB, AddressOf OnCanSaveProtocolDB))
            CMD.Add("CommandSaveProtocolExcel", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnSaveProtocolExcel, AddressOf OnCanSaveProtocolExcel))
            CMD.Add("CommandReadFiles", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnReadFiles, AddressOf OnCanReadFiles))
            CMD.Add("CommandRemoveFile", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)(AddressOf OnRemoveFile, AddressOf OnCanRemoveFile))
            CMD.Add("CommandCheckImportRows", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnCheckImportRows, AddressOf OnCanUnCheckImportRows))
            CMD.Add("CommandUnCheckImportRows", New Microsoft.Practices.Prism.Commands.DelegateCommand(Of String)(AddressOf OnUnCheckImportRows, AddressOf OnCanUnCheckImportRows))

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(MatrixAssignViewModel), "Fehler beim laden der Dokumentenübersicht.", ex)
        End Try

    End Sub

    Protected Overrides Sub OnCommandExecuted(ByVal e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        ' Any executed command can change the state the can-execute checks read, so enablement and
        ' the element text are refreshed after each one.
        RaiseCanExecuteChanged()
        OnPropertyChanged("CurrentElementText")
    End Sub

    Private Sub LoadInventar()
        ' One table is loaded per object key and merged into the first, giving a single inventory
        ' for all objects in the files.
        If m_Objekte.Count > 0 Then
            ' Resetting here drops the previous run's added "010" rows and scan values, so
            ' rereading starts from the stored inventory.
            Me.m_Inventar = Nothing
            For Each tObj As String In Me.m_Objekte
                Dim tTable As DataTable = ITDoc.DBLayerInventar.SelectInventoryForRKVID(Me.m_ds, tObj)
                If Me.m_Inventar Is Nothing Then
                    Me.m_Inventar = tTable
                Else
                    Me.m_Inventar.Merge(tTable)
                End If
            Next
            For Each tRow As DataRow In Me.m_Inventar.Rows
                If tRow("SORT") = "020" Then
                    tRow("Import") = Me.m_ImportNotScanned
                End If
            Next
            ' Columns that AnalyseTable writes are added only when the loaded table lacks them.
            If Not m_Inventar.Columns.Contains("ScannedRoomID") Then m_Inventar.Columns.Add("ScannedRoomID")
            If Not m_Inventar.Columns.Contains("ScannedRoom") Then m_Inventar.Columns.Add("ScannedRoom")
            If Not m_Inventar.Columns.Contains("SORT") Then m_Inventar.Columns.Add("SORT")
            If Not m_Inventar.Columns.Contains("Filename") Then m_Inventar.Columns.Add("Filename")
        Else
            ' With no object keys there is no inventory, and AnalyseTable then does nothing.
            Me.m_Inventar = Nothing

        End If

    End Sub
    Private Function OnCanRemoveFile(ByVal param As String) As Boolean
        Return param <> String.Empty
    End Function
    Private Sub OnRemoveFile(ByVal param As String)
        ' Unknown paths are ignored; AnalysedData is left as it is until the files are read again.
        If SelectedFiles.Contains(param) Then
            SelectedFiles.Remove(param)
            Me.m_FileTables.Remove(param)
            Me.m_FileObjekte.Remove(param)
            ' Setting the property to Nothing and back raises PropertyChanged twice, so bindings
            ' refresh even though the same List instance is kept.
            Dim tList As List(Of String) = SelectedFiles
            SelectedFiles = Nothing
            SelectedFiles = tList
            ' The object keys are rebuilt so that keys found only in the removed file disappear.
            GetDistinctObjekte()
        End If
    End Sub

    Private Function OnCanSelectFiles(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OnSelectFiles(ByVal param As Object)
        Try
            Dim tOFD As New System.Windows.Forms.OpenFileDialog
            tOFD.Filter = "*.csv|*.csv"
            tOFD.Multiselect = True
            If tOFD.ShowDialog = Windows.Forms.DialogResult.OK Then
                If tOFD.FileNames.Length > 0 Then
                    For Each tFile As String In tOFD.FileNames
                        ' A path that is already selected is skipped, so each file is parsed once
                        ' and the dictionary Add calls never see a duplicate key.
                        If Not SelectedFiles.Contains(tFile) Then
                            ' Read without a header row, so the columns are named Col_0, Col_1 and
                            ' so on, which OnReadFiles relies on.
                            Dim dt As DataTable = ReadCSV(tFile, False)
                            Me.m_FileTables.Add(tFile, dt)
                            Me.m_FileObjekte.Add(tFile, GetObjekteFromTable(dt))
                            SelectedFiles.Add(tFile)
                        End If
                    Next
                End If
                ' Same Nothing-and-back reassignment as in OnRemoveFile, to make bound lists show
                ' the added files.
                Dim tList As List(Of String) = SelectedFiles
                SelectedFiles = Nothing
                SelectedFiles = tList
                GetDistinctObjekte()
            End If
            Me.RaiseCanExecuteChanged()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ImportInventoryScanDataViewModel), "Fehler beim hinzufügen der Dateien.", ex)

        End Try
    End Sub

    Private Function GetObjekteFromTable(ByVal dt As DataTable) As List(Of String)
        Dim tObjekte As New List(Of String)
        For Each tRow As DataRow In dt.Rows
            ' A first-column value counts as an object key when it has at least ten characters and
            ' a '-' at index 6; only its first ten are kept, e.g. "ABCDEF-123.R04" yields
            ' "ABCDEF-123".
            Dim tStr As String = tRow.Item(0).ToString
            If tStr.Length >= 10 Then
                If tStr.Substring(6, 1) = "-" Then
                    If tObjekte.Contains(Left(tStr, 10)) = False Then tObjekte.Add(Left(tStr, 10))
                End If
            End If
        Next
        Return tObjekte
    End Function


    Private Sub GetDistinctObjekte()
        ' Rebuilt from scratch each time, so it always matches the files still selected.
        Me.m_Objekte.Clear()
        For Each tValues As List(Of String) In Me.m_FileObjekte.Values
            For Each tName As String In tValues
                If Me.m_Objekte.Contains(tName) = False Then
                    Me.m_Objekte.Add(tName)
                End If
            Next
        Next
        Me.m_Objekte.Sort()
        OnPropertyChanged("ObjekteStr")
    End Sub

    Private Sub AnalyseTable(dt As DataTable, Filename As String)
        If dt IsNot Nothing AndAlso Me.m_Inventar IsNot Nothing Then
            Dim tRoomID As String = ""
            ' Rows are walked from last to first, so a room-marker row applies to the rows before
            ' it in the file. For file rows INV1, INV2, ROOM-A, INV3, ROOM-B, INV3 gets ROOM-B and
            ' INV1 and INV2 get ROOM-A; rows after the last marker get an empty room.
            For i = dt.Rows.Count - 1 To 0 Step -1
                Dim tInvRow As DataRow = dt.Rows(i)
                If Me.m_Objekte.Contains(Left(tInvRow(0).ToString, 10)) Then
                    tRoomID = tInvRow(0).ToString
                Else
                    ' Single quotes are doubled so the inventory number is a valid string literal
                    ' in the DataTable filter expression.
                    Dim tExistingInvRows() As DataRow = Me.m_Inventar.Select("Inventarnummer = '" & tInvRow(0).ToString.Replace("'", "''") & "'")
                    ' Only a unique match that is not an added "010" row is updated. If a number
                    ' appears twice in a file, the earlier line is processed last and its room
                    ' wins; two or more inventory matches leave the row untouched.
                    If tExistingInvRows.Length = 1 AndAlso tExistingInvRows(0)("SORT").ToString <> "010" Then
                        tExistingInvRows(0)("ScannedRoomID") = tRoomID
                        tExistingInvRows(0)("ScannedRoom") = Me.m_RoomConverter.Convert(tRoomID, GetType(String), Nothing, Nothing)
                        tExistingInvRows(0)("Import") = True
                        ' The current room RKV_ID is compared with the scanned room to pick "040"
                        ' (unchanged) or "030" (moved).
                        If tExistingInvRows(0)("RKV_ID") = tRoomID Then
                            tExistingInvRows(0)("SORT") = "040"
                            tExistingInvRows(0)("Action") = "keine Änderung"
                        Else
                            tExistingInvRows(0)("SORT") = "030"
                            tExistingInvRows(0)("Action") = "Raum geändert"
                        End If
                        tExistingInvRows(0)("Filename") = Filename
                    ElseIf tExistingInvRows.Length = 0 Then
                        Dim tNewRow As DataRow = Me.m_Inventar.NewRow
                        tNewRow("Inventarnummer") = tInvRow(0).ToString
                        tNewRow("ScannedRoomID") = tRoomID
                        tNewRow("ScannedRoom") = Me.m_RoomConverter.Convert(tRoomID, GetType(String), Nothing, Nothing)
                        tNewRow("Import") = False
                        tNewRow("SORT") = "010"
                        tNewRow("Action") = "Neues Inventar (kann nicht importiert werden)"
                        tNewRow("Filename") = Filename
                        Me.m_Inventar.Rows.Add(tNewRow)
                    End If
                End If
            Next
            ' Committing makes the added and changed rows Unchanged, so the table holds no pending
            ' edits when it is shown and saved.
            Me.m_Inventar.AcceptChanges()
            Dim tView As DataView = Me.m_Inventar.DefaultView
            ' Sorting by the code string groups the rows in the order 010, 020, 030, 040.
            tView.Sort = "SORT"
            AnalysedData = tView
            ' A finished analysis enables one import and one database protocol save.
            m_AllowImport = True
            m_AllowSaveProtocoll = True
        End If
        Me.RaiseCanExecuteChanged()
    End Sub

    Private m_AllowImport As Boolean = False
    Private Function OnCanImportData(ByVal param As Object) As Boolean
        ' Needs both a fresh analysis and permission for the matching application command.
        Return m_AllowImport AndAlso m_AppSpace.GetCommand(Commands.INV_ImportQRCodeScanData_Import).CanExecute(Nothing)
    End Function

    Private Sub OnImportData(ByVal param As Object)
        If AnalysedData IsNot Nothing Then
            For Each tRow As DataRowView In AnalysedData
                ' Only rows checked for import and whose scanned room differs from RKV_ID are
                ' touched. With both rooms set, the old assignment of ORIG_HID to RKV_ID is
                ' deleted and a new one to ScannedRoomID is inserted. With an empty scanned room,
                ' only the old one is deleted. A row with an empty RKV_ID but a scanned room
                ' matches neither branch and is left as it is.
                If CBool(tRow("Import")) Then
                    If tRow("RKV_ID").ToString <> tRow("ScannedRoomID").ToString Then
                        If tRow("RKV_ID").ToString <> String.Empty AndAlso tRow("ScannedRoomID").ToString <> String.Empty Then
                            DataElements.DeleteAssign(m_ds, FixedGUIDs.INV_RaumzuweisungAssignUID, tRow("ORIG_HID").ToString, tRow("RKV_ID").ToString, m_AppSpace.SecurityProvider.UID)
                            DataElements.InsertAssign(m_AppSpace.SecurityProvider.UID, m_ds, FixedGUIDs.INV_RaumzuweisungAssignUID, tRow("ORIG_HID").ToString, tRow("ScannedRoomID").ToString)
                        ElseIf tRow("ScannedRoomID").ToString = String.Empty Then
                            DataElements.DeleteAssign(m_ds, FixedGUIDs.INV_RaumzuweisungAssignUID, tRow("ORIG_HID").ToString, tRow("RKV_ID").ToString, m_AppSpace.SecurityProvider.UID)
                        End If

                    End If
                End If
            Next
        End If
        ' Import stays disabled until files are read and analysed again.
        m_AllowImport = False
        Me.RaiseCanExecuteChanged()
    End Sub
    Private Function OnCanReadFiles(ByVal param As Object) As Boolean
        Return SelectedFiles.Count > 0
    End Function
    Private Sub OnReadFiles(ByVal param As Object)

        ' Reloading first gives every run a clean inventory, even when the same files are read
        ' twice.
        LoadInventar()
        ' A new GUID ties this run's scan rows to the protocol saved for it.
        m_ActualImportID = Guid.NewGuid
        For Each tFile As String In SelectedFiles
            Dim dt As DataTable = m_FileTables(tFile)
            ' Each call analyses against the same m_Inventar, so results from all files accumulate
            ' in one table.
            AnalyseTable(dt, tFile)
            If dt IsNot Nothing Then
                For Each tRow As DataRow In dt.Rows
                    Dim tDate As DateTime
                    ' Only rows whose fifth column parses as a date are stored, using Col_0 and
                    ' Col_3 with that date and the file path.
                    If DateTime.TryParse(tRow("Col_4").ToString, tDate) Then
                        ITDoc.DBLayerInventar.InsertScanRow(Me.m_ds, tRow("Col_0"), tRow("Col_3"), tDate, tFile, m_ActualImportID)
                    End If

                Next
            End If

        Next
        ' The counters are computed on read, so they are notified once after all files are
        ' analysed.
        OnPropertyChanged("Count")
        OnPropertyChanged("CountNotFound")
        OnPropertyChanged("CountNotScanned")
        OnPropertyChanged("CountRoomChanged")
        OnPropertyChanged("CountNothingChanged")
    End Sub
    Private Function OnCanClose(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OnClose(ByVal param As Object)
        ' Closing is reported as a cancel to the dialog host.
        MyBase.RaiseCancelEvent(Me, EventArgs.Empty)
    End Sub
    Private m_AllowSaveProtocoll As Object = False

    Private Function OnCanSaveProtocolDB(ByVal param As Object) As Boolean
        Return AnalysedData IsNot Nothing AndAlso m_AllowSaveProtocoll AndAlso m_AppSpace.GetCommand(Commands.INV_ImportQRCodeScanData_ProtocolToDB).CanExecute(Nothing)
    End Function

    Private Sub OnSaveProtocolDB(ByVal param As Object)

        ' The whole underlying table is saved, not only the sorted view, under the GUID of the
        ' last read.
        ITDoc.DBLayerInventar.SaveProtocol(m_ds, AnalysedData.Table, m_ActualImportID)
        ' Only one database protocol per analysis; the next read enables it again.
        m_AllowSaveProtocoll = False
        Me.RaiseCanExecuteChanged()
    End Sub
    Private Function OnCanSaveProtocolExcel(ByVal param As Object) As Boolean
        Return AnalysedData IsNot Nothing AndAlso m_AppSpace.GetCommand(Commands.INV_ImportQRCodeScanData_ProtocolToExcel).CanExecute(Nothing)
    End Function

    Private Sub OnSaveProtocolExcel(ByVal param As Object)
        ' Each column name is used as its own header, and the dictionary check keeps the Add calls
        ' from throwing on repeated names.
        Dim tDict As New Dictionary(Of String, String)
        For Each tCol As DataColumn In AnalysedData.Table.Columns
            If Not tDict.ContainsKey(tCol.ColumnName) Then
                tDict.Add(tCol.ColumnName, tCol.ColumnName)
            End If
        Next
        ' ToTable copies the rows in the view's SORT order, so the export is grouped the same way
        ' as the grid.
        Auftrag.Core.ExcelExporter.ExportToExcel(AnalysedData.ToTable, tDict, Nothing, False)
        RaiseCanExecuteChanged()
    End Sub
    Private Function OnCanUnCheckImportRows(ByVal param As Object) As Boolean
        Return Me.m_SelectedImportRows IsNot Nothing AndAlso Me.m_SelectedImportRows.Count > 0
    End Function
    Private Sub OnUnCheckImportRows(ByVal param As Object)
        For Each tRowView As DataRowView In Me.m_SelectedImportRows
            ' Only the rows currently selected in the grid are changed; the other rows keep their
            ' flags.
            tRowView("Import") = False
        Next
    End Sub
    Private Sub OnCheckImportRows(ByVal param As Object)
        For Each tRowView As DataRowView In Me.m_SelectedImportRows
            ' Counterpart of the uncheck command; a checked row is acted on by OnImportData only
            ' if its rooms differ.
            tRowView("Import") = True
        Next
    End Sub

    ''' <summary>
    ''' Parses a comma-separated file with quoted fields in the system default encoding into a
    ''' DataTable of string columns.
    ''' </summary>
    Public Shared Function ReadCSV(ByVal File As String, ByVal firstRowColumnHeaders As Boolean) As DataTable
        Dim dt As New System.Data.DataTable


        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(File, Encoding.Default)

            MyReader.SetDelimiters(",")
            MyReader.HasFieldsEnclosedInQuotes = True

            While Not MyReader.EndOfData
                ' A header row is taken only when requested and only from the first line; its
                ' fields become the column names.
                If MyReader.LineNumber = 1 AndAlso firstRowColumnHeaders Then
                    For Each field As String In MyReader.ReadFields()
                        dt.Columns.Add(field)
                    Next
                Else
                    Dim tRow As String() = MyReader.ReadFields()
                    ' Without a header, the first data row fixes the column count as Col_0 to
                    ' Col_n; a later row with more fields than that cannot be assigned to
                    ' ItemArray.
                    If dt.Columns.Count = 0 Then     'keine definierte Tabellenstruktur
                        For i = 0 To tRow.Length - 1
                            dt.Columns.Add("Col_" & i)
                        Next
                    End If
                    Dim dr As DataRow = dt.NewRow
                    dr.ItemArray = tRow
                    dt.Rows.Add(dr)
                End If
            End While
            MyReader.Close()
        End Using
        ' Rows are committed so the returned table holds no pending additions.
        dt.AcceptChanges()
        Return dt
    End Function

End Class

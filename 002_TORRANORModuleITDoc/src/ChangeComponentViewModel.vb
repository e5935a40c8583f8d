' Backs a view for swapping IT component numbers, either one pair at a time through OldNumber and
' NewNumber or in batches through MultiChangeComponentTable, and for moving a component into or
' out of a storage location (Lager). Each number that is typed or picked is checked through
' DBLayerITDoc and turned into a message, and each change re-evaluates which commands are enabled.
' Batch rows are filled from tree nodes or from a two-column CSV file. m_NumberList and
' m_DoubleNumbers track the numbers placed in the table so that Validation can flag empty and
' duplicate cells, and the batch command stays disabled while any row has errors. After a
' successful change the object trees of the application space are reloaded and History is queried
' again.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Prism.Commands
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports ISH

Public Class ChangeComponentViewModel
    Inherits ViewModelBase

    Private m_OldNumber As String
    Private m_NewNumber As String
    Private m_Lager As DataView
    Private m_OldNumberMessage As String
    Private m_NewNumberMessage As String
    Private m_ComponentNumbers As DataView

    ''' <summary>
    ''' Each row pairs a left and a right component, and each side keeps name, HID, number and the
    ''' node itself; the columns are added in InitMultiChangeTable.
    ''' </summary>
    Private _MultiChangeComponentTable As New DataTable()

    Public Property Lager As DataView
        Get
            Return m_Lager
        End Get
        Set(value As DataView)
            m_Lager = value
            OnPropertyChanged("Lager")
        End Set
    End Property

    Public Property OldNumber As String
        Get
            Return m_OldNumber
        End Get
        Set(value As String)
            m_OldNumber = value
            ' An empty value clears the message without a database lookup, while any other value
            ' is looked up and the result is turned into text by GetNumberMessage; command states
            ' are refreshed because several CanExecute checks depend on this value.
            If OldNumber <> String.Empty Then
                OldNumberMessage = GetNumberMessage(DBLayerITDoc.IsKomponentennummerExistingUnique(m_ds, OldNumber))
            Else
                OldNumberMessage = ""
            End If
            RaiseCanExecuteChanged()
            OnPropertyChanged("OldNumber")
        End Set
    End Property
    Public Property NewNumber As String
        Get
            Return m_NewNumber
        End Get
        Set(value As String)
            m_NewNumber = value
            ' Same handling as OldNumber, so the message always matches the current value.
            If NewNumber <> String.Empty Then
                NewNumberMessage = GetNumberMessage(DBLayerITDoc.IsKomponentennummerExistingUnique(m_ds, NewNumber))
            Else
                NewNumberMessage = ""
            End If
            RaiseCanExecuteChanged()
            OnPropertyChanged("NewNumber")
        End Set
    End Property
    Public Property OldNumberMessage As String
        Get
            Return m_OldNumberMessage
        End Get
        Set(value As String)
            m_OldNumberMessage = value
            OnPropertyChanged("OldNumberMessage")
        End Set
    End Property
    Public Property NewNumberMessage As String
        Get
            Return m_NewNumberMessage
        End Get
        Set(value As String)
            m_NewNumberMessage = value
            OnPropertyChanged("NewNumberMessage")
        End Set
    End Property

    Public Property ComponentNumbers As DataView
        Get
            Return m_ComponentNumbers
        End Get
        Set(value As DataView)
            m_ComponentNumbers = value
            OnPropertyChanged("ComponentNumbers")
        End Set
    End Property

    Public ReadOnly Property MultiChangeComponentTable As DataTable
        Get
            Return _MultiChangeComponentTable
        End Get
    End Property

    ''' <summary>
    ''' The table columns must exist before anything can add rows. The storage list, the number list
    ''' and the history are loaded once here, and CommandReloadComponentNumbers later re-queries
    ''' only the number list.
    ''' </summary>
    Public Sub New(container As Unity.IUnityContainer, appSpace As TORRANOR.Framework.Core.ApplicationSpace, eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)
        InitMultiChangeTable()
        LoadLager()
        QueryComponentNumbers()
        RegisterCommand(Of Object)("UnStoreComponentCommand", AddressOf OnUnStoreComponent, AddressOf OnCanUnStoreComponent)
        RegisterCommand(Of Object)("CommandMultiChangeComponent", AddressOf OnMultiChangeComponent, AddressOf OnCanMultiChangeComponent)
        RegisterCommand(Of Object)("CommandImportCSV", AddressOf OnImportCSV, AddressOf OnCanImportCSV)
        RegisterCommand(Of Object)("CommandReloadComponentNumbers", AddressOf QueryComponentNumbers)
        QueryHistory()
    End Sub


    Private Sub QueryComponentNumbers()
        ComponentNumbers = DBLayerITDoc.SelectAllComponentNumbers(m_ds).DefaultView
    End Sub

    ''' <summary>
    ''' Re-evaluates every command after any command has run, because running one can change what
    ''' the others are allowed to do.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        Me.RaiseCanExecuteChanged()

    End Sub

    Private m_History As DataView
    Public Property History As DataView
        Get
            Return m_History
        End Get
        Set(value As DataView)
            m_History = value
            OnPropertyChanged("History")
        End Set
    End Property

    Private Sub QueryHistory()
        History = DBLayerITDoc.SelectChangeHistory(m_ds).DefaultView
    End Sub


    Private Sub LoadLager()
        Lager = DBLayerITDoc.SelectLager(m_ds).DefaultView
    End Sub

    Private Sub InitMultiChangeTable()
        MultiChangeComponentTable.Columns.Add("Left_Name")
        MultiChangeComponentTable.Columns.Add("Left_HID")
        MultiChangeComponentTable.Columns.Add("Left_Num")
        MultiChangeComponentTable.Columns.Add("Left_Node")
        MultiChangeComponentTable.Columns.Add("Right_Name")
        MultiChangeComponentTable.Columns.Add("Right_HID")
        MultiChangeComponentTable.Columns.Add("Right_Num")
        MultiChangeComponentTable.Columns.Add("Right_Node")

        ' Deleting a row releases both of its numbers from the tracking lists and re-runs
        ' Validation, so a duplicate that only existed because of the deleted row loses its error.
        AddHandler MultiChangeComponentTable.RowDeleting, Sub(sender As Object, e As DataRowChangeEventArgs)
                                                              RemoveNumber(e.Row("Left_Num").ToString)
                                                              RemoveNumber(e.Row("Right_Num").ToString)
                                                              Validation()
                                                          End Sub

    End Sub

    ''' <summary>
    ''' m_NumberList holds one entry per number placed in the table, duplicates included, and
    ''' m_DoubleNumbers holds each number that occurs more than once; for example, adding A, B, A
    ''' gives [A, B, A] and [A].
    ''' </summary>
    Private m_NumberList As List(Of String) = New List(Of String)
    Private m_DoubleNumbers As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Each node starts a new row with only one side filled; the other side's columns stay DBNull
    ''' until UpdateMultiChangeNodeRow is called for that row, and Validation reports them as having
    ''' no number.
    ''' </summary>
    Public Sub AddMultiChangeNodes(sideLeft As Boolean, nodes As PIDXNode())
        For Each node In nodes
            Dim row = MultiChangeComponentTable.NewRow
            UpdateMultiChangeNodeRow(sideLeft, row, node)
            MultiChangeComponentTable.Rows.Add(row)
        Next
    End Sub

    ''' <summary>
    ''' Fills one side of a row and keeps the tracking lists in step: for a view entry the original
    ''' HID is used, the number is read for that HID, the number the side held before is released,
    ''' and the new one is recorded, entering m_DoubleNumbers if it was already present.
    ''' </summary>
    Public Sub UpdateMultiChangeNodeRow(sideLeft As Boolean, row As DataRow, node As PIDXNode)
        Dim hid As String = node.HID
        If TypeOf (node.PIDXElement) Is PIDXViewEntry Then
            hid = DirectCast(node.PIDXElement, PIDXViewEntry).OriginalHID
        End If
        Dim number = DBLayerITDoc.GetKomponentenNummerFromHID(m_ds, hid)
        Dim prefix As String = If(sideLeft, "Left_", "Right_")

        row(String.Format("{0}Name", prefix)) = node.Name
        row(String.Format("{0}HID", prefix)) = hid
        row(String.Format("{0}Node", prefix)) = node
        ' Read before overwriting so the replaced number can be released; on a fresh row this cell
        ' is DBNull, which ToString turns into an empty string.
        Dim oldNumber As String = row(String.Format("{0}Num", prefix)).ToString()
        row(String.Format("{0}Num", prefix)) = number
        RemoveNumber(oldNumber)
        If m_NumberList.Contains(number) AndAlso Not m_DoubleNumbers.Contains(number) Then
            m_DoubleNumbers.Add(number)
        End If
        m_NumberList.Add(number)

    End Sub
    ''' <summary>
    ''' Drops one occurrence and un-flags the number once fewer than two remain. Example: removing A
    ''' from [A, A, B] leaves [A, B] with one A, so A leaves m_DoubleNumbers; with three A's it
    ''' would stay flagged.
    ''' </summary>
    Private Sub RemoveNumber(Number As String)
        m_NumberList.Remove(Number)
        If m_NumberList.Where(Function(Num) Num = Number).Count < 2 Then
            m_DoubleNumbers.Remove(Number)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds all row errors from scratch. Existing errors are cleared first so fixed cells lose
    ''' their marks, then empty number cells get "Keine Nummer" and every cell holding a number from
    ''' m_DoubleNumbers gets "Nummer bereits vorhanden". Rows in Deleted state are skipped; after
    ''' AcceptChanges, deleting a row leaves it in Rows marked Deleted.
    ''' </summary>
    Friend Sub Validation()

        Dim ListRowWithExceptions As List(Of DataRow) = MultiChangeComponentTable.GetErrors.ToList
        ListRowWithExceptions.ForEach(Sub(dr) dr.ClearErrors)

        Dim rowstoCheck = (From dr As DataRow In MultiChangeComponentTable.Rows Where (dr.RowState <> DataRowState.Deleted) AndAlso (IsDBNull(dr("Left_Num")) Or IsDBNull(dr("Right_Num"))) Select dr)


        'Check if any null values
        ListRowWithExceptions = rowstoCheck.ToList
        ListRowWithExceptions.ForEach(Sub(dr)
                                          If IsDBNull(dr("Left_Num")) Then
                                              dr.SetColumnError("Left_Num", "Keine Nummer")
                                          End If
                                          If IsDBNull(dr("Right_Num")) Then
                                              dr.SetColumnError("Right_Num", "Keine Nummer")
                                          End If
                                      End Sub)

        For Each Num In m_DoubleNumbers
            Dim RowsWithException = From dr As DataRow In MultiChangeComponentTable.Rows Where (dr.RowState <> DataRowState.Deleted) AndAlso (dr("Left_Num").ToString = Num Or dr("Right_Num").ToString = Num) Select dr

            Dim ListRowWithExceptionsDd = RowsWithException.ToList
            ListRowWithExceptionsDd.ForEach(Sub(dr)
                                                If dr("Left_Num").ToString = Num Then
                                                    dr.SetColumnError("Left_Num", "Nummer bereits vorhanden")
                                                End If

                                                If dr("Right_Num").ToString = Num Then
                                                    dr.SetColumnError("Right_Num", "Nummer bereits vorhanden")
                                                End If


                                            End Sub)
        Next
        ' HasErrors drives OnCanMultiChangeComponent, so command states must be refreshed whenever
        ' the errors change.
        RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Runs all swaps in one transaction, and an exception while swapping rolls back the rows
    ''' already changed in it. Rows in Deleted state are skipped for the same reason as in
    ''' Validation.
    ''' </summary>
    Private Sub OnMultiChangeComponent(param As Object)
        Try
            m_ds.BeginTransaction()
            For Each dr As DataRow In MultiChangeComponentTable.Rows
                If dr.RowState <> DataRowState.Deleted Then
                    ' The last argument is True here and False in OnChangeComponent; the number
                    ' cells are passed as stored, without conversion.
                    DBLayerITDoc.ChangeComponent(m_ds, dr("Left_Num"), dr("Right_Num"), m_AppSpace, GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID, True)
                End If
            Next
            m_ds.CommitTransaction()
            For Each objecttree As UI.ObjectTree In UI.ObjectTree.Instances(m_AppSpace).Values
                objecttree.ViewModel.LoadTreeData()
            Next
            ' Clearing the table and both lists together keeps the tracking lists consistent with
            ' the now empty table.
            MultiChangeComponentTable.Clear()
            m_DoubleNumbers.Clear()
            m_NumberList.Clear()
            MsgBox("Die Komponenten wurden erfolgreich getauscht.", MsgBoxStyle.Information, "Komponenten tauschen...")
            QueryHistory()
        Catch ex As Exception
            m_ds.RollbackTransaction()
            LogHandler.ShowError(GetType(ChangeComponentViewModel), "Fehler beim Komponententausch", ex)
        End Try


    End Sub
    ''' <summary>
    ''' Enabled whenever no row carries an error, which includes an empty table.
    ''' </summary>
    Private Function OnCanMultiChangeComponent(param As Object) As Boolean
        If MultiChangeComponentTable.HasErrors = False Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Imports pairs from a CSV file with exactly two columns. For each line with both cells
    ''' filled, both numbers are resolved to HIDs and then to elements; a row is started with the
    ''' left node, and the last row, the one just added, gets the right node. Lines whose numbers or
    ''' elements can't be resolved are skipped without notice, and a file with any other column
    ''' count adds nothing.
    ''' </summary>
    Private Sub OnImportCSV(param As Object)
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog
            dlg.Filter = "CSV-Datei (*.csv)|*.csv"

            If dlg.ShowDialog = True Then
                Dim dt = ITDocModule.ReadCSV(dlg.FileName)
                If dt.Columns.Count = 2 Then
                    For Each row As DataRow In dt.Rows
                        If row(0).ToString <> String.Empty AndAlso row(1).ToString <> String.Empty Then
                            Dim hid1 = DBLayerITDoc.GetHIDFromKomponentenNummer(m_ds, row(0))
                            Dim hid2 = DBLayerITDoc.GetHIDFromKomponentenNummer(m_ds, row(1))
                            If Not hid1 Is Nothing AndAlso Not hid2 Is Nothing Then
                                Dim elementLeft = DataElements.SelectElement(m_ds, hid1, "")
                                Dim elementRight = DataElements.SelectElement(m_ds, hid2, "")
                                If Not elementLeft Is Nothing AndAlso Not elementRight Is Nothing Then
                                    Dim nodeLeft = New PIDXNode(elementLeft, Nothing, m_ds, m_AppSpace, False, False)
                                    Dim nodeRight = New PIDXNode(elementRight, Nothing, m_ds, m_AppSpace, False, False)
                                    AddMultiChangeNodes(True, {nodeLeft})
                                    UpdateMultiChangeNodeRow(False, MultiChangeComponentTable.Rows(MultiChangeComponentTable.Rows.Count - 1), nodeRight)
                                End If

                            End If

                        End If


                    Next
                    ' Validation runs once after all rows are added. AcceptChanges then marks the
                    ' rows Unchanged, so a later deletion leaves them in Rows as Deleted instead
                    ' of removing them, which is why the other loops check RowState.
                    Validation()
                    MultiChangeComponentTable.AcceptChanges()
                End If

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ChangeComponentViewModel), "Fehler beim Laden der Datei.", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Always enabled; the file dialog and the column check happen only when the command runs.
    ''' </summary>
    Private Function OnCanImportCSV(param As Object) As Boolean
        Return True
    End Function

    Private m_CommandChangeComponent As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnChangeComponent, AddressOf OnCanChangeComponent)
    Public ReadOnly Property CommandChangeComponent As DelegateCommand(Of Object)
        Get
            Return m_CommandChangeComponent
        End Get
    End Property
    ''' <summary>
    ''' Swaps a single pair and refreshes every object tree, then resets both numbers, whose setters
    ''' clear the messages and refresh the command states.
    ''' </summary>
    Private Sub OnChangeComponent(param As Object)
        Try
            DBLayerITDoc.ChangeComponent(m_ds, OldNumber, NewNumber, m_AppSpace, GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID, False)
            For Each objecttree As UI.ObjectTree In UI.ObjectTree.Instances(m_AppSpace).Values
                objecttree.ViewModel.LoadTreeData()
            Next
            MsgBox("Die Komponenten wurden erfolgreich getauscht.", MsgBoxStyle.Information, "Komponenten tauschen...")
            OldNumber = ""
            NewNumber = ""
            QueryHistory()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ChangeComponentViewModel), "Fehler beim Tauschen der Komponenten" & vbNewLine & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Requires two different non-empty numbers that both look up as Valid. For example, Old A and
    ''' New A is refused before any query; otherwise each call costs two database lookups.
    ''' </summary>
    Private Function OnCanChangeComponent(param As Object) As Boolean
        If Not OldNumber = String.Empty AndAlso Not NewNumber = String.Empty AndAlso OldNumber <> NewNumber Then
            Dim old = DBLayerITDoc.IsKomponentennummerExistingUnique(m_ds, OldNumber)
            Dim new_ = DBLayerITDoc.IsKomponentennummerExistingUnique(m_ds, NewNumber)
            If old = DBLayerITDoc.KomponentennummerExistingUniqueEnum.Valid AndAlso new_ = DBLayerITDoc.KomponentennummerExistingUniqueEnum.Valid Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Valid and any unlisted value both map to an empty message, so the view shows text only for a
    ''' missing or ambiguous number.
    ''' </summary>
    Private Function GetNumberMessage(NumberValid As DBLayerITDoc.KomponentennummerExistingUniqueEnum) As String
        Select Case NumberValid
            Case DBLayerITDoc.KomponentennummerExistingUniqueEnum.NotExisting
                Return "Diese Nummer existiert nicht."
            Case DBLayerITDoc.KomponentennummerExistingUniqueEnum.NotUnique
                Return "Diese Nummer ist nicht eindeutig."
            Case DBLayerITDoc.KomponentennummerExistingUniqueEnum.Valid
                Return ""
            Case Else
                Return ""
        End Select
    End Function

    Private m_CommandStoreComponent As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnStoreComponent, AddressOf OnCanStoreComponent)
    Public ReadOnly Property CommandStoreComponent As DelegateCommand(Of Object)
        Get
            Return m_CommandStoreComponent
        End Get
    End Property
    ''' <summary>
    ''' Moves the component named by OldNumber to a storage location. With exactly one location it
    ''' is used directly; otherwise a selector dialog picks one, preset from the first six
    ''' characters of the RKV id found for OldNumber when that id is at least six characters long.
    ''' Cancelling leaves selectedLager Nothing, so nothing is stored; errors are only logged, not
    ''' shown.
    ''' </summary>
    Private Sub OnStoreComponent(param As Object)
        Try
            Dim selectedLager As DataRowView = Nothing
            ' Reloaded on each run so the count check and the dialog see the current locations.
            LoadLager()
            If Lager.Count = 1 Then
                selectedLager = Lager(0)
            Else
                Dim dialog = FDialog.CreateDialog(Of LagerSelector)("Lager auswählen", m_Container)
                dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen
                dialog.SizeToContent = System.Windows.SizeToContent.WidthAndHeight
                Dim lagerID = DBLayerITDoc.GetRKV_IDbyNumber(m_ds, OldNumber, m_AppSpace)
                If lagerID <> String.Empty AndAlso lagerID.Length >= 6 Then
                    DirectCast(dialog.UIPart, LagerSelector).SetLiegID(lagerID.Substring(0, 6))
                End If
                dialog.ShowDialog(Process.GetCurrentProcess.MainWindowHandle)
                If dialog.UIPart.DialogResult = True Then
                    selectedLager = DirectCast(dialog.UIPart, LagerSelector).SelectedLager
                End If
            End If
            If Not selectedLager Is Nothing Then
                DBLayerITDoc.StoreComponent(m_ds, OldNumber, m_AppSpace, selectedLager("RKV_ID").ToString, selectedLager("ID"), GarlaRen.DRARALIOSecurityProvider.CurrentUser.ID)
                ' Trees whose key contains "standard", in any letter case, are not reloaded after
                ' storing.
                For Each objecttree As String In UI.ObjectTree.Instances(m_AppSpace).Keys
                    If Not objecttree.ToLower.Contains("standard") Then
                        UI.ObjectTree.Instances(m_AppSpace)(objecttree).ViewModel.LoadTreeData()
                    End If
                Next
                MsgBox("Die Komponente wurden erfolgreich ins lager verschoben.", MsgBoxStyle.Information, "Ins Lager verschieben...")
                OldNumber = ""
                NewNumber = ""
                QueryHistory()
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(ChangeComponentViewModel), ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Needs only a non-empty OldNumber that looks up as Valid; NewNumber plays no part.
    ''' </summary>
    Private Function OnCanStoreComponent(param As Object) As Boolean
        If Not OldNumber = String.Empty AndAlso DBLayerITDoc.IsKomponentennummerExistingUnique(m_ds, OldNumber) = DBLayerITDoc.KomponentennummerExistingUniqueEnum.Valid Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Takes the OldNumber component out of storage; unlike storing, this keeps both numbers, so
    ''' the user stays on the same component.
    ''' </summary>
    Private Sub OnUnStoreComponent(param As Object)
        Try
            DBLayerITDoc.UnStoreComponent(m_ds, OldNumber, m_AppSpace)
            ' Same tree filter as in OnStoreComponent.
            For Each objecttree As String In UI.ObjectTree.Instances(m_AppSpace).Keys
                If Not objecttree.ToLower.Contains("standard") Then
                    UI.ObjectTree.Instances(m_AppSpace)(objecttree).ViewModel.LoadTreeData()
                End If
            Next
            MsgBox("Die Komponente wurden aus dem lager entfernt.", MsgBoxStyle.Information, "Aus Lager entfernen...")
            MyBase.RaiseCanExecuteChanged()
        Catch ex As Exception
            LogHandler.LogError(GetType(ChangeComponentViewModel), ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Enabled only for a valid OldNumber for which IsComponentInLager returns a non-empty string.
    ''' </summary>
    Private Function OnCanUnStoreComponent(param As Object) As Boolean
        If Not OldNumber = String.Empty AndAlso DBLayerITDoc.IsKomponentennummerExistingUnique(m_ds, OldNumber) = DBLayerITDoc.KomponentennummerExistingUniqueEnum.Valid Then
            Return Not DBLayerITDoc.IsComponentInLager(m_ds, OldNumber) = String.Empty
        End If
        Return False
    End Function

    Private m_CommandSetCurrentId As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OnCommandSetCurrentId, AddressOf OnCanCommandSetCurrentId)
    Public ReadOnly Property CommandSetCurrentId As DelegateCommand(Of Object)
        Get
            Return m_CommandSetCurrentId
        End Get
    End Property
    ''' <summary>
    ''' Copies the kom_komponente value of the selected element into OldNumber when the parameter is
    ''' "OLD" and into NewNumber for anything else; going through the setters triggers the same
    ''' validation and messages as typing.
    ''' </summary>
    Private Sub OnCommandSetCurrentId(param As Object)
        Try
            Dim row = DataElements.SelectFullElement(m_ds, m_SelectedElement)
            If param = "OLD" Then
                OldNumber = row("kom_komponente")
            Else
                NewNumber = row("kom_komponente")
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(ChangeComponentViewModel), ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled only when an element is selected whose type is known to the application space and
    ''' maps to table OT_IT_KOMPONENTE; any exception during the check counts as disabled.
    ''' </summary>
    Private Function OnCanCommandSetCurrentId(param As Object) As Boolean
        Try
            If Not m_SelectedElement Is Nothing AndAlso
               m_AppSpace.ObjectTypes.ContainsKey(m_SelectedElement.TypeId) AndAlso
               m_AppSpace.ObjectTypes(m_SelectedElement.TypeId).TableName = "OT_IT_KOMPONENTE" Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Refreshes the three commands held as fields here, then lets the base refresh its own.
    ''' </summary>
    Protected Overrides Sub RaiseCanExecuteChanged()
        m_CommandChangeComponent.RaiseCanExecuteChanged()
        m_CommandStoreComponent.RaiseCanExecuteChanged()
        m_CommandSetCurrentId.RaiseCanExecuteChanged()
        MyBase.RaiseCanExecuteChanged()
    End Sub

End Class

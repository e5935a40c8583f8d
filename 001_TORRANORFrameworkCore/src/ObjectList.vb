' A WPF control that hosts a Windows Forms grid (m_dv, placed in hostDVVisualizer) and fills it
' with the element table of an ObjectListViewModel. When the view model raises PropertyChanged for
' Elements, the table is bound and a saved column layout is restored. Grid selection can push the
' chosen element to the object tree through the TORRANOR_SelectInObjectTree command. Context-menu
' items edit values, delete or remove elements, or select rows in the tree. Elements dropped on
' lstSourceItems are added to the view model's SourceItems. Three fields keep these paths apart:
' m_IsChanging, m_AllowSync and m_OldRowIndex. Much of the behaviour branches on whether the
' application space is IT or INV.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Forms
Imports Microsoft.Practices.Prism.Events
Imports ISH
Imports ISH.BLL
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core.UI
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Public Class ObjectList
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Hosted inside hostDVVisualizer by the constructor. Its MainGrid raises every mouse,
    ''' selection and double-click event handled here, and its MainGridMenu receives the extra
    ''' context-menu items.
    ''' </summary>
    Private m_dv As ISH.DataVisualizer
    Private m_ViewModel As ObjectListViewModel
    ''' <summary>
    ''' Setting this property also sets DataContext, so XAML bindings and the DataContext check in
    ''' spanSourceItems_Drop see the same object. Each assignment adds another PropertyChanged
    ''' subscription to OnViewModelPropertyChanged.
    ''' </summary>
    Public Property ViewModel() As ObjectListViewModel
        Get
            Return m_ViewModel
        End Get
        Set(ByVal value As ObjectListViewModel)
            m_ViewModel = value
            DataContext = value
            AddHandler m_ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
        End Set
    End Property
    Private m_Container As IUnityContainer
    Private m_AppSpace As ApplicationSpace
    Private m_Eventaggregator As IEventAggregator
    Private m_tsbChangeValues As ToolStripMenuItem
    Private m_tsbDelete As ToolStripMenuItem
    Private m_tsbRemove As ToolStripMenuItem
    Private m_DeleteCommand As UICommand
    Private m_RemoveCommand As UICommand
    ''' <summary>
    ''' Semicolon-separated and ending in a semicolon, so OnChangeValues can append
    ''' Inv_EditableColumns directly without a missing separator. Names are compared after ToLower,
    ''' so their case here does not matter.
    ''' </summary>
    Const It_EditableColumns As String = "Abteilung;Aktivierungsdatum;Art;Aufloesung;BANFB;BANFE;CDROM;CPU;Doseneinsatz;DruckerTyp;Festplatte;GedruckteSeiten;Grafikkarte;HD;HZ;Inventarnummer;IPAdresse;kom_ansprechp;kom_anw_initialen;kom_asd;kom_ask;kom_endegarantie;kom_finanzierung;kom_g_frist_kurz;kom_garantie;kom_hersansprech;kom_hersteller;kom_installation;kom_komponente;kom_konfiguration;kom_kostenstelle;kom_lieferant;kom_parent;Kontrastrate;Lieferdatum;MAC;NAMEWE;Netzwerkkarte;Netzwerkname;Outlet;Pidnummer;Punktabstand;RAM;Reaktionszeit;Seilschloss;SeitenProMinute;Senderart;SERIALNR;SERIALNR2;Seriennummer;SimNummer;Speicher;Stromverbrauch;Sttzpunkt;Switch;Switchport;TabletIMEI;Taktrate;TCO;Telefonnummer;ZipLaufwerk;Zoll;"
    ''' <summary>
    ''' Appended to It_EditableColumns in OnChangeValues. The combined allow-list is only consulted
    ''' when the application space is IT or INV.
    ''' </summary>
    Const Inv_EditableColumns As String = "COMMENT;Laenge;Breite;Hoehe;Durchmesser;Ausgabedatum;Lieferdatum;Endegarantie;AnschaffDatum;AnschaffKosten;Ticketnummer;Model;"
    ''' <summary>
    ''' Deny-list used only outside IT/INV: every column not named here may be edited there. It has
    ''' no trailing semicolon, so splitting it yields no empty entry.
    ''' </summary>
    Const Common_NotEditableColumns As String = "hid;kom_komponente;serialnr;type_uid;type_name;geraeteverantwortlicher_name;ansprechpartner_name;inbetriebname;funktionstraeger_name;durchfuehrender_name"
    ''' <summary>
    ''' Row index last pushed to the tree by selection sync or double-click; -1 means none. It is
    ''' reset to -1 whenever a new element table is bound, so the first selection afterwards syncs
    ''' again.
    ''' </summary>
    Private m_OldRowIndex As Integer = -1
    ''' <summary>
    ''' True while OnChangeValues runs. MainGrid_SelectionChanged checks it, so selection changes
    ''' caused by editing (for example a row deleted in EditLager) neither sync the tree nor
    ''' recompute the menu state.
    ''' </summary>
    Private m_IsChanging As Boolean = False
    ''' <summary>
    ''' Keyed by the HID column value and rebuilt by CheckCanDeleteorRemove. OnRemove uses its count
    ''' to choose singular or plural wording in the confirmation.
    ''' </summary>
    Private m_RowsToDelete As Dictionary(Of String, SingleEntryCommandParameter) = New Dictionary(Of String, SingleEntryCommandParameter)
    ''' <summary>
    ''' Cleared for the whole of OnViewModelPropertyChanged, so selection changes raised while
    ''' rebinding the grid are not pushed to the tree.
    ''' </summary>
    Private m_AllowSync As Boolean = True
    Private m_tsbSelectInTree As ToolStripMenuItem
    ''' <summary>
    ''' Set by a left mouse-down on a data cell. Cleared by any mouse move without the left button,
    ''' so a drag can only start from a press that began on a cell.
    ''' </summary>
    Private m_dragging As Boolean = False
    ''' <summary>
    ''' Mouse-down position in grid coordinates. MainGrid_MouseMove measures the drag threshold from
    ''' this point.
    ''' </summary>
    Private m_DragStartPoint As System.Drawing.Point
    ''' <summary>
    ''' Set once the pointer has moved past the drag threshold.
    ''' </summary>
    Private m_inDragDrop As Boolean = False
    ''' <summary>
    ''' Fetched lazily from the application space by whichever path first needs it. It is then
    ''' reused by drop, select-in-tree, selection sync and double-click.
    ''' </summary>
    Private m_SelectInTreeCommand As UICommand
    ''' <summary>
    ''' Window opened by DropCallback. OnCopyFormClosed clears it outside IT/INV.
    ''' </summary>
    Private m_CopyForm As FCopyElement = Nothing

    ''' <summary>
    ''' InitializeComponent must run first, because the following lines use lstSourceItems,
    ''' hostDVVisualizer, chkSync and the other XAML parts. The new menu items are appended after
    ''' the grid's own context-menu entries, each group behind a separator.
    ''' </summary>
    Public Sub New(ByVal container As IUnityContainer, ByVal appSpace As ApplicationSpace, ByVal ds As ISHDataSource, ByVal eventaggregator As IEventAggregator)
        InitializeComponent()
        m_ds = ds
        m_Container = container
        m_AppSpace = appSpace
        m_Eventaggregator = eventaggregator
        ' Registers lstSourceItems as a drag source and drop target for copy or move. The listed
        ' data types are the ones spanSourceItems_Drop knows how to unpack.
        Call DragDropHandler.Register(lstSourceItems, Selector.SelectedItemProperty, True, Windows.DragDropEffects.Copy Or Windows.DragDropEffects.Move, GetType(PIDXEntry), GetType(PIDXNode), GetType(ISH.Wpf.Controls.VTreeView.TreeNode()), GetType(IEnumerable), GetType(DataElements.FoundElement), GetType(DataElements.FoundElement()))
        m_dv = New ISH.DataVisualizer
        m_dv.ShowEmptyColumns = False
        m_dv.NewColumnVisibility = False
        hostDVVisualizer.Child = m_dv
        ' MouseDown and MouseMove together implement dragging a grid row out of the control. Both
        ' return at once inside IT/INV.
        AddHandler m_dv.MainGrid.MouseDown, AddressOf MainGrid_MouseDown
        AddHandler m_dv.MainGrid.MouseMove, AddressOf MainGrid_MouseMove
        AddHandler m_dv.MainGrid.SelectionChanged, AddressOf MainGrid_SelectionChanged
        AddHandler m_dv.MainGrid.CellMouseDoubleClick, AddressOf m_dv_MouseDoubleClick

        ' Separator between the grid's built-in menu entries and the edit, delete and remove items
        ' added below.
        m_dv.MainGridMenu.Items.Add(New ToolStripSeparator())
        m_tsbChangeValues = New ToolStripMenuItem("Werte ändern", Nothing, AddressOf OnChangeValues)
        m_dv.MainGridMenu.Items.Add(m_tsbChangeValues)

        m_tsbDelete = New ToolStripMenuItem("Elemente löschen", Nothing, AddressOf OnDelete)
        m_dv.MainGridMenu.Items.Add(m_tsbDelete)
        m_tsbRemove = New ToolStripMenuItem("Elemente entfernen", Nothing, AddressOf OnRemove)
        m_dv.MainGridMenu.Items.Add(m_tsbRemove)
        ' These commands are only asked CanExecute for each element. The actual delete or remove
        ' is performed through DataElements in OnDelete and OnRemove.
        m_DeleteCommand = m_AppSpace.GetCommand("TORRANOR_Object_Delete")
        m_RemoveCommand = m_AppSpace.GetCommand("TORRANOR_Object_Remove")

        m_dv.MainGridMenu.Items.Add(New ToolStripSeparator())
        m_tsbSelectInTree = New ToolStripMenuItem("Elemente im Baum selektieren", Nothing, AddressOf OnSelectInTree)
        m_dv.MainGridMenu.Items.Add(m_tsbSelectInTree)

        ' Outside IT/INV, sync defaults to on and the show-deleted box and cmdSelectAllData are hidden.
        If IsAppspaceITorINV() = False Then
            chkSync.IsChecked = True
            chkShowDeleted.Visibility = Windows.Visibility.Collapsed
            cmdSelectAllData.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Attached to m_CopyForm.Closed in DropCallback, so the reference is dropped once the copy
    ''' window closes.
    ''' </summary>
    Private Sub OnCopyFormClosed(sender As Object, e As EventArgs)
        If IsAppspaceITorINV() = False Then
            m_CopyForm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Called back through TORRANORDropEventData when a row dragged out of this grid is dropped
    ''' elsewhere. It selects the dragged element in the tree and opens FCopyElement modeless. If
    ''' the drop target supplied a ParentNode, that node is then selected, so the tree shows the
    ''' target while the copy window is open. Any failure is shown as an error, and no window
    ''' reference is kept beyond m_CopyForm.
    ''' </summary>
    Private Sub DropCallback(ByVal DropData As TORRANORDropEventData)
        If IsAppspaceITorINV() = False Then
            Try
                ' The dragged payload is resolved through DataElements.SelectElement. The command
                ' parameter carries its HID as a string, its GUID and the entry itself.
                Dim selEntry As SingleEntryCommandParameter = New SingleEntryCommandParameter(DataElements.SelectElement(m_ds, DropData.Data).HID.ToString, DataElements.SelectElement(m_ds, DropData.Data).GUID, DataElements.SelectElement(m_ds, DropData.Data))
                If m_SelectInTreeCommand Is Nothing Then
                    m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                End If
                m_SelectInTreeCommand.Execute(selEntry)

                ' Resolved from the Unity container, so its dependencies are injected rather than
                ' built here.
                m_CopyForm = m_Container.Resolve(Of FCopyElement)()
                ' Lets the modeless WPF window receive keyboard input while the process runs a
                ' Windows Forms message loop.
                Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(m_CopyForm)
                m_CopyForm.Show()
                ' The key is checked before indexing, so drop targets that supply no parent node
                ' simply skip the second tree selection.
                If DropData.DropTargets.ContainsKey("ParentNode") AndAlso DropData.DropTargets("ParentNode") IsNot Nothing Then
                    Dim node As PIDXNode = DropData.DropTargets("ParentNode")
                    selEntry = New SingleEntryCommandParameter(node.HID, node.PIDXElement.GUID, node.PIDXElement)
                    m_SelectInTreeCommand.Execute(selEntry)
                End If
                ' The Closed handler is attached after Show, so a failure before this point leaves
                ' no handler on the window.
                AddHandler m_CopyForm.Closed, AddressOf OnCopyFormClosed

            Catch ex As Exception
                ISH.LogHandler.ShowError(GetType(ObjectList), "Fehler beim öffnen des kopierdialoges.", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts a WPF drag once the left button has moved more than 5 pixels on either axis from
    ''' m_DragStartPoint. For example, down at (100,50) and now at (104,56): the Y distance 6
    ''' exceeds 5, so the drag begins. The payload is built from the HID column of the first
    ''' selected cell's row, not from the row under the pointer.
    ''' </summary>
    Private Sub MainGrid_MouseMove(sender As Object, e As MouseEventArgs)
        If IsAppspaceITorINV() = False Then
            ' Any move without the left button held, or without an armed drag, falls to the Else
            ' branch and disarms dragging.
            If m_dragging AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
                Dim position As Point = New Point(e.X, e.Y)
                ' Both axes are tested with OrElse, so movement past the threshold on one axis
                ' alone is enough.
                If Math.Abs(position.X - m_DragStartPoint.X) > 5 OrElse Math.Abs(position.Y - m_DragStartPoint.Y) > 5 Then
                    m_inDragDrop = True
                    Dim dv As DataGridView = sender
                    If dv.SelectedCells.Count > 0 Then
                        ' Uses SelectedCells(0), so with several rows selected only the first
                        ' selected cell's row is dragged.
                        Dim row As DataGridViewRow = dv.Rows(dv.SelectedCells(0).RowIndex)
                        If row.DataBoundItem IsNot Nothing AndAlso TypeOf (row.DataBoundItem) Is DataRowView Then
                            Dim drv As DataRowView = row.DataBoundItem
                            Dim dragHid As HID = New HID(drv("HID"))
                            If dragHid IsNot Nothing Then
                                Dim dropData As TORRANORDropEventData = New TORRANORDropEventData(dragHid, dragHid.GetType(), AddressOf DropCallback)
                                ' DoDragDrop blocks until the drop completes. DropCallback is
                                ' reached through the payload when a target handles it.
                                DragDrop.DoDragDrop(Me, dropData, Windows.DragDropEffects.Copy)
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            Else
                ' Resets the armed state, so a later move with the button pressed cannot start a
                ' drag without a fresh mouse-down on a cell.
                m_dragging = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Arms dragging only for left clicks that hit a real cell. HitTest reports -1 for headers and
    ''' empty grid space, so those never arm it.
    ''' </summary>
    Private Sub MainGrid_MouseDown(sender As Object, e As MouseEventArgs)
        If IsAppspaceITorINV() = False Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim hti As DataGridView.HitTestInfo = m_dv.MainGrid.HitTest(e.X, e.Y)
                ' Both indexes must be 0 or more; a row-header or column-header hit has one of
                ' them at -1.
                If hti.ColumnIndex >= 0 AndAlso hti.RowIndex >= 0 Then
                    m_dragging = True
                    m_DragStartPoint = e.Location
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one PIDXEntry per distinct selected row and sends them all in a single
    ''' MultiEntryCommandParameter. Rows whose hid is DBNull are skipped, and rows that cannot be
    ''' resolved are reported one by one while the rest are still sent. With no resolvable rows the
    ''' command receives an empty array.
    ''' </summary>
    Private Sub OnSelectInTree(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_dv.MainGrid.SelectedCells.Count > 0 Then
            Dim entries As List(Of PIDXEntry) = New List(Of PIDXEntry)
            Dim rowIndices As HashSet(Of Integer) = New HashSet(Of Integer)
            ' Several selected cells in one row share an OwningRow.Index, and the HashSet lets
            ' each row contribute only once.
            For Each cell As DataGridViewCell In m_dv.MainGrid.SelectedCells
                If rowIndices.Contains(cell.OwningRow.Index) = False Then

                    rowIndices.Add(cell.OwningRow.Index)
                    Dim drv As DataRowView = cell.OwningRow.DataBoundItem
                    ' Rows without a HID value cannot be resolved, so they are left out silently.
                    If IsDBNull(drv("hid")) = False Then
                        Dim entry As PIDXEntry
                        ' Tables with a VIEWNAME column may show an element under a view. With an
                        ' empty ORIG_HID the row's own HID and VIEWNAME are used. Otherwise
                        ' ORIG_HID is looked up with an empty view name.
                        If drv.Row.Table.Columns.Contains("VIEWNAME") Then
                            If drv("ORIG_HID").ToString = String.Empty Then
                                entry = DataElements.SelectElement(m_ds, New HID(drv("HID")), drv("VIEWNAME"))
                            Else
                                entry = DataElements.SelectElement(m_ds, New HID(drv("ORIG_HID")), "")
                            End If
                        Else
                            entry = DataElements.SelectElement(m_ds, New HID(drv("HID")), "")
                        End If
                        ' An unresolved row produces an error message naming its HID, but the loop
                        ' continues with the remaining rows.
                        If entry IsNot Nothing Then
                            entries.Add(entry)
                        Else
                            LogHandler.ShowError(GetType(ObjectList), String.Format("Element mit dem Schlüssel {0} konnte nicht gefunden werden.", drv("HID").ToString), "Element im Baum selektieren...")
                        End If
                    End If
                End If
            Next
            ' The command is executed even when entries is empty.
            Dim selEntry As MultiEntryCommandParameter = New MultiEntryCommandParameter(entries.ToArray)
            If m_SelectInTreeCommand Is Nothing Then
                m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
            End If
            m_SelectInTreeCommand.Execute(selEntry)
        End If
    End Sub
    ''' <summary>
    ''' Collects the selected rows and takes the target column from the first selected cell;
    ''' MainGrid_SelectionChanged only enables this item when all cells share one column. It then
    ''' dispatches to one of the Edit functions and, when one reports a change, reloads the tree
    ''' data. Any exception is shown to the user. m_IsChanging is set for the duration so selection
    ''' events raised by the edits are ignored.
    ''' </summary>
    Private Sub OnChangeValues(ByVal sender As Object, ByVal e As System.EventArgs)
        m_IsChanging = True
        Try
            ' Keyed by the HID column. Each Edit function receives the rows through this
            ' dictionary and reads the shared DataView from its first value.
            Dim affectedRows As Dictionary(Of String, DataRowView) = New Dictionary(Of String, DataRowView)
            Dim columnName As String = String.Empty
            Dim headerName As String = String.Empty
            Dim objectTypeOfFirstRow As ObjectType = Nothing
            Dim affectedObjectTypes As New Dictionary(Of Guid, ObjectType)
            For Each cell As DataGridViewCell In m_dv.MainGrid.SelectedCells
                Dim drv As DataRowView = cell.OwningRow.DataBoundItem
                ' Each distinct TYPE_UID is looked up once in m_AppSpace.ObjectTypes. The New Guid
                ' fallback is used only when the cell value is Nothing.
                If Not affectedObjectTypes.ContainsKey(If(drv("TYPE_UID"), New Guid)) Then
                    affectedObjectTypes.Add(If(drv("TYPE_UID"), New Guid), m_AppSpace.ObjectTypes(If(drv("TYPE_UID"), New Guid)))
                End If
                If columnName = String.Empty Then
                    columnName = cell.OwningColumn.DataPropertyName
                    headerName = cell.OwningColumn.HeaderText
                    objectTypeOfFirstRow = affectedObjectTypes(If(drv("TYPE_UID"), New Guid))
                End If
                ' Add throws if two selected cells carry the same HID. The outer Catch then
                ' reports the error and no editor is shown.
                affectedRows.Add(drv("HID"), drv)

            Next
            ' Outside IT/INV the column must exist in every selected object type. For example,
            ' rows of two types where only one defines the clicked column are rejected with a
            ' message before any editor opens.
            If IsAppspaceITorINV() = False Then
                Dim isColumnInEveryObjecttype As Boolean = True
                For Each affectedType As ObjectType In affectedObjectTypes.Values
                    ' The ObjectType indexer returning Nothing is treated as the field being
                    ' absent for that type.
                    If affectedType(columnName) Is Nothing Then
                        isColumnInEveryObjecttype = False
                        Exit For
                    End If
                Next
                If isColumnInEveryObjecttype = False Then
                    ' Reset here because Exit Sub leaves before the reset after the Try block.
                    m_IsChanging = False
                    MsgBox("Die angegebene Spalte ist nicht bei allen ausgewählten Elementen vorhanden.", MsgBoxStyle.Exclamation, "Daten ändern...")
                    Exit Sub
                End If
            End If
            Dim editableColumns As String = It_EditableColumns 'vorbelegt für Quadriga
            ' It_EditableColumns ends in a semicolon, so the two lists join into one valid
            ' semicolon list.
            editableColumns &= Inv_EditableColumns

            ' The trailing semicolon yields one empty entry in the set, which never equals a real
            ' column name.
            Dim columnsSet As HashSet(Of String) = New HashSet(Of String)(editableColumns.ToLower.Split(";"))
            Dim notEditableColumnSet As HashSet(Of String) = New HashSet(Of String)(Common_NotEditableColumns.ToLower.Split(";"))
            Dim columnChanged As Boolean = False
            ' Branch order matters: anwender_*, assign_* and lager columns get their dedicated
            ' editors before either list is consulted. So, for example, ANWENDER_NAME is editable
            ' even though neither list contains it.
            If columnName.ToLower Like "anwender_*" Then
                columnChanged = EditAnwender(affectedRows)
            ElseIf columnName.ToLower Like "assign_*" Then
                columnChanged = EditStandort(affectedRows)
            ElseIf columnName.ToLower = "lagerid" OrElse columnName.ToLower = "lagername" Then
                columnChanged = EditLager(affectedRows)
            ElseIf IsAppspaceITorINV() AndAlso columnsSet.Contains(columnName.ToLower) Then
                If columnName.ToLower Like "*_pnr" Then
                    columnChanged = EditPnr(columnName, affectedRows)
                Else
                    columnChanged = EditDefaultColumn(columnName, objectTypeOfFirstRow, affectedRows)
                End If
            ElseIf IsAppspaceITorINV() = False AndAlso notEditableColumnSet.Contains(columnName.ToLower) = False Then
                If columnName.ToLower Like "*_pnr" Then
                    columnChanged = EditPnr(columnName, affectedRows)
                Else
                    columnChanged = EditDefaultColumn(columnName, objectTypeOfFirstRow, affectedRows)
                End If
            Else
                MsgBox("Diese Spalte ist nicht in der Komponentenliste bearbeitbar.", MsgBoxStyle.Information, "Daten ändern...")
            End If
            ' Only a confirmed edit reloads the trees.
            If columnChanged = True Then
                'Treeview aktualisieren
                For Each treeKey As String In ObjectTree.Instances(m_AppSpace).Keys
                    ' Trees whose key contains "standard" in any case are skipped. All other trees
                    ' of this application space reload their data.
                    If treeKey.ToLower.Contains("standard") = False Then
                        ObjectTree.Instances(m_AppSpace)(treeKey).ViewModel.LoadTreeData()
                    End If
                Next
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ObjectList), "Fehler beim Ändern von Werten." & vbNewLine & ex.Message, ex)
        End Try
        m_IsChanging = False
    End Sub

    ''' <summary>
    ''' Lets the user pick one person and writes the name and personnel number into a column pair. A
    ''' _pnr column is paired with its _name sibling, for example Verantw_PNR with verantw_name, and
    ''' the reverse pairing is applied to a _name column. Either half is skipped when the sibling
    ''' column is missing from the table. It returns True only when the dialog is confirmed and the
    ''' rows are saved.
    ''' </summary>
    Private Function EditPnr(ByVal columnName As String, ByVal rowsByHID As Dictionary(Of String, DataRowView)) As Boolean
        ' A null dictionary makes the comparison Nothing, which counts as false, so null and empty
        ' both return False.
        If rowsByHID?.Count > 0 Then
            Dim pnCol As String = String.Empty
            Dim nameCol As String = String.Empty
            ' Column existence is checked on the first row's table only. All rows come from the
            ' same grid table.
            If columnName.ToLower Like "*_pnr" Then
                pnCol = columnName
                nameCol = columnName.ToLower.Replace("_pnr", "_name")
                If rowsByHID.ElementAt(0).Value.Row.Table.Columns.Contains(nameCol) = False Then
                    nameCol = String.Empty
                End If
            End If
            ' When called with a _pnr column this test does not match, so the pairing from the
            ' block above stands.
            If columnName.ToLower Like "*_name" Then
                nameCol = columnName
                pnCol = columnName.ToLower.Replace("_name", "_pnr")
                If rowsByHID.ElementAt(0).Value.Row.Table.Columns.Contains(pnCol) = False Then
                    pnCol = String.Empty
                End If
            End If
            ' PersonsCount 1 restricts the picker to a single person. The chosen name and number
            ' are written to every selected row.
            Dim selector As New PersonSelector
            selector.PersonsCount = 1
            selector.PersonsRemoveSemiOnSingle = True
            selector.HorizontalAlignment = Windows.HorizontalAlignment.Center
            selector.VerticalAlignment = Windows.VerticalAlignment.Center
            Dim dlg As ucChangeValues = New ucChangeValues
            dlg.LayoutRoot.Children.Add(selector)
            dlg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
            dlg.MaxWidth = 280
            dlg.MaxHeight = 183
            ' ShowDialog returns a nullable Boolean, and a cancelled or closed dialog leaves the
            ' rows untouched.
            If dlg.ShowDialog() Then
                ' Marks every row unchanged first, so afterwards the only modified rows in the
                ' table are the ones edited in this loop.
                rowsByHID.Values(0).DataView.Table.AcceptChanges()
                ' Read as a string and compared with "true" ignoring case. A missing setting gives
                ' Nothing through ?., so the department is never filled in that case.
                Dim isMandantActive As String = DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_USE_MANDANT_FOR_ABTEILUNG", m_AppSpace.Id)
                For Each drvToChange As DataRowView In rowsByHID.Values
                    If nameCol <> String.Empty Then

                        drvToChange(nameCol) = selector.PersonsName
                    End If
                    If pnCol <> String.Empty Then
                        drvToChange(pnCol) = selector.PersonsPNR
                    End If
                    If IsAppspaceITorINV() Then
                        ' The department is only filled in when it is still empty, and the mandant
                        ' name is only written when the lookup returns a non-empty value.
                        If isMandantActive?.ToLower = "true" AndAlso drvToChange("Abteilung").ToString = String.Empty Then
                            Dim mandantName As String = ISH.BLL.FMPerson.GetMandantName(m_ds, selector.PersonsPNR)
                            If mandantName <> String.Empty Then
                                drvToChange("Abteilung") = mandantName
                            End If

                        End If
                    End If

                    ' EndEdit commits the pending edit on the row view before the table is saved.
                    drvToChange.EndEdit()
                Next
                ' Saves the table with the current user's UID. The grid table itself is the
                ' argument, so all modified rows are written together.
                DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, rowsByHID.Values(0).DataView.Table, True, m_AppSpace.SecurityProvider.UID)
                ' Marks the saved rows unchanged again, so a later save does not see them as
                ' pending.
                rowsByHID.Values(0).DataView.Table.AcceptChanges()
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sets ANWENDER_NAME and ANWENDER_PNR on every selected row, whichever anwender_* column was
    ''' clicked, then saves the table. Afterwards a user-confirmation maintenance instance is
    ''' created once per distinct element UID. Unlike EditPnr, earlier pending changes are not
    ''' cleared before editing.
    ''' </summary>
    Private Function EditAnwender(ByVal rowsByHID As Dictionary(Of String, DataRowView)) As Boolean
        Dim selector As New PersonSelector
        selector.PersonsCount = 1
        selector.PersonsRemoveSemiOnSingle = True
        selector.HorizontalAlignment = Windows.HorizontalAlignment.Center
        selector.VerticalAlignment = Windows.VerticalAlignment.Center
        Dim dlg As ucChangeValues = New ucChangeValues
        dlg.LayoutRoot.Children.Add(selector)
        dlg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        ' Nothing is written when the dialog is cancelled, and False is returned.
        If dlg.ShowDialog() Then
            Dim affectedUIDs As HashSet(Of Guid) = New HashSet(Of Guid)
            Dim isMandantActive As String = DataSettings.SelectSetting(m_ds, "ITDOC", "ITDOC_USE_MANDANT_FOR_ABTEILUNG", m_AppSpace.Id)
            For Each drvToChange As DataRowView In rowsByHID.Values

                ' Both columns are written unconditionally, so the table must contain
                ' ANWENDER_NAME and ANWENDER_PNR.
                drvToChange("ANWENDER_NAME") = selector.PersonsName
                drvToChange("ANWENDER_PNR") = selector.PersonsPNR
                If IsAppspaceITorINV() Then
                    If isMandantActive?.ToLower = "true" AndAlso drvToChange("Abteilung").ToString = String.Empty Then
                        Dim mandantName As String = ISH.BLL.FMPerson.GetMandantName(m_ds, selector.PersonsPNR)
                        If mandantName <> String.Empty Then
                            drvToChange("Abteilung") = mandantName
                        End If

                    End If
                End If
                drvToChange.EndEdit()

                ' The HashSet collects each UID once. For example, three rows of which two share
                ' one UID lead to two maintenance instances.
                If affectedUIDs.Contains(If(drvToChange("UID"), New Guid)) = False Then
                    affectedUIDs.Add(If(drvToChange("UID"), New Guid))
                End If
            Next
            ' The save happens before the maintenance instances are created, so each SelectElement
            ' below resolves the element after the change.
            DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, rowsByHID.Values(0).DataView.Table, True, m_AppSpace.SecurityProvider.UID)
            rowsByHID.Values(0).DataView.Table.AcceptChanges()
            ' Runs only for UIDs that were collected from the edited rows.
            For Each affectedUID As Guid In affectedUIDs
                'Planung rückmeldung erstellen
                Dim affectedElement As PIDXEntry = DataElements.SelectElement(m_ds, affectedUID.ToString, "")
                DBLayerWI.InsertMaintainInstanceForUserConfirm_IT(m_ds, affectedElement)
            Next
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Moves every selected element to the location chosen in ITDocStandortSelector. The selector's
    ''' change methods write the move. Afterwards each row's ASSIGN_* columns are refreshed from the
    ''' room info view, and the table is accepted without a further UpdateDataElements call.
    ''' </summary>
    Private Function EditStandort(ByVal rowsByHID As Dictionary(Of String, DataRowView)) As Boolean
        Dim standortSelector As ITDocStandortSelector
        standortSelector = m_Container.Resolve(Of ITDocStandortSelector)
        ' The IT application space uses the Quadriga location assign type. Every other application
        ' space uses the INV room assignment type; EditLager applies the same rule.
        standortSelector.AssignType = If(m_AppSpace.Id = FixedGUIDs.IT_AppSpaceUid, FixedGUIDs.QuadrigaStandortAssignType, FixedGUIDs.INV_RaumzuweisungAssignUID)
        standortSelector.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        standortSelector.VerticalAlignment = Windows.VerticalAlignment.Stretch
        Dim dlg As ucChangeValues = New ucChangeValues
        dlg.LayoutRoot.Children.Add(standortSelector)
        dlg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        dlg.MinHeight = 130
        dlg.MinWidth = 380
        ' The selector is preselected with the first row's ASSIGN_RKV_ID only. Rows at other
        ' locations still receive the single location chosen in the dialog.
        If rowsByHID IsNot Nothing AndAlso rowsByHID.Count > 0 Then
            Dim rkvId As String = rowsByHID.Values(0).Item("ASSIGN_RKV_ID").ToString
            If rkvId <> String.Empty Then
                standortSelector.InternalStandortSelector.RKVID = rkvId

            End If
        End If
        ' Each row is moved from its own previous RKV id (rowRkvId) to the selector's chosen
        ' RKVID.
        If dlg.ShowDialog Then
            For Each drvToChange As DataRowView In rowsByHID.Values
                ' Storage calls use the HID returned by Tools.GetRealHidFromRow instead of the HID
                ' column directly.
                Dim realHid As String = Tools.GetRealHidFromRow(drvToChange)
                Dim typeUID As Object = drvToChange("TYPE_UID")
                Dim rowRkvId As String = drvToChange("ASSIGN_RKV_ID").ToString
                If m_AppSpace.Id = FixedGUIDs.IT_AppSpaceUid Then
                    ' IT
                    Dim conf As String = drvToChange("kom_konfiguration").ToString
                    standortSelector.ChangeComponentLocationIT(realHid, typeUID, standortSelector.InternalStandortSelector.RKVID, rowRkvId, conf, True)
                Else
                    ' Invent
                    standortSelector.ChangeComponentLocationInv(realHid, typeUID, standortSelector.InternalStandortSelector.RKVID, rowRkvId, True)
                End If

                ' Re-reads the assignment after the move, so the displayed location columns match
                ' what was stored.
                Dim tblAssign As DataTable = DataElements.SelectAssignFromRoomInfoView(m_ds, realHid, standortSelector.AssignType)

                If tblAssign IsNot Nothing AndAlso tblAssign.Rows.Count > 0 Then
                    drvToChange("ASSIGN_Liegenschaft") = tblAssign.Rows(0)("ASSIGN_Liegenschaft")
                    drvToChange("ASSIGN_Objekt") = tblAssign.Rows(0)("ASSIGN_Objekt")
                    drvToChange("ASSIGN_Geschoss") = tblAssign.Rows(0)("ASSIGN_Geschoss")
                    drvToChange("ASSIGN_Raum") = tblAssign.Rows(0)("ASSIGN_Raum")
                    drvToChange("ASSIGN_RKV_ID") = tblAssign.Rows(0)("ASSIGN_RKV_ID")
                Else
                    ' With no assignment found, all five location columns are blanked instead of
                    ' keeping the old values.
                    drvToChange("ASSIGN_Liegenschaft") = ""
                    drvToChange("ASSIGN_Objekt") = ""
                    drvToChange("ASSIGN_Geschoss") = ""
                    drvToChange("ASSIGN_Raum") = ""
                    drvToChange("ASSIGN_RKV_ID") = ""
                End If
                drvToChange.EndEdit()
            Next
            ' Accepting makes the refreshed display values count as unchanged, since the move
            ' itself was already written by the selector.
            rowsByHID.Values(0).DataView.Table.AcceptChanges()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Assigns every selected element to a store chosen in LagerSelector. An element already in a
    ''' store is unstored first. If the chosen store is an elimination store and deleted elements
    ''' are hidden, the row is removed from the grid. Otherwise the store and location columns are
    ''' refreshed. It returns True whenever the dialog is confirmed, even when no store was
    ''' selected.
    ''' </summary>
    Private Function EditLager(ByVal rowsByHID As Dictionary(Of String, DataRowView)) As Boolean
        Dim dlg As FDialog = FDialog.CreateDialog(Of LagerSelector)("Lager auswählen", m_Container)
        dlg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        dlg.SizeToContent = Windows.SizeToContent.WidthAndHeight
        ' The dialog is owned by the process main window handle, so it stays in front of the
        ' application.
        dlg.ShowDialog(Process.GetCurrentProcess.MainWindowHandle)
        ' The result is read from the hosted UIPart, not from the window's return value.
        If dlg.UIPart.DialogResult Then
            Dim selectedLager As DataRowView = DirectCast(dlg.UIPart, LagerSelector).SelectedLager
            ' With no store selected no row is changed, but the table is still accepted and True
            ' is returned.
            If selectedLager IsNot Nothing Then
                Dim _userID As Integer = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                For Each drvToChange As DataRowView In rowsByHID.Values
                    Dim realHid As String = Tools.GetRealHidFromRow(drvToChange)
                    ' A non-empty LagerId means the element is currently stored, so it is unstored
                    ' before being stored again.
                    If drvToChange("LagerId").ToString <> String.Empty Then
                        'Zuvor als eliminiert gekennzeichnet 
                        DBLayerITDoc.UnStoreByHID(Me.m_ds, realHid, m_AppSpace)
                    End If
                    DBLayerITDoc.StoreByUID(m_ds, drvToChange("UID"), m_AppSpace, selectedLager("RKV_ID").ToString, selectedLager("ID"), _userID)
                    ' An elimination store with "show deleted" unchecked removes the row from
                    ' view. When the box is checked the row stays and is marked instead.
                    If CBool(selectedLager("IsElimination")) AndAlso chkShowDeleted.IsChecked = False Then
                        'Element entfernen
                        drvToChange.EndEdit()
                        ' EndEdit closes any pending edit before Delete. The AcceptChanges after
                        ' the loop then drops the deleted row from the table for good.
                        drvToChange.Row.Delete()
                    Else
                        drvToChange("LagerId") = selectedLager("ID")
                        drvToChange("LagerName") = selectedLager("Name")
                        If CBool(selectedLager("IsElimination")) Then
                            drvToChange("STATE") = 30
                        End If
                        ' Same assign-type rule as EditStandort. Storing may change the room
                        ' assignment, so the location columns are reloaded.
                        Dim typeUid As Guid = If(m_AppSpace.Id = FixedGUIDs.IT_AppSpaceUid, FixedGUIDs.QuadrigaStandortAssignType, FixedGUIDs.INV_RaumzuweisungAssignUID)
                        Dim tblAssign As DataTable = DataElements.SelectAssignFromRoomInfoView(m_ds, realHid, typeUid)

                        If tblAssign IsNot Nothing AndAlso tblAssign.Rows.Count > 0 Then
                            drvToChange("ASSIGN_Liegenschaft") = tblAssign.Rows(0)("ASSIGN_Liegenschaft")
                            drvToChange("ASSIGN_Objekt") = tblAssign.Rows(0)("ASSIGN_Objekt")
                            drvToChange("ASSIGN_Geschoss") = tblAssign.Rows(0)("ASSIGN_Geschoss")
                            drvToChange("ASSIGN_Raum") = tblAssign.Rows(0)("ASSIGN_Raum")
                            drvToChange("ASSIGN_RKV_ID") = tblAssign.Rows(0)("ASSIGN_RKV_ID")
                        Else
                            drvToChange("ASSIGN_Liegenschaft") = ""
                            drvToChange("ASSIGN_Objekt") = ""
                            drvToChange("ASSIGN_Geschoss") = ""
                            drvToChange("ASSIGN_Raum") = ""
                            drvToChange("ASSIGN_RKV_ID") = ""
                        End If

                        drvToChange.EndEdit()
                    End If

                Next
            End If
            ' Makes the local column updates and row deletions permanent in the DataTable. The
            ' stored state was already written by the DBLayerITDoc calls.
            rowsByHID.Values(0).DataView.Table.AcceptChanges()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Opens an editor that matches the field definition of the first row's object type and writes
    ''' the entered value into every selected row. After editing the start date, warranty length or
    ''' warranty unit, it recomputes kom_endegarantie, then saves the table. Errors after the dialog
    ''' are shown to the user, yet True is still returned, so the caller reloads the trees.
    ''' </summary>
    Private Function EditDefaultColumn(ByVal columnName As String, ByVal objType As ObjectType, ByVal rowsByHID As Dictionary(Of String, DataRowView)) As Boolean
        ' NAMEWE has no field definition of its own, so it is edited as NAME. TextBox edits of
        ' NAME are copied back into NAMEWE below.
        If columnName = "NAMEWE" Then
            columnName = "NAME"
        End If
        Dim ftFeldUnabhaengig As ObjectTypeFieldDefinition = objType(columnName)
        Dim editorFramework As FrameworkElement = Nothing
        ' Lookup fields get ucLookupField bound to the column name. Other fields are matched by
        ' type name, in either short or full form, for example "String" or "System.String".
        If ftFeldUnabhaengig.LookupTypeId.HasValue Then
            ' Lookupfeld
            Dim lookupfield As New UI.ucLookupField(m_AppSpace, m_ds)
            Dim b = New Windows.Data.Binding(columnName)
            lookupfield.ValueBinding = b
            editorFramework = lookupfield
        Else
            ' Only String, DateTime, Integer and Double field types have an editor here.
            Select Case ftFeldUnabhaengig.Type
                Case GetType(String).Name, GetType(String).ToString
                    editorFramework = New Windows.Controls.TextBox
                Case GetType(DateTime).Name, GetType(DateTime).ToString
                    editorFramework = New Microsoft.Windows.Controls.DatePicker
                Case GetType(Integer).Name, GetType(Integer).ToString
                    editorFramework = New Xceed.Wpf.Toolkit.IntegerUpDown
                Case GetType(Double).Name, GetType(Double).ToString
                    editorFramework = New Xceed.Wpf.Toolkit.DoubleUpDown
            End Select
        End If
        ' The editor is given a fixed width and margin before it is placed in the dialog.
        editorFramework.Width = 200
        editorFramework.Margin = New Thickness(5)
        Dim dlg As ucChangeValues = New ucChangeValues
        dlg.LayoutRoot.Children.Add(editorFramework)
        dlg.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        ' Nothing is written when the dialog is cancelled, and False is returned.
        If dlg.ShowDialog() Then
            ' Marks all rows unchanged first, so the save below sees only the edits made in this
            ' loop.
            rowsByHID.Values(0).DataView.Table.AcceptChanges()
            Try
                For Each drvToChange As DataRowView In rowsByHID.Values
                    ' The value is read back by matching the editor's runtime type name, mirroring
                    ' the choice made above.
                    Select Case editorFramework.GetType.Name
                        Case GetType(Windows.Controls.TextBox).Name
                            drvToChange(columnName) = DirectCast(editorFramework, Windows.Controls.TextBox).Text
                            ' NAME edits also update NAMEWE, because NAMEWE was remapped to NAME
                            ' above.
                            If columnName = "NAME" Then
                                drvToChange("NAMEWE") = DirectCast(editorFramework, Windows.Controls.TextBox).Text
                            End If
                        Case GetType(Microsoft.Windows.Controls.DatePicker).Name
                            ' A cleared date picker stores DBNull rather than leaving the old
                            ' value.
                            If DirectCast(editorFramework, Microsoft.Windows.Controls.DatePicker).SelectedDate.HasValue = False Then
                                drvToChange(columnName) = DBNull.Value
                            Else
                                drvToChange(columnName) = DirectCast(editorFramework, Microsoft.Windows.Controls.DatePicker).SelectedDate
                            End If
                        Case GetType(Xceed.Wpf.Toolkit.IntegerUpDown).Name
                            drvToChange(columnName) = DirectCast(editorFramework, Xceed.Wpf.Toolkit.IntegerUpDown).Value
                        Case GetType(Xceed.Wpf.Toolkit.DoubleUpDown).Name
                            drvToChange(columnName) = DirectCast(editorFramework, Xceed.Wpf.Toolkit.DoubleUpDown).Value
                        Case GetType(UI.ucLookupField).Name
                            drvToChange(columnName) = DirectCast(editorFramework, UI.ucLookupField).txtValue.Text
                    End Select
                    ' The end of warranty is kom_asd plus kom_garantie years for unit J, or months
                    ' for unit M. For example, kom_garantie 3 with J gives three years after
                    ' kom_asd, and with M gives three months after it. Any other unit, a DBNull
                    ' start date or a non-numeric length leaves kom_endegarantie untouched.
                    If columnName.ToLower = "kom_asd" OrElse columnName.ToLower = "kom_garantie" OrElse columnName.ToLower = "kom_g_frist_kurz" Then
                        Try
                            If IsDBNull(drvToChange("kom_asd")) = False AndAlso IsNumeric(drvToChange("kom_garantie")) Then
                                ' Conversion failures here are only logged, so one bad row does
                                ' not stop the other rows from being written.
                                If drvToChange("kom_g_frist_kurz") = "J" Then
                                    drvToChange("kom_endegarantie") = CDate(drvToChange("kom_asd")).AddYears(CInt(drvToChange("kom_garantie")))
                                ElseIf drvToChange("kom_g_frist_kurz") = "M" Then
                                    drvToChange("kom_endegarantie") = CDate(drvToChange("kom_asd")).AddMonths(CInt(drvToChange("kom_garantie")))

                                End If
                            End If
                        Catch ex As Exception
                            LogHandler.LogError(GetType(ObjectList), ex.ToString, ex)
                        End Try
                    End If
                    ' EndEdit commits the row view edit before the table is saved.
                    drvToChange.EndEdit()
                Next
                ' The fourth argument is False only when the edited column is NAME and True for
                ' every other column.
                DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, rowsByHID.Values(0).DataView.Table, If(columnName.ToLower = "name", False, True), m_AppSpace.SecurityProvider.UID)
                ' Each row is resolved again by UID and its NAME replaced with NAME_EXPR from the
                ' full element after saving.
                If columnName = "NAME" Then
                    'Lookup Anzeigewert anzeigen
                    For Each drvToChange As DataRowView In rowsByHID.Values
                        Dim affectedElement As PIDXEntry = DataElements.SelectElement(m_ds, drvToChange("UID").ToString, "")
                        Dim affectedRow As DataRow = DataElements.SelectFullElement(m_ds, affectedElement)
                        drvToChange("NAME") = affectedRow("NAME_EXPR")
                    Next
                End If
                rowsByHID.Values(0).DataView.Table.AcceptChanges()
            Catch ex As Exception
                LogHandler.ShowError(GetType(ObjectList), "Fehler beim Ändern der Daten" & vbNewLine & ex.Message, ex)
            End Try
            ' Reached after the dialog is confirmed, even when the inner Catch reported an error.
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' After confirmation, each distinct selected row is resolved to its element. Elements for
    ''' which the delete command's CanExecute holds are deleted with the current user's UID, and the
    ''' rest are listed by name in one message. Afterwards every object tree of this application
    ''' space reloads its elements and the list is re-queried.
    ''' </summary>
    Private Sub OnDelete(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' The wording is chosen from SelectedRows, which counts only fully selected rows, not
            ' from the selected cells.
            If MsgBox("Wollen Sie " & If(m_dv.MainGrid.SelectedRows.Count = 1, "das Element", "die Elemente") & " wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Element löschen...") = MsgBoxResult.Yes Then
                Dim notDeletableElements As List(Of SingleEntryCommandParameter) = New List(Of SingleEntryCommandParameter)
                Dim rowIndices As List(Of Integer) = New List(Of Integer)
                For Each cell As DataGridViewCell In m_dv.MainGrid.SelectedCells
                    ' Row indexes already handled are skipped, so a row with several selected
                    ' cells is processed once.
                    If rowIndices.Contains(cell.RowIndex) = False Then
                        rowIndices.Add(cell.RowIndex)
                        If m_dv.MainGrid.Rows(cell.RowIndex).DataBoundItem IsNot Nothing AndAlso TypeOf m_dv.MainGrid.Rows(cell.RowIndex).DataBoundItem Is DataRowView Then
                            Dim targetDrv As DataRowView = m_dv.MainGrid.Rows(cell.RowIndex).DataBoundItem
                            Dim cmdparam As SingleEntryCommandParameter
                            Dim entry As PIDXEntry
                            If targetDrv.Row.Table.Columns.Contains("VIEWNAME") Then
                                entry = DataElements.SelectElement(m_ds, New HID(targetDrv("HID")), targetDrv("VIEWNAME"))
                            Else
                                entry = DataElements.SelectElement(m_ds, New HID(targetDrv("HID")), "")
                            End If
                            cmdparam = New SingleEntryCommandParameter(entry.HID.ToString, entry.GUID, entry)
                            ' CanExecute is used only as a permission check. The delete itself
                            ' goes through DataElements.DeleteElement.
                            If m_DeleteCommand.CanExecute(cmdparam) Then
                                DataElements.DeleteElement(m_ds, cmdparam.GUID, m_AppSpace.SecurityProvider.UID)
                            Else
                                notDeletableElements.Add(cmdparam)
                            End If
                        End If
                    End If
                Next
                ' Elements that fail the check are neither deleted nor abort the loop; they are
                ' collected and reported together.
                If notDeletableElements.Count > 0 Then
                    Dim strElem As String = ""
                    For Each p As SingleEntryCommandParameter In notDeletableElements
                        strElem &= p.PIDXEntry.Name & vbNewLine
                    Next
                    MsgBox("Folgende Elemente konnten nicht gelöscht werden." & vbNewLine & strElem, MsgBoxStyle.OkOnly, "Löschen...")
                End If
                ' All trees of the application space reload, then QueryElements(False) refreshes
                ' this list.
                For Each treeProvider As ObjectTree In ObjectTree.Instances(m_AppSpace).Values
                    treeProvider.ViewModel.CommandReloadElements.Execute(Nothing)
                Next
                ' ViewModel must already be set here.
                ViewModel.QueryElements(False)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ObjectTreeViewModel), "Fehler beim löschen des Elementes.", "Element löschen...", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as OnDelete, but it uses the remove command's CanExecute and
    ''' DataElements.RemoveElement with the application space.
    ''' </summary>
    Private Sub OnRemove(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Singular or plural wording follows the count last stored in m_RowsToDelete by
            ' CheckCanDeleteorRemove, not the current selection.
            If MsgBox("Wollen Sie " & If(m_RowsToDelete.Count = 1, "das Element", "die Elemente") & " wirklich endgültig entfernen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Element entfernen...") = MsgBoxResult.Yes Then
                Dim notDeletableElements As List(Of SingleEntryCommandParameter) = New List(Of SingleEntryCommandParameter)
                Dim rowIndices As List(Of Integer) = New List(Of Integer)
                For Each cell As DataGridViewCell In m_dv.MainGrid.SelectedCells
                    If rowIndices.Contains(cell.RowIndex) = False Then
                        rowIndices.Add(cell.RowIndex)
                        If m_dv.MainGrid.Rows(cell.RowIndex).DataBoundItem IsNot Nothing AndAlso TypeOf (m_dv.MainGrid.Rows(cell.RowIndex).DataBoundItem) Is DataRowView Then
                            Dim targetDrv As DataRowView = m_dv.MainGrid.Rows(cell.RowIndex).DataBoundItem
                            Dim cmdparam As SingleEntryCommandParameter
                            Dim entry As PIDXEntry
                            If targetDrv.Row.Table.Columns.Contains("VIEWNAME") Then
                                entry = DataElements.SelectElement(m_ds, New HID(targetDrv("HID")), targetDrv("VIEWNAME"))
                            Else
                                entry = DataElements.SelectElement(m_ds, New HID(targetDrv("HID")), "")
                            End If
                            cmdparam = New SingleEntryCommandParameter(entry.HID.ToString, entry.GUID, entry)
                            ' Elements failing CanExecute are collected and reported together
                            ' after the loop.
                            If m_RemoveCommand.CanExecute(cmdparam) Then
                                DataElements.RemoveElement(m_ds, cmdparam.GUID, m_AppSpace)
                            Else
                                notDeletableElements.Add(cmdparam)
                            End If
                        End If
                    End If
                Next
                If notDeletableElements.Count > 0 Then
                    Dim strElem As String = ""
                    For Each p As SingleEntryCommandParameter In notDeletableElements
                        strElem &= p.PIDXEntry.Name & vbNewLine
                    Next
                    MsgBox("Folgende Elemente konnten nicht entfernt werden." & vbNewLine & strElem, MsgBoxStyle.OkOnly, "Entfernen...")
                End If
                For Each treeProvider As ObjectTree In ObjectTree.Instances(m_AppSpace).Values
                    treeProvider.ViewModel.CommandReloadElements.Execute(Nothing)
                Next
                ViewModel.QueryElements(False)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ObjectTreeViewModel), "Fehler beim löschen des Elementes.", "Element löschen...", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the delete and remove menu states from the selection. Both start enabled. For
    ''' each distinct selected row an item is disabled as soon as its command cannot execute. Once
    ''' disabled it stays disabled, because OrElse short-circuits and CanExecute is not asked again.
    ''' Rows are recorded in m_RowsToDelete while at least one item is still enabled, and the loop
    ''' stops once both are disabled.
    ''' </summary>
    Private Sub CheckCanDeleteorRemove()
        m_RowsToDelete.Clear()
        ' For example, row A can be deleted but not removed, and row B cannot be deleted. After A:
        ' delete enabled, remove disabled, A recorded. After B: both disabled and the loop exits.
        m_tsbDelete.Enabled = True
        m_tsbRemove.Enabled = True
        Dim rowsToCheck As List(Of DataRow) = New List(Of DataRow)
        If m_dv.MainGrid.SelectedCells.Count > 0 Then
            For Each cell As DataGridViewCell In m_dv.MainGrid.SelectedCells
                If cell.OwningRow.DataBoundItem IsNot Nothing AndAlso TypeOf (cell.OwningRow.DataBoundItem) Is DataRowView Then
                    Dim drv As DataRowView = cell.OwningRow.DataBoundItem
                    ' Rows are deduplicated by DataRow reference, so several selected cells in one
                    ' row cost one element lookup.
                    If rowsToCheck.Contains(drv.Row) = False Then
                        rowsToCheck.Add(drv.Row)
                        Dim entry As PIDXEntry
                        If drv.Row.Table.Columns.Contains("VIEWNAME") Then
                            entry = DataElements.SelectElement(m_ds, New HID(drv("HID")), drv("VIEWNAME"))
                        Else
                            entry = DataElements.SelectElement(m_ds, New HID(drv("HID")), "")
                        End If
                        Dim cmdparam As SingleEntryCommandParameter = New SingleEntryCommandParameter(entry.HID.ToString, entry.GUID, entry)
                        If m_RowsToDelete.ContainsKey(drv("HID")) = False Then
                            ' A disabled item is never re-enabled inside the loop.
                            If m_tsbDelete.Enabled = False OrElse m_DeleteCommand.CanExecute(cmdparam) = False Then
                                If m_tsbDelete.Enabled Then
                                    m_tsbDelete.Enabled = False
                                End If
                            End If
                            If m_tsbRemove.Enabled = False OrElse m_RemoveCommand.CanExecute(cmdparam) = False Then
                                If m_tsbRemove.Enabled Then
                                    m_tsbRemove.Enabled = False
                                End If
                            End If
                            ' A row is recorded only while some action is still possible for the
                            ' whole selection.
                            If m_tsbDelete.Enabled = True OrElse m_tsbRemove.Enabled = True Then
                                m_RowsToDelete.Add(drv("HID"), cmdparam)
                            Else
                                ' Once both items are disabled, no later row can change the
                                ' outcome.
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
        Else
            ' Without any selected cell neither action is offered.
            m_tsbDelete.Enabled = False
            m_tsbRemove.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Handles grid selection in two steps. The first row may be pushed to the object tree. Then
    ''' "Werte ändern" is enabled only when every selected cell lies in one editable column. Nothing
    ''' happens while the hosted grid reports ChangingSelection or while OnChangeValues is running.
    ''' Exceptions are logged only.
    ''' </summary>
    Private Sub MainGrid_SelectionChanged(sender As Object, e As EventArgs)
        ' ChangingSelection marks selection changes made by the hosted grid itself, and those are
        ' ignored here.
        If m_dv.ChangingSelection = False Then
            Try
                If m_IsChanging = False AndAlso m_dv.MainGrid.SelectedCells.Count > 0 Then
                    If m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem IsNot Nothing AndAlso TypeOf (m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem) Is DataRowView Then

                        ' Sync requires chkSync to be True. The indeterminate state (Nothing)
                        ' passes this test but is excluded in the condition below.
                        If chkSync.IsChecked Is Nothing OrElse chkSync.IsChecked Then

                            ' The same row is not pushed to the tree twice in a row, and no sync
                            ' happens while the view model is rebinding (m_AllowSync False).
                            If m_AllowSync AndAlso chkSync.IsChecked IsNot Nothing AndAlso m_OldRowIndex <> m_dv.MainGrid.SelectedCells(0).RowIndex Then
                                m_OldRowIndex = m_dv.MainGrid.SelectedCells(0).RowIndex
                                Dim drv As DataRowView = m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem
                                Dim entry As PIDXEntry
                                If drv.Row.Table.Columns.Contains("VIEWNAME") Then
                                    entry = DataElements.SelectElement(m_ds, New HID(drv("HID")), drv("VIEWNAME"))
                                Else
                                    entry = DataElements.SelectElement(m_ds, New HID(drv("HID")), "")
                                End If
                                Dim selEntry As SingleEntryCommandParameter = New SingleEntryCommandParameter(entry.HID.ToString, entry.GUID, entry)
                                If m_SelectInTreeCommand Is Nothing Then
                                    m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                                End If
                                m_SelectInTreeCommand.Execute(selEntry)
                            End If
                        End If
                        ' Change-values starts enabled and is switched off by any disqualifying
                        ' cell in the two loops below.
                        m_tsbChangeValues.Enabled = True
                        For Each cell As DataGridViewCell In m_dv.MainGrid.SelectedCells
                            Dim drv As DataRowView = cell.OwningRow.DataBoundItem
                            ' A row shown under a view (non-empty VIEWNAME) that has no ORIG_HID
                            ' cannot be edited.
                            If drv.DataView.Table.Columns.Contains("ORIG_HID") Then
                                If drv("ORIG_HID").ToString = String.Empty Then
                                    If drv("VIEWNAME").ToString <> String.Empty Then
                                        m_tsbChangeValues.Enabled = False
                                    End If
                                End If

                            End If
                        Next
                        ' The column checks run only if no row disqualified the selection already.
                        If m_tsbChangeValues.Enabled Then
                            Dim columnIndex As Integer = -1
                            For Each cell As DataGridViewCell In m_dv.MainGrid.SelectedCells
                                ' The list is wrapped in semicolons and each name is tested as
                                ' ";name;", so only whole names match. For example, "hid" matches,
                                ' while a column named "hidden" does not.
                                Dim disabledCols As String = ";hid;kom_komponente;serialnr;type_uid;type_name;"
                                If disabledCols.Contains(";" & cell.OwningColumn.DataPropertyName.ToLower & ";") Then
                                    m_tsbChangeValues.Enabled = False
                                    Exit For
                                ElseIf columnIndex = -1 Then
                                    columnIndex = cell.ColumnIndex
                                ElseIf columnIndex <> cell.ColumnIndex Then
                                    'nicht in der gleichen spalte markiert, verbieten
                                    m_tsbChangeValues.Enabled = False
                                    Exit For
                                End If
                            Next
                        End If

                    Else
                        m_tsbChangeValues.Enabled = False


                    End If
                End If
            Catch ex As Exception
                LogHandler.LogError(GetType(ObjectList), ex.Message, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Any property change suspends tree sync until the end of this method. For Elements, it binds
    ''' the new table and restores the layout: the user's last schema first, otherwise the one saved
    ''' for user 0. It also restores the tree-sync checkbox from the schema suffix, or with no
    ''' schema in IT/INV it checks only the stammdaten, lagerzuweisung and standort categories. The
    ''' ORIG_HID and VIEWNAME category nodes are then unchecked.
    ''' </summary>
    Private Sub OnViewModelPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Set before rebinding, because setting DataSource and loading a layout can raise grid
        ' selection events.
        m_AllowSync = False
        ' Property names are compared case-insensitively.
        If e.PropertyName.ToUpper = "ELEMENTS" Then
            If m_ViewModel.Elements IsNot Nothing Then
                m_dv.DataSource = m_ViewModel.Elements.Table
                Dim userId As Integer = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                Try
                    ' A schema saved under the current user's ID takes precedence.
                    Dim schema As DataRow = FMThemenbericht.LoadLastSchema(m_ds, userId, m_AppSpace.Name, m_AppSpace.Id)
                    If schema Is Nothing Then
                        'Global gespeichertes Schema lade
                        schema = FMThemenbericht.LoadLastSchema(m_ds, 0, m_AppSpace.Name, m_AppSpace.Id)
                    End If
                    If schema IsNot Nothing Then
                        Windows.Forms.Application.DoEvents()
                        Dim strData As String = schema("Data").ToString
                        ' The stored data is the grid layout string followed by an optional
                        ' tree-sync element written by cmdSaveSchema_Click. It is split at the end
                        ' of the closing layout tag. For example, a tail of ObjectTreeSync with
                        ' Value "True" checks the box.
                        Dim TreeSyncStart As Integer = strData.IndexOf("</SerializeableDataVisualizer>") + "</SerializeableDataVisualizer>".Length
                        Dim endPart As String = strData.Substring(TreeSyncStart, strData.Length - TreeSyncStart)
                        ' A tail containing "True" checks sync. Any other non-empty tail unchecks
                        ' it, and an empty tail leaves the checkbox as it was.
                        If endPart.Trim.Contains("True") Then
                            chkSync.IsChecked = True
                        ElseIf endPart.Trim <> String.Empty Then
                            chkSync.IsChecked = False
                        End If
                        ' Only the layout part is passed to LoadNewLayoutFromString, so the
                        ' appended tree-sync element never reaches the grid's layout parser.
                        strData = strData.Substring(0, TreeSyncStart)
                        m_dv.LoadNewLayoutFromString(strData)
                    Else
                        ' With no saved schema, IT/INV applies a default category selection by
                        ' node name, ignoring case. Other application spaces keep the grid's
                        ' default.
                        If IsAppspaceITorINV() Then
                            For Each categoryNode As TreeNode In m_dv.CategoryTree.Nodes
                                categoryNode.Checked = categoryNode.Name.ToLower = "stammdaten" OrElse categoryNode.Name.ToLower = "lagerzuweisung" OrElse categoryNode.Name.ToLower = "standort"
                            Next
                        End If
                    End If
                Catch ex As Exception
                    LogHandler.LogError(GetType(ObjectList), ex.Message, ex)
                End Try

                ' Saving a schema is only possible while a table is bound.
                Me.cmdSaveSchema.IsEnabled = True
            Else
                m_dv.DataSource = Nothing
                Me.cmdSaveSchema.IsEnabled = False
            End If
            ' Selection is cleared and m_OldRowIndex reset, so the first selection in the new data
            ' is synced to the tree.
            m_dv.MainGrid.ClearSelection()
            m_OldRowIndex = -1
            ' Nodes.Find searches the whole category tree. Only the first match of each key is
            ' unchecked.
            Dim hidNodes As TreeNode() = m_dv.CategoryTree.Nodes.Find("ORIG_HID", True)
            If hidNodes.Length > 0 Then
                hidNodes(0).Checked = False
            End If

            Dim viewNameNodes As TreeNode() = m_dv.CategoryTree.Nodes.Find("VIEWNAME", True)
            If viewNameNodes.Length > 0 Then
                viewNameNodes(0).Checked = False
            End If
        End If
        ' Tree sync is allowed again for every property name, not only Elements.
        m_AllowSync = True
    End Sub

    ''' <summary>
    ''' Adds dropped elements to the view model's SourceItems. Several payload shapes are accepted:
    ''' an enumerable of tree nodes or found elements, a single PIDXNode or PIDXEntry, an array of
    ''' VTreeView nodes, and one or more FoundElement values. IsDropping is raised during the adds,
    ''' and OnSourceElementsChanged is called once afterwards.
    ''' </summary>
    Private Sub spanSourceItems_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles lstSourceItems.Drop
        ' Drops whose drag source is this same list are ignored, so dragging within lstSourceItems
        ' never duplicates entries.
        If DragDropHandler.InDragDropHandler Is Nothing OrElse sender.Equals(DragDropHandler.InDragDropHandler.DragSource) = False Then
            ' Set on the ViewModel property before the DataContext check below.
            Me.ViewModel.IsDropping = True
            Dim vm As ObjectListViewModel = Nothing
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is ObjectListViewModel Then
                vm = DirectCast(Me.DataContext, ObjectListViewModel)
                ' The formats are tested in this order. The first matching format decides, and
                ' items inside an enumerable that are neither PIDXNode nor FoundElement are
                ' skipped.
                If e.Data.GetDataPresent(GetType(IEnumerable)) Then
                    Dim collection As IEnumerable = e.Data.GetData(GetType(IEnumerable))
                    For Each item As Object In collection
                        If TypeOf item Is PIDXNode Then
                            vm.SourceItems.Add(DirectCast(item, PIDXNode).PIDXElement)
                        ElseIf TypeOf item Is DataElements.FoundElement Then
                            vm.SourceItems.Add(DirectCast(item, DataElements.FoundElement).Entry)
                        End If
                    Next
                ElseIf e.Data.GetDataPresent(GetType(PIDXNode)) OrElse e.Data.GetDataPresent(GetType(PIDXEntry)) Then
                    ' A PIDXNode is preferred. A bare PIDXEntry is used only when no node is
                    ' present.
                    Dim dropNode As PIDXNode = e.Data.GetData(GetType(PIDXNode))
                    Dim dropEntry As PIDXEntry
                    If dropNode IsNot Nothing Then
                        dropEntry = dropNode.PIDXElement
                    Else
                        dropEntry = e.Data.GetData(GetType(PIDXEntry))
                    End If
                    If dropEntry IsNot Nothing Then
                        vm.SourceItems.Add(dropEntry)
                    End If
                ElseIf e.Data.GetData(GetType(ISH.Wpf.Controls.VTreeView.TreeNode())) IsNot Nothing Then
                    Dim dropNodes As ISH.Wpf.Controls.VTreeView.TreeNode() = e.Data.GetData(GetType(ISH.Wpf.Controls.VTreeView.TreeNode()))
                    For Each droppedNode As ISH.Wpf.Controls.VTreeView.TreeNode In dropNodes
                        vm.SourceItems.Add(DirectCast(droppedNode, PIDXNode).PIDXElement)

                    Next
                ElseIf e.Data.GetDataPresent(GetType(DataElements.FoundElement)) Then
                    Dim dropObject As DataElements.FoundElement = e.Data.GetData(GetType(DataElements.FoundElement))
                    ' Null and FoundElement.Empty placeholders are not added.
                    If dropObject IsNot Nothing AndAlso dropObject IsNot DataElements.FoundElement.Empty Then
                        vm.SourceItems.Add(dropObject.Entry)
                    End If
                ElseIf e.Data.GetDataPresent(GetType(DataElements.FoundElement())) Then
                    Dim dropObjects As DataElements.FoundElement() = e.Data.GetData(GetType(DataElements.FoundElement()))
                    For Each dropObject As DataElements.FoundElement In dropObjects
                        If dropObject IsNot Nothing AndAlso dropObject IsNot DataElements.FoundElement.Empty Then
                            vm.SourceItems.Add(dropObject.Entry)
                        End If
                    Next
                End If
                ' Cleared before OnSourceElementsChanged, which runs once for all the items added
                ' above.
                Me.ViewModel.IsDropping = False
                Me.ViewModel.OnSourceElementsChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only unbinds the grid. The view model's element collection is not changed here.
    ''' </summary>
    Private Sub cmdClearList_Click(sender As Object, e As RoutedEventArgs) Handles cmdClearList.Click
        m_dv.DataSource = Nothing
    End Sub

    ''' <summary>
    ''' Saves the grid layout for the current user. In IT/INV an ObjectTreeSync element with the
    ''' checkbox state is appended after the layout, and OnViewModelPropertyChanged reads it back
    ''' after the closing layout tag.
    ''' </summary>
    Private Sub cmdSaveSchema_Click(sender As Object, e As RoutedEventArgs) Handles cmdSaveSchema.Click
        Dim strSave As String = m_dv.GetSerializeableDVString
        If IsAppspaceITorINV() Then
            ' Outside IT/INV no sync suffix is written, so loading such a schema leaves the
            ' checkbox unchanged.
            strSave &= vbNewLine & "<ObjectTreeSync Value=""" & Me.chkSync.IsChecked.ToString & """/>"
        End If
        Dim userId As Integer = ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
        ' The user list is passed with surrounding semicolons, for example ";42;" for user 42.
        FMThemenbericht.SaveSchema(m_ds, "", strSave, ";" & userId.ToString & ";", m_AppSpace.Name, m_AppSpace.Id)
    End Sub

    ''' <summary>
    ''' A double-click on a data cell always selects the row's element in the tree, regardless of
    ''' the sync checkbox. It then runs TORRANOR_ObjectTreeDoubleClick with no parameter. Header
    ''' clicks give -1 indexes and are ignored.
    ''' </summary>
    Private Sub m_dv_MouseDoubleClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs)

        ' The element comes from the first selected cell, which after a double-click is normally
        ' the clicked one.
        If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 AndAlso m_dv.MainGrid.SelectedCells.Count > 0 Then
            If m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem IsNot Nothing AndAlso TypeOf (m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem) Is DataRowView Then
                ' Double-click always selects the row in the tree and records it in
                ' m_OldRowIndex.
                m_OldRowIndex = m_dv.MainGrid.SelectedCells(0).RowIndex
                Dim drv As DataRowView = m_dv.MainGrid.SelectedCells(0).OwningRow.DataBoundItem
                Dim entry As PIDXEntry
                If drv.Row.Table.Columns.Contains("VIEWNAME") Then
                    entry = DataElements.SelectElement(m_ds, New HID(drv("HID")), drv("VIEWNAME"))
                Else
                    entry = DataElements.SelectElement(m_ds, New HID(drv("HID")), "")
                End If
                Dim selEntry As SingleEntryCommandParameter = New SingleEntryCommandParameter(entry.HID.ToString, entry.GUID, entry)
                If m_SelectInTreeCommand Is Nothing Then
                    m_SelectInTreeCommand = m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
                End If
                ' The tree selection is sent before the double-click command, so that command
                ' finds the element already selected.
                m_SelectInTreeCommand.Execute(selEntry)
                'Stammdaten anzeigen
                m_ViewModel.AppSpace.GetCommand("TORRANOR_ObjectTreeDoubleClick").Execute(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares the application space Id against the fixed IT and INV identifiers. The result
    ''' switches dragging, the copy window, editability rules, default categories and tree-sync
    ''' persistence throughout this class.
    ''' </summary>
    Private Function IsAppspaceITorINV() As Boolean
        Return m_AppSpace.Id = FixedGUIDs.IT_AppSpaceUid OrElse m_AppSpace.Id = FixedGUIDs.INV_AppSpaceUid
    End Function
End Class

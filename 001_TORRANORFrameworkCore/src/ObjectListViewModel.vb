' Drives a WPF list of elements found beneath a set of source entries. Changing the source
' collection rebuilds the Types view of element templates under those entries and selects the
' all-types entry. Setting SelectedTypeId, any Show flag, or ticking an assign type filter row
' reruns QueryElements. QueryElements loads a DataTable for the sources and reshapes its columns
' into the Elements view. IsAppspaceITorINV picks between two paths. One path filters rows by
' state and depth, then adds confirmation and location columns. The other filters by the checked
' assign types and can append maintenance and position rows. After save or assign commands in the
' IT/INV spaces, OnCommandExecuted refreshes the matching grid row in place.
Imports ISH.Wpf.Controls
Imports System.Collections.ObjectModel
Imports System.Data
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows.Data
Imports System.ComponentModel
Imports System.Linq
Imports TORRANOR.Framework.Core.ModuleLayers
Imports TORRANOR.Framework.Core.Events

''' <summary>
''' Works on m_AppSpace, m_ds, m_Eventaggregator and m_SelectedElement from ViewModelBase. The
''' application space decides which query path, grid columns, commands and filter table apply.
''' </summary>
Public Class ObjectListViewModel
    Inherits ViewModelBase

    ' Data Provider für die Liste der vorhandenen Elemente
    Protected m_Elements As DataView
    ''' <summary>
    ''' Rebuilt by OnSourceElementsChanged with one row per template type under the sources. A
    ''' leading Guid.Empty row stands for all types. The field is Nothing when there are no sources.
    ''' </summary>
    Protected m_Types As DataView
    ''' <summary>
    ''' While Nothing, both query paths set Elements to Nothing. Guid.Empty asks for elements of
    ''' every type under the sources; any other value restricts the query to that type.
    ''' </summary>
    Protected m_SelectedTypeUid As Guid?
    ''' <summary>
    ''' Filled once by AddDefaultColumns in the constructor.
    ''' </summary>
    Protected m_GridColumns As New ObservableCollection(Of DataGridColumn)

    ''' <summary>
    ''' Roots of every query: they are passed as an array to the DataElements selects, and their
    ''' HIDs become prefix LIKE filters for the maintenance and position queries. In the IT/INV
    ''' spaces the constructor attaches OnSourceElementsChanged to the collection created here, not
    ''' to one assigned later through SourceItems.
    ''' </summary>
    Protected m_SourceElements As New ObservableCollection(Of PIDXEntry)

    ''' <summary>
    ''' The four Show flags only rerun the query from their setters and raise no PropertyChanged.
    ''' ShowDeleted and ShowInactive are read only by QueryElements_IT. ShowMTData and
    ''' ShowPosIsExisting are read only by QueryElements_Default.
    ''' </summary>
    Private m_ShowDeleted As Boolean = False
    Private m_ShowInactive As Boolean = False
    Private m_ShowMTData As Boolean = False
    Private m_ShowPosIsExisting As Boolean = False

    Private m_CommandClearSourceElements As DelegateCommand(Of Object)

    ''' <summary>
    ''' Assigning a new collection replaces the one filled by AddDefaultColumns; nothing here adds
    ''' default columns to it.
    ''' </summary>
    Public Property GridColumns As ObservableCollection(Of DataGridColumn)
        Set(value As ObservableCollection(Of DataGridColumn))
            m_GridColumns = value
            OnPropertyChanged("GridColumns")
        End Set
        Get
            Return m_GridColumns
        End Get
    End Property

    Public Property SourceItems As ObservableCollection(Of PIDXEntry)
        Set(value As ObservableCollection(Of PIDXEntry))
            m_SourceElements = value
            OnPropertyChanged("SourceItems")
        End Set
        Get
            Return m_SourceElements
        End Get
    End Property

    ''' <summary>
    ''' Dataprovider zur Datengridview.
    ''' </summary>
    Public Property Elements As DataView
        Set(value As DataView)
            m_Elements = value
            OnPropertyChanged("Elements")
        End Set
        Get
            Return m_Elements
        End Get
    End Property

    ''' <summary>
    ''' Dataprovider zur Auswahl von Elementtypen.
    ''' </summary>
    Public Property Types As DataView
        Set(value As DataView)
            m_Types = value
            OnPropertyChanged("Types")
        End Set
        Get
            Return m_Types
        End Get
    End Property

    ''' <summary>
    ''' Gibt die ausgewählte Element Uid zurück.
    ''' </summary>
    Public Property SelectedTypeId As Guid?
        Set(value As Guid?)
            ' Every assignment reloads the grid, even when the value is unchanged.
            ' OnSourceElementsChanged relies on this when it sets Guid.Empty to load the all-types
            ' list.
            m_SelectedTypeUid = value
            OnPropertyChanged("SelectedTypeId")

            QueryElements()
        End Set
        Get
            Return m_SelectedTypeUid
        End Get
    End Property

    ''' <summary>
    ''' Soll gelöschte Elemente mit anzeigen.
    ''' </summary>
    Public Property ShowDeleted As Boolean
        Set(value As Boolean)
            m_ShowDeleted = value
            QueryElements()
        End Set
        Get
            Return m_ShowDeleted
        End Get
    End Property

    Public Property ShowInactive As Boolean
        Set(value As Boolean)
            m_ShowInactive = value
            QueryElements()
        End Set
        Get
            Return m_ShowInactive
        End Get
    End Property

    Public Property ShowMTData As Boolean
        Set(value As Boolean)
            m_ShowMTData = value
            QueryElements()
        End Set
        Get
            Return m_ShowMTData
        End Get
    End Property

    Public Property ShowPosIsExisting As Boolean
        Set(value As Boolean)
            m_ShowPosIsExisting = value
            QueryElements()
        End Set
        Get
            Return m_ShowPosIsExisting
        End Get
    End Property

    ''' <summary>
    ''' Empties the source collection and refreshes the types list through OnClearSourceElements.
    ''' </summary>
    Public ReadOnly Property CommandClearSourceElements As DelegateCommand(Of Object)
        Get
            Return m_CommandClearSourceElements
        End Get
    End Property

    ''' <summary>
    ''' While True in the IT/INV spaces, OnSourceElementsChanged returns without doing anything.
    ''' Source changes made during a drop show up only when that method runs again with the flag
    ''' False.
    ''' </summary>
    Public Property IsDropping As Boolean = False

    ''' <summary>
    ''' A new CollectionView is built on every read. Raising PropertyChanged for this name therefore
    ''' hands bindings a fresh view of the current SourceItems.
    ''' </summary>
    Public ReadOnly Property SourceItemsView As CollectionView
        Get
            Return New CollectionView(SourceItems)
        End Get
    End Property

    Public Sub New(ByVal container As Unity.IUnityContainer _
        , ByVal appSpace As ApplicationSpace _
        , ByVal ds As ISH.XMLStructure.ISHDataSource _
        , ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator)

        MyBase.New(eventaggregator, appSpace, container, ds)

        ' Alle IT Elemente sind Komponenten - zumindest für den Moment
        If IsAppspaceITorINV() Then

            ' Restores the element last opened through the edit or view command from the
            ' application history, but only when that parameter carries a single entry.
            Dim param = m_AppSpace.GetLastCommandParameterFromHistory("TORRANOR_Object_Edit", "TORRANOR_Object_View")
            Dim entryParam = TryCast(param, SingleEntryCommandParameter)
            If entryParam IsNot Nothing Then
                m_SelectedElement = entryParam.PIDXEntry
            End If


            ' Only the IT/INV spaces react to collection changes. In other spaces the types list
            ' is refreshed only through explicit calls such as OnClearSourceElements.
            AddHandler m_SourceElements.CollectionChanged, AddressOf OnSourceElementsChanged
        End If

        m_CommandClearSourceElements = New DelegateCommand(Of Object)(AddressOf OnClearSourceElements)

        ' Outside IT/INV the select-all command stays Nothing. Inside IT/INV the assign type
        ' filter table is never built, which is fine because only QueryElements_Default reads
        ' m_FilterAssignTypes.
        If IsAppspaceITorINV() Then
            m_CommandSelectAllData = New DelegateCommand(Of Object)(AddressOf OnSelectAllData)
        Else
            LoadFilterAssignTypes()
        End If


        ' Runs after the app-space check because the column set differs between the two kinds of
        ' space.
        AddDefaultColumns()
    End Sub

    ''' <summary>
    ''' Rows carry AssignType, AssignTypeUid, IsChecked and InnerJoin, built by
    ''' LoadFilterAssignTypes; QueryElements_Default reads the checked rows on every run.
    ''' </summary>
    Private m_FilterAssignTypes As DataView
    Public Property FilterAssignTypes As DataView
        Set(value As DataView)
            m_FilterAssignTypes = value

            OnPropertyChanged("FilterAssignTypes")
        End Set
        Get

            Return m_FilterAssignTypes
        End Get
    End Property

    Private m_CommandSelectAllData As DelegateCommand(Of Object)
    Public ReadOnly Property CommandSelectAllData As DelegateCommand(Of Object)
        Get

            Return m_CommandSelectAllData
        End Get
    End Property

    ''' <summary>
    ''' Each binding path names a field of the displayed row. The IT/INV spaces add NAMEWE and label
    ''' COMMENT "Bemerkung", others label it "Kommentar"; the serial number and amount columns
    ''' follow in both cases.
    ''' </summary>
    Protected Sub AddDefaultColumns()
        AddTextboxColumn(m_GridColumns, "Schlüssel", "HID")
        AddTextboxColumn(m_GridColumns, "Name", "NAME")

        If IsAppspaceITorINV() Then
            AddTextboxColumn(m_GridColumns, "Bezeichnung", "NAMEWE")
            AddTextboxColumn(m_GridColumns, "Beschreibung", "DESCRIPTION")
            AddTextboxColumn(m_GridColumns, "Bemerkung", "COMMENT")
        Else
            AddTextboxColumn(m_GridColumns, "Beschreibung", "DESCRIPTION")
            AddTextboxColumn(m_GridColumns, "Kommentar", "COMMENT")
        End If
        AddTextboxColumn(m_GridColumns, "Seriennummer", "SERIALNR")
        AddTextboxColumn(m_GridColumns, "Seriennummer 2", "SERIALNR2")
        AddTextboxColumn(m_GridColumns, "Anzahl / Menge", "AMOUNT")
    End Sub

    ''' <summary>
    ''' Builds a text column whose binding path is the given field name and appends it to cols.
    ''' </summary>
    Private Sub AddTextboxColumn(cols As ObservableCollection(Of DataGridColumn), header As String, path As String)
        Dim col As New ExtendedTextBoxColumn
        col.Header = header
        col.Binding = New Binding(path)
        cols.Add(col)
    End Sub

    ''' <summary>
    ''' In the IT/INV spaces Clear already raises CollectionChanged, which calls
    ''' OnSourceElementsChanged. The explicit call makes sure the types list is also refreshed in
    ''' spaces where no handler is attached, so in IT/INV it runs twice.
    ''' </summary>
    Private Sub OnClearSourceElements(param As Object)
        m_SourceElements.Clear()

        OnSourceElementsChanged()
    End Sub



    ''' <summary>
    ''' Rebuilds the template type list for the current sources and resets the selection to all
    ''' types, which in turn requeries Elements through the SelectedTypeId setter. Outside IT/INV it
    ''' always runs. Inside IT/INV it runs only while no drop is in progress.
    ''' </summary>
    Public Sub OnSourceElementsChanged()
        ' Bei Appspace IT oder INV nicht direkt die Liste befüllen, wenn der Drop noch nicht abgeschlossen ist
        ' Hier wurde noch eine weitere Abfrage eingefügt, die IsDropping überprüft. D.h nach einem Drag
        If (Not IsAppspaceITorINV()) OrElse (IsAppspaceITorINV() AndAlso (Not IsDropping)) Then
            ' Das Control, das PropertyChanged Ereignis den "SourceItemsView" zu aktualisieren
            OnPropertyChanged("SourceItemsView")

            If m_SourceElements.Count > 0 Then
                ' Returns the type ids of elements under the source entries; the loop below reads
                ' a TYPE_UID value from each row.
                Dim dt As DataTable = DataElements.SelectTypeIdByParent(m_ds, m_AppSpace, m_SourceElements.ToArray)

                ' Added as String so that the sorted view below can order rows by display name.
                dt.Columns.Add("TYPE_NAME", GetType(String))


                For Each dr As DataRow In dt.Rows
                    ' Rows whose type the app space doesn't know are only marked as deleted here.
                    ' AcceptChanges further down removes them.
                    If Not m_AppSpace.ObjectTypes.ContainsKey(CType(dr("TYPE_UID"), Guid)) Then
                        dr.Delete()
                    Else
                        Dim ot As ObjectType = m_AppSpace.ObjectTypes(CType(dr("TYPE_UID"), Guid))
                        Dim tn As String = ""
                        ' The label is the group name, or "(Allgemein)" when the type has no
                        ' group, then " - " and the type name. For example, a type "Pumpe" in
                        ' group "Heizung" shows "Heizung - Pumpe".
                        If Not ot.GroupId.HasValue Then
                            tn = "(Allgemein)"
                        Else
                            tn = m_AppSpace.Groups(ot.GroupId.Value).Name
                        End If
                        dr("TYPE_NAME") = tn & " - " & ot.Name
                    End If
                Next

                dt.AcceptChanges()

                ' ToTable copies the rows in TYPE_NAME order into a new table. The row inserted at
                ' index 0 therefore stays first in its unsorted default view.
                Dim dv As New DataView(dt, "", "TYPE_NAME", DataViewRowState.CurrentRows)
                Dim dt2 As DataTable = dv.ToTable()

                Dim dr2 As DataRow = dt2.NewRow
                ' Guid.Empty matches the value assigned to SelectedTypeId below, which both query
                ' paths read as all types.
                dr2("TYPE_UID") = Guid.Empty.ToString
                dr2("TYPE_NAME") = "(Alle Elementvorlagen)"
                dt2.Rows.InsertAt(dr2, 0)


                Types = dt2.DefaultView

                SelectedTypeId = Guid.Empty

            Else
                ' With no sources only the types list is cleared; SelectedTypeId and Elements keep
                ' their last values.
                Types = Nothing
            End If


        End If


    End Sub

    ''' <summary>
    ''' Inserts a TYPE_NAME column at TYPE_UID's position, which pushes TYPE_UID one place to the
    ''' right. The new column is filled with the type name for rows whose TYPE_UID the app space
    ''' knows; other rows keep DBNull. The table must have TYPE_UID and must not yet have TYPE_NAME,
    ''' otherwise the column lookup or Add throws.
    ''' </summary>
    Protected Sub AddTypeColumn(dt As DataTable)
        Dim ord As Integer = dt.Columns("TYPE_UID").Ordinal
        Dim col As DataColumn = dt.Columns.Add("TYPE_NAME")
        col.SetOrdinal(ord)

        If IsAppspaceITorINV() Then
            dt.Columns("TYPE_UID").Caption = "Produktart Id"

            ' Updates an existing Category entry rather than adding one, because
            ' ExtendedProperties.Add throws on a key that is already present.
            If dt.Columns("TYPE_UID").ExtendedProperties.ContainsKey("Category") Then
                dt.Columns("TYPE_UID").ExtendedProperties("Category") = "Stammdaten"
            Else
                dt.Columns("TYPE_UID").ExtendedProperties.Add("Category", "Stammdaten")
            End If

            col.Caption = "Produktart"
        Else
            col.Caption = "Elementvorlage Name"
        End If


        ' Safe to Add here because the column was created just above.
        col.ExtendedProperties.Add("Category", "Stammdaten")

        ' r is typed Object, so the lookups and the Guid assignment below go through late binding
        ' on the TYPE_UID value.
        For Each r In dt.Rows
            If m_AppSpace.ObjectTypes.ContainsKey(r("TYPE_UID")) Then
                Dim oid As Guid = r("TYPE_UID")

                r("TYPE_NAME") = m_AppSpace.ObjectTypes(oid).Name
            End If
        Next
        dt.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Builds two rows per assign type, all unchecked. The row with InnerJoin True carries the
    ''' display name; the row with InnerJoin False carries the name plus " (alle)". In
    ''' QueryElements_Default, both kinds of checked row widen the set of visible assign types, but
    ''' only InnerJoin rows also restrict which elements remain.
    ''' </summary>
    Private Sub LoadFilterAssignTypes()
        ' This local shadows the property of the same name, which is why the last line qualifies
        ' the property with Me.
        Dim FilterAssignTypes As New DataTable

        ' Spalten der Assigntypen erzeugen
        'AssignType Uid, AssignType, Checked, Innerjoin
        FilterAssignTypes.Columns.Add("AssignType", GetType(String))
        FilterAssignTypes.Columns.Add("AssignTypeUid", GetType(Guid))
        FilterAssignTypes.Columns.Add("IsChecked", GetType(Boolean))
        'In jeweils zwei Durchgängen laden
        FilterAssignTypes.Columns.Add("InnerJoin", GetType(Boolean))

        ' Assigntypen sortiert als dataview in die Listbox zum Filtern laden 
        For Each at As KeyValuePair(Of Guid, AssignType) In m_AppSpace.AssignTypes
            FilterAssignTypes.Rows.Add(at.Value.DisplayName, at.Value.Id, False, True)
            FilterAssignTypes.Rows.Add(at.Value.DisplayName + " (alle)", at.Value.Id, False, False)
        Next

        FilterAssignTypes.AcceptChanges()

        ' The handler is attached only after the rows are added and committed, so building the
        ' table triggers no query. Afterwards any committed row change, such as ticking IsChecked,
        ' reruns QueryElements.
        AddHandler FilterAssignTypes.RowChanged, AddressOf OnFilterAssignTypesChanged

        Me.FilterAssignTypes = FilterAssignTypes.DefaultView
    End Sub

    Private Sub OnFilterAssignTypesChanged(sender As Object, e As DataRowChangeEventArgs)
        QueryElements()
    End Sub

    ''' <summary>
    ''' Drops internal columns and gives the remaining ones German captions and a Category.
    ''' RenameColumn changes only captions, so later steps still find columns by their raw names.
    ''' STATE must exist: RenameColumn returns Nothing when it is missing, and SetOrdinal would then
    ''' throw. STATE moves to the last position and is kept because the default path filters on it
    ''' afterwards.
    ''' </summary>
    Private Sub UpdateTableStructure(dt As DataTable)
        dt.TableName = "Elemente"

        If dt.Columns.Contains("UID") Then
            dt.Columns.Remove("UID")
        End If

        If dt.Columns.Contains("RKV_ID") Then
            dt.Columns.Remove("RKV_ID")
        End If

        If dt.Columns.Contains("GEWERK_ID") Then
            dt.Columns.Remove("GEWERK_ID")
        End If

        If dt.Columns.Contains("HID_TYPEID") Then
            dt.Columns.Remove("HID_TYPEID")
        End If

        If dt.Columns.Contains("CHILDS") Then
            dt.Columns.Remove("CHILDS")
        End If

        If dt.Columns.Contains("INTEND") Then
            dt.Columns.Remove("INTEND")
        End If

        If dt.Columns.Contains("SORT_TYPE") Then
            dt.Columns.Remove("SORT_TYPE")
        End If

        If dt.Columns.Contains("SORT_EXPRESSION") Then
            dt.Columns.Remove("SORT_EXPRESSION")
        End If

        If dt.Columns.Contains("SORT_VALUE") Then
            dt.Columns.Remove("SORT_VALUE")
        End If


        RenameColumn(dt, "STATE", "Status", "Stammdaten").SetOrdinal(dt.Columns.Count - 1)
        RenameColumn(dt, "NAMEWE", "Name", "Stammdaten")
        RenameColumn(dt, "ASSIGN_TYPE_UID", "Zuweisung Typ Id", "Planzuweisung")
        RenameColumn(dt, "ASSIGN_HID", "Zuweisung Schlüssel", "Planzuweisung")
        RenameColumn(dt, "ASSIGN_RKV_ID", "Zuweisung Rkv-Id", "Planzuweisung")
        RenameColumn(dt, "ASSIGN_Liegenschaft", "Zuweisung Liegenschaft", "Planzuweisung")
        RenameColumn(dt, "ASSIGN_Objekt", "Zuweisung Objekt", "Planzuweisung")
        RenameColumn(dt, "ASSIGN_Geschoss", "Zuweisung Geschoss", "Planzuweisung")
        RenameColumn(dt, "ASSIGN_Raum", "Zuweisung Raum", "Planzuweisung")
        RenameColumn(dt, "ASSIGN_TYPE", "Zuweisung Typ", "Planzuweisung")
        RenameColumn(dt, "PIDX_FULLELEMENTNAME", "Name (gesamt)", "Stammdaten")
    End Sub

    ''' <summary>
    ''' Turns the "$|$" separator into " | " for display and spreads the levels over numbered
    ''' columns. For example, "A$|$B$|$C" becomes "A | B | C" and fills PIDX_FULLELEMENTNAME_1 to _3
    ''' with A, B and C. Level columns are created as the deepest name needs them, so rows with
    ''' fewer levels leave the higher ones DBNull. A DBNull name yields one empty level.
    ''' </summary>
    Private Sub SplitFullElementNames(dt As DataTable)

        If dt.Columns.Contains("PIDX_FULLELEMENTNAME") Then
            For Each dr As DataRow In dt.Rows
                Dim splitted As String() = dr("PIDX_FULLELEMENTNAME").ToString.Replace("$|$", "@").Split("@".ToCharArray)
                dr("PIDX_FULLELEMENTNAME") = dr("PIDX_FULLELEMENTNAME").ToString.Replace("$|$", " | ")
                For i As Integer = 1 To splitted.Length
                    If Not dt.Columns.Contains("PIDX_FULLELEMENTNAME_" & i) Then
                        dt.Columns.Add("PIDX_FULLELEMENTNAME_" & i, GetType(String))
                        dt.Columns("PIDX_FULLELEMENTNAME_" & i).Caption = "Name Ebene " & i
                    End If
                    dr("PIDX_FULLELEMENTNAME_" & i) = splitted(i - 1)
                Next
            Next
            dt.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' The Boolean columns are collected first because renaming and removing columns inside a loop
    ''' over dt.Columns would change the collection being enumerated.
    ''' </summary>
    Private Sub BooleanColsReadable(dt As DataTable)
        Dim colList As New List(Of DataColumn)

        For Each c As DataColumn In dt.Columns
            If c.DataType Is GetType(Boolean) Then
                colList.Add(c)
            End If
        Next

        For Each c As DataColumn In colList
            Dim oldName = c.ColumnName
            ' Renaming first frees the original name for the String column that takes its place.
            c.ColumnName &= "_old"

            ' The replacement is appended at the end of the table and gets only the caption.
            ' Converted columns therefore move to the end and lose any Category set earlier.
            Dim newCol = dt.Columns.Add(oldName, GetType(String))
            newCol.Caption = c.Caption

            For Each r As DataRow In dt.Rows
                ' DBNull and False both become "Nein"; the value is converted to Boolean through
                ' late binding.
                If (Not IsDBNull(r(c))) AndAlso r(c) Then
                    r(oldName) = "Ja"
                Else
                    r(oldName) = "Nein"
                End If
            Next

            dt.Columns.Remove(c)
        Next

        dt.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Replaces the sources with the single element found under the HID "Komponenten". Clear and
    ''' Add each raise CollectionChanged, so the types list is rebuilt twice: first cleared with
    ''' zero sources, then filled.
    ''' </summary>
    Private Sub OnSelectAllData(param As Object)
        m_SourceElements.Clear()
        m_SourceElements.Add(DataElements.SelectElement(m_ds, New HID("Komponenten"), ""))
    End Sub

    ''' <summary>
    ''' IT/INV counterpart of the column cleanup in UpdateTableStructure. It also drops STATE and
    ''' the assign type and HID columns, and it keeps UID, which OnCommandExecuted uses to find the
    ''' row to refresh.
    ''' </summary>
    Private Sub RemoveUnusedColumns(dt As DataTable)
        If dt.Columns.Contains("RKV_ID") Then
            dt.Columns.Remove("RKV_ID")
        End If

        If dt.Columns.Contains("GEWERK_ID") Then
            dt.Columns.Remove("GEWERK_ID")
        End If

        If dt.Columns.Contains("HID_TYPEID") Then
            dt.Columns.Remove("HID_TYPEID")
        End If

        If dt.Columns.Contains("STATE") Then
            dt.Columns.Remove("STATE")
        End If

        If dt.Columns.Contains("CHILDS") Then
            dt.Columns.Remove("CHILDS")
        End If

        If dt.Columns.Contains("INTEND") Then
            dt.Columns.Remove("INTEND")
        End If

        If dt.Columns.Contains("ASSIGN_TYPE_UID") Then
            dt.Columns.Remove("ASSIGN_TYPE_UID")
        End If

        If dt.Columns.Contains("ASSIGN_TYPE") Then
            dt.Columns.Remove("ASSIGN_TYPE")
        End If

        If dt.Columns.Contains("ASSIGN_HID") Then
            dt.Columns.Remove("ASSIGN_HID")
        End If

        If dt.Columns.Contains("SORT_TYPE") Then
            dt.Columns.Remove("SORT_TYPE")
        End If

        If dt.Columns.Contains("SORT_EXPRESSION") Then
            dt.Columns.Remove("SORT_EXPRESSION")
        End If

        If dt.Columns.Contains("SORT_VALUE") Then
            dt.Columns.Remove("SORT_VALUE")
        End If

        If dt.Columns.Contains("RKV_KEY_CLEAN") Then
            dt.Columns.Remove("RKV_KEY_CLEAN")
        End If
    End Sub

    ''' <summary>
    ''' Loads all component confirmations and indexes them by HID. For each element whose HID has a
    ''' confirmation it fills three text columns; elements without one keep DBNull there.
    ''' </summary>
    Private Sub AddConfirmedComponentColumns(dt As DataTable)
        'Wenn IT und Komponenten vorhanden, sind die weiteren Spalten zu ergänzen
        'Geräteliste abfragen
        Dim cuids As New Dictionary(Of String, DataRow)
        Dim dtComponents As DataTable = TORRANOR.Framework.Core.ModuleLayers.ITDoc.DBLayerITDoc.SelectComponentConfirmations(m_ds)

        For Each dr As DataRow In dtComponents.Rows
            Dim comphid As String = dr("HID").ToString
            ' When several confirmations share a HID, the first row returned wins.
            If Not cuids.ContainsKey(comphid) Then
                cuids.Add(comphid, dr)
            End If
        Next

        'Neue Spalten ergänzen
        dt.Columns.Add("CONFIRM_IDENT", GetType(String))
        dt.Columns.Add("CONFIRM_DATE", GetType(String))
        dt.Columns.Add("CONFIRM_CONFIRMED", GetType(String))
        dt.Columns("CONFIRM_IDENT").Caption = "Bestätigt von"
        dt.Columns("CONFIRM_DATE").Caption = "Bestätigt am"
        dt.Columns("CONFIRM_CONFIRMED").Caption = "Bestätigt"

        dt.Columns("CONFIRM_IDENT").ExtendedProperties.Add("Category", "Gerätebestätigungen")
        dt.Columns("CONFIRM_DATE").ExtendedProperties.Add("Category", "Gerätebestätigungen")
        dt.Columns("CONFIRM_CONFIRMED").ExtendedProperties.Add("Category", "Gerätebestätigungen")

        'Daten ergänzen
        For Each dr As DataRow In dt.Rows
            'komponente in der Liste -> Spalten ergänzen
            Dim ch = dr("HID").ToString
            If (cuids.ContainsKey(ch)) Then
                Dim cpdr As DataRow = cuids(ch)
                dr("CONFIRM_IDENT") = cpdr("IDENT").ToString
                ' A missing DateProcessed becomes an empty string; otherwise the date is written
                ' as year.month.day hours:minutes. BESTAETIGT must hold a value, because CType
                ' throws on DBNull.
                dr("CONFIRM_DATE") = If(IsDBNull(cpdr("DateProcessed")), "", CType(cpdr("DateProcessed"), Date).ToString("yyyy.MM.dd HH:mm"))
                dr("CONFIRM_CONFIRMED") = If(CType(cpdr("BESTAETIGT"), Boolean), "Ja", "Nein")
            End If
        Next

        dt.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Refreshes one grid row in place after a save or assign command, so the list shows the new
    ''' data without a full requery. The update only happens when Elements is loaded and the
    ''' parameter carries a single entry.
    ''' </summary>
    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Version 1.5, 23.05.2018
        ' Soll bei den AppSpaces IT und INV nach dem Speichern eines Datenobjekts
        ' die Daten in der Liste aktualisiert werden
        If IsAppspaceITorINV Then
            Select Case e.Command.Name
                Case "TORRANOR_Save", "TORRANOR_Assign"
                    If Me.Elements IsNot Nothing Then
                        If TypeOf (e.Param) Is SingleEntryCommandParameter Then
                            Dim param = CType(e.Param, SingleEntryCommandParameter)
                            ' This cast throws unless the entry is a PIDXViewEntry.
                            Dim entry = CType(param.PIDXEntry, PIDXViewEntry)
                            For Each drv As DataRowView In Me.Elements
                                ' Rows are matched by comparing UID and the parameter's GUID as
                                ' lower-case strings, which relies on the UID column that
                                ' RemoveUnusedColumns keeps.
                                If drv("UID").ToString.ToLower = param.GUID.ToLower Then
                                    Dim dr As DataRow = DataElements.SelectFullElement(m_ds, m_AppSpace, param.PIDXEntry)
                                    If dr IsNot Nothing Then

                                        For Each dc As DataColumn In dr.Table.Columns
                                            ' Identity columns are never overwritten. NAME goes
                                            ' into NAMEWE, other columns are copied only when the
                                            ' grid table has a column of the same name, and the
                                            ' rest are ignored.
                                            If Not dc.ColumnName.ToUpper = "UID" AndAlso
                                                Not dc.ColumnName.ToUpper = "HID" AndAlso
                                                Not dc.ColumnName.ToUpper = "ORIG_HID" Then
                                                ' Die Spalte NAME wird auf die IT Spalte NAMEWE übertragen
                                                If dc.ColumnName.ToUpper = "NAME" Then
                                                    drv("NAMEWE") = dr(dc.ColumnName)
                                                ElseIf drv.Row.Table.Columns.Contains(dc.ColumnName) Then
                                                    drv(dc.ColumnName) = dr(dc.ColumnName)
                                                End If
                                            End If
                                        Next

                                    End If

                                    ' Reloads the location columns from the room info view for the
                                    ' entry's original HID and a fixed assign type. Only the first
                                    ' returned row is used, and nothing changes when no row comes
                                    ' back.
                                    Dim dtAssign = DataElements.SelectAssignFromRoomInfoView(m_ds, entry.OriginalHID.ToString, FixedGUIDs.QuadrigaStandortAssignType)
                                    If dtAssign IsNot Nothing AndAlso dtAssign.Rows.Count > 0 Then
                                        drv("ASSIGN_Liegenschaft") = dtAssign.Rows(0)("ASSIGN_Liegenschaft")
                                        drv("ASSIGN_Objekt") = dtAssign.Rows(0)("ASSIGN_Objekt")
                                        drv("ASSIGN_Geschoss") = dtAssign.Rows(0)("ASSIGN_Geschoss")
                                        drv("ASSIGN_Raum") = dtAssign.Rows(0)("ASSIGN_Raum")
                                    End If

                                    ' Setting values through the DataRowView opens an edit on the
                                    ' row; EndEdit commits it so that bound views show the new
                                    ' values.
                                    drv.EndEdit()

                                    ' Only the first row with the matching UID is updated.
                                    Exit For
                                End If
                            Next
                        End If
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Füllt die Datentabell zum Anzeigen im Grid.
    ''' </summary>
    Public Sub QueryElements(Optional ByVal selectAll As Boolean = False)
        ' Any exception is shown through the log handler instead of being rethrown. Property
        ' setters and filter handlers that call this therefore never pass a load failure on to
        ' their callers.
        Try
            If IsAppspaceITorINV() Then
                QueryElements_IT(selectAll)
            Else
                QueryElements_Default(selectAll)
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ObjectListViewModel), "Fehler beim Laden der Daten." & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the grid for spaces other than IT/INV. The query uses the selected type and the
    ''' visible assign types. The result is enriched, published to subscribers, renamed and then
    ''' filtered. Returns Nothing while no type is selected or the select yields no table.
    ''' </summary>
    Private Sub QueryElements_Default(Optional ByVal selectAll As Boolean = False)

        Dim dt As DataTable

        If m_SelectedTypeUid.HasValue Then
            Dim assignfilter As String = ""
            Dim visibleAssignTypeUids As String = ""

            ' For example, checking the row for type a and the "(alle)" row for type b gives
            ' visibleAssignTypeUids "'a','b'" and assignfilter "(ASSIGN_TYPE_UID ='a')". When both
            ' rows of one type are checked, its id appears twice in the visible list.
            For Each row As DataRow In m_FilterAssignTypes.Table.Rows
                If row("ischecked") = True Then
                    If row("InnerJoin") = True Then
                        assignfilter &= "(ASSIGN_TYPE_UID ='" & row("AssignTypeUid").ToString & "') OR "
                        visibleAssignTypeUids &= "'" & row("AssignTypeUid").ToString & "',"

                    ElseIf row("InnerJoin") = False Then

                        visibleAssignTypeUids &= "'" & row("AssignTypeUid").ToString & "',"
                    End If
                End If

            Next

            ' Innerjoin le (letzte) oder (zeichen abschneiden
            If assignfilter.Length > 4 Then

                ' Drops the trailing " OR " left by the loop, which is four characters long.
                assignfilter = assignfilter.Substring(0, assignfilter.Length - 4)
            End If

            If Not visibleAssignTypeUids = String.Empty Then

                ' Removes the comma after the last quoted id; with nothing checked the list stays
                ' empty.
                visibleAssignTypeUids = visibleAssignTypeUids.TrimEnd(",".ToCharArray)
            End If

            ' Guid.Empty selects the overload without a type id and so returns every type under
            ' the sources.
            If m_SelectedTypeUid.Value = Guid.Empty Then
                dt = DataElements.SelectElementsByParent(m_ds, m_AppSpace,
                                                         visibleAssignTypeUids, True,
                                                         m_SourceElements.ToArray)
            Else
                dt = DataElements.SelectElementsByParent(m_ds, m_AppSpace,
                                                         m_SelectedTypeUid.Value, visibleAssignTypeUids, True,
                                                         m_SourceElements.ToArray)
            End If

            If ShowMTData AndAlso dt IsNot Nothing Then
                ' Runs before the type and rename steps, so the maintenance columns pass through
                ' those steps too. It can turn one element into several rows.
                QueryElements_MTData(dt)
            End If

            If ShowPosIsExisting AndAlso dt IsNot Nothing Then
                ' Adds the position and drawing reference columns only when the helper query
                ' returns rows.
                QueryElements_PosIsExisting(dt)
            End If

            If dt IsNot Nothing Then
                AddTypeColumn(dt)

                DataElements.GetListValuesConverted(dt, "TYPE_UID", m_AppSpace)

                ' Das Event wird in den Appspecific Klassen abonniert und bearbeitet
                m_Eventaggregator.GetEvent(Of ObjectListUpgradeDataEvent).Publish(New ObjectListUpgradeDataEventArgs(dt))

                UpdateTableStructure(dt)

                ' Runs after UpdateTableStructure so that the String replacement columns take over
                ' the new captions.
                BooleanColsReadable(dt)

                SplitFullElementNames(dt)

                ' This filter is set on dt.DefaultView. A DataView built from dt starts
                ' without it, so the assign type view below repeats it.
                dt.DefaultView.RowFilter = "STATE=10"
                'Zuweisungstypfilterung
                Dim qdt As DataTable = dt

                ' Without an ASSIGN_TYPE column qdt stays dt, and only the STATE filter on its
                ' default view applies.
                If dt.Columns.Contains("ASSIGN_TYPE") Then
                    ' An empty assignfilter keeps all current rows that pass the state filter.
                    ' Two checked direct rows give "(ASSIGN_TYPE_UID ='a') OR (ASSIGN_TYPE_UID ='b')".
                    qdt = New DataView(dt, If(assignfilter = "", dt.DefaultView.RowFilter, dt.DefaultView.RowFilter & " AND (" & assignfilter & ")"), "", DataViewRowState.CurrentRows).ToTable
                End If

                ' Copying the filtered default view into a new table leaves Elements detached from
                ' dt, with a view that starts without a row filter.
                Me.Elements = qdt.DefaultView.ToTable.DefaultView

            Else
                Me.Elements = Nothing
            End If

        Else
            Me.Elements = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Appends maintenance definition and instance columns. Each element with n maintenance entries
    ''' under the sources ends up as n rows carrying the same element data; elements without entries
    ''' keep one row with DBNull in the new columns.
    ''' </summary>
    Private Sub QueryElements_MTData(dt As DataTable)
        Dim filterpart As String = GenerateSqlFilterString(m_SourceElements, "ins.pidx_hid")
        If Not filterpart = String.Empty Then
            ' No query runs when there are no sources, because filterpart is then empty.
            Dim dtMTEntries = TORRANOR.Framework.Core.ModuleLayers.WI.DBLayerWI.SelectMaintainSearchProviderList(m_ds, "'" & m_AppSpace.Id.ToString & "'", filterpart)
            Dim hidMTEntryDict As New Dictionary(Of String, List(Of DataRow))

            'Dict erstellen keys = pidxHid values=list of rows
            For Each dr As DataRow In dtMTEntries.Rows
                Dim hid = dr("PIDX_HID").ToString
                If Not hidMTEntryDict.ContainsKey(hid) Then
                    hidMTEntryDict.Add(hid, New List(Of DataRow))
                End If
                hidMTEntryDict(hid).Add(dr)
            Next

            'Spalten hinzufügen
            AddColumnSR(dt, "MT_DEF_NAME", "TORRANOR.Modules.WI.ColumnHeaderText$NAME", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_DESC", "TORRANOR.Modules.WI.ColumnHeaderText$MTDesc", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_COMMENT", "TORRANOR.Modules.WI.ColumnHeaderText$COMMENT", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_NUMBER", "TORRANOR.Modules.WI.ColumnHeaderText$NUMBER", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_CATEGORY", "TORRANOR.Modules.WI.ColumnHeaderText$GEWERK", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_INTERVALL", "TORRANOR.Modules.WI.ColumnHeaderText$INTERVALL", "Wartungsdefinition", GetType(Integer))
            AddColumnSR(dt, "MT_DEF_INTERVALL_NAME", "TORRANOR.Modules.WI.ColumnHeaderText$INTERVALLNAME", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_GUELT_VON", "TORRANOR.Modules.WI.ColumnHeaderText$GUELT_VON", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_GUELT_BIS", "TORRANOR.Modules.WI.ColumnHeaderText$GUELT_BIS", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_GUELT_BEM", "TORRANOR.Modules.WI.ColumnHeaderText$GUELT_BEM", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_TYPENAME", "TORRANOR.Modules.WI.ColumnHeaderText$MTTypeName", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_GRUNDLAGE", "TORRANOR.Modules.WI.ColumnHeaderText$MTGrundlage", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_EXT_ID", "TORRANOR.Modules.WI.ColumnHeaderText$EXTID", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_FIRMA_NAME", "TORRANOR.Modules.WI.ColumnHeaderText$FIRMA", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_PERS_VERANTW", "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Verantwortungstraeger", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_PERS_AUFG", "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Aufgabentraeger", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_PERS_FUNKT", "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Funktionstraeger", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_DEF_PERS_DURCH", "TORRANOR.Modules.WI.ColumnHeaderText$EXT_Durchfuehrender", "Wartungsdefinition", GetType(String))
            AddColumnSR(dt, "MT_INS_ID", "TORRANOR.Modules.WI.ColumnHeaderText$MTID", "Wartungsinstanz", GetType(String))
            AddColumnSR(dt, "MT_INS_DATE_START", "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATESTART", "Wartungsinstanz", GetType(Date))
            AddColumnSR(dt, "MT_INS_DATE_LAST", "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATELAST", "Wartungsinstanz", GetType(Date))
            AddColumnSR(dt, "MT_INS_DATE_MT", "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATEMT", "Wartungsinstanz", GetType(Date))
            AddColumnSR(dt, "MT_INS_DATE_REMIND", "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATEREMIND", "Wartungsinstanz", GetType(Date))
            AddColumnSR(dt, "MT_INS_DATE_LAST_PROC", "TORRANOR.Modules.WI.ColumnHeaderText$INS_DATELASTPROCESSEDDATE", "Wartungsinstanz", GetType(Date))
            AddColumnSR(dt, "MT_INS_COMMENT", "TORRANOR.Modules.WI.ColumnHeaderText$INS_COMMENT", "Wartungsinstanz", GetType(String))
            AddColumnSR(dt, "MT_INS_ATV_NUM", "TORRANOR.Modules.WI.ColumnHeaderText$ATV_AUFTRAGSNUMMER", "Wartungsinstanz", GetType(String))
            AddColumnSR(dt, "MT_INS_ATV_STATUS", "TORRANOR.Modules.WI.ColumnHeaderText$ATV_STATUSTEXT", "Wartungsinstanz", GetType(String))
            AddColumnSR(dt, "MT_INS_ATV_STATUS_BEM", "TORRANOR.Modules.WI.ColumnHeaderText$ATV_STATUSBEM", "Wartungsinstanz", GetType(String))

            'beginnend vom ende zeilen hinzufügen -> rechtzeitig einfügen
            For i As Integer = dt.Rows.Count - 1 To 0 Step -1
                'elementdatenzeile
                Dim dr As DataRow = dt.Rows(i)
                'hid aus element
                Dim hid As String = dr("HID").ToString
                'enthält der ehemals erzeugte hid dict daten zum element?
                If hidMTEntryDict.ContainsKey(hid) Then
                    'MT liste durchlaufen
                    For j As Integer = hidMTEntryDict(hid).Count - 1 To 0 Step -1
                        'hid liste->mtdr
                        Dim mtdr As DataRow = hidMTEntryDict(hid)(j)
                        'wenn erste MT-Entry dann liste als ziel nehmen sonst neue Zeile -> an Stelle von element einfügen
                        Dim tardr As DataRow
                        If j = 0 Then
                            tardr = dr
                        Else
                            tardr = dt.NewRow
                            ' Copies are made before the original gets its own maintenance data,
                            ' which is written last with j=0. Each copy therefore starts with
                            ' plain element data.
                            tardr.ItemArray = dr.ItemArray
                            dt.Rows.InsertAt(tardr, i)
                        End If

                        'Daten übertragen
                        tardr("MT_DEF_NAME") = mtdr("NAME")
                        tardr("MT_DEF_DESC") = mtdr("DESCRIPTION")
                        tardr("MT_DEF_COMMENT") = mtdr("COMMENT")
                        tardr("MT_DEF_NUMBER") = mtdr("NUMBER")
                        tardr("MT_DEF_CATEGORY") = mtdr("CATEGORY")
                        tardr("MT_DEF_INTERVALL") = mtdr("INTERVALL")
                        tardr("MT_DEF_INTERVALL_NAME") = mtdr("ITYPE_INTERVALLNAME")
                        tardr("MT_DEF_GUELT_VON") = mtdr("GUELT_VON")
                        tardr("MT_DEF_GUELT_BIS") = mtdr("GUELT_BIS")
                        tardr("MT_DEF_GUELT_BEM") = mtdr("GUELT_BEM")
                        tardr("MT_DEF_TYPENAME") = mtdr("MTTYPE_TYPENAME")
                        tardr("MT_DEF_GRUNDLAGE") = mtdr("MTGRUNDLAGE_NAME")
                        tardr("MT_DEF_EXT_ID") = mtdr("ExterneWartungsId")
                        tardr("MT_DEF_FIRMA_NAME") = mtdr("FIRMA_NAME")
                        tardr("MT_DEF_PERS_VERANTW") = mtdr("Verantwortungstraeger")
                        tardr("MT_DEF_PERS_AUFG") = mtdr("Aufgabentraeger")
                        tardr("MT_DEF_PERS_FUNKT") = mtdr("Funktionstraeger")
                        tardr("MT_DEF_PERS_DURCH") = mtdr("Durchfuehrender")
                        tardr("MT_INS_ID") = mtdr("INS_ID")
                        tardr("MT_INS_DATE_START") = ISH.BLL.FMCommon.FromX14Date(mtdr("INS_DATESTART").ToString)
                        tardr("MT_INS_DATE_LAST") = ISH.BLL.FMCommon.FromX14Date(mtdr("INS_DATELAST").ToString)
                        tardr("MT_INS_DATE_MT") = ISH.BLL.FMCommon.FromX14Date(mtdr("INS_DATEMT").ToString)
                        tardr("MT_INS_DATE_REMIND") = ISH.BLL.FMCommon.FromX14Date(mtdr("INS_DATEREMIND").ToString)
                        tardr("MT_INS_DATE_LAST_PROC") = ISH.BLL.FMCommon.FromX14Date(mtdr("INS_DATEPLASTROCESSED").ToString)
                        tardr("MT_INS_COMMENT") = mtdr("INS_COMMENT")
                        tardr("MT_INS_ATV_NUM") = mtdr("ATV_AUFTRAGSNUMMER")
                        tardr("MT_INS_ATV_STATUS") = mtdr("ATV_STATUSTEXT")
                        tardr("MT_INS_ATV_STATUS_BEM") = mtdr("ATV_STATUSBEM")
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds "Ja"/"Nein" columns for whether an element has a position and an open drawing
    ''' reference, meaning one whose END_DATE is null. The query covers only elements whose
    ''' reference template has the position-mandatory matrix option set to "True".
    ''' </summary>
    Private Sub QueryElements_PosIsExisting(dt As DataTable)
        Dim filterpart As String = GenerateSqlFilterString(m_SourceElements, "p.hid")
        If Not filterpart = String.Empty Then
            Dim sql As String = "
select p.UID,p.HID,case when (ppos.POS_UID is null and rkvref.id is null) then 0 else 1 end as IS_ASSIGNED,
case when (ppos.POS_UID is null) then 0 else 1 end as IS_ASSIGNED_POS,
case when (rkvref.id is null) then 0 else 1 end as IS_ASSIGNED_DRAWINGREF
from ish_torranor.PIDX p
left join ish_torranor.PIDX_POSITION ppos on ppos.PIDX_UID = p.UID
left join rkv.T_ITEMS_DRAWING_REF rkvref on p.HID = rkvref.HID and rkvref.END_DATE is null
where p.REF_TEMPLATE_UID in
(
	select p.UID from ISH_torranor.MATRIX_DATA m
	inner join ish_torranor.PIDX p on lower(p.UID) = m.LEFT_VALUE
	where m.ASSIGN_TYPE_UID = '{0}'
	and m.TOP_VALUE = '{1}'
	and m.VALUE = 'True'
) AND "
            'Query mit matrix dag=True top=ElementPosIsMandatory left=Plantyp als OT
            Dim q As String = String.Format(sql, FixedGUIDs.MatrixTemplateElementOptions.AssignTypeUid, FixedGUIDs.MatrixTemplateElementOptions.ElementPosMandatory.ToString)

            q &= filterpart
            Dim dtHelper As DataTable = m_ds.RunQuery(q)
            ' With no matching rows the two columns are not added at all, so later steps must not
            ' expect them.
            If dtHelper.Rows.Count > 0 Then
                AddColumn(dt, "MA_OPT_POS_ASSIGNED", "Position zugew.", "Planzuweisungen", GetType(String))
                AddColumn(dt, "MA_OPT_CAD_ASSIGNED", "CAD Referenz vorh.", "Planzuweisungen", GetType(String))


                ' The left joins can return one element several times; only its first row is kept.
                Dim hidIsExistingDict As New Dictionary(Of Guid, DataRow)
                For Each dr As DataRow In dtHelper.Rows
                    Dim uid As Guid = dr("UID")
                    If Not hidIsExistingDict.ContainsKey(uid) Then
                        hidIsExistingDict.Add(uid, dr)

                    End If
                Next

                For Each dr As DataRow In dt.Rows
                    Dim uid As Guid = dr("UID")
                    If hidIsExistingDict.ContainsKey(uid) Then
                        ' A row found for the element maps 1 to "Ja" and 0 to "Nein"; the two
                        ' flags are converted separately.
                        dr("MA_OPT_POS_ASSIGNED") = If(hidIsExistingDict(uid)("IS_ASSIGNED_POS") > 0, "Ja", "Nein")
                        dr("MA_OPT_CAD_ASSIGNED") = If(CBool(hidIsExistingDict(uid)("IS_ASSIGNED_DRAWINGREF")), "Ja", "Nein")
                    Else
                        ' "k.A." marks elements that the helper query didn't return, for example
                        ' those whose template lacks the option.
                        dr("MA_OPT_POS_ASSIGNED") = "k.A."
                        dr("MA_OPT_CAD_ASSIGNED") = "k.A."
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an OR of prefix LIKE tests over the entries' HIDs, with single quotes doubled. For
    ''' HIDs "A.1" and "B" and column p.hid, the result is "( p.hid Like 'A.1%' OR  p.hid Like 'B%'
    ''' )". An empty collection returns "", which callers treat as nothing to query.
    ''' </summary>
    Private Function GenerateSqlFilterString(filterElements As ObservableCollection(Of PIDXEntry), filterColumn As String) As String
        Dim filterClause As String = ""
        For Each elem In filterElements
            filterClause &= String.Format(" {0} Like '{1}%' OR ", filterColumn, elem.HID.ToString.Replace("'", "''"))
        Next
        If Not filterClause = String.Empty Then
            ' Das letzte OR wieder abtrennen
            filterClause = "(" & filterClause.Substring(0, filterClause.Length - 3) & ")"
        End If
        Return filterClause
    End Function

    ''' <summary>
    ''' Adds a column with caption and Category; Add throws if dt already has a column of that name.
    ''' </summary>
    Private Function AddColumn(dt As DataTable, name As String, displayName As String, category As String, columnType As Type) As DataColumn
        Dim col As DataColumn = dt.Columns.Add(name, columnType)
        col.Caption = displayName
        col.ExtendedProperties.Add("Category", category)
        Return col
    End Function

    ''' <summary>
    ''' Like AddColumn, but the caption is looked up in the localized resources by key.
    ''' </summary>
    Private Function AddColumnSR(dt As DataTable, name As String, resourceKey As String, category As String, columnType As Type) As DataColumn
        Dim resourceValue = CType(ISH.BLL.Localization.ISHResourceManager.SR.GetResource(resourceKey), Object)
        Dim col As DataColumn = dt.Columns.Add(name, columnType)

        col.Caption = resourceValue
        col.ExtendedProperties.Add("Category", category)
        Return col
    End Function

    ''' <summary>
    ''' Changes only Caption and Category, never ColumnName, so code that finds columns by their raw
    ''' names keeps working. Returns Nothing when the column doesn't exist.
    ''' </summary>
    Private Function RenameColumn(dt As DataTable, name As String, displayName As String, category As String) As DataColumn
        Dim col As DataColumn = dt.Columns(name)
        If col IsNot Nothing Then
            col.Caption = displayName

            If col.ExtendedProperties.ContainsKey("Category") Then
                col.ExtendedProperties("Category") = category
            Else
                col.ExtendedProperties.Add("Category", category)
            End If

        End If
        Return col
    End Function

    ''' <summary>
    ''' Builds the grid for the IT/INV spaces. Every assign type of the app space is visible, rows
    ''' are dropped by state and depth, and captions come from the component or inventory field
    ''' definitions. Elements wraps dt directly, so row updates in OnCommandExecuted reach this
    ''' table.
    ''' </summary>
    Private Sub QueryElements_IT(Optional ByVal selectAll As Boolean = False)
        Dim dt As DataTable

        If m_SelectedTypeUid.HasValue Then
            Dim assignfilter As String = ""

            If m_AppSpace.AssignTypes.Count > 0 Then
                Dim assignUids As New List(Of String)
                For Each id As Guid In m_AppSpace.AssignTypes.Keys
                    assignUids.Add(id.ToString)
                Next
                ' For two assign types this gives "'id1','id2'"; with none it stays an empty
                ' string.
                assignfilter = "'" & Join(assignUids.ToArray, "','") & "'"
            End If

            If m_SelectedTypeUid.Value = Guid.Empty Then
                dt = DataElements.SelectElementsByParent(m_ds, m_AppSpace,
                                                         assignfilter, False,
                                                         m_SourceElements.ToArray)
            Else
                dt = DataElements.SelectElementsByParent(m_ds, m_AppSpace,
                                                         m_SelectedTypeUid.Value, assignfilter, False,
                                                         m_SourceElements.ToArray)
            End If

            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    ' The deleted and inactive checks apply only when their Show flag is False. A
                    ' row that passes them is still dropped when its INTEND value is below 2.
                    If Not ShowDeleted AndAlso dr("STATE") = PIDXEntryState.Deleted Then
                        dr.Delete()
                    ElseIf Not ShowInactive AndAlso dr("STATE") = PIDXEntryState.Inactive Then
                        dr.Delete()
                        ' Komponenten ohne Positionszuweisung werden nicht dargestellt.
                    ElseIf dr("INTEND") < 2 Then
                        dr.Delete()
                    End If
                Next
                dt.AcceptChanges()


                ' Captions are set before RemoveUnusedColumns runs, and the column drops come
                ' after the state filter above that read STATE.
                AddTypeColumn(dt)

                DataElements.GetListValuesConverted(dt, "TYPE_UID", m_AppSpace)

                AddConfirmedComponentColumns(dt)


                RemoveUnusedColumns(dt)

                If dt.Columns.Contains("NAMEWE") Then
                    dt.Columns("NAMEWE").Caption = "Bezeichnung"

                    If dt.Columns("NAMEWE").ExtendedProperties.ContainsKey("Category") Then
                        dt.Columns("NAMEWE").ExtendedProperties("Category") = "Stammdaten"
                    Else
                        dt.Columns("NAMEWE").ExtendedProperties.Add("Category", "Stammdaten")
                    End If
                End If

                If dt.Columns.Contains("COMMENT") Then
                    dt.Columns("COMMENT").Caption = "Bemerkung"

                    If dt.Columns("COMMENT").ExtendedProperties.ContainsKey("Category") Then
                        dt.Columns("COMMENT").ExtendedProperties("Category") = "Stammdaten"
                    Else
                        dt.Columns("COMMENT").ExtendedProperties.Add("Category", "Stammdaten")
                    End If
                End If

                If dt.Columns.Contains("UID") Then
                    dt.Columns("UID").Caption = "Komponenten Id"

                    If dt.Columns("UID").ExtendedProperties.ContainsKey("Category") Then
                        dt.Columns("UID").ExtendedProperties("Category") = "Stammdaten"
                    Else
                        dt.Columns("UID").ExtendedProperties.Add("Category", "Stammdaten")
                    End If
                End If


                Dim objectType As String = "OT_IT_KOMPONENTE"

                ' The inventory space reads field definitions of a different object type than the
                ' IT space.
                If m_AppSpace.Id = FixedGUIDs.INV_AppSpaceUid Then
                    objectType = "OT_INVENTAR"
                End If

                Dim dtFields As DataTable = DataTypes.SelectTypeTableFields(m_ds, objectType)

                For Each col As DataColumn In dt.Columns
                    ' A column whose name contains "_TEXT" is looked up without that part, for
                    ' example "COLOR_TEXT" under "COLOR". It gets the field's Category, but its
                    ' caption is left unchanged.
                    Dim rows = dtFields.Select("NAME='" & col.ColumnName.Replace("_TEXT", "") & "'")
                    If rows.Length > 0 Then
                        Dim displayName As String = If(col.ColumnName.Contains("_TEXT"), "", rows(0)("DISPLAY_NAME").ToString)
                        Dim category As String = rows(0)("CATEGORY").ToString

                        If displayName <> String.Empty Then
                            col.Caption = displayName
                        End If

                        ' Categories set earlier, such as Stammdaten, win over the field
                        ' definition.
                        If Not category = String.Empty AndAlso Not col.ExtendedProperties.ContainsKey("Category") Then
                            col.ExtendedProperties.Add("Category", category)
                        End If
                    End If
                Next


                For Each col As DataColumn In dt.Columns
                    ' Location columns lose their prefix in the caption, so ASSIGN_Raum shows as
                    ' "Raum", and all are grouped under "Standort".
                    If col.ColumnName.ToUpper.StartsWith("ASSIGN_") Then
                        col.Caption = col.ColumnName.Replace("ASSIGN_", "")
                        col.ExtendedProperties.Add("Category", "Standort")
                    End If
                Next


                dt.TableName = "Elemente"

                ' A plain DataView with no filter or sort; rows already removed above don't need
                ' one.
                Dim v As New DataView(dt)

                Me.Elements = v

            Else
                Me.Elements = Nothing
            End If

        Else
            Me.Elements = Nothing
        End If
    End Sub


    ''' <summary>
    ''' True for the IT and the inventory application spaces. The result selects the query path, the
    ''' grid columns, the commands and whether source changes are handled.
    ''' </summary>
    Private Function IsAppspaceITorINV() As Boolean
        Return (m_AppSpace.Id = FixedGUIDs.IT_AppSpaceUid OrElse m_AppSpace.Id = FixedGUIDs.INV_AppSpaceUid)
    End Function


End Class

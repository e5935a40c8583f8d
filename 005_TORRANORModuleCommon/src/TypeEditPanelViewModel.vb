' Backs a panel for editing object types (Elementvorlagen) and their groups. Choosing a group in
' SelectedGroup fills the ObjectTypes collection with ObjectTypeViewModel wrappers. Choosing a
' type in SelectedType refreshes the type-specific edit list, the field list and the filtered
' symbol-representation view. Commands created once in InitializeCommands call the DataTypes,
' DataTypeGroups and DataImages helpers to create, copy, delete and save types and groups and to
' attach, detach or export images; they then reload types and re-assign SelectedGroup to rebuild
' the list. The symbol-representation view is wired to its table's RowChanged event, and
' m_RejectEvents keeps the class's own row changes from being saved back, while unsaved type edits
' are offered for saving whenever the group changes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports ISH
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure.XMLDocument
Imports ISH.XMLStructure
Imports Markup.Core
Imports TORRANOR.Framework.Core
Imports System.Collections.ObjectModel
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events

Public Class TypeEditPanelViewModel
    Inherits ViewModelBase

#Region "Fields"

    ''' <summary>
    ''' Current type; setting it through SelectedType also re-reads the symbol representations and
    ''' refreshes every binding that depends on the selection.
    ''' </summary>
    Private m_SelectedType As ObjectTypeViewModel
    Private m_SelectedGroup As ObjectTypeGroup
    ''' <summary>
    ''' Bound list of the selected group's types; the SelectedGroup setter clears and refills this
    ''' same instance instead of replacing it, so bindings keep one collection.
    ''' </summary>
    Private m_Types As New ObservableCollection(Of ObjectTypeViewModel)
    ''' <summary>
    ''' Cache of all edit templates, filled on the first read of Edits and then kept; the entry with
    ''' Guid.Empty stands for no edit.
    ''' </summary>
    Private m_Edits As New List(Of KeyValuePair(Of Guid, String))
    ''' <summary>
    ''' Scratch list rebuilt on every read of SpezEdits; callers only ever receive a copy of it.
    ''' </summary>
    Private m_SpezEdits As New List(Of KeyValuePair(Of Guid, String))
    ''' <summary>
    ''' Default view of the symbol-representation table; its table's RowChanged event is routed to
    ''' OnSymbRepresentationsRowChanged.
    ''' </summary>
    Private m_SymbRepresentations As DataView
    Private m_SelectedSymbRepresentations As DataRowView
    ''' <summary>
    ''' When True, OnSymbRepresentationsRowChanged ignores row changes; it is set around reloads and
    ''' around the handler's own save or rollback so those do not re-enter the handler.
    ''' </summary>
    Private m_RejectEvents As Boolean = False
    ''' <summary>
    ''' Passed to CreateEditGroup as the group id to mean a new group; before the dialog's view
    ''' model is resolved it is registered as Guid.Empty instead.
    ''' </summary>
    Private ReadOnly GuidForCreate As Guid = New Guid("2266ACF2-CCDC-4E86-AA4E-EFD8927862FD")   ' Use GUID to create groups...
    Private m_HandlerName As String
    ''' <summary>
    ''' Cache for Symbolpalettes, hiding a base member of the same name; reset to Nothing in the
    ''' constructor and filled by the first read that finds palette items.
    ''' </summary>
    Private Shadows m_Symbolpalettes As IEnumerable(Of Object)

    ' Commands....
    Private m_EditFieldsCommand As DelegateCommand(Of Object)
    ''' <summary>
    ''' The edit-XAML and field commands are separate: OnEditEdits handles the type's edit template,
    ''' OnEditFields the fields.
    ''' </summary>
    Private m_EditEditsCommand As DelegateCommand(Of Object)
    Private m_CreateTypeCommand As DelegateCommand(Of Object)
    Private m_DeleteTypeCommand As DelegateCommand(Of Object)
    Private m_SaveTypesCommand As DelegateCommand(Of Object)
    Private m_CreateGroupCommand As DelegateCommand(Of Object)
    Private m_EditGroupCommand As DelegateCommand(Of Object)
    Private m_DeleteGroupCommand As DelegateCommand(Of Object)
    Private m_AttachImageCommand As DelegateCommand(Of Object)
    Private m_DetachImageCommand As DelegateCommand(Of Object)
    Private m_SaveImageCommand As DelegateCommand(Of Object)
    Private m_ReloadObjectTypesCommand As DelegateCommand(Of Object)
    Private m_CopyTypeCommand As DelegateCommand(Of Object)
    Private m_EditMaxAssignsCommand As DelegateCommand(Of Object)

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The services are stored before anything else runs, because GetSymbRepresentations and
    ''' InitializeCommands both read m_ds and m_AppSpace.
    ''' </summary>
    Public Sub New(ds As XMLStructure.ISHDataSource, container As IUnityContainer, appSpace As ApplicationSpace, eventaggregator As IEventAggregator)
        m_ds = ds
        m_Container = container
        m_Eventaggregator = eventaggregator
        m_AppSpace = appSpace

        ' Loads the representation view while no type is selected, so its filter starts empty and
        ' every row is visible.
        Me.GetSymbRepresentations()

        ' Commands....
        InitializeCommands()

        ' Clears the palette cache so the first read of Symbolpalettes builds the list from the
        ' markup palettes.
        m_Symbolpalettes = Nothing
    End Sub

#End Region

#Region "Properties"

#Region "ObjectTypeFields"

    Public ReadOnly Property ObjectTypes As ObservableCollection(Of ObjectTypeViewModel)
        Get
            Return m_Types
        End Get
    End Property

    Public Property SelectedType As ObjectTypeViewModel
        Get
            Return m_SelectedType
        End Get
        Set(value As ObjectTypeViewModel)
            m_SelectedType = value
            ' Asks the delete and copy commands to re-query their can-execute predicate after the
            ' selection changed.
            m_DeleteTypeCommand.RaiseCanExecuteChanged()
            m_CopyTypeCommand.RaiseCanExecuteChanged()
            ' Re-reads the representation table from the data source and re-applies the type
            ' filter, so the grid shows the rows for this type plus the rows without a type.
            Me.GetSymbRepresentations()
            ' SpezEdits depends on the selected type's TypeId, so its binding must re-read it.
            OnPropertyChanged("SpezEdits")
            OnPropertyChanged("SelectedType")
            OnPropertyChanged("IsTypeSelected")
            OnPropertyChanged("ObjectTypeFields")
        End Set
    End Property

    Public ReadOnly Property IsTypeSelected As Boolean
        Get
            Return SelectedType IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property ObjectTypeFields As IEnumerable(Of ObjectTypeFieldDefinition)
        Get
            If SelectedType IsNot Nothing Then
                ' A fresh list of the selected type's field definitions is built on each read;
                ' with no selection the property returns Nothing.
                Return SelectedType.ObjectType.Fields.Values.ToList()
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "ObjectTypeGroups"

    Public ReadOnly Property ObjectTypeGroups As IEnumerable(Of ObjectTypeGroup)
        Get
            ' Only groups without a parent are listed, sorted by name; a new list is built on each
            ' read.
            Dim iRet = m_AppSpace.RootGroups.Values.Select(Function(rgroup) rgroup).Where(Function(rgroup) Not rgroup.HasParent).OrderBy(Function(rgroup) rgroup.Name)

            ' A placeholder group with Guid.Empty is put first and stands for types without a
            ' group; the SelectedGroup setter, OnCreateType, OnCopyType and CreateEditGroup all
            ' treat Guid.Empty as this placeholder.
            Dim iGroup As New ObjectTypeGroup(Guid.Empty, "(Allgemein)", String.Empty, String.Empty, Nothing)
            Dim lAll = iRet.ToList
            lAll.Insert(0, iGroup)

            ' Each read creates a new placeholder instance, so two reads never return the same
            ' placeholder object.
            Return lAll
        End Get
    End Property

    Public Property SelectedGroup As ObjectTypeGroup
        Get
            Return m_SelectedGroup
        End Get
        Set(value As ObjectTypeGroup)
            ' The new group is stored before AskForSaveOnChanges runs, but the save only looks at
            ' m_Types, which at that point still holds the previous group's types.
            m_SelectedGroup = value
            AskForSaveOnChanges()

            If SelectedGroup IsNot Nothing Then
                ' The list is cleared and refilled in place rather than replaced.
                m_Types.Clear()
                If SelectedGroup.Id = Guid.Empty Then
                    ' For the Guid.Empty placeholder, the list holds every type of the application
                    ' space whose GroupId has no value, ordered by type name.
                    Dim lSortedList = From type In Me.m_AppSpace.ObjectTypes.Values Where Not type.GroupId.HasValue Order By type.Name
                    For Each iType In lSortedList
                        m_Types.Add(New ObjectTypeViewModel(iType, m_ds, m_AppSpace))
                    Next
                Else
                    ' For a real group, the list wraps that group's own types and orders them by
                    ' the view model's Name.
                    Dim lSortedList = (From tType In SelectedGroup.Types.Values Select typevm = New ObjectTypeViewModel(tType, m_ds, m_AppSpace) Order By typevm.Name).ToList

                    For Each iType In lSortedList
                        m_Types.Add(iType)
                    Next
                End If
            Else
                ' Deselecting the group leaves an empty type list.
                m_Types.Clear()
            End If

            OnPropertyChanged("ObjectTypes")
            OnPropertyChanged("SelectedGroup")
        End Set
    End Property

#End Region

#Region "Edits"

    Public ReadOnly Property Edits As List(Of KeyValuePair(Of Guid, String))
        Get
            ' Built lazily once: the first entry (Guid.Empty, "(keine)") means no edit, followed
            ' by each edit from DataTypes.SelectEdits in the order returned; once filled, the list
            ' is returned unchanged on later reads.
            If m_Edits.Count = 0 Then
                m_Edits.Add(New KeyValuePair(Of Guid, String)(Guid.Empty, "(keine)"))
                Dim lEdits = DataTypes.SelectEdits(m_ds, Nothing, Nothing, Nothing)
                If lEdits IsNot Nothing AndAlso lEdits.Count > 0 Then
                    For Each iEdit In lEdits
                        m_Edits.Add(New KeyValuePair(Of Guid, String)(iEdit.Id, iEdit.Name))
                    Next
                End If
            End If

            Return m_Edits
        End Get
    End Property

    Public ReadOnly Property SpezEdits As List(Of KeyValuePair(Of Guid, String))
        Get
            ' Rebuilt on every read, so the list always starts with the Guid.Empty "(keine)"
            ' entry; with no type selected, only that entry is returned.
            m_SpezEdits.Clear()

            If m_SpezEdits.Count = 0 Then
                m_SpezEdits.Add(New KeyValuePair(Of Guid, String)(Guid.Empty, "(keine)"))
                'Der Edit muss abhängig vom selectiedType gewählt werden...
                If SelectedType IsNot Nothing Then
                    ' The type-specific edits are selected by the TypeId of the selected type's
                    ' underlying object type.
                    Dim lSpezEdits = DataTypes.SelectSpezEdits(m_ds, SelectedType.ObjectType.TypeId)
                    If lSpezEdits IsNot Nothing AndAlso lSpezEdits.Count > 0 Then
                        For Each iEdit In lSpezEdits
                            m_SpezEdits.Add(New KeyValuePair(Of Guid, String)(iEdit.Id, iEdit.Name))
                        Next
                    End If
                End If

            End If

            ' A new list is returned so the binding sees a different instance after SelectedType
            ' raises SpezEdits, and later rebuilds of m_SpezEdits do not alter lists already
            ' handed out.
            Return New List(Of KeyValuePair(Of Guid, String))(m_SpezEdits)
        End Get
    End Property

    Public ReadOnly Property ScriptIconHandler As List(Of Object)
        Get
            ' Every registered script icon handler is listed as Object, with a plain New Object
            ' inserted first as an empty choice; the list is built anew on each read.
            Dim lList = ISHGScriptIconManager.RegisteredHandler.Values.ToList
            Dim iRet = lList.Select(Function(handler) CType(handler, Object)).ToList
            iRet.Insert(0, New Object)

            Return iRet
        End Get
    End Property

#End Region

#Region "Palettes"

    Public Property HandlerName As String
        Get
            Return m_HandlerName
        End Get
        Set(value As String)
            m_HandlerName = value
            OnPropertyChanged("HandlerName")
        End Set
    End Property

    Public Shadows ReadOnly Property Symbolpalettes As IEnumerable(Of Object)
        Get
            ' Built once and then cached: the items of every non-empty palette are collected,
            ' sorted by BlockName, and projected into anonymous objects carrying Item, a converted
            ' Thumbnail, XMLDoc and the palette item itself, with a plain Object first as an empty
            ' choice.
            If m_Symbolpalettes IsNot Nothing Then
                Return m_Symbolpalettes
            ElseIf Markup.Core.Markup.Instance.Paletts.PalettsItems IsNot Nothing Then
                Dim lAllItems As New List(Of PaletteItem)

                For Each iItems In Markup.Core.Markup.Instance.Paletts.PalettsItems.Values
                    ' The null-conditional check skips palettes that are Nothing as well as empty
                    ' ones, because Nothing?.Count yields Nothing and the comparison is then not
                    ' True.
                    If iItems?.Count > 0 Then
                        lAllItems.AddRange(iItems)
                    End If
                Next

                Dim lOrderedList = lAllItems.OrderBy(Function(palitem) palitem.Item.BlockName)
                ' Each thumbnail is converted through DataImages.ImageFromImage once per build;
                ' the cache keeps later reads from repeating the conversion.
                Dim lConvList = (From palitem In lOrderedList Select palitem.Item, Thumbnail = DataImages.ImageFromImage(palitem.Thumbnail), palitem.XMLDoc, palitem).ToList

                Dim lRetList As New List(Of Object)
                lRetList.Add(New Object)
                If lConvList?.Count > 0 Then
                    lRetList.AddRange(lConvList)
                End If
                m_Symbolpalettes = lRetList

                Return lRetList
            End If

            ' While the markup palettes have no item dictionary, Nothing is returned and nothing
            ' is cached, so a later read can still build the list.
            Return Nothing
        End Get
    End Property

#End Region

#Region "Images"

    Public ReadOnly Property Images As TORRANORImage()
        Get
            ' All images are read from the data source on every access; only the dictionary values
            ' are returned.
            Dim iDict = DataImages.SelectImages(m_ds)
            Return iDict.Select(Function(keyValue) keyValue.Value).ToArray
        End Get
    End Property

    Public ReadOnly Property ShowCloseButton As Visibility
        Get
            ' The close button is collapsed when the view sits in a template region and visible
            ' otherwise.
            If IsTemplateRegion Then Return Visibility.Collapsed Else Return Visibility.Visible
        End Get
    End Property

#End Region

#Region "Darstellungen"

    ''' <summary>
    ''' Darstellungsauswahl ist gespeichert, es wurde eine neue Zeile in der SymbolTabelle erstellt
    ''' </summary>
    Public Property SymbRepresentations As DataView
        Get
            ' A missing view triggers a reload; the property can still return Nothing if DataSec
            ' yields no table.
            If m_SymbRepresentations Is Nothing Then
                Me.GetSymbRepresentations()
            End If
            Return m_SymbRepresentations
        End Get
        Set(value As DataView)
            m_SymbRepresentations = value
            OnPropertyChanged("SymbRepresentations")
        End Set
    End Property

    Public Property SelectedSymbRepresentations As DataRowView
        Get
            Return m_SelectedSymbRepresentations
        End Get
        Set(value As DataRowView)
            m_SelectedSymbRepresentations = value
            OnPropertyChanged("SelectedSymbRepresentations")
        End Set
    End Property

    ''' <summary>
    ''' Swaps in a freshly selected table: the RowChanged handler is detached from the old table,
    ''' attached to the new one, and the default view is filtered. m_RejectEvents is held True for
    ''' the whole swap and then set to False, whatever its value was before.
    ''' </summary>
    Private Sub GetSymbRepresentations()
        m_RejectEvents = True
        If m_SymbRepresentations IsNot Nothing Then
            ' Without this removal, each reload would leave the old table still sending its
            ' changes into OnSymbRepresentationsRowChanged.
            RemoveHandler m_SymbRepresentations.Table.RowChanged, AddressOf OnSymbRepresentationsRowChanged
        End If
        ' The table is selected by the Id of the base class's application space, not by the
        ' selected type; the type restriction comes afterwards from the row filter.
        Dim iTable = DataSec.SelectMarkupSymbRepresentations(m_ds, MyBase.AppSpace.Id.ToString)

        If iTable IsNot Nothing Then
            AddHandler iTable.RowChanged, AddressOf OnSymbRepresentationsRowChanged
            m_SymbRepresentations = iTable.DefaultView
            FilterSymbRepresentation()
        Else
            m_SymbRepresentations = Nothing
        End If
        m_RejectEvents = False
    End Sub

    ''' <summary>
    ''' Saves the caller's flag and clears it while the filter changes, then restores it, so a
    ''' caller that set the flag gets its value back after filtering.
    ''' </summary>
    Private Sub FilterSymbRepresentation()
        Dim lRE = m_RejectEvents
        m_RejectEvents = False
        If m_SymbRepresentations IsNot Nothing Then
            ' Clearing the filter first means a deselected type leaves no stale filter behind.
            m_SymbRepresentations.RowFilter = ""
            ' Falls Element selektiert, grid range filtern 
            If SelectedType IsNot Nothing Then
                ' Rows belonging to the selected type or to no type stay visible; for a type whose
                ' Id prints as G, the filter reads (TYPE_UID = 'G' or TYPE_UID is NULL).
                m_SymbRepresentations.RowFilter = "(TYPE_UID = '" & SelectedType.Id.ToString & "' or TYPE_UID is NULL)"
            End If
        End If
        m_RejectEvents = lRE
        ' Raised even when the view is Nothing, so bindings re-read after every filter pass.
        OnPropertyChanged("SymbRepresentations")
    End Sub

    ' Speichert die Darstellungs-Auswahl zu einem Typ 
    Private Sub OnSaveSymbRepresentations(ByRef symbRepRow As DataRow)
        ' Writes the row through DataElementPosition.InsertUpdateTypeMarkupSymbol only when both
        ' the row and a selected type exist; errors are shown through LogHandler and not rethrown,
        ' so the caller still accepts the row afterwards.
        Try
            ' Speichern der Darstellungsauswahl... 
            If symbRepRow IsNot Nothing AndAlso SelectedType IsNot Nothing Then
                DataElementPosition.InsertUpdateTypeMarkupSymbol(m_ds, symbRepRow)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(TypeEditPanelViewModel), "Fehler beim Speichern der Darstellung.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a modification of the currently selected row is saved and then accepted; any other
    ''' change that arrives while events are not rejected, such as an added row or a change to
    ''' another row, is rolled back with RejectChanges.
    ''' </summary>
    Private Sub OnSymbRepresentationsRowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not m_RejectEvents Then ' Änderung nicht selbst ausgelöst
            If e.Row Is SelectedSymbRepresentations?.Row AndAlso e.Row.RowState = DataRowState.Modified Then
                ' The flag is raised around the save and around the rollback so the RowChanged
                ' events those calls cause are ignored.
                m_RejectEvents = True
                OnSaveSymbRepresentations(SelectedSymbRepresentations.Row)
                m_RejectEvents = False
                ' Accepting after the save returns the row to Unchanged, so the same edit is not
                ' written again.
                e.Row.AcceptChanges()
            Else
                m_RejectEvents = True
                e.Row.RejectChanges()
                m_RejectEvents = False
            End If
        End If
    End Sub

#End Region

#End Region

#Region "Commands"

    ''' <summary>
    ''' Creates every command exactly once with the shared OnCanExecute predicate; the command
    ''' properties return these same instances, so this must run in the constructor before any view
    ''' binds to them.
    ''' </summary>
    Private Sub InitializeCommands()
        ' Editoren bearbeiten
        m_EditEditsCommand = New DelegateCommand(Of Object)(AddressOf OnEditEdits, AddressOf OnCanExecute)

        ' Typenspezifischen Editor bearbeiten
        m_EditFieldsCommand = New DelegateCommand(Of Object)(AddressOf OnEditFields, AddressOf OnCanExecute)

        ' Neue Typen anlegen...
        m_CreateTypeCommand = New DelegateCommand(Of Object)(AddressOf OnCreateType, AddressOf OnCanExecute)

        ' Löschen von Typen...
        m_DeleteTypeCommand = New DelegateCommand(Of Object)(AddressOf OnDeleteType, AddressOf OnCanExecute)

        ' Editieren / speichern von Typen...
        m_SaveTypesCommand = New DelegateCommand(Of Object)(AddressOf OnSaveType, AddressOf OnCanExecute)
        ' Hooked into the application-wide "TORRANOR_SaveTypeEdit" composite command, so a global
        ' save also saves the types here.
        CType(m_AppSpace.GetCommand("TORRANOR_SaveTypeEdit"), CompositeCommand).RegisterCommand(m_SaveTypesCommand)

        ' Anlegen von Elementvorlagen-Gruppen
        m_CreateGroupCommand = New DelegateCommand(Of Object)(AddressOf OnCreateGroup, AddressOf OnCanExecute)
        ' Bearbeiten von Elementvorlagen-Gruppen
        m_EditGroupCommand = New DelegateCommand(Of Object)(AddressOf OnEditGroup, AddressOf OnCanExecute)
        ' Löschen von Elementvorlagen-Gruppen
        m_DeleteGroupCommand = New DelegateCommand(Of Object)(AddressOf OnDeleteGroup, AddressOf OnCanExecute)

        ' Zuweisen von Images..
        m_AttachImageCommand = New DelegateCommand(Of Object)(AddressOf OnAttachImage, AddressOf OnCanExecute)
        m_DetachImageCommand = New DelegateCommand(Of Object)(AddressOf OnDetachImage, AddressOf OnCanExecute)
        m_SaveImageCommand = New DelegateCommand(Of Object)(AddressOf OnSaveImage, AddressOf OnCanExecute)

        ' Neu laden der Objekt typen...
        m_ReloadObjectTypesCommand = New DelegateCommand(Of Object)(AddressOf OnReloadObjectTypes, AddressOf OnCanExecute)

        ' Kopieren von Elementvorlagen
        m_CopyTypeCommand = New DelegateCommand(Of Object)(AddressOf OnCopyType, AddressOf OnCanExecute)

        ' Editieren von maximaler zuweisungsanzahl...
        m_EditMaxAssignsCommand = New DelegateCommand(Of Object)(AddressOf OnEditMaxAssigns, AddressOf OnCanExecute)
    End Sub

    Public ReadOnly Property EditEditsCommand As DelegateCommand(Of Object)
        Get
            Return m_EditEditsCommand
        End Get
    End Property

    Public ReadOnly Property EditFieldsCommand As DelegateCommand(Of Object)
        Get
            Return m_EditFieldsCommand
        End Get
    End Property

    Public ReadOnly Property CreateTypeCommand As DelegateCommand(Of Object)
        Get
            Return m_CreateTypeCommand
        End Get
    End Property

    Public ReadOnly Property DeleteTypeCommand As DelegateCommand(Of Object)
        Get
            Return m_DeleteTypeCommand
        End Get
    End Property

    Public ReadOnly Property SaveTypesCommand As DelegateCommand(Of Object)
        Get
            Return m_SaveTypesCommand
        End Get
    End Property

    Public ReadOnly Property AttachImageCommand As DelegateCommand(Of Object)
        Get
            Return m_AttachImageCommand
        End Get
    End Property

    Public ReadOnly Property DetachImageCommand As DelegateCommand(Of Object)
        Get
            Return m_DetachImageCommand
        End Get
    End Property

    Public ReadOnly Property SaveImageCommand As DelegateCommand(Of Object)
        Get
            Return m_SaveImageCommand
        End Get
    End Property

    Public ReadOnly Property CreateGroupCommand As DelegateCommand(Of Object)
        Get
            Return m_CreateGroupCommand
        End Get
    End Property

    Public ReadOnly Property EditGroupCommand As DelegateCommand(Of Object)
        Get
            Return m_EditGroupCommand
        End Get
    End Property

    Public ReadOnly Property DeleteGroupCommand As DelegateCommand(Of Object)
        Get
            Return m_DeleteGroupCommand
        End Get
    End Property

    Public ReadOnly Property ReloadObjectTypesCommand As DelegateCommand(Of Object)
        Get
            Return m_ReloadObjectTypesCommand
        End Get
    End Property

    Public ReadOnly Property CopyTypeCommand As DelegateCommand(Of Object)
        Get
            Return m_CopyTypeCommand
        End Get
    End Property

    Public ReadOnly Property EditMaxAssignsCommand As DelegateCommand(Of Object)
        Get
            Return m_EditMaxAssignsCommand
        End Get
    End Property

    ''' <summary>
    ''' Shared predicate for every command; it returns True, so each command stays enabled
    ''' regardless of selection, and handlers such as OnEditEdits and OnCreateType check the
    ''' selection themselves.
    ''' </summary>
    Private Function OnCanExecute(param As Object) As Boolean
        Return True
    End Function

    Private Sub OnEditFields(param As Object)
        MsgBox("Dieses Funktion ist derzeit noch nicht implementiert!", MsgBoxStyle.Exclamation)
    End Sub

    Private Sub OnEditEdits(param As Object)
        ' Without a selected type this does nothing; otherwise the type's edit XAML is loaded into
        ' the dialog and saved back only when the text changed.
        If SelectedType IsNot Nothing Then
            Try
                Dim iDialog = FDialog.CreateDialog(Of ExternalEditXAML)("Typebearbeitungsvorlage...", m_Container)

                ' Edit XAML zuweisen
                CType(iDialog.UIPart, ExternalEditXAML).XAMLContent = DataTypes.GetEditXAMLForType(m_ds, m_AppSpace, SelectedType.Id)
                ' The snapshot is taken after the assignment, so the comparison below is made
                ' against exactly what the dialog received.
                Dim lSaveVal = CType(iDialog.UIPart, ExternalEditXAML).XAMLContent
                iDialog.ShowDialog()

                ' An unchanged text causes no write; load failures and save failures are reported
                ' in separate message boxes.
                If CType(iDialog.UIPart, ExternalEditXAML).XAMLContent <> lSaveVal Then
                    Try
                        DataTypes.SaveEditXAMLForType(m_ds, m_AppSpace, SelectedType.Id, CType(iDialog.UIPart, ExternalEditXAML).XAMLContent)
                    Catch ex As Exception
                        MsgBox("Fehler beim speichern." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
                    End Try
                End If
            Catch ex As Exception
                MsgBox("Typebearbeitung konnte nicht geladen werden!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
            End Try
        End If
    End Sub

    Private Sub OnCreateType(param As Object)
        ' Requires a selected group; the new type gets a default name and empty settings.
        If SelectedGroup IsNot Nothing Then
            ' Called with Nothing as the type id; the returned type supplies the TypeId used for
            ' the group update and for the lookup below.
            Dim iType = DataTypes.SaveObjectType(m_ds, m_AppSpace, Nothing, "Neue Elementvorlage", String.Empty, String.Empty, String.Empty, String.Empty, Nothing, Nothing, True, Guid.Empty)
            ' Types created under the Guid.Empty placeholder stay without a group.
            If SelectedGroup.Id <> Guid.Empty Then
                DataTypes.UpdateTypeGroup(m_ds, m_AppSpace, iType.TypeId, SelectedGroup.Id)
            End If
            Dim iTypeVM = New ObjectTypeViewModel(iType, m_ds, m_AppSpace)
            m_Types.Add(iTypeVM)
            OnPropertyChanged("ObjectTypes")
            ' OnReloadObjectTypes reloads all types, shows its success message and re-assigns
            ' SelectedGroup, which clears and refills m_Types, so the view model added just above
            ' is replaced.
            OnReloadObjectTypes(Nothing)
            ' Selecting by TypeId picks the fresh instance now in the list rather than iTypeVM.
            SelectedType = m_Types.FirstOrDefault(Function(typevm) typevm.Id = iType.TypeId)
            OnPropertyChanged("SelectedType")
        End If
    End Sub

    Private Sub OnDeleteType(param As Object)
        Try
            ' Expects a selected type; deletion is refused while DataTypes.IsTypeUsed reports the
            ' type in use, and any exception ends in the error message box below.
            If DataTypes.IsTypeUsed(m_ds, SelectedType.Id) Then
                MsgBox("Dieser Typ kann nicht gelöscht werden da er nich in Verwendung ist!", MsgBoxStyle.Exclamation, "Typ löschen...")
            Else
                If MsgBox("Wollen Sie diesen Typ wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Typ löschen...") = MsgBoxResult.Yes Then
                    If SelectedType.ImageAssign IsNot Nothing Then
                        ' The type's OTYP_TREE image assignment is removed before the type itself
                        ' is deleted.
                        DataImages.DeleteImageAssign(m_ds, m_AppSpace.InfrastructureContainer, "OTYP_TREE", SelectedType.ImageAssign.ImageId, SelectedType.Id.ToString)
                    End If
                    DataTypes.DeleteType(m_ds, m_AppSpace, m_SelectedType.Id, True)
                    ' Clearing SelectedType first resets the representation filter; re-assigning
                    ' the same group then runs its setter again, which refills m_Types from the
                    ' updated data.
                    SelectedType = Nothing
                    SelectedGroup = SelectedGroup   ' Neu Selektieren zeigt Daten richtig
                End If
            End If
        Catch ex As Exception
            MsgBox("Fehler beim löschen des Typs." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Typverwaltung...")
        End Try
    End Sub

    Private Sub OnSaveType(param As Object)
        Try
            ' Nur Typen speichern welche geändert wurden...
            For Each iType In m_Types
                If iType.HasChanged Then
                    Try
                        ' A non-empty table name X is saved as OT_X, while an empty name stays
                        ' empty; OnCopyType applies the same rule.
                        Dim iTableName As String = CStr(IIf(iType.TableName <> String.Empty, "OT_" & iType.TableName, String.Empty))
                        ' An EditId of Guid.Empty, the "(keine)" entry of Edits, is passed on as a
                        ' Nothing edit id.
                        DataTypes.SaveObjectType(m_ds, m_AppSpace, iType.ObjectType.TypeId, iType.Name, iType.Description, iTableName, iType.NewHIDExpr, iType.NameExpr, 0, If(iType.EditId = Guid.Empty, Nothing, New Guid?(iType.EditId)),
                                                 iType.AllowSubElements, iType.SpezEditId)
                        ' Runs only after SaveObjectType returned without an exception.
                        iType.WriteChanges()
                    Catch ex As Exception
                        MsgBox("Fehler beim speichern des Typs." & vbNewLine & ex.Message, MsgBoxStyle.Critical)
                    End Try
                End If
            Next
            ' The success message appears after the loop even when some types failed or none had
            ' changed.
            MsgBox("Die Änderungen wurden erfolgreich gespeichert.", MsgBoxStyle.Information, "Typverwaltung...")
        Catch ex As Exception
            MsgBox("Fehler beim speichern der Änderungen!", MsgBoxStyle.Critical, "Typverwaltung...")
        End Try
    End Sub

    Private Sub OnCreateGroup(param As Object)
        ' The new group's reference group is the selected group, or Guid.Empty when none is
        ' selected.
        Me.CreateEditGroup(GuidForCreate, If(SelectedGroup IsNot Nothing, SelectedGroup.Id, Guid.Empty))
    End Sub

    Private Sub OnEditGroup(param As Object)
        If SelectedGroup IsNot Nothing Then
            ' The selected group is edited with its RefGroupId, or Guid.Empty when it has none;
            ' picking the placeholder group ends in the message in CreateEditGroup.
            Me.CreateEditGroup(SelectedGroup.Id, If(SelectedGroup.RefGroupId.HasValue, SelectedGroup.RefGroupId.Value, Guid.Empty))
        Else
            MsgBox("Bitte wählen Sie eine Gruppe!", MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Erstellt einen neuen Dialog zum bearbeiten von Eigenschaftsgruppen 
    ''' </summary>
    ''' <param name="Id">GUID der zu bearbeitenden Gruppe</param>
    ''' <param name="RefId">GUID der Referenzgruppe</param>
    ''' <remarks></remarks>
    Private Sub CreateEditGroup(Id As Guid, RefId As Guid)
        ' Guid.Empty, the placeholder group, cannot be edited; every other id, GuidForCreate
        ' included, opens the dialog.
        If Id <> Guid.Empty Then
            ' The title says erstellen for GuidForCreate and bearbeiten for an existing group.
            Dim iDlg = FDialog.CreateDialog(Of CreateEditGroup)("Gruppe " & IIf(Id = GuidForCreate, "erstellen...", "bearbeiten..."), m_Container)

            ' Both ids are registered under the names GroupId and RefGroupId before
            ' CreateEditGroupViewModel is resolved from the same container; registering again
            ' under a name replaces the earlier instance, so each opening supplies the current
            ' ids.
            m_Container.RegisterInstance(GetType(Guid), "GroupId", If(Id = GuidForCreate, Guid.Empty, Id))
            m_Container.RegisterInstance(GetType(Guid), "RefGroupId", RefId)

            CType(iDlg.UIPart, IUIPart).ViewModel = m_Container.Resolve(Of CreateEditGroupViewModel)()
            ' Only a True dialog result makes the group list re-read; cancelling leaves it as it
            ' was.
            If iDlg.ShowDialog Then
                OnPropertyChanged("ObjectTypeGroups")
            End If
        Else
            MsgBox("Die Gruppe allgemein kann nicht bearbeitet werden.", MsgBoxStyle.Information)
        End If
    End Sub

    Private Sub OnDeleteGroup(param As Object)
        Try

            ' Deletion is refused while the group still has types or child groups, and only then
            ' is confirmation asked.
            If DataTypeGroups.IsGroupUsed(m_ds, SelectedGroup.Id) Then
                MsgBox("Die Gruppe kann nicht gelöscht werden, da ihr noch Elementvorlagen zugewiesen sind.", MsgBoxStyle.Exclamation, "Gruppe löschen...")
            ElseIf SelectedGroup.HasChilds Then
                MsgBox("Gruppe kann nicht gelöscht werden, da ihr noch Untergruppen zugewiesen sind.", MsgBoxStyle.Exclamation, "Gruppe löschen...")
            Else
                If MsgBox("Wollen Sie diese Gruppe wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Gruppe löschen...") = MsgBoxResult.Yes Then
                    DataTypeGroups.DeleteGroup(m_ds, m_AppSpace, SelectedGroup.Id)
                    ' Setting SelectedGroup to Nothing empties the type list before the group list
                    ' is re-read.
                    SelectedGroup = Nothing
                    OnPropertyChanged("ObjectTypeGroups")
                    MsgBox("Gruppe wurde erfolgreich gelöscht.", MsgBoxStyle.Information, "Gruppe löschen...")
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(TypeEditPanelViewModel), "Fehler beim Löschen der Gruppe.", ex)
        End Try
    End Sub

    Private Sub OnAttachImage(param As Object)
        ' Nothing happens unless a file is chosen; the parameter decides whether one type or a
        ' whole group receives the image.
        Try
            Dim iDlg As New Forms.OpenFileDialog
            iDlg.Filter = "Bilder|*.gif;*.jpg;*.png;*.bmp"

            If iDlg.ShowDialog = Forms.DialogResult.OK Then
                If TypeOf param Is ObjectTypeViewModel Then
                    Dim lType As ObjectTypeViewModel = param

                    ' For a single type, the image is inserted and assigned to it under OTYP_TREE
                    ' in one call.
                    DataImages.InsertAndAssignImage(m_ds, m_AppSpace.InfrastructureContainer, iDlg.FileName, "OTYP_TREE", lType.Id.ToString)
                    ' The first assignment in the container cache for OTYP_TREE and this type's Id
                    ' is taken as the type's new assignment.
                    lType.ImageAssign = m_AppSpace.InfrastructureContainer.ImageAssigns.Item("OTYP_TREE")(lType.Id.ToString)(0)

                ElseIf TypeOf param Is ObjectTypeGroup Then
                    Dim lGroup As ObjectTypeGroup = SelectedGroup
                    ' For a group, the image is inserted once and then assigned to every type of
                    ' the selected group.
                    Dim lImageId = DataImages.InsertImage(m_ds, m_AppSpace.InfrastructureContainer, iDlg.FileName)

                    ' Zuweisung von alten Bildern löschen
                    Dim lOldAssigns = New List(Of Guid)
                    ' Each type first loses its old assignments, whose image ids are remembered,
                    ' and then gets the new one.
                    For Each iType In lGroup.Types.Values
                        If iType.Image IsNot Nothing Then
                            Dim iOldAssigns = DataImages.SelectAssignedImage(m_ds, "OTYP_TREE", iType.TypeId.ToString)
                            For Each iId In iOldAssigns.Keys
                                lOldAssigns.Add(iId)
                                ' Old assignments are deleted with the key and id held by the
                                ' type's current image rather than the OTYP_TREE literal.
                                DataImages.DeleteImageAssign(m_ds, m_AppSpace.InfrastructureContainer, iType.Image.XKey, iId, iType.Image.XId)
                            Next
                        End If

                        DataImages.AssignImage(m_ds, m_AppSpace.InfrastructureContainer, "OTYP_TREE", lImageId, iType.TypeId.ToString)
                        iType.Image = m_AppSpace.InfrastructureContainer.ImageAssigns.Item("OTYP_TREE")(iType.TypeId.ToString)(0)
                    Next

                    ' Alte Bilder welche keiner Zuweisung mehr haben löschen
                    For Each iId In lOldAssigns
                        ' This runs after every type was reassigned, so an old image shared by
                        ' several types is deleted only when no assignment points to it anymore.
                        If Not DataImages.HasImageAssignes(m_ds, iId) Then
                            DataImages.DeleteImage(m_ds, m_AppSpace.InfrastructureContainer, iId)
                        End If
                    Next

                End If
                MsgBox("Bilde(r) wurden erfolgreich zugewiesen.", MsgBoxStyle.Information, "Bild zuweisen...")
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(TypeEditPanelViewModel), "Fehler beim Bildzuweisen.", ex)
        End Try
    End Sub

    Private Sub OnDetachImage(param As Object)
        Try
            ' For a type, its OTYP_TREE assignment is deleted together with the image and
            ' ImageAssign is cleared; for a group, the same is done for each of its types; any
            ' other parameter changes nothing but still reaches the success message.
            If TypeOf param Is ObjectTypeViewModel Then
                Dim lType As ObjectTypeViewModel = param
                DataImages.DeleteImageAssignAndImage(m_ds, m_AppSpace.InfrastructureContainer, "OTYP_TREE", lType.Id.ToString)
                lType.ImageAssign = Nothing
            ElseIf TypeOf param Is ObjectTypeGroup Then
                Dim lGroup As ObjectTypeGroup = param
                For Each iType In lGroup.Types.Values
                    DataImages.DeleteImageAssignAndImage(m_ds, m_AppSpace.InfrastructureContainer, "OTYP_TREE", iType.TypeId.ToString)
                    iType.Image = Nothing
                Next
            End If
            MsgBox("Bilde(r) wurden erfolgreich gelöscht.", MsgBoxStyle.Information, "Bild zuweisung löschen...")

        Catch ex As Exception
            LogHandler.ShowError(GetType(TypeEditPanelViewModel), "Fehler beim entfernen der Bildzuweisung.", ex)
        End Try
    End Sub

    Private Sub OnSaveImage(param As Object)
        Try
            If param IsNot Nothing Then
                ' The parameter is cast without a type check, so anything other than an
                ' ObjectTypeViewModel ends in the catch and is logged.
                Dim lType As ObjectTypeViewModel = param
                If lType.ImageAssign IsNot Nothing Then

                    ' The proposed file name is the stored image name followed by its extension.
                    Dim lFileName As String = lType.ImageAssign.Image.Name & lType.ImageAssign.Image.Extension

                    Dim iDlg As New Forms.SaveFileDialog
                    iDlg.FileName = lFileName
                    If iDlg.ShowDialog = Forms.DialogResult.OK Then
                        ' The bitmap is re-read through System.Drawing from the BitmapImage's
                        ' StreamSource; Using disposes the bitmap after saving.
                        Using lBitmap = CType(Drawing.Image.FromStream(CType(lType.Image, BitmapImage).StreamSource, True, True), Drawing.Bitmap)
                            lBitmap.Save(iDlg.FileName)
                        End Using
                    End If
                End If
            End If

            MsgBox("Bilde(r) wurden erfolgreich gespeichert.", MsgBoxStyle.Information, "Bild speichern...")

        Catch ex As Exception
            LogHandler.ShowError(GetType(TypeEditPanelViewModel), "Fehler beim speichern der Bildzuweisung.", ex)
        End Try
    End Sub

    Private Sub OnReloadObjectTypes(param As Object)
        Try
            ' OnCreateType also calls this handler, so creating a type shows this success message
            ' as well.
            Me.ReloadTypes()

            MsgBox("Elementvorlagen wurden erfolgreich neu geladen.", MsgBoxStyle.Information, "Elementvorlagen...")
        Catch ex As Exception
            LogHandler.ShowError(GetType(TypeEditPanelViewModel), "Fehler beim neuladen der Typen", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Order matters: edits are reloaded into the infrastructure container, then the application
    ''' space's types are reloaded, and re-assigning SelectedGroup makes its setter rebuild m_Types;
    ''' that setter first offers pending edits in the old list for saving.
    ''' </summary>
    Private Sub ReloadTypes()
        m_AppSpace.InfrastructureContainer.LoadEdits(m_ds)
        m_AppSpace.UpdateTypes(m_ds)

        SelectedGroup = SelectedGroup
    End Sub

    Private Sub OnCopyType(param As Object)
        Try
            Dim lTablename As String = String.Empty
            ' Expects both a selected type and a selected group; any exception is logged below.
            If SelectedType.TableName <> String.Empty Then
                lTablename = "OT_" & SelectedType.TableName
            End If
            ' The copy keeps every setting of the original and gets " (Kopie)" appended to its
            ' name.
            Dim lNewType = DataTypes.SaveObjectType(m_ds, m_AppSpace, Nothing, SelectedType.Name & " (Kopie)", SelectedType.Description, lTablename, SelectedType.NewHIDExpr, SelectedType.NameExpr, 0, SelectedType.EditId,
                                                     SelectedType.AllowSubElements, SelectedType.SpezEditId)
            If SelectedType.ObjectType.Image IsNot Nothing Then
                Dim lImage = SelectedType.ObjectType.Image
                ' The original image is inserted again as a new image record and assigned to the
                ' copy.
                Dim lImageId = DataImages.InsertImage(m_ds, m_AppSpace.InfrastructureContainer, lImage.Image.Name, lImage.Image.Extension, CType(lImage.Image.Image, BitmapImage))
                DataImages.AssignImage(m_ds, m_AppSpace.InfrastructureContainer, "OTYP_TREE", lImageId, lNewType.TypeId.ToString)
                ' The cache entry for the new type is taken out and later rebuilt from the data
                ' source.
                m_AppSpace.InfrastructureContainer.ImageAssigns.Item("OTYP_TREE").Remove(lNewType.TypeId.ToString)

                ' Removes any assignment linking the original image id to the new type.
                DataImages.DeleteImageAssign(m_ds, m_AppSpace.InfrastructureContainer, "OTYP_TREE", lImage.ImageId, lNewType.TypeId.ToString)
                lNewType.Image = DataImages.SelectImageAssign(m_ds, m_AppSpace, "OTYP_TREE", lNewType.TypeId.ToString)
                ' The rebuilt cache entry is a one-element list, so later lookups with index 0, as
                ' in OnAttachImage, find it.
                m_AppSpace.InfrastructureContainer.ImageAssigns.Item("OTYP_TREE").Add(lNewType.TypeId.ToString, New List(Of TORRANORImageAssign)(New TORRANORImageAssign() {lNewType.Image}))
            End If

            ' Copies made under the Guid.Empty placeholder stay without a group.
            If SelectedGroup.Id <> Guid.Empty Then
                DataTypes.UpdateTypeGroup(m_ds, m_AppSpace, lNewType.TypeId, SelectedGroup.Id)
            End If

            Me.ReloadTypes()
            ' ReloadTypes filled ObjectTypes with new view models, so the copy is looked up by
            ' TypeId; if it is not in the current group's list, nothing is selected.
            For Each iType In Me.ObjectTypes
                If iType.Id = lNewType.TypeId Then
                    Me.SelectedType = iType
                    OnPropertyChanged("SelectedType")
                    Exit For
                End If
            Next

            MsgBox("Elementvorlage wurde erfolgreich dupliziert.", MsgBoxStyle.Information, "Elementvorlage duplizieren...")
        Catch ex As Exception
            LogHandler.ShowError(GetType(TypeEditPanelViewModel), "Fehler beim duplizieren des Typs.", ex)
        End Try
    End Sub

    Private Sub OnEditMaxAssigns(param As Object)
        ' Without a selected type this does nothing; the dialog receives the type's Id before it
        ' is shown.
        If SelectedType IsNot Nothing Then
            Try
                ' Exceptions from this dialog are reported to the user.
                Dim iDialog = FDialog.CreateDialog(Of SetMaxAssign)("Zuweisungslimits...", m_Container)

                CType(iDialog.UIPart, SetMaxAssign).TypeID = SelectedType.Id
                iDialog.ShowDialog()
            Catch ex As Exception
                LogHandler.ShowError(GetType(TypeEditPanelViewModel), "Fehler beim Bearbeiten der Zuweisungslimits.", ex)
            End Try
        End If
    End Sub

    Private Function AskForSaveOnChanges() As Boolean
        ' Returns True only when there were changes and the user chose Yes; a No answer leaves the
        ' edits in view models that the SelectedGroup setter is about to clear, and that setter
        ' ignores the return value.
        If HasChanges() Then
            Dim lMsgRes = MsgBox("Wollen Sie die vorgenommenen Änderungen speichern?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Speichern...")
            If lMsgRes = MsgBoxResult.Yes Then
                ' Executing through the command runs OnSaveType, which also shows its own success
                ' message.
                Me.m_SaveTypesCommand.Execute(Nothing)
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Gibt zurück, ob Änderungen vorliegen... 
    ''' </summary>
    ''' <returns></returns>
    Friend Function HasChanges() As Boolean
        ' Stops at the first type whose HasChanged is True; an empty list, or any exception while
        ' checking, counts as no changes.
        Try
            If m_Types Is Nothing Then Return False

            Dim lChange As Boolean = False
            For Each iType In m_Types
                If iType.HasChanged Then
                    lChange = True
                    Exit For
                End If
            Next

            Return lChange
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports ISH.Wpf.Controls.VTreeView
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.Events

''' <summary>
''' View model of an object tree: loads the root elements of the app space, follows the
''' selection (running TORRANOR_Object_Edit or _View and publishing ObjectTreeSelectionChangedEvent),
''' searches, and serves the context menu and drag and drop. The tree's data is registered in the
''' app space's container as "ObjectTreeData" (view trees: "ObjectTreeData_" and the view name).
''' </summary>
Public Class ObjectTreeViewModel
    Inherits ViewModelBase

    Protected m_TreeData As TreeData
    Protected m_SelectedNode As PIDXNode
    Protected m_SelectedNodes As IList
    Protected m_CommandReloadElements As DelegateCommand(Of Object)
    Protected m_SearchResult As New ObservableCollection(Of DataElements.FoundElement)
    ''' <summary>
    ''' Type searched for; Guid.Empty searches all types.
    ''' </summary>
    Protected m_SelectObjectType As New KeyValuePair(Of Guid, String)(Guid.Empty, "Alle Typen")
    ''' <summary>
    ''' Field searched in, by its id; -1000 searches all fields.
    ''' </summary>
    Protected m_SelectObjectTypeField As New KeyValuePair(Of Integer, String)(-1000, "Alle Felder")

    Private ReadOnly m_SearchCommand As DelegateCommand(Of Object)
    Private ReadOnly m_SelectInTreeCommand As DelegateCommand(Of Object)
    Private m_ShowDeletedElements As Boolean
    Private m_ContextMenu As ContextMenu

    Public Event SelectedNodeChanged As EventHandler(Of SelectedNodeChangedEventArgs)

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace, treeData As TreeData, ev As IEventAggregator, container As IUnityContainer)
        MyBase.New(ev, appSpace, container, ds)
        m_TreeData = treeData
        m_CommandReloadElements = New DelegateCommand(Of Object)(AddressOf OnReloadElements)
        m_SearchCommand = New DelegateCommand(Of Object)(Sub(p) PerformSearch())
        m_SelectInTreeCommand = New DelegateCommand(Of Object)(AddressOf OnSelect)
        Dim selectCommand = appSpace.GetCommand(UICommand.Commands.SelectInObjectTree)
        If selectCommand IsNot Nothing Then selectCommand.RegisterCommand(m_SelectInTreeCommand)

        RegisterCommand(Of Object)(UICommand.Commands.ShowCopyElement, AddressOf OnCopy, Function(p) CanRunOnSelection(UICommand.Commands.ShowCopyElement))
        RegisterCommand(Of Object)(UICommand.Commands.DeleteCommand, Sub(p) ChangeSelectedElements(UICommand.Commands.DeleteCommand), Function(p) CanRunOnSelection(UICommand.Commands.DeleteCommand))
        RegisterCommand(Of Object)(UICommand.Commands.RemoveElementCommand, Sub(p) ChangeSelectedElements(UICommand.Commands.RemoveElementCommand), Function(p) CanRunOnSelection(UICommand.Commands.RemoveElementCommand))
        RegisterCommand(Of Object)(UICommand.Commands.RestoreCommand, Sub(p) ChangeSelectedElements(UICommand.Commands.RestoreCommand), Function(p) CanRunOnSelection(UICommand.Commands.RestoreCommand))
    End Sub

#Region "Tree data"

    ''' <summary>
    ''' Setting the tree's data registers it by name and loads the root elements into it.
    ''' </summary>
    Public Overridable Property TreeData As TreeData
        Get
            Return m_TreeData
        End Get
        Set(value As TreeData)
            m_TreeData = value
            If value IsNot Nothing Then
                m_AppSpace.UnityContainer.RegisterInstance(Of TreeData)(TreeDataInstanceName, value)
                LoadTreeData()
            End If
            OnPropertyChanged("TreeData")
        End Set
    End Property

    Private ReadOnly Property TreeDataInstanceName As String
        Get
            If TypeOf Me Is ObjectViewTreeViewModel Then
                Return GlobalUnityInstances.ObjectTreeData & "_" & DirectCast(Me, ObjectViewTreeViewModel).ViewName
            End If
            Return GlobalUnityInstances.ObjectTreeData
        End Get
    End Property

    Public ReadOnly Property CommandReloadElements As ICommand
        Get
            Return m_CommandReloadElements
        End Get
    End Property

    Public Property DragDropAllowed As Boolean = True

    ''' <summary>
    ''' The tree item under the mouse when the context menu opened.
    ''' </summary>
    Public Property ClickedItem As FrameworkElement

    ''' <summary>
    ''' Reads the root elements that the user may see, sorts them and shows them; a node that was
    ''' selected before is selected again, else the first root.
    ''' </summary>
    Public Overridable Sub LoadTreeData()
        If TreeData Is Nothing Then Return
        Dim savedSelection As PIDXEntry = If(SelectedNode Is Nothing, Nothing, SelectedNode.PIDXElement)
        TreeData.ClearAll()

        Dim roots As New List(Of PIDXEntry)
        For Each row As DataRow In DataElements.SelectRootElements(m_ds).Rows
            Dim entry = PIDXEntry.FromRow(row, Nothing)
            If m_AppSpace.ObjectTypes.ContainsKey(entry.TypeId) AndAlso (ShowDeletedElements OrElse entry.State <> PIDXEntryState.Deleted) AndAlso m_AppSpace.SecurityProvider.IsHidAssigned(entry.HID) Then
                roots.Add(entry)
            End If
        Next
        TreeData.ChildCountDictionary = DataElements.SelectElementChildCounts(m_ds, roots)

        For Each entry As PIDXEntry In SortElements(roots)
            Dim node As New PIDXNode(entry, Nothing, m_ds, m_AppSpace, ShowCheckBoxes)
            node.TreeData = TreeData
            TreeData.AddRootItem(node)
        Next

        If savedSelection IsNot Nothing Then
            RaiseSelectedNodeChanged(Me, New SelectedNodeChangedEventArgs(savedSelection))
        ElseIf TreeData.Items.Count > 0 Then
            SelectedNode = TreeData.Items(0)
        End If
    End Sub

    Protected Overridable ReadOnly Property ShowCheckBoxes As Boolean
        Get
            Return False
        End Get
    End Property

    Private Sub OnReloadElements(param As Object)
        LoadTreeData()
    End Sub

    ''' <summary>
    ''' Orders elements by the app space's default sort type; without one they keep their order.
    ''' </summary>
    Protected Function SortElements(elements As List(Of PIDXEntry)) As List(Of PIDXEntry)
        Select Case m_AppSpace.DefaultSortType
            Case PIDXEntrySortTypeEnum.HID
                Return elements.OrderBy(Function(e) e.HID.ToString()).ToList()
            Case PIDXEntrySortTypeEnum.Name
                Return elements.OrderBy(Function(e) e.Name).ThenBy(Function(e) e.HID.ToString()).ToList()
            Case PIDXEntrySortTypeEnum.SQLEXPRESSION
                Return elements.OrderBy(Function(e) e.SortValue).ToList()
            Case PIDXEntrySortTypeEnum.SORTVALUE
                Dim width = If(elements.Count = 0, 0, elements.Max(Function(e) e.SortValue.Length))
                Return elements.OrderBy(Function(e) e.SortValue.PadLeft(width)).ToList()
        End Select
        Return elements
    End Function

    ''' <summary>
    ''' The node of the entry among the nodes shown and their loaded children, by HID.
    ''' </summary>
    Public Function FindNodeByEntry(entry As PIDXEntry) As PIDXNode
        If TreeData Is Nothing OrElse entry Is Nothing Then Return Nothing
        Return FindNodeByHID(TreeData.Items, entry.HID.ToString())
    End Function

    Private Function FindNodeByHID(nodes As IEnumerable, hid As String) As PIDXNode
        For Each node As PIDXNode In nodes
            If node.HID = hid Then Return node
            If hid.StartsWith(node.HID & "-") Then Return FindNodeByHID(node.Children, hid)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Asks the tree view to select and show the entry's node.
    ''' </summary>
    Public Sub SelectNodeInTree(entry As PIDXEntry)
        RaiseSelectedNodeChanged(Me, New SelectedNodeChangedEventArgs(entry))
    End Sub

    Protected Sub RaiseSelectedNodeChanged(sender As Object, e As SelectedNodeChangedEventArgs)
        RaiseEvent SelectedNodeChanged(sender, e)
    End Sub

    ''' <summary>
    ''' TORRANOR_SelectInObjectTree: selects the element or elements of the parameter.
    ''' </summary>
    Protected Overridable Sub OnSelect(param As Object)
        If TypeOf param Is SingleEntryCommandParameter Then
            RaiseSelectedNodeChanged(Me, New SelectedNodeChangedEventArgs(DirectCast(param, SingleEntryCommandParameter).PIDXEntry))
        ElseIf TypeOf param Is MultiEntryCommandParameter Then
            RaiseSelectedNodeChanged(Me, New SelectedNodeChangedEventArgs(DirectCast(param, MultiEntryCommandParameter).PIDXEntries))
        End If
    End Sub

    Protected Overrides Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)
        If e.Command.Name = UICommand.Commands.ShowDeletedElements Then
            ShowDeletedElements = Not ShowDeletedElements
        End If
    End Sub

    Public Property ShowDeletedElements As Boolean
        Get
            Return m_ShowDeletedElements
        End Get
        Set(value As Boolean)
            m_ShowDeletedElements = value
            OnPropertyChanged("ShowDeletedElements")
            LoadTreeData()
        End Set
    End Property

#End Region

#Region "Selection"

    ''' <summary>
    ''' A new node is shown in the data sheet: edited where the user may, else viewed.
    ''' </summary>
    Public Overridable Property SelectedNode As PIDXNode
        Get
            Return m_SelectedNode
        End Get
        Set(value As PIDXNode)
            m_SelectedNode = value
            OnPropertyChanged("SelectedNode")
            If value IsNot Nothing Then
                Dim param As New SingleEntryCommandParameter(value.HID, value.UID, value.PIDXElement)
                Dim editCommand = m_AppSpace.GetCommand(UICommand.Commands.EditCommand)
                Dim viewCommand = m_AppSpace.GetCommand(UICommand.Commands.ViewCommand)
                If editCommand IsNot Nothing AndAlso editCommand.CanExecute(param) Then
                    editCommand.Execute(param)
                ElseIf viewCommand IsNot Nothing AndAlso viewCommand.CanExecute(param) Then
                    viewCommand.Execute(param)
                End If
            End If
            RaiseCanExecuteChanged()
        End Set
    End Property

    ''' <summary>
    ''' Every change of the multi-selection is published as ObjectTreeSelectionChangedEvent.
    ''' </summary>
    Public Overridable Property SelectedNodes As IList
        Get
            Return m_SelectedNodes
        End Get
        Set(value As IList)
            m_SelectedNodes = value
            OnPropertyChanged("SelectedNodes")
            Dim entries As New List(Of PIDXEntry)
            If value IsNot Nothing Then
                For Each node As PIDXNode In value
                    entries.Add(node.PIDXElement)
                Next
            End If
            m_Eventaggregator.GetEvent(Of ObjectTreeSelectionChangedEvent)().Publish(New MultiEntryCommandParameter(entries.ToArray()))
            RaiseCanExecuteChanged()
        End Set
    End Property

    ''' <summary>
    ''' The tree's selected nodes as the tree view hands them on: the same as SelectedNodes. The same
    ''' nodes in another list are no change, so the tree's own list stays SelectedNodes.
    ''' </summary>
    Public Property SelectedTreeData As IList
        Get
            Return SelectedNodes
        End Get
        Set(value As IList)
            If value IsNot Nothing AndAlso SelectedNodes IsNot Nothing AndAlso value.Cast(Of Object)().SequenceEqual(SelectedNodes.Cast(Of Object)()) Then Return
            SelectedNodes = value
        End Set
    End Property

    ''' <summary>
    ''' One command parameter for each selected node.
    ''' </summary>
    Public Overridable ReadOnly Property DeleteElementCommandParameter As List(Of SingleEntryCommandParameter)
        Get
            Dim parameters As New List(Of SingleEntryCommandParameter)
            If SelectedNodes IsNot Nothing Then
                For Each node As PIDXNode In SelectedNodes
                    parameters.Add(New SingleEntryCommandParameter(node.HID, node.UID, node.PIDXElement))
                Next
            End If
            Return parameters
        End Get
    End Property

    Public Shadows Sub RaiseCanExecuteChanged()
        MyBase.RaiseCanExecuteChanged()
    End Sub

#End Region

#Region "Context menu"

    ''' <summary>
    ''' Copy, delete, remove and restore the selected elements. Built once per tree; the space's object
    ''' tree's menu is the region Regions.ObjectTreeContextMenu of the app space, so the modules add their entries to it.
    ''' </summary>
    Public Overridable ReadOnly Property ContextMenu As ContextMenu
        Get
            If m_ContextMenu Is Nothing Then
                m_ContextMenu = New ContextMenu
                m_ContextMenu.Items.Add(New MenuItem With {.Header = "Kopieren...", .Command = CMD(UICommand.Commands.ShowCopyElement)})
                m_ContextMenu.Items.Add(New Separator())
                m_ContextMenu.Items.Add(New MenuItem With {.Header = "Löschen", .Command = CMD(UICommand.Commands.DeleteCommand)})
                m_ContextMenu.Items.Add(New MenuItem With {.Header = "Entfernen", .Command = CMD(UICommand.Commands.RemoveElementCommand)})
                m_ContextMenu.Items.Add(New MenuItem With {.Header = "Wiederherstellen", .Command = CMD(UICommand.Commands.RestoreCommand)})
                ' The space's object tree holds the region that the modules fill; the trees derived from it (templates,
                ' views, selectors) keep their own menus, as a region's name stands once in the space.
                If [GetType]() Is GetType(ObjectTreeViewModel) Then
                    Microsoft.Practices.Prism.Regions.RegionManager.SetRegionName(m_ContextMenu, Regions.ObjectTreeContextMenu)
                    Microsoft.Practices.Prism.Regions.RegionManager.SetRegionManager(m_ContextMenu, m_AppSpace.UnityContainer.Resolve(Of Microsoft.Practices.Prism.Regions.IRegionManager)())
                End If
            End If
            Return m_ContextMenu
        End Get
    End Property

    ''' <summary>
    ''' True when the app space command may run for every selected element.
    ''' </summary>
    Private Function CanRunOnSelection(commandName As String) As Boolean
        Dim command = m_AppSpace.GetCommand(commandName)
        Dim parameters = DeleteElementCommandParameter
        Return command IsNot Nothing AndAlso parameters.Count > 0 AndAlso parameters.All(Function(p) command.CanExecute(p))
    End Function

    Private Sub OnCopy(param As Object)
        Dim parameters = DeleteElementCommandParameter
        If parameters.Count > 0 Then m_AppSpace.GetCommand(UICommand.Commands.ShowCopyElement).Execute(parameters(0))
    End Sub

    ''' <summary>
    ''' Deletes (state deleted), removes (for good) or restores the selected elements. Each runs
    ''' the app space command first, so a veto keeps the element as it is; then the tree reloads.
    ''' </summary>
    Protected Sub ChangeSelectedElements(commandName As String)
        Dim command = m_AppSpace.GetCommand(commandName)
        Dim parameters = DeleteElementCommandParameter
        Dim action As String = If(commandName = UICommand.Commands.RestoreCommand, "wiederherstellen", If(commandName = UICommand.Commands.RemoveElementCommand, "endgültig entfernen", "löschen"))
        If parameters.Count = 0 OrElse MsgBox("Wollen Sie die ausgewählten Elemente wirklich " & action & "?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Elemente " & action & "...") <> MsgBoxResult.Yes Then Return
        Try
            For Each param In parameters
                If command.CanExecute(param) Then
                    ' With a veto, Execute only shows its reasons.
                    command.Execute(param)
                    If command.LastError = String.Empty Then ChangeElement(commandName, param.GUID)
                End If
            Next
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ObjectTreeViewModel), "Fehler beim Ändern der Elemente.", ex)
        End Try
        LoadTreeData()
    End Sub

    ''' <summary>
    ''' The data change behind a delete, remove or restore command.
    ''' </summary>
    Protected Sub ChangeElement(commandName As String, guid As String)
        Select Case commandName
            Case UICommand.Commands.DeleteCommand
                DataElements.DeleteElement(m_ds, guid, m_AppSpace.SecurityProvider.UID)
            Case UICommand.Commands.RemoveElementCommand
                DataElements.RemoveElement(m_ds, guid, m_AppSpace)
            Case UICommand.Commands.RestoreCommand
                DataElements.RestoreElement(m_ds, guid, m_AppSpace.SecurityProvider.UID)
        End Select
    End Sub

#End Region

#Region "Search"

    Public ReadOnly Property SearchCommand As ICommand
        Get
            Return m_SearchCommand
        End Get
    End Property

    Public Property SearchText As String

    Public Property SearchInfo As String

    Public Property FoundElementCount As Integer

    ''' <summary>
    ''' Shows only the search hits in the result list (False) or keeps them out of it (True).
    ''' </summary>
    Public Property FilterTree As Boolean

    ''' <summary>
    ''' The result list shows the fields that hold the search text; else their column stays empty.
    ''' </summary>
    Public Property IsVisibleInResultList As Boolean

    Public ReadOnly Property SearchResult As ObservableCollection(Of DataElements.FoundElement)
        Get
            Return m_SearchResult
        End Get
    End Property

    ''' <summary>
    ''' The app space's types by name, led by all types.
    ''' </summary>
    Public ReadOnly Property Types As List(Of KeyValuePair(Of String, Guid))
        Get
            Dim list As New List(Of KeyValuePair(Of String, Guid)) From {New KeyValuePair(Of String, Guid)("Alle Typen", Guid.Empty)}
            list.AddRange(m_AppSpace.ObjectTypes.Values.OrderBy(Function(t) t.Name).Select(Function(t) New KeyValuePair(Of String, Guid)(t.Name, t.TypeId)))
            Return list
        End Get
    End Property

    Public Property SelectedTypeValue As Guid
        Get
            Return m_SelectObjectType.Key
        End Get
        Set(value As Guid)
            m_SelectObjectType = New KeyValuePair(Of Guid, String)(value, If(m_AppSpace.ObjectTypes.ContainsKey(value), m_AppSpace.ObjectTypes(value).Name, "Alle Typen"))
            SelectedFieldValue = -1000
            OnPropertyChanged("SelectedTypeValue")
            OnPropertyChanged("Fields")
        End Set
    End Property

    ''' <summary>
    ''' The fields of the selected type by display name, led by all fields; a table field's Guid id is no
    ''' number, which the field search (SelectElementsByFilter) takes, so it is left out.
    ''' </summary>
    Public ReadOnly Property Fields As List(Of KeyValuePair(Of String, Integer))
        Get
            Dim list As New List(Of KeyValuePair(Of String, Integer)) From {New KeyValuePair(Of String, Integer)("Alle Felder", -1000)}
            If m_AppSpace.ObjectTypes.ContainsKey(m_SelectObjectType.Key) Then
                list.AddRange(m_AppSpace.ObjectTypes(m_SelectObjectType.Key).Fields.Values.Where(Function(f) IsNumeric(f.Id)).Select(Function(f) New KeyValuePair(Of String, Integer)(f.DisplayName, CInt(f.Id))))
            End If
            Return list
        End Get
    End Property

    Public Property SelectedFieldValue As Integer
        Get
            Return m_SelectObjectTypeField.Key
        End Get
        Set(value As Integer)
            m_SelectObjectTypeField = Fields.Where(Function(f) f.Value = value).Select(Function(f) New KeyValuePair(Of Integer, String)(f.Value, f.Key)).DefaultIfEmpty(New KeyValuePair(Of Integer, String)(-1000, "Alle Felder")).First()
            OnPropertyChanged("SelectedFieldValue")
        End Set
    End Property

    ''' <summary>
    ''' Searches the elements whose field (or any field) holds the search text, within the
    ''' selected type and the user's rights.
    ''' </summary>
    Public Overridable Sub PerformSearch()
        Try
            m_SearchResult.Clear()
            SearchInfo = ""
            If Trim(SearchText) <> String.Empty Then
                Dim field As ObjectTypeFieldDefinition
                If m_SelectObjectTypeField.Key <= 0 Then
                    field = New ObjectTypeFieldDefinition(-1000, Guid.Empty, "ALLE", GetType(String).Name, 500, False, String.Empty, "Standardeigenschaften", "Alle Felder...", Nothing, Nothing, False, True, False, 100, False, False, Nothing)
                Else
                    field = m_AppSpace.ObjectTypes(m_SelectObjectType.Key).Fields(m_SelectObjectTypeField.Key)
                End If
                Dim found = DataElements.SelectElementsByFilter(m_ds, m_AppSpace, m_SelectObjectType.Key, field, SearchText, False, "PIDX", "", ShowDeletedElements)
                If found IsNot Nothing Then
                    If found.Count >= 1000 Then SearchInfo = "(Suche wurde eingeschränkt!)"
                    For Each element In found.OrderBy(Function(f) f.HID)
                        If Not IsVisibleInResultList Then element.Field = String.Empty
                        If Not IsTemplateRegion OrElse element.HID.StartsWith("@") Then m_SearchResult.Add(element)
                    Next
                End If
            End If
            FilterSearchResult(False, String.Empty)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ObjectTreeViewModel), "Fehler beim Suchen.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' For a view tree keeps only the hits that stand in the view, pointing them at their view
    ''' element; then counts the hits and shows "Kein Element gefunden" for none.
    ''' </summary>
    Protected Sub FilterSearchResult(isViewTree As Boolean, viewName As String)
        If isViewTree Then
            For Each element In m_SearchResult.ToList()
                If element Is DataElements.FoundElement.Search Then Continue For
                Dim viewEntry = DataElements.SelectViewElementByOrigHID(m_ds, New HID(element.HID), viewName)
                If viewEntry Is Nothing Then
                    m_SearchResult.Remove(element)
                Else
                    element.ViewHID = viewEntry.HID.ToString()
                    element.UID = viewEntry.GUID
                End If
            Next
        End If
        FoundElementCount = m_SearchResult.Where(Function(f) f IsNot DataElements.FoundElement.Search).Count()
        If m_SearchResult.Count = 0 Then m_SearchResult.Add(DataElements.FoundElement.Empty)
        OnPropertyChanged("FoundElementCount")
        OnPropertyChanged("SearchInfo")
    End Sub

#End Region

#Region "Drag and drop"

    Public Overridable Sub DoDragDrop(element As FrameworkElement, data As Object, Optional effect As DragDropEffects = DragDropEffects.Copy)
        DragDrop.DoDragDrop(element, data, effect)
    End Sub

    ''' <summary>
    ''' The selected nodes as drag data.
    ''' </summary>
    Public Overridable Function DragDropHandlerGetValueFunc() As Object
        If SelectedNodes Is Nothing OrElse SelectedNodes.Count = 0 Then Return Nothing
        Return New TORRANORDropEventData(SelectedNodes.Cast(Of PIDXNode)().ToArray(), GetType(PIDXNode()))
    End Function

    ''' <summary>
    ''' Types and dragged elements may be dropped.
    ''' </summary>
    Public Overridable Sub OnDragEnterOver(e As DragEventArgs)
        If e.Data.GetDataPresent(GetType(ObjectTypeNode)) OrElse e.Data.GetDataPresent(GetType(TORRANORDropEventData)) Then
            e.Effects = DragDropEffects.Copy
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' First chance at a drop; True when handled here. The plain tree leaves it to the view.
    ''' </summary>
    Public Overridable Function OnDropLowLevel(target As PIDXNode, e As DragEventArgs) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A type dropped on an element creates new elements of that type below it, through the
    ''' new-element dialog.
    ''' </summary>
    Public Overridable Sub OnDrop(node As Object, parentNode As PIDXNode)
        Dim typeNode = TryCast(node, ObjectTypeNode)
        If typeNode Is Nothing OrElse parentNode Is Nothing Then Return
        Try
            If Not m_AppSpace.ObjectTypes(parentNode.PIDXElement.TypeId).AllowSubElements Then
                MsgBox("Dem ausgewählten Element dürfen keine Unterelemente hinzugefügt werden.", MsgBoxStyle.Exclamation, "Erstellen...")
                Return
            End If
            Dim parentHID As String = parentNode.HID
            If TypeOf parentNode.PIDXElement Is PIDXViewEntry AndAlso DirectCast(parentNode.PIDXElement, PIDXViewEntry).OriginalHID <> String.Empty Then
                parentHID = DirectCast(parentNode.PIDXElement, PIDXViewEntry).OriginalHID
            End If
            Dim dialog = FDialog.CreateDialog(Of NewElement)("Neues Element anlegen...", m_AppSpace.UnityContainer)
            Dim newElementVM = m_AppSpace.UnityContainer.Resolve(Of NewElementViewModel)()
            dialog.UIPart.ViewModel = newElementVM
            newElementVM.TypeUid = typeNode.Type.TypeId
            newElementVM.RootHID = parentHID
            If typeNode.Type.NewHid <> String.Empty Then newElementVM.NewHID = typeNode.Type.GetNewHid(m_ds, parentHID, parentNode.HID)
            If dialog.ShowDialog() <> True Then Return
            CreateElements(newElementVM, typeNode.Type, parentHID)
            parentNode.UpdateChildren()
            TreeData.UpdateChildren(parentNode)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ObjectTreeViewModel), "Fehler beim Anlegen!" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the element the dialog describes; with MultiCreate as many elements as Amount,
    ''' numbered after the delimiter, else one element with that amount. Existing keys are skipped.
    ''' </summary>
    Public Function CreateElements(dialogModel As NewElementViewModel, type As ObjectType, parentHID As String) As List(Of String)
        Dim created As New List(Of String)
        Dim baseHID As String = If(dialogModel.NewHID <> String.Empty, dialogModel.NewHID, HID.Combine(parentHID, If(dialogModel.HID, "").ToUpper()))
        Dim count As Integer = If(dialogModel.MultiCreate, CInt(dialogModel.Amount), 1)
        For i As Integer = 1 To count
            Dim newHID As String = If(dialogModel.MultiCreate, baseHID & dialogModel.MultiCreateDelimiter & i, baseHID)
            If DataElements.SelectElement(m_ds, New HID(newHID), "") Is Nothing Then
                DataElements.InsertElement(m_ds, newHID, type.TypeId, dialogModel.Name, dialogModel.Description, dialogModel.Comment, dialogModel.SerialNr, If(dialogModel.MultiCreate, 1, CInt(dialogModel.Amount)), type.TableName, m_AppSpace.SecurityProvider.UID)
                created.Add(newHID)
            End If
        Next
        Return created
    End Function

#End Region

End Class

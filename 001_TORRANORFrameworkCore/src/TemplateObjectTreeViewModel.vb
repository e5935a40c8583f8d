' Presents application-space templates as a tree, lets the user edit a selected template in an
' embedded editing panel, and copies templates into other trees by drag and drop. LoadTreeData
' fills TreeData from DataTemplates, and setting SelectedNode runs the show/edit command and
' reloads the panel. Dragging template nodes out hands OnDropCallback a drop event; it builds a
' preview tree in NewElementsRootNode, whose keys CommandCalcNewHIDs recomputes and
' CommandNewElementsCreate turns into real elements. Objects or element nodes dropped onto this
' tree become new template elements. The class also keeps the list of symbol representations,
' saving, deleting and flagging a default row in that DataView.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports Markup.Core
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Unity
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.Wpf.Controls.Common.Commands
Imports ISH.Wpf.Controls.VTreeView
Imports ISH.XMLStructure.Common
Imports ISH.XMLStructure.DAL
Imports ISH.XMLStructure.BL
Imports ISH.XMLStructure.DataContainer
Imports ISH.XMLStructure.DocumentStructure
Imports ISH.XMLStructure.XMLDocument
Imports TORRANOR.Framework.Core.UI
Imports TORRANOR.Framework.Core.Events


Public Class TemplateObjectTreeViewModel
    Inherits ObjectTreeViewModel


#Region "Properties"
    ''' <summary>
    ''' Turning the filter on makes LoadTreeData reload on every call, limited to templates of the
    ''' selected element's type; turning it off clears m_IsLoaded, so the next call reloads once
    ''' with all template roots.
    ''' </summary>
    Public Property FilterSelection As Boolean
        Get
            Return m_FilterSelection
        End Get
        Set(value As Boolean)
            m_FilterSelection = value
            If Not value Then m_IsLoaded = False
            LoadTreeData()
            OnPropertyChanged("FilterSelection")
        End Set
    End Property
    Private m_FilterSelection As Boolean

    ''' <summary>
    ''' Number of copies OnAddMultipleElement appends next to a preview node; starts at 1.
    ''' </summary>
    Public Property AddMultipleElementCount As Integer
        Get
            Return m_AddMultipleElementCount
        End Get
        Set(value As Integer)
            m_AddMultipleElementCount = value
            OnPropertyChanged("AddMultipleElementCount")
        End Set
    End Property
    Private m_AddMultipleElementCount As Integer = 1

    ''' <summary>
    ''' When set, OnDropCallback also adds the descendants of the selected nodes (gathered by
    ''' AddSubNodesToList) to the set of elements to copy.
    ''' </summary>
    Public Property IncludeSubElements As Boolean
        Get
            Return m_IncludeSubElements
        End Get
        Set(value As Boolean)
            m_IncludeSubElements = value
            OnPropertyChanged("IncludeSubElements")
        End Set
    End Property
    Private m_IncludeSubElements As Boolean = False

    Public ReadOnly Property OEP As ObjectEditingPanel
        Get
            Return m_OEP
        End Get
    End Property
    Private m_OEP As ObjectEditingPanel

    ''' <summary>
    ''' The setter writes the base field and then calls LoadTreeData. That call repopulates the new
    ''' instance only while FilterSelection is on or nothing has been loaded yet.
    ''' </summary>
    Public Overrides Property TreeData As TreeData
        Get
            Return MyBase.TreeData


        End Get
        Set(value As TreeData)
            m_TreeData = value
            LoadTreeData()

        End Set
    End Property

    ''' <summary>
    ''' Declared without a type, so it accepts any binding value. Only a DataRowView is stored;
    ''' anything else leaves the old row in place. The delete and save commands re-evaluate their
    ''' CanExecute either way.
    ''' </summary>
    Public Property SelectedSymbRep
        Get
            Return m_SelectedSymbRep
        End Get
        Set(value)
            If TypeOf value Is DataRowView Then
                m_SelectedSymbRep = DirectCast(value, DataRowView)
            End If
            m_CommandDeleteSymbRep.RaiseCanExecuteChanged()
            m_SaveSymbRepresentationCommand.RaiseCanExecuteChanged()
        End Set
    End Property
    Private m_SelectedSymbRep As DataRowView
    ''' <summary>
    ''' Representations offered as parents; GetSymbRepresentations always puts a "keine Auswahl" row
    ''' with a DBNull UID first.
    ''' </summary>
    Public Property ParentSymbolpalettes As DataView
        Get
            Return m_ParentSymbolpalettes
        End Get
        Set(value As DataView)
            m_ParentSymbolpalettes = value
            OnPropertyChanged("ParentSymbolpalettes")
        End Set
    End Property

    Private m_ParentSymbolpalettes As DataView

    ''' <summary>
    ''' Rebuilt on every read from the registered script icon handlers. A bare Object is inserted at
    ''' index 0, so a bound list always starts with one entry that is not a handler.
    ''' </summary>
    Public ReadOnly Property ScriptIconHandler As List(Of Object)
        Get
            Dim handlers = ISHGScriptIconManager.RegisteredHandler.Values.ToList().Select(
              Function(handler) As Object
                  Return handler
              End Function).ToList()
            handlers.Insert(0, New Object)
            Return handlers
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Guards LoadTreeData: once true, further calls do nothing until it is cleared or
    ''' FilterSelection is on.
    ''' </summary>
    Private m_IsLoaded As Boolean = False
    ''' <summary>
    ''' Re-entry flag for CorrectSelection while it adds ancestor nodes to SelectedNodes itself.
    ''' </summary>
    Private m_RejectSelectionChanged As Boolean = False
    Private m_SymbRepresentations As DataView 'Sichten verfügbare Sichten
    ''' <summary>
    ''' Holds the value behind the NewElements property.
    ''' </summary>
    Private m_NewElements As DataView
    ''' <summary>
    ''' Root of the copy preview built by OnDropCallback and OnAddElement; cleared after creation or
    ''' cancel.
    ''' </summary>
    Private m_NewElementsRootNode As NewElementTreeNode
    ''' <summary>
    ''' The drop target as it was originally dropped on, possibly a view entry. CreateNewElements
    ''' uses it to pick the target tree and write assignments; OnNewElementsCreate clears it.
    ''' </summary>
    Private m_DropTarget As PIDXEntry = Nothing
    ''' <summary>
    ''' Tree reported as the drop sender; OnNewElementsCreate reloads its view model when the
    ''' preview has no Target.
    ''' </summary>
    Private m_LastDroppedTree As VTreeView = Nothing
    ''' <summary>
    ''' The node whose element is loaded in the editing panel. LoadEditingPanel saves pending edits
    ''' against this node, because m_SelectedNode already points at the newly selected node by then.
    ''' </summary>
    Private m_EditedNode As PIDXNode = Nothing

    Private m_CommandNewElementsCreate As New DelegateCommand(Of Object)(AddressOf OnNewElementsCreate)
    Private m_CommandNewElementsCancel As New DelegateCommand(Of Object)(AddressOf OnNewElementsCancel)
    Private m_CommandDeleteTemplate As New DelegateCommand(Of Object)(AddressOf OnDeleteTemplate)
    Private m_CommandRestoreTemplate As New DelegateCommand(Of Object)(AddressOf OnRestoreTemplate)

    Private m_CommandDeSelectAllChilds As New DelegateCommand(Of String)(AddressOf OnDeSelectAllChilds)
    Private m_CommandCalcNewHIDs As New DelegateCommand(Of Object)(AddressOf OnCalcNewHIDs)
    Private m_CommandSetSortOrder As New DelegateCommand(Of Object)(AddressOf OnSetSortOrder)
    Private m_CommandAddElement As New DelegateCommand(Of Object)(AddressOf OnAddElement)
    Private m_CommandAddMultipleElement As New DelegateCommand(Of Object)(AddressOf OnAddMultipleElement)
    ''' <summary>
    ''' The save and delete commands carry CanExecute checks, so SelectedSymbRep and the save/delete
    ''' handlers raise RaiseCanExecuteChanged on them after each change.
    ''' </summary>
    Private m_SaveSymbRepresentationCommand As New DelegateCommand(Of Object)(AddressOf OnSaveSymbRepresentations, AddressOf OnCanSaveSymbRepresentations)
    Private m_CommandDeleteSymbRep As New DelegateCommand(Of Object)(AddressOf OnDeleteSymbRep, AddressOf OnCanDeleteSymbRep)

    ''' <summary>
    ''' Marks the view model as a template region, and replaces the base reload command with one
    ''' that clears m_IsLoaded first. It then builds the editing panel and loads the representation
    ''' lists before any view binds.
    ''' </summary>
    Public Sub New(ds As ISH.XMLStructure.ISHDataSource, appSpace As ApplicationSpace, treeData As ISH.Wpf.Controls.VTreeView.TreeData, ev As EventAggregator, container As UnityContainer)
        MyBase.New(ds, appSpace, treeData, ev, container)

        Me.IsTemplateRegion = True

        ' OnReloadElements clears m_IsLoaded before loading. Without this replacement, a reload
        ' after the first load would be skipped by the guard in LoadTreeData.
        m_CommandReloadElements = New DelegateCommand(Of Object)(AddressOf OnReloadElements)

        ' Editor erzeugen
        CreateOEP()

        ' Darstellungen ermiteln
        Me.GetSymbRepresentations()

    End Sub


    ''' <summary>
    ''' Clears the tree and adds one root PIDXNode per template entry. It runs only when
    ''' FilterSelection is on or m_IsLoaded is false, and it sets m_IsLoaded even when TreeData is
    ''' Nothing.
    ''' </summary>
    Public Overrides Sub LoadTreeData()
        If FilterSelection OrElse Not m_IsLoaded Then
            If TreeData Is Nothing = False Then
                ' Liste der Templates aller am Typ vorhandenen Elemente ermitteln
                TreeData.ClearAll()
                Dim listRootElements As List(Of PIDXTemplateEntry)
                ' Filtering needs both the switch and a selected element; otherwise all template
                ' roots of the application space are loaded.
                If m_SelectedElement IsNot Nothing AndAlso FilterSelection Then
                    listRootElements = DataTemplates.SelectTemplatesForType(m_ds, m_SelectedElement.TypeId, m_AppSpace.Id)
                Else
                    listRootElements = DataTemplates.SelectTemplateRootElements(m_ds, m_AppSpace.Id)
                End If
                ' And binds tighter than OrElse, so this reads "list is Nothing, or (list is empty
                ' and an element is selected)". An empty filtered result therefore falls back to
                ' all template roots instead of showing an empty tree.
                If listRootElements Is Nothing OrElse listRootElements.Count = 0 And m_SelectedElement IsNot Nothing Then
                    listRootElements = DataTemplates.SelectTemplateRootElements(m_ds, m_AppSpace.Id)
                End If
                For Each pidxTemplateEntry As PIDXTemplateEntry In listRootElements   'alle vorhandenen Templates erzeugen

                    Dim nmainNode As New PIDXNode(pidxTemplateEntry, Nothing, m_ds, m_AppSpace, False)
                    nmainNode.TreeData = Me.TreeData
                    TreeData.AddRootItem(nmainNode)

                Next


                ' Show first level, if the list is short
                If TreeData.Items.Count <= 10 Then
                    ' Expands each root only when there are at most ten of them; for example, 8
                    ' roots are all expanded, while 11 stay collapsed.
                    For i = 0 To TreeData.Items.Count - 1
                        TreeData.Items(i).IsExpanded = True
                    Next
                End If

            End If

            m_IsLoaded = True
        End If


    End Sub

    Protected Overrides Sub OnCommandExecuted(e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
        MyBase.OnCommandExecuted(e)

        ' Update Treeview after editing element.
        If e.Command.Name = "TORRANOR_Object_View" OrElse e.Command.Name = "TORRANOR_Object_Edit" Then
            ' Refreshes after an object was viewed or edited. LoadTreeData only reloads here if
            ' FilterSelection is on, because m_IsLoaded is already set.
            LoadTreeData()
        End If

    End Sub

    Private Sub OnReloadElements()
        m_IsLoaded = False
        LoadTreeData()
    End Sub

    'Context menu.
    Public Overrides ReadOnly Property ContextMenu As ContextMenu
        Get
            Dim menues = MyBase.ContextMenu
            ' Without the template edit right, the tree shows no context menu at all.
            If Not m_AppSpace.GetCommand("TORRANOR_EditTemplates").CanExecute(Nothing) Then Return Nothing

            ' Hier weitere Menüeinträge hinzufügen
            Dim ctxMenu As New ContextMenu
            ' Both entries share one command; the "SELECT" or "DESELECT" parameter tells
            ' OnDeSelectAllChilds which state to apply.
            ctxMenu.Items.Add(New MenuItem With {.Header = "Alle untergeordneten wählen",
                                                 .Command = m_CommandDeSelectAllChilds, .CommandParameter = "SELECT"})
            ctxMenu.Items.Add(New MenuItem With {.Header = "Alle untergeordneten abwählen",
                                                 .Command = m_CommandDeSelectAllChilds, .CommandParameter = "DESELECT"})
            ctxMenu.Items.Add(New Separator())
            ctxMenu.Items.Add(New MenuItem With {.Header = "Sortierung festlegen",
                                                 .Command = m_CommandSetSortOrder})
            ctxMenu.Items.Add(New Separator())
            ctxMenu.Items.Add(New MenuItem With {.Header = "Löschen",
                                                 .Command = m_CommandDeleteTemplate})
            ctxMenu.Items.Add(New MenuItem With {.Header = "Wiederherstellen",
                                                 .Command = m_CommandRestoreTemplate})
            Return ctxMenu
        End Get
    End Property
    Public Overrides Property SelectedNode() As PIDXNode
        Get
            Return MyBase.SelectedNode
        End Get
        Set(value As PIDXNode)
            ' Writes the base field directly, then opens the template through the show or edit
            ' command and reloads the editing panel for the new node.
            m_SelectedNode = value
            OnPropertyChanged("SelectedNode")
            OnEditShowTemplateEntry()
            LoadEditingPanel()
        End Set
    End Property
    ''' <summary>
    ''' After every selection change, CorrectSelection widens a multi-selection so it forms a
    ''' connected branch.
    ''' </summary>
    Public Overrides Property SelectedNodes As IList
        Get
            Return MyBase.SelectedNodes
        End Get
        Set(value As IList)
            MyBase.SelectedNodes = value
            CorrectSelection()
        End Set
    End Property

    Public Property NewElements As DataView
        Get
            Return m_NewElements
        End Get
        Set(value As DataView)
            m_NewElements = value
            OnPropertyChanged("NewElements")
        End Set
    End Property

    Public Property NewElementsRootNode As NewElementTreeNode
        Get
            Return m_NewElementsRootNode
        End Get
        Set(value As NewElementTreeNode)
            m_NewElementsRootNode = value
            OnPropertyChanged("NewElementsRootNode")
        End Set
    End Property


#Region "Selection Handling"

    ''' <summary>
    ''' For a multi-selection, adds each node between a selected node and the least common ancestor,
    ''' the ancestor itself excluded. Example: selecting A-1-1 and A-2 gives ancestor A, so A-1 is
    ''' added; selecting A-1-1 and A-1-2 adds nothing. Errors are shown, and the re-entry flag is
    ''' reset afterwards either way.
    ''' </summary>
    Private Sub CorrectSelection()

        If Not m_RejectSelectionChanged Then
            Try
                m_RejectSelectionChanged = True

                If SelectedNode IsNot Nothing Then
                    If SelectedNodes.Count > 1 Then
                        Dim commonAncestor As PIDXNode = GetLeastCommonAncestor()
                        ' Works on a copy because SelectParents adds to SelectedNodes; enumerating
                        ' the live list while it grows would throw.
                        Dim SelectedNodeList As New List(Of PIDXNode)
                        For Each node As PIDXNode In SelectedNodes
                            SelectedNodeList.Add(node)
                        Next
                        For Each node As PIDXNode In SelectedNodeList
                            SelectParents(commonAncestor, node)
                        Next
                    End If

                End If
            Catch exp As Exception
                ISH.LogHandler.ShowError(GetType(TemplateObjectTreeViewModel), "Fehler beim erweitern der Selektion." & vbNewLine & exp.Message, exp)
            End Try
            m_RejectSelectionChanged = False

        End If

    End Sub


    ''' <summary>
    ''' Climbs from node upwards, adding each parent until the next parent would be the ancestor. If
    ''' ancestor is Nothing, every parent up to the root is added.
    ''' </summary>
    Private Sub SelectParents(ancestor As PIDXNode, node As PIDXNode)
        If node.Parent IsNot Nothing Then

            If Not node.Parent.Equals(ancestor) AndAlso Not node.Equals(ancestor) Then
                If Not Me.SelectedNodes.Contains(node.Parent) Then Me.SelectedNodes.Add(node.Parent)
                SelectParents(ancestor, node.Parent)
            End If


        End If
    End Sub

    ''' <summary>
    ''' Walks to the root on every call, but adds only parents whose Intend is at least targetIntend
    ''' and that are not already selected.
    ''' </summary>
    Private Sub CorrectSelection_SelectParents(node As PIDXNode, targetIntend As Integer)
        If node.Parent IsNot Nothing Then
            If node.Parent.PIDXElement.Intend >= targetIntend Then
                If Not SelectedNodes.Contains(node.Parent) Then

                    Me.SelectedNodes.Add(node.Parent)
                End If
            End If
            CorrectSelection_SelectParents(node.Parent, targetIntend)
        End If
    End Sub
    ''' <summary>
    ''' Returns the deepest node shared by the root paths of all selected nodes, or Nothing when the
    ''' paths differ already at the root. With a single selection, the node's parent is returned
    ''' instead. If one selected node is an ancestor of the others, that node itself is returned.
    ''' For example, A and A-1 give A, which OnDropCallback detects through SelectedNodes.Contains.
    ''' </summary>
    Private Function GetLeastCommonAncestor() As PIDXNode
        Dim stacks As List(Of Stack(Of PIDXNode)) = New List(Of Stack(Of PIDXNode))()
        Dim prelastParent As PIDXNode = Nothing
        If SelectedNodes IsNot Nothing AndAlso SelectedNodes.Count = 1 Then
            Return DirectCast(SelectedNodes(0), PIDXNode).Parent
        End If
        For Each node As PIDXNode In SelectedNodes

            stacks.Add(GetStack(node))

        Next
        Dim i As Integer = 0

        Dim notequal As Boolean = False
        ' Each stack has the root on top, so position i is the node i levels below the root. A
        ' position past the end of a shorter path yields Nothing, which ends the loop as a
        ' mismatch.
        Do
            'check if i th element of stacks is equal
            For k = 0 To stacks.Count - 2
                ' Only neighbouring paths are compared; equality is transitive, so this checks
                ' that all paths agree at depth i.
                Dim parent As PIDXNode = stacks(k)(i)

                Dim parent2 As PIDXNode = stacks(k + 1)(i)

                If Not parent Is Nothing AndAlso Not parent2 Is Nothing Then
                    notequal = Not parent.Equals(parent2)
                    If notequal Then
                        Exit For
                    End If
                Else
                    notequal = True
                    Exit For


                End If

            Next

            ' Remembers the last depth at which all paths still agree; that node is the result
            ' once a difference appears.
            If (Not notequal) Then
                prelastParent = stacks(0)(i)

            End If

            i = i + 1

        Loop Until notequal
        Return prelastParent
    End Function

    ''' <summary>
    ''' Pushes the node and then each ancestor, so the root ends on top and enumeration runs root
    ''' first.
    ''' </summary>
    Private Shared Function GetStack(node As PIDXNode) As Stack(Of PIDXNode)
        Dim st = New Stack(Of PIDXNode)()
        While (node IsNot Nothing)
            st.Push(node)
            node = node.Parent
        End While
        Return st
    End Function

#End Region


    ''' <summary>
    ''' Prefers the edit command and falls back to show; with neither right available, nothing
    ''' happens.
    ''' </summary>
    Private Sub OnEditShowTemplateEntry()
        If m_SelectedNode Is Nothing Then Exit Sub

        Dim showCommand = m_AppSpace.GetCommand("TORRANOR_ShowTemplates")
        Dim editCommand = m_AppSpace.GetCommand("TORRANOR_EditTemplates")
        Dim param As New SingleEntryCommandParameter(m_SelectedNode.HID.ToString(), m_SelectedNode.UID, m_SelectedNode.PIDXElement)

        If editCommand.CanExecute(param) Then
            editCommand.Execute(param)
        ElseIf showCommand.CanExecute(param) Then

            showCommand.Execute(param)

        End If

    End Sub


#Region "EditingPanel"
    ''' <summary>
    ''' Creates the panel from the container without its own UI commands, and wires save and cancel
    ''' to the template handlers below.
    ''' </summary>
    Private Sub CreateOEP()
        ' ObjectEditingPanel erzeugen
        m_OEP = m_AppSpace.UnityContainer.Resolve(Of ObjectEditingPanel)()
        m_OEP.RegisterUICommands = False
        m_OEP.SaveCommand = New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnSaveTemplateElement, AddressOf OnCanSaveTemplateElement)
        m_OEP.CancelCommand = New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnCancelSaveTemplateElement, AddressOf OnCanCancelSaveTemplateElement)

    End Sub

    ''' <summary>
    ''' Before switching, offers to save a dirty panel against m_EditedNode, the previously shown
    ''' node. It then loads the new node's element if its object type has a non-empty EditId, and
    ''' otherwise resets the panel to a fresh view model. In every case that does not throw, the
    ''' panel's view model is flagged as a template region.
    ''' </summary>
    Private Sub LoadEditingPanel()

        Try
            If Me.m_SelectedNode Is Nothing = False Then
                'ObjectEditingPanelViewModel aktualisieren
                Dim OEPVM = DirectCast(m_OEP.DataContext, ObjectEditingPanelViewModel)
                If OEPVM IsNot Nothing AndAlso OEPVM.IsDirty Then
                    If (MsgBox("Wollen Sie die Änderungen speichern?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Speichern...") = MsgBoxResult.Yes) Then
                        ' m_SelectedNode already refers to the new selection here, so the stored
                        ' m_EditedNode targets the row that was actually edited; without it, the
                        ' SaveCommand fallback saves against the current SelectedNode.
                        If m_EditedNode IsNot Nothing Then
                            m_OEP.OnSave(New SingleEntryCommandParameter(m_EditedNode.HID, m_EditedNode.UID, m_EditedNode.PIDXElement))
                        Else
                            m_OEP.SaveCommand.Execute(Nothing)
                        End If
                    End If
                End If
                Dim objType = m_AppSpace.ObjectTypes(m_SelectedNode.PIDXElement.TypeId)
                ' A type with no edit definition (EditId Nothing or Guid.Empty) gets an empty
                ' panel instead of a form.
                If objType.EditId.HasValue AndAlso objType.EditId <> Guid.Empty Then
                    If Me.View IsNot Nothing Then
                        Dim VRM = TORRANORRegionManager.FindRegionManager(Me.View)
                        If VRM IsNot Nothing Then
                            DirectCast(VRM, TORRANORRegionManager).ResetParentsFromTemplateControls()
                        End If
                    End If
                    ' Caches are cleared before assigning Entry, so the form is built fresh for
                    ' this element's edit definition.
                    m_OEP.PanelCacheByEdit.Clear()
                    m_OEP.PanelCacheByType.Clear()
                    m_OEP.Entry = m_SelectedNode.PIDXElement
                    m_EditedNode = m_SelectedNode
                    m_OEP.SaveCommand.RaiseCanExecuteChanged()
                    m_OEP.CancelCommand.RaiseCanExecuteChanged()
                    ' Users without the template edit right still see the element, but its fields
                    ' are disabled.
                    If Not Me.m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_EditTemplates") Then
                        ' kein Recht zum Editieren vorhanden
                        m_OEP.SetElementEnable(False)
                    End If
                Else
                    ' Clearing TableName and EditID together with a new view model and ClearView
                    ' leaves no state from the previous element.
                    m_OEP.TableName = ""
                    m_OEP.EditID = Guid.Empty
                    m_OEP.DataContext = m_AppSpace.UnityContainer.Resolve(Of ObjectEditingPanelViewModel)()
                    m_OEP.ClearView(String.Empty)
                End If
            Else
                m_OEP.TableName = ""
                m_OEP.EditID = Guid.Empty
                m_OEP.DataContext = m_AppSpace.UnityContainer.Resolve(Of ObjectEditingPanelViewModel)()
            End If
            ' Runs after both branches, so every view model the panel receives is flagged as a
            ' template region.
            If m_OEP IsNot Nothing AndAlso TypeOf m_OEP.DataContext Is ObjectEditingPanelViewModel Then
                CType(m_OEP.DataContext, ObjectEditingPanelViewModel).IsTemplateRegion = True
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(TemplateObjectTreeViewModel), "Fehler beim laden der Bearbeitungsvorlage.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both CanExecute checks ignore the parameter and depend only on the template edit right.
    ''' </summary>
    Private Function OnCanSaveTemplateElement(param As SingleEntryCommandParameter) As Boolean
        If Me.m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_EditTemplates") Then
            Return True

        Else
            Return False
        End If
    End Function

    Private Function OnCanCancelSaveTemplateElement(param As SingleEntryCommandParameter) As Boolean
        If Me.m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_EditTemplates") Then
            Return True

        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Ignores the command parameter and saves against the current SelectedNode; with no selection,
    ''' nothing happens.
    ''' </summary>
    Private Sub OnSaveTemplateElement(param As SingleEntryCommandParameter)


        If Not SelectedNode Is Nothing Then
            m_OEP.OnSave(New SingleEntryCommandParameter(SelectedNode.HID, SelectedNode.UID, SelectedNode.PIDXElement))
        End If

    End Sub

    Private Sub OnCancelSaveTemplateElement(param As SingleEntryCommandParameter)

        If Not SelectedNode Is Nothing Then
            m_OEP.OnCancel(New SingleEntryCommandParameter(SelectedNode.HID, SelectedNode.UID, SelectedNode.PIDXElement))
        End If

    End Sub

#End Region

    '----------------------------------------SymbRepresentations-------------------------------------------------Anfang

    Public Property SymbRepresentations As DataView 'Sichten verfügbare Sichten
        Get
            Return m_SymbRepresentations
        End Get

        Set(value As DataView)
            m_SymbRepresentations = value
            OnPropertyChanged("SymbRepresentations")
        End Set
    End Property
    ''' <summary>
    ''' Reloads the main list (skipped when onlyLoadParents is true) and always reloads the parent
    ''' list. Both come from DataSec.SelectSymbRepresentations, distinguished by its last flag.
    ''' </summary>
    Private Sub GetSymbRepresentations(Optional onlyLoadParents As Boolean = False)
        'zurücksetzen
        If Not onlyLoadParents Then
            SymbRepresentations = Nothing
            'Daten laden
            'Lade nur die Sichten die vom Setup zugelassen sind
            Dim dtSymbRepresentation As DataTable = DataSec.SelectSymbRepresentations(m_ds, AppSpace.Id, False)
            If dtSymbRepresentation IsNot Nothing Then
                Dim DefaultSymbRepresenationUID As String = DataSettings.SelectSetting(m_ds, "TORRANOR_SYMB", "SYMB_REPRESENTATION", AppSpace.Id, 0)
                ' The row whose UID matches the stored default, compared case-insensitively, gets
                ' IS_DEFAULT set; only the first match is marked.
                If DefaultSymbRepresenationUID <> String.Empty Then '1 per default aktivieren
                    For Each rw As DataRow In dtSymbRepresentation.Rows
                        If rw("UID").ToString.ToLower = DefaultSymbRepresenationUID.ToLower Then
                            rw("IS_DEFAULT") = True
                            ' Accepting the change keeps the default flag from counting as an
                            ' unsaved edit; otherwise OnCanSaveSymbRepresentations would enable
                            ' saving right after loading.
                            rw.AcceptChanges()
                            Exit For
                        End If
                    Next
                End If
                'enthält RowState Changed
                SymbRepresentations = dtSymbRepresentation.DefaultView
            End If


        End If


        'zurücksetzen
        ParentSymbolpalettes = Nothing
        'Daten laden
        Dim dt As DataTable = DataSec.SelectSymbRepresentations(m_ds, AppSpace.Id, True)
        If dt IsNot Nothing Then
            ' The added row has a DBNull UID and is inserted at index 0, so "no parent" is always
            ' the first choice.
            Dim newRow As DataRow = dt.NewRow()
            newRow("NAME") = "keine Auswahl"
            newRow("UID") = DBNull.Value
            dt.Rows.InsertAt(newRow, 0)
            ParentSymbolpalettes = dt.DefaultView
        End If


    End Sub

    ''' <summary>
    ''' Collects the items of every palette, sorted by block name, and projects each into an
    ''' anonymous object with its item, thumbnail image, XML document and the item itself. A bare
    ''' Object is placed first; the result is Nothing when no palettes are loaded.
    ''' </summary>
    Public ReadOnly Property Symbolpalettes As IEnumerable(Of Object)
        Get
            If Markup.Core.Markup.Instance.Paletts.PalettsItems IsNot Nothing Then
                Dim allItems As New List(Of PaletteItem)
                For Each palItemList In Markup.Core.Markup.Instance.Paletts.PalettsItems.Values
                    ' A Nothing list makes the comparison Nothing, which If treats as false, so
                    ' empty and missing lists are skipped alike.
                    If palItemList?.Count > 0 Then
                        allItems.AddRange(palItemList)
                    End If
                Next
                Dim items = allItems.OrderBy(Function(palitem) palitem.Item.BlockName).Select(
                Function(palitem)
                    Return New With {palitem.Item, .Thumbnail = DataImages.ImageFromImage(palitem.Thumbnail), palitem.XMLDoc, palitem}
                End Function).ToList()
                Dim SymbFinalList As New List(Of Object)
                SymbFinalList.Add(New Object)
                If items?.Count > 0 Then
                    SymbFinalList.AddRange(items)
                End If
                Return SymbFinalList

            Else
                Return Nothing
            End If

        End Get
    End Property

    '-----------------------------END SymbRepresentations---------------------------------------Ende

    Public ReadOnly Property CommandNewElementsCreate As DelegateCommand(Of Object)
        Get
            Return m_CommandNewElementsCreate
        End Get
    End Property

    Public ReadOnly Property CommandNewElementsCancel As DelegateCommand(Of Object)
        Get
            Return m_CommandNewElementsCancel
        End Get
    End Property
    Public ReadOnly Property CommandCalcNewHIDs As DelegateCommand(Of Object)
        Get
            Return m_CommandCalcNewHIDs
        End Get
    End Property
    Public ReadOnly Property CommandAddElement As DelegateCommand(Of Object)
        Get
            Return m_CommandAddElement
        End Get
    End Property
    Public ReadOnly Property CommandAddMultipleElement As DelegateCommand(Of Object)
        Get
            Return m_CommandAddMultipleElement
        End Get
    End Property
    Public ReadOnly Property SaveSymbRepresentationCommand As DelegateCommand(Of Object)
        Get
            Return m_SaveSymbRepresentationCommand
        End Get
    End Property
    Public ReadOnly Property CommandDeleteSymbRep As DelegateCommand(Of Object)
        Get
            Return m_CommandDeleteSymbRep
        End Get
    End Property

    ''' <summary>
    ''' Turns the preview into real elements. Creation is refused while keys still need
    ''' recalculation or fail ValidateHID. Only marked top-level children are processed, each with
    ''' its marked subtree. Afterwards the target tree is refreshed and the preview is discarded.
    ''' </summary>
    Private Sub OnNewElementsCreate(param As Object)
        Try
            ' Set after OnAddMultipleElement or other changes to the preview; CommandCalcNewHIDs
            ' clears it.
            If NewElementsRootNode.CalcNewHIDsNeeded Then
                MsgBox("Bitte lassen Sie zuerst alle Elementschlüssel neu berechnen.", MsgBoxStyle.Information)
                Exit Sub
            End If
            If Me.NewElementsRootNode IsNot Nothing AndAlso NewElementsRootNode.ValidateHID(m_ds, Nothing) Then
                For Each node As NewElementTreeNode In NewElementsRootNode.Children
                    If node.IsMarked Then
                        CreateNewElements(node)
                    End If
                Next

                'ViewModel des TargetLeaf anpassen
                If Me.NewElementsRootNode.Target IsNot Nothing Then
                    'update per VirtualView
                    If m_DropTarget IsNot Nothing AndAlso TypeOf m_DropTarget Is PIDXViewEntry Then
                        ' A view entry's tree is registered in the container under
                        ' "ObjectTreeData_" plus the view name. The node to refresh is looked up
                        ' by the drop target's own HID, not by the preview Target.
                        Dim vTreeData = m_AppSpace.UnityContainer.Resolve(Of TreeData)("ObjectTreeData_" & DirectCast(m_DropTarget, PIDXViewEntry).View_Name)
                        Dim wantedNode = FindNode(vTreeData.Items.ToArray, m_DropTarget.HID.ToString)
                        vTreeData.UpdateChildren(wantedNode)
                    Else
                        'update per Baum
                        Dim vTreeData = m_AppSpace.UnityContainer.Resolve(Of TreeData)("ObjectTreeData")
                        Dim wantedNode = FindNode(vTreeData.Items.ToArray, Me.NewElementsRootNode.Target.HID.ToString)
                        vTreeData.UpdateChildren(wantedNode)
                    End If
                ElseIf m_LastDroppedTree IsNot Nothing Then
                    ' With no Target in the preview, the tree that reported the drop is reloaded
                    ' as a whole, then forgotten.
                    If TypeOf m_LastDroppedTree.DataContext Is ObjectTreeViewModel Then
                        CType(m_LastDroppedTree.DataContext, ObjectTreeViewModel).LoadTreeData()
                    End If
                    m_LastDroppedTree = Nothing
                End If

                ' Dropping the preview leaves CommandNewElementsCreate without a root until the
                ' next drop.
                Me.NewElementsRootNode.Children.Clear()
                Me.NewElementsRootNode = Nothing
            Else
                MsgBox("Es bestehen leider noch Probleme mit den neuen Elementschlüssel." & vbNewLine & "Bitte beheben Sie diese zuerst.", MsgBoxStyle.Information, "Probleme gefunden...")
            End If
            ' Reached after success and after a failed key validation, but not after the early
            ' exit above or an exception.
            m_DropTarget = Nothing
        Catch exp As Exception
            ISH.LogHandler.LogError(GetType(TemplateObjectTreeViewModel), "Fehler beim erstellen der neuen Elemente.", exp)
        End Try

    End Sub


    ''' <summary>
    ''' Depth-first search by HID prefix. A node whose HID starts the wanted HID is searched below;
    ''' an exact match ends the search. Example for "A-1-2": A, then A-1, then A-1-2. A false prefix
    ''' such as "A-1" for "A-10" returns Nothing from that branch, and the search continues with the
    ''' next sibling.
    ''' </summary>
    Private Function FindNode(nodes As TreeNode(), hid As String) As PIDXNode
        Dim wantedNode As PIDXNode = Nothing
        For Each node As PIDXNode In nodes
            If node.HID <> hid AndAlso hid Like node.HID & "*" Then
                wantedNode = FindNode(node.Children.ToArray, hid)
            ElseIf node.HID = hid Then
                wantedNode = node
            End If
            If wantedNode IsNot Nothing Then Exit For
        Next
        Return wantedNode
    End Function


    ''' <summary>
    ''' Copies one preview node to its computed new HID and links it to the drop target, then
    ''' recurses into marked children only. Parents are therefore copied before their children, and
    ''' a marked node under an unmarked one is never reached.
    ''' </summary>
    Private Sub CreateNewElements(node As NewElementTreeNode)
        ' An empty NewName falls back to the preview node's text.
        Dim newName As String = If(node.NewName <> String.Empty, node.NewName, node.Text)

        DataElements.CopyElement(m_ds, m_AppSpace, node.Node.HID, node.NewHID, newName, False, True, m_AppSpace.SecurityProvider.UID, False)
        'Workaround, da die TreeDatas keine Eventverknüpfung haben
        Dim vTreeData As TreeData
        If m_DropTarget IsNot Nothing AndAlso TypeOf m_DropTarget Is PIDXViewEntry Then
            vTreeData = m_AppSpace.UnityContainer.Resolve(Of TreeData)("ObjectTreeData_" & DirectCast(m_DropTarget, PIDXViewEntry).View_Name)
        Else
            vTreeData = m_AppSpace.UnityContainer.Resolve(Of TreeData)("ObjectTreeData")
        End If
        'Oberstes Element wird eingefügt (Highlevel-Node)
        If vTreeData IsNot Nothing AndAlso vTreeData.ChildCountDictionary IsNot Nothing AndAlso Not vTreeData.ChildCountDictionary.ContainsKey(node.NewHID) Then vTreeData.ChildCountDictionary.Add(node.NewHID, node.Children.Count)

        ' The ChildCountDictionary entry above records all preview children, marked or not. A new
        ' element at level 0 also gets a template assignment to the application space.
        If New HID(node.NewHID).Level = 0 Then 'oberstes Element
            Dim newEntry = (DataElements.SelectElement(m_ds, New HID(node.NewHID), ""))
            ' SecurityAssign für für das neue Rootelement anlegen 
            DataSec.InsertSecAssign(m_ds, SecAssignEnum.TemplateUid_Appspace, newEntry.GUID, m_AppSpace.Id.ToString())
        End If

        ' Vitrterminalen ROOTEntry binden
        If Me.m_DropTarget IsNot Nothing Then
            ' Only view entries with this HIDTypeId get the virtual-room assignment to their
            ' RkvId.
            If TypeOf m_DropTarget Is PIDXViewEntry AndAlso m_DropTarget.HIDTypeId = 100 Then
                DataElements.InsertAssign(Me.m_AppSpace.SecurityProvider.UID, m_ds, FixedGUIDs.AssignType_ForVirtualRoom, node.NewHID, m_DropTarget.RkvId, Nothing, Nothing)
            End If
            ' Verknüpfung des Kindelements zum VirtualEntry
        End If
        ' Independently of the check above, a view entry that carries both an AssignUID and an
        ' RkvId gets an assignment of that type. A single entry can therefore receive both
        ' assignments.
        If TypeOf Me.m_DropTarget Is PIDXViewEntry Then
            Dim viewEntry As PIDXViewEntry = DirectCast(Me.m_DropTarget, PIDXViewEntry)
            If viewEntry.AssignUID <> String.Empty AndAlso viewEntry.RkvId <> String.Empty Then
                DataElements.InsertAssign(Me.m_AppSpace.SecurityProvider.UID, m_ds, New Guid(viewEntry.AssignUID), node.NewHID, viewEntry.RkvId, Nothing, Nothing)

            End If
        End If


        For Each childNode As NewElementTreeNode In node.Children
            If childNode.IsMarked Then
                CreateNewElements(childNode)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Discards the preview without creating anything; m_DropTarget is left as it is.
    ''' </summary>
    Private Sub OnNewElementsCancel(param As Object)
        If Me.NewElementsRootNode IsNot Nothing Then
            Me.NewElementsRootNode.Children.Clear()
            Me.NewElementsRootNode = Nothing
        End If
    End Sub


    ''' <summary>
    ''' After confirmation, deletes the selected element; for a root template (Intend 0), its
    ''' application-space assignment is removed first. The parent's children are refetched, and the
    ''' whole tree is reloaded by clearing m_IsLoaded.
    ''' </summary>
    Private Sub OnDeleteTemplate(param As Object)
        Dim answer = MsgBox("Wollen sie diese Vorlage wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
        If answer = MsgBoxResult.Yes Then

            Dim node = SelectedNode
            If node.PIDXElement.Intend = 0 Then
                DataSec.DeleteSecAssign(m_ds, SecAssignEnum.TemplateUid_Appspace, node.UID, m_AppSpace.Id.ToString())
            End If
            DataElements.DeleteElement(m_ds, node.UID.ToString(), m_AppSpace.SecurityProvider.UID)


            If node.Parent IsNot Nothing Then
                node.Parent.Children.Clear()
                node.Parent.UpdateChildren()
            End If
            Me.m_IsLoaded = False
            Me.LoadTreeData()
        End If

    End Sub

    ''' <summary>
    ''' Mirror of OnDeleteTemplate: a root template regains its application-space assignment, and
    ''' the element is restored before the tree reloads.
    ''' </summary>
    Private Sub OnRestoreTemplate(param As Object)
        Dim answer = MsgBox("Wollen sie diese Vorlage wirklich wiederherstellen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
        If answer = MsgBoxResult.Yes Then

            Dim node = SelectedNode
            If node.PIDXElement.Intend = 0 Then
                DataSec.InsertSecAssign(m_ds, SecAssignEnum.TemplateUid_Appspace, node.UID, m_AppSpace.Id.ToString())
            End If
            DataElements.RestoreElement(m_ds, node.UID.ToString(), m_AppSpace.SecurityProvider.UID)
            If node.Parent IsNot Nothing Then
                node.Parent.Children.Clear()
                node.Parent.UpdateChildren()
            End If
            Me.m_IsLoaded = False
            Me.LoadTreeData()
        End If

    End Sub

    ''' <summary>
    ''' Acts on the node under the context menu (ClickedItem), not on the selection. Only the exact
    ''' parameter "SELECT" means select; any other value deselects.
    ''' </summary>
    Private Sub OnDeSelectAllChilds(param As String)
        If ClickedItem Is Nothing Then Exit Sub

        Try
            Dim mySelectedNode = DirectCast(ClickedItem.DataContext, PIDXNode)
            DeSelectSubNodes(mySelectedNode, param = "SELECT")

        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(TemplateObjectTreeViewModel), "Fehler beim Auswählen der untergeordneten Elemente.", ex)
        End Try
    End Sub

    Private Sub DeSelectSubNodes(node As PIDXNode, isSelected As Boolean)

    End Sub


    ''' <summary>
    ''' Recomputes every new key in the preview and clears the flag that blocks
    ''' CommandNewElementsCreate.
    ''' </summary>
    Private Sub OnCalcNewHIDs(param As Object)
        Me.NewElementsRootNode.CalculateHIDs(m_ds)
        Me.NewElementsRootNode.CalcNewHIDsNeeded = False
    End Sub


    Private Sub OnSetSortOrder(param As Object)
        Me.AppSpace.GetCommand("TORRANOR_ShowPIDXSortOrderDialog").Execute(New SingleEntryCommandParameter(m_SelectedNode.HID, m_SelectedNode.UID, m_SelectedNode.PIDXElement))
    End Sub


    ''' <summary>
    ''' Button alternative to dragging. The given template node becomes the sole selection, and a
    ''' drop event is built with the currently selected element as target. The sender is this view
    ''' model, not a VTreeView, so the same-tree check in OnDropCallback does not apply and
    ''' m_LastDroppedTree stays unchanged.
    ''' </summary>
    Private Sub OnAddElement(param As Object)
        Try
            If Me.m_SelectedElement IsNot Nothing AndAlso TypeOf (param) Is PIDXNode Then
                Dim node = DirectCast(param, PIDXNode)
                node.IsSelected = True
                If Me.SelectedNodes Is Nothing Then Me.SelectedNodes = New List(Of PIDXNode)
                Me.SelectedNodes.Clear()
                Me.SelectedNodes.Add(node)
                SelectedNode = node
                Dim dropdata As New TORRANORDropEventData(node, GetType(PIDXNode))
                dropdata.DropTargetSender = Me
                dropdata.DropTargets.Add(Me.m_SelectedElement.HID.ToString, Me.m_SelectedElement)
                OnDropCallback(dropdata)
            Else
                MsgBox("Bitte wählen Sie ein Ziel aus.", MsgBoxStyle.Information, "Vorlagen...")
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(TemplateObjectTreeViewModel), "Fehler beim hinzufügen des neuen Elements.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Appends AddMultipleElementCount copies of the preview node to its parent, then recalculates
    ''' keys for the whole preview from its root. For example, a count of 3 adds three siblings; a
    ''' count of 0 or less adds none but still recalculates.
    ''' </summary>
    Private Sub OnAddMultipleElement(param As Object)
        Try
            If TypeOf param Is NewElementTreeNode Then
                Dim node As NewElementTreeNode = param

                For i = 1 To Me.AddMultipleElementCount
                    Dim newNode = node.Copy()
                    node.Parent.Children.Add(newNode)
                Next

                node.RootNode.CalculateHIDs(Me.m_ds)
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(TemplateObjectTreeViewModel), "Fehler beim hinzufügen des neuen Elements.", ex)
        End Try


    End Sub

    Private Sub OnSaveSymbRepresentations(param As Object)
        Try
            If Me.SymbRepresentations?.Count > 0 Then
                For Each rw As DataRow In Me.SymbRepresentations.Table.Rows
                    ' Only added and modified rows are written. Deleted rows never reach this
                    ' loop, because OnDeleteSymbRep deletes in the database right away.
                    If rw.RowState = DataRowState.Modified OrElse rw.RowState = DataRowState.Added Then 'Datenbank updaten

                        DataSec.InsertUpdateSymbolRepresentation(m_ds, rw, Me.AppSpace.Id)
                        rw.AcceptChanges()
                    End If
                Next
                ' Also drops rows marked Deleted, so the table holds only persisted state
                ' afterwards.
                Me.SymbRepresentations.Table.AcceptChanges()
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(TemplateObjectTreeViewModel), "Fehler beim Speichern der Darstellung.", ex)
        Finally
            Me.m_CommandDeleteSymbRep.RaiseCanExecuteChanged()
            Me.m_SaveSymbRepresentationCommand.RaiseCanExecuteChanged()
            ' After saving or failing, the list is reloaded from the database, and
            ' RepresentationsChangedEvent tells other subscribers that representations changed.
            Me.GetSymbRepresentations()
            Me.m_Eventaggregator.GetEvent(Of RepresentationsChangedEvent)().Publish(Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' GetChanges returns Nothing when nothing was added or modified. The null-conditional chain
    ''' then yields Nothing, the comparison is not true, and the result is False.
    ''' </summary>
    Private Function OnCanSaveSymbRepresentations(param As Object) As Boolean
        Return If(Me.SymbRepresentations?.Table?.GetChanges(DataRowState.Added Or DataRowState.Modified)?.Rows.Count > 0, True, False)
    End Function
    ''' <summary>
    ''' Deletes the selected representation unless it is the fixed default. A row without a UID was
    ''' never saved, so it is only removed from the view. Deleting a DataRow in Added state removes
    ''' it from the table outright.
    ''' </summary>
    Private Sub OnDeleteSymbRep(param As Object)
        Try
            If Me.SelectedSymbRep IsNot Nothing Then
                ' A DBNull UID maps to Guid.Empty, which cannot equal the fixed default, so
                ' unsaved rows always pass the check.
                Dim uid As Guid = If(IsDBNull(Me.SelectedSymbRep("UID")), Guid.Empty, CType(Me.SelectedSymbRep("UID"), Guid))
                If uid <> FixedGUIDs.SymbolRepresentation Then
                    If Not IsDBNull(Me.SelectedSymbRep("UID")) Then
                        DataSec.DeleteSymbolRepresentation(m_ds, Me.SelectedSymbRep("UID").ToString)
                    End If
                    'löschen
                    Me.SelectedSymbRep.Delete()
                Else
                    MsgBox("Diese Darstellung kann nicht gelöscht werden!" & vbNewLine &
                   "Es handelt sich um die Default-Darstellung.", MsgBoxStyle.Exclamation, "Darstellung löschen...")
                End If


            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(TemplateObjectTreeViewModel), "Fehler beim Löschen der Darstellung.", ex)
        Finally
            Me.m_CommandDeleteSymbRep.RaiseCanExecuteChanged()
            Me.m_SaveSymbRepresentationCommand.RaiseCanExecuteChanged()
        End Try

    End Sub

    ''' <summary>
    ''' True only for a selected row whose UID text differs from the fixed default's; errors are
    ''' logged and count as false.
    ''' </summary>
    Private Function OnCanDeleteSymbRep(param As Object) As Boolean
        Dim canexec As Boolean = False
        Try
            If Me.SelectedSymbRep IsNot Nothing Then
                If Me.SelectedSymbRep("UID").ToString <> FixedGUIDs.SymbolRepresentation.ToString Then 'Default-Darstellung kann nicht gelöscht werden
                    Return True
                End If
            End If
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(TemplateObjectTreeViewModel), "Fehler beim OnCanDelete der Darstellung.", ex)
        End Try
        Return canexec
    End Function

#Region "Drag and Drop"

    ''' <summary>
    ''' Dragging from this tree requires the right to create objects; otherwise no drag starts. The
    ''' payload is typed as a PIDXNode array and carries OnDropCallback, so the receiving tree calls
    ''' back into this view model.
    ''' </summary>
    Public Overrides Sub DoDragDrop(element As FrameworkElement, data As Object, Optional effect As DragDropEffects = DragDropEffects.Copy)
        If Me.m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_Object_New") Then
            Dim dropcallback As Action(Of TORRANORDropEventData) = AddressOf OnDropCallback
            Dim dropdata As New TORRANORDropEventData(data, GetType(PIDXNode()), dropcallback)

            MyBase.DoDragDrop(element, dropdata, effect)
        End If
    End Sub

    ''' <summary>
    ''' Supplies the drag payload from the current selection, typed as a PIDXNode array with
    ''' OnDropCallback attached. Without a selection or the create right, it returns Nothing.
    ''' </summary>
    Public Overrides Function DragDropHandlerGetValueFunc() As Object
        If Me.m_AppSpace IsNot Nothing AndAlso Me.m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_Object_New") AndAlso SelectedNodes IsNot Nothing Then
            Dim dropcallback As Action(Of TORRANORDropEventData) = AddressOf OnDropCallback
            Dim ParamList = New List(Of PIDXNode)
            For Each SelectItem In SelectedNodes
                ParamList.Add(CType(SelectItem, PIDXNode))
            Next

            Return New TORRANORDropEventData(ParamList.ToArray, GetType(PIDXNode()), dropcallback)
        Else
            Return Nothing
        End If


    End Function



    ''' <summary>
    ''' Runs when template nodes land on a target. It checks rights and that the target type fits
    ''' the structure, then collects the selected nodes (plus descendants if requested) keyed by
    ''' UID. From these it builds NewElementsRootNode with freshly calculated keys. Nothing is
    ''' created here; CommandNewElementsCreate does that.
    ''' </summary>
    Private Sub OnDropCallback(data As TORRANORDropEventData)
        Try
            ' Drag & Drop innerhalb eines Baums verhindern
            If TypeOf (data.DropTargetSender) Is VTreeView Then
                Dim vtree = CType(data.DropTargetSender, VTreeView)

                'TORRANORDropEventData.DropTargetSender may be set from DragDropHandlerGetValueFunc
                'during dragSourceInitialize. Therefore we will fetch the lastDroppedTree
                m_LastDroppedTree = vtree
                ' Dropping onto the template tree itself is ignored.
                If vtree.Data.Equals(TreeData) Then
                    Exit Sub
                End If
            End If

            Dim dragSourceElements As New List(Of PIDXNode)

            ' Zu kopierende PIDXElemente in Liste aufnehmen (evtl. ist auch nur ein Element das Ziel)
            ' Das Ziel des Drops ist in e.DropTarget enthalten
            If data.DataType Is GetType(PIDXNode) Then
                dragSourceElements.Add(DirectCast(data.Data, PIDXNode))
            ElseIf data.DataType Is GetType(PIDXNode()) Then

                For Each node As PIDXNode In DirectCast(data.Data, IEnumerable)
                    dragSourceElements.Add(node)
                Next
            End If

            ' The structure check uses the least common ancestor of SelectedNodes. With a single
            ' selection, that is the node's parent.
            Dim sourceParent = GetLeastCommonAncestor()
            Dim sourceParentEntry As PIDXEntry = If(sourceParent Is Nothing, Nothing, sourceParent.PIDXElement)

            Dim dropTarget As PIDXEntry = Nothing
            ' Only the first drop target is used; the loop exits after one entry.
            For Each dropData In data.DropTargets
                If TypeOf dropData.Value Is PIDXNode Then
                    dropTarget = DirectCast(dropData.Value, PIDXNode).PIDXElement
                ElseIf TypeOf dropData.Value Is PIDXEntry Then
                    dropTarget = DirectCast(dropData.Value, PIDXEntry)
                End If
                Exit For
            Next
            If dropTarget IsNot Nothing Then
                m_DropTarget = dropTarget
                ' m_DropTarget keeps the dropped-on entry. A view entry with a CreateParent_HID
                ' has its rights and type checks run against that element instead.
                If TypeOf (dropTarget) Is PIDXViewEntry AndAlso DirectCast(dropTarget, PIDXViewEntry).CreateParent_HID <> String.Empty Then
                    dropTarget = DataElements.SelectElement(m_ds, New HID(DirectCast(dropTarget, PIDXViewEntry).CreateParent_HID), "")
                End If
                If Not m_AppSpace.SecurityProvider.IsCommandAviable("TORRANOR_Object_New", dropTarget.HID.ToString) Then 'Nur anzeigen wenn das recht vorhanden ist
                    MsgBox("Sie haben leider keine Rechte, um am Ziel Elemente anzulegen.", MsgBoxStyle.Exclamation, Nothing)
                    Return
                End If
                ' If the ancestor is itself selected, it will be copied under the target, so the
                ' target must match the type of the ancestor's parent. Otherwise the selected
                ' nodes replace children of the ancestor, so the target must match the ancestor's
                ' type. Example: dropping pump P of unit U needs a U-typed target.
                If SelectedNodes.Contains(sourceParent) Then
                    If dropTarget.TypeId <> sourceParentEntry.Parent.TypeId Then
                        MsgBox("Das Ziel stimmt nicht mit der vorgegebenen Struktur überein!", MsgBoxStyle.Exclamation, Nothing)
                        Return
                    End If
                Else

                    If sourceParentEntry Is Nothing Then
                        MsgBox("Es konnte kein gemeinsames übergeordnetes Element ermittelt werden, bitte prüfen Sie ihre Struktur!", MsgBoxStyle.Exclamation, Nothing)
                        Return

                    Else
                        If dropTarget.TypeId <> sourceParentEntry.TypeId Then
                            MsgBox("Das Ziel stimmt nicht mit der vorgegebenen Struktur überein!", MsgBoxStyle.Exclamation, Nothing)

                            Return
                        End If

                    End If
                End If


                Dim dragSourceEntries As New List(Of PIDXEntry)
                ' Keyed by the node's UID. OnDropCallback passes this map as the nodesToCopy
                ' argument when it builds NewElementTreeNode.
                Dim nodesToCopy As New Dictionary(Of Guid, PIDXEntry)
                For Each node As PIDXNode In SelectedNodes
                    nodesToCopy.Add(New Guid(node.UID), node.PIDXElement)
                Next
                ' Descendants found by AddSubNodesToList are added only if their GUID is not
                ' already in the map.
                If IncludeSubElements Then
                    For Each node In SelectedNodes
                        AddSubNodesToList(CType(node, PIDXNode).PIDXElement, nodesToCopy, dragSourceEntries)
                    Next

                    For Each node In dragSourceEntries
                        If Not nodesToCopy.ContainsKey(node.GUID.ToGuid) Then
                            nodesToCopy.Add(node.GUID.ToGuid, node)
                        End If
                    Next
                End If

                NewElementsRootNode = New NewElementTreeNode(m_ds, sourceParentEntry, Me.m_DropTarget, nodesToCopy, m_AppSpace)
                NewElementsRootNode.CalculateHIDs(m_ds)
            Else
                ' Without a target, the copy is allowed only when the selection has no common
                ' ancestor, for example a single template root. The rest repeats the branch above.
                If sourceParentEntry IsNot Nothing Then
                    MsgBox("Das Ziel stimmt nicht mit der vorgegebenen Struktur überein!", MsgBoxStyle.Exclamation, Nothing)
                    Return
                End If

                Dim dragSourceEntries As New List(Of PIDXEntry)
                Dim nodesToCopy As New Dictionary(Of Guid, PIDXEntry)
                For Each node As PIDXNode In SelectedNodes
                    nodesToCopy.Add(New Guid(node.UID), node.PIDXElement)
                Next
                If IncludeSubElements Then
                    For Each node In SelectedNodes
                        AddSubNodesToList(CType(node, PIDXNode).PIDXElement, nodesToCopy, dragSourceEntries)
                    Next

                    For Each node In dragSourceEntries
                        If Not nodesToCopy.ContainsKey(node.GUID.ToGuid) Then
                            nodesToCopy.Add(node.GUID.ToGuid, node)
                        End If
                    Next
                End If

                NewElementsRootNode = New NewElementTreeNode(m_ds, sourceParentEntry, Me.m_DropTarget, nodesToCopy, m_AppSpace)
                NewElementsRootNode.CalculateHIDs(m_ds)

            End If
        Catch exp As Exception
            ISH.LogHandler.ShowError(GetType(TemplateObjectTreeViewModel), "Fehler beim errechnen der neu anzulegenden Elemente und Schlüssel.", exp)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the children of parent and appends to nodesToAdd those not already selected and in
    ''' state None. If any direct child is already selected, none of this parent's children are
    ''' added, since the selected child recreates that branch. The recursion still visits every
    ''' child, so deeper levels are judged on their own.
    ''' </summary>
    Private Sub AddSubNodesToList(parent As PIDXEntry, selectedEntries As Dictionary(Of Guid, PIDXEntry), nodesToAdd As List(Of PIDXEntry))
        Dim add As Boolean = True
        ' Alle Unterelemente durchlaufen und prüfen ob mindestens eines der Unterelemente an anderer Stelle behandelt (kopiert wird) wird.
        ' Wenn ja, so wird nur das entsprechende Unterelement kopiert, aber nicht das übergeordnete Element, da dann durch das Element, welches an anderer Stelle behandelt wird
        ' die Struktur dieses Zweiges neu angelegt wird und somit auch die des übergeordneten Elements.
        parent.LoadChildren(m_ds, m_AppSpace, True)
        For Each child As PIDXEntry In parent.Children.Values
            If selectedEntries.ContainsKey(New Guid(child.GUID)) Then
                add = False
                Exit For
            End If
        Next
        For Each child As PIDXEntry In parent.Children.Values
            ' add is decided once per parent before this loop; the recursive call below runs for
            ' every child regardless.
            If add AndAlso Not selectedEntries.ContainsKey(New Guid(child.GUID)) AndAlso child.State = PIDXEntryState.None Then
                nodesToAdd.Add(child)
            End If
            AddSubNodesToList(child, selectedEntries, nodesToAdd)
        Next
    End Sub

    ''' <summary>
    ''' Without the template edit right, no copy effect is offered. Otherwise Copy is added when any
    ''' data format name equals, ignoring case, the type name of ObjectTypeNode, PIDXNode, TreeNode
    ''' or a TreeNode array.
    ''' </summary>
    Public Overrides Sub OnDragEnterOver(e As DragEventArgs)

        If Not m_AppSpace.GetCommand("TORRANOR_EditTemplates").CanExecute(Nothing) Then Return

        Dim formats = e.Data.GetFormats
        For Each format As String In formats
            Dim formatTest As String = format.ToLower
            If formatTest = GetType(ObjectTypeNode).ToString().ToLower() Then
                e.Effects = e.AllowedEffects Or DragDropEffects.Copy
                e.Handled = True
            ElseIf formatTest = GetType(PIDXNode).ToString().ToLower() Then
                e.Effects = e.AllowedEffects Or DragDropEffects.Copy
                e.Handled = True
            ElseIf formatTest = GetType(TreeNode).ToString().ToLower() Then
                e.Effects = e.AllowedEffects Or DragDropEffects.Copy
                e.Handled = True
            ElseIf formatTest = GetType(TreeNode()).ToString().ToLower() Then
                e.Effects = e.AllowedEffects Or DragDropEffects.Copy
                e.Handled = True

            End If
        Next


    End Sub


    ''' <summary>
    ''' An ObjectTypeNode in the data takes precedence over a TreeNode array. Key and existence
    ''' exceptions appear as plain messages, and any other error goes to the error dialog. The drop
    ''' is always reported as handled.
    ''' </summary>
    Public Overrides Function OnDropLowLevel(target As PIDXNode, e As DragEventArgs) As Boolean
        Try
            Dim droppedObject = DirectCast(e.Data.GetData(GetType(ObjectTypeNode)), ObjectTypeNode)
            Dim droppedPidxNodes = DirectCast(e.Data.GetData(GetType(TreeNode())), TreeNode())
            If droppedObject IsNot Nothing Then
                OnDropObjectNode(droppedObject, target)
            ElseIf droppedPidxNodes IsNot Nothing Then
                OnDropPIDXNode(droppedPidxNodes, target)
            End If
        Catch ex As SecurityHidNotAssignedException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Element anlegen...")
        Catch ex As ElementExistsException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Element anlegen...")
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ObjectTreeViewModel), "Fehler beim Anlegen!" & vbNewLine & ex.Message, ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Creates one or more new template elements of the dropped object type under parentNode, or as
    ''' roots when it is Nothing. The keys come from the type's NewHid rule or from the dialog, and
    ''' only keys not yet in use are created. Fields left empty in the new rows are filled from the
    ''' dialog's editing panel. The new nodes are then added to or refreshed in this tree.
    ''' </summary>
    Private Sub OnDropObjectNode(node As ObjectTypeNode, parentNode As PIDXNode)
        'Umsetzen eines Templates
        Dim ParentHID As String = ""
        Dim oldParentHid As String = ""
        If parentNode IsNot Nothing Then
            ' For a view entry, the element's original HID is the real parent; the view HID is
            ' kept as oldParentHid for GetNewHid.
            If TypeOf parentNode.PIDXElement Is PIDXViewEntry AndAlso DirectCast(parentNode.PIDXElement, PIDXViewEntry).OriginalHID <> String.Empty Then
                ParentHID = DirectCast(parentNode.PIDXElement, PIDXViewEntry).OriginalHID
                oldParentHid = parentNode.HID
            Else
                ParentHID = parentNode.HID
            End If
            If Not m_AppSpace.ObjectTypes(parentNode.PIDXElement.TypeId).AllowSubElements Then
                MsgBox("Dem ausgewählten Element dürfen keine Unterelemente hinzugefügt werden.", MsgBoxStyle.Exclamation, "Erstellen...")
                Exit Sub
            End If

        End If

        Dim dialog = FDialog.CreateDialog(Of MultiNewElement)("Neues Element anlegen...", m_AppSpace.UnityContainer)

        dialog.Topmost = True
        Dim MultiNewElementVM = m_AppSpace.UnityContainer.Resolve(Of MultiNewElementViewModel)()
        dialog.SizeToContent = SizeToContent.Height
        dialog.UIPart.ViewModel = MultiNewElementVM
        MultiNewElementVM.TypeUid = node.Type.TypeId
        MultiNewElementVM.RootHID = ParentHID
        MultiNewElementVM.IsNewTemplateElement = True
        Dim baseHID As HID
        ' Without a NewHid rule, the user supplies the key in the dialog. With a rule, the key is
        ' computed first and shown read-only; cancelling the dialog creates nothing.
        If node.Type.NewHid = String.Empty Then
            If dialog.ShowDialog <> True Then
                Exit Sub
            End If
            baseHID = MultiNewElementVM.NewHID
        Else
            baseHID = New HID(node.Type.GetNewHid(m_ds, ParentHID, oldParentHid))
            MultiNewElementVM.NewHIDPart = HID.GetHIDPart(baseHID.ToString, baseHID.Level)
            MultiNewElementVM.IsNewHIDPartReadOnly = True
            If dialog.ShowDialog <> True Then
                Exit Sub
            End If
        End If

        ' Data row of the dialog's editing panel, if any, used to fill empty columns of each new
        ' element.
        Dim originalElement As DataRow = Nothing

        If TypeOf dialog.UIPart Is MultiNewElement Then
            Dim OEP = DirectCast(dialog.UIPart, MultiNewElement).OEP

            If OEP IsNot Nothing Then
                Dim oepVm = DirectCast(OEP.DataContext, ObjectEditingPanelViewModel)
                If oepVm.Data IsNot Nothing Then
                    originalElement = oepVm.Data.Row
                End If
            End If
        End If

        'Anlegen des Elements und Bindung an das Parent

        ' New EntriesCollection
        Dim entries As New List(Of PIDXEntry)

        ' Create (one ore) multiple elements from loop
        For i As Integer = 0 To If(MultiNewElementVM.MultiCreate, MultiNewElementVM.Amount, 1) - 1


            'Store HID of new element
            Dim newHID As HID
            ' With MultiCreate, the loop runs Amount times. An SQL rule containing "newid" gets a
            ' freshly computed key per element. Any other rule appends the delimiter and a 1-based
            ' index: base "P", delimiter "_", amount 3 gives P_1, P_2, P_3.
            If MultiNewElementVM.MultiCreate Then
                If node.Type.NewHid <> String.Empty AndAlso (node.Type.NewHid.ToUpper.StartsWith("SQL:") OrElse node.Type.NewHid.ToUpper.StartsWith("SQL_NOINC:")) AndAlso node.Type.NewHid.ToLower().Contains("newid") Then
                    baseHID = node.Type.GetNewHid(m_ds, ParentHID, oldParentHid)
                    newHID = baseHID
                Else
                    newHID = New HID(baseHID.ToString & MultiNewElementVM.MultiCreateDelimiter & (i + 1))

                End If

            Else
                newHID = baseHID
            End If


            'Check if element exists and create it only if it does not
            If DataElements.SelectElement(m_ds, newHID, "") Is Nothing Then 'kein Element mit diesem Schlüssel vorhanden
                ' A key that already exists is skipped without a message. Without MultiCreate, the
                ' whole Amount is passed to one InsertElement call instead of looping, and only
                ' the first returned key is loaded as the new entry.
                Dim NewElementCount = If(MultiNewElementVM.MultiCreate, 1, MultiNewElementVM.Amount)
                Dim newElementHid = DataElements.InsertElement(m_ds, newHID, node.Type.TypeId, MultiNewElementVM.Name, MultiNewElementVM.Description,
                                                               MultiNewElementVM.Comment, MultiNewElementVM.SerialNr, NewElementCount, node.Type.TableName, m_AppSpace.SecurityProvider.UID)
                Dim newEntry = New PIDXTemplateEntry(DataElements.SelectElement(m_ds, newElementHid(0), ""))

                If newEntry.Intend = 0 Then 'oberstes Element
                    DataSec.InsertSecAssign(m_ds, SecAssignEnum.TemplateUid_Appspace, newEntry.GUID, Me.AppSpace.Id.ToString())
                End If

                Dim newFullRow = DataElements.SelectFullElement(m_ds, m_AppSpace, newEntry)

                ' Only columns the new row also has and that are still DBNull are copied; values
                ' set by InsertElement are kept.
                If originalElement IsNot Nothing Then
                    For Each dc As DataColumn In originalElement.Table.Columns
                        If newFullRow.Table.Columns.Contains(dc.ColumnName) Then
                            If IsDBNull(newFullRow(dc.ColumnName)) Then
                                newFullRow(dc.ColumnName) = originalElement(dc.ColumnName)
                            End If
                        End If
                    Next
                End If

                DataElements.UpdateDataElements(m_ds, m_AppSpace.InfrastructureContainer, newFullRow.Table, False, m_AppSpace.SecurityProvider.UID)

                ' A NAME_EXPR column, when present, supplies the display name in place of NAME.
                If newFullRow.Table.Columns.Contains("NAME_EXPR") Then
                    newEntry.Name = newFullRow("NAME_EXPR")
                Else
                    newEntry.Name = newFullRow("NAME")
                End If

                ' A key without a parent becomes a new root node. Otherwise, each root item whose
                ' GUID is in the list InsertElement returned is reloaded from the database,
                ' keeping its parent, and its children are refreshed.
                If newEntry.HID.Parent Is Nothing Then 'oberstes Element

                    Dim nmainNode As New PIDXNode(newEntry, Nothing, m_ds, m_AppSpace, False)

                    nmainNode.TreeData = m_TreeData
                    m_TreeData.AddRootItem(nmainNode)
                Else
                    'Liste durchgehen
                    For j As Integer = m_TreeData.Items.Count - 1 To 0 Step -1
                        ' Runs backwards over the root items, so refreshing one does not shift the
                        ' indices still to be visited.
                        Dim wantedNode = DirectCast(m_TreeData.Items(j), PIDXNode)
                        If newElementHid.Contains(wantedNode.PIDXElement.GUID) Then 'insert node
                            Dim enty As New PIDXTemplateEntry(DataElements.SelectElement(m_ds, wantedNode.UID, ""))
                            enty.Parent = wantedNode.PIDXElement.Parent
                            wantedNode.UpdateElement(enty)
                            wantedNode.UpdateChildren()

                            m_TreeData.UpdateChildren(wantedNode)
                        End If
                    Next

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns dropped element nodes into templates whose key is the element's HID prefixed with "@".
    ''' An existing template key is reported, and that node is skipped. A node must sit exactly one
    ''' level below the drop target, or at Intend 0 when dropped at root level; otherwise the whole
    ''' drop stops.
    ''' </summary>
    Private Sub OnDropPIDXNode(nodes As TreeNode(), parentNode As PIDXNode)
        ' Knoten in Vorlagenbaum übertragen
        For Each node As PIDXNode In nodes

            'HID exsistiert? 
            If DataElements.SelectElement(m_ds, New HID("@" & node.HID), "") IsNot Nothing Then
                MsgBox("Es ist bereits ein Vorlage mit diesem Schlüssel vorhanden.", MsgBoxStyle.Information)
                Continue For
            End If

            If MsgBox("Wollen Sie aus diesem Element eine Vorlage erstellen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = vbYes Then
                Dim parentIntend As Integer = If(parentNode Is Nothing, -1, parentNode.PIDXElement.Intend) ' intend einzufügendes Knoten - intend ZielKnoten
                ' Example: target Intend 2 and node Intend 3 give 1, which is allowed; node Intend
                ' 4 gives 2 and ends the loop. At root level, the -1 makes only Intend 0 nodes
                ' fit.
                Dim NodeIntend As Integer = node.PIDXElement.Intend - parentIntend
                If NodeIntend <> 1 Then
                    MsgBox("Element kann nicht in diese Tiefe des Vorlagenbaumes gezogen werden.", MsgBoxStyle.Information)
                    Exit Sub

                End If

                ' Copies the node and every child, whether marked or not, before the tree or the
                ' assignment is refreshed.
                CopyNodesToTemplate(node, parentNode)

                If (parentNode IsNot Nothing) Then
                    parentNode.UpdateChildren()
                Else
                    ' A new root template also needs its application-space assignment, found under
                    ' the "@" key just created.
                    Dim pMain = DataElements.SelectElement(m_ds, New HID("@" & node.HID), "")
                    DataSec.InsertSecAssign(m_ds, SecAssignEnum.TemplateUid_Appspace, pMain.GUID, Me.AppSpace.Id.ToString())

                End If

                MsgBox("Vorlagen wurden erfolgreich erstellt.", MsgBoxStyle.Information)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Copies parent, then recurses over its children with the same target. Under a target, the new
    ''' key is the target HID combined with the part of the source HID from the level below the
    ''' target down to the source's own level. Without a target, the key is "@" plus the full source
    ''' HID.
    ''' </summary>
    Private Sub CopyNodesToTemplate(parent As PIDXNode, target As PIDXNode)
        Dim newHID As String = ""
        If target IsNot Nothing Then
            newHID = HID.Combine(target.HID, HID.GetHIDPart(parent.HID, target.PIDXElement.Intend + 1, parent.PIDXElement.Intend))
        Else
            newHID = "@" & parent.HID
        End If

        ' The copy keeps the source node's name.
        DataElements.CopyElement(m_ds, m_AppSpace, parent.HID, newHID, parent.Name, False, False, m_AppSpace.SecurityProvider.UID, False)

        For Each child As TreeNode In parent.Children
            CopyNodesToTemplate(child, target)
        Next
    End Sub


    ''' <summary>
    ''' Prompts until the user enters a key part that contains no "-" and is not already in use. It
    ''' returns ParentHid, a "-" and the upper-cased part; for example, "A-1" and "p2" give
    ''' "A-1-P2". Leaving the part empty asks whether to cancel, and Yes throws.
    ''' </summary>
    Private Function UserInputHID(ParentHid As String) As HID
        Dim newHID As String
        Dim fullHID As HID
        Do
            newHID = InputBox("Bitte geben Sie einen Schlüssel ein:", "Neuen Teilschlüssel ermitteln...")
            If Not newHID.Contains("-") Then
                If newHID = String.Empty Then
                    Dim answer As MsgBoxResult = MsgBox("Der neue Schlüsselteil darf nicht leer sein." & vbNewLine & "Wollen Sie den Vorgang abbrechen?", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Neuer Teilschlüssel...")
                    If answer = MsgBoxResult.Yes Then
                        Throw New Exception("Der Vorgang wurde abgebrochen.")
                    End If
                End If
            Else
                newHID = String.Empty
                MsgBox("Der angegebene Schlüssel enthält ein nicht erlaubtes Zeichen (-)", MsgBoxStyle.Exclamation, "Neuer Teilschlüssel...")
            End If
            ' An empty ParentHid gives just the upper-cased part. The String result is converted
            ' implicitly to HID.
            fullHID = If(ParentHid = String.Empty, String.Empty, ParentHid & "-") & newHID.ToUpper
            If DataElements.SelectElement(m_ds, fullHID, "") IsNot Nothing Then
                MsgBox("Dieser Schlüssel exsistiert bereits!", MsgBoxStyle.Exclamation, "Neuer Schlüssel...")
                newHID = String.Empty
            End If
        Loop Until newHID <> String.Empty ' alles erfüllt

        Return fullHID
    End Function

#End Region


    ''' <summary>
    ''' When the previously selected row carries IS_DEFAULT, the flag is cleared on every other row
    ''' that has it, so that row stays the only default. For example, if rows 1 and 3 are flagged
    ''' and row 1 was last selected, row 3 is cleared. The new selection is stored afterwards.
    ''' </summary>
    Public Sub SymbolRowChanged(selectedRow As Object, lastSelectedRow As DataRowView)
        'kennzeichnet die Default symbol representation
        'kennzeichen entfernen
        If lastSelectedRow IsNot Nothing AndAlso Not IsDBNull(lastSelectedRow("IS_DEFAULT")) AndAlso lastSelectedRow("IS_DEFAULT") = True Then
            If Me.SymbRepresentations IsNot Nothing Then
                For Each row In Me.SymbRepresentations
                    If row IsNot lastSelectedRow AndAlso Not IsDBNull(row("IS_DEFAULT")) AndAlso row("IS_DEFAULT") = True Then
                        row("IS_DEFAULT") = False
                    End If
                Next
            End If
        End If
        Me.SelectedSymbRep = selectedRow
    End Sub
    ''' <summary>
    ''' The template flag is set again before each search, so the base search runs as a template
    ''' region.
    ''' </summary>
    Public Overrides Sub PerformSearch()
        Me.IsTemplateRegion = True
        MyBase.PerformSearch()
    End Sub


End Class

' Backs a selection panel that shows which objects are assigned to the current drawing or IFC
' viewer selection under the chosen assign type, and lets the user create and delete those
' assignments. When the selection changes, SelectedElementsChangedInternal collects RKV ids or IFC
' global ids, queries the assignments, and fills ListItemsSource and SelectedHIDElements. List
' clicks in SelectedListElementsChanged build the parameters for the delete and select-in-tree
' commands. The constructor registers handlers on composite commands taken from the
' ApplicationSpace, and ItemDrop turns a dropped tree entry into validated inserts.
' m_SelectedRooms and m_ListSelectedItems are shared state, so a selection refresh must run before
' assigning or deleting.
Imports TORRANOR.Framework.Core.Enums
Imports Microsoft.VisualBasic.CompilerServices
Imports ISH
Imports ISH.XMLStructure
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHIfc
Imports ISH.ISHCollections
Imports ISH.ISHObjectLibrary
Imports Microsoft.Practices.Prism
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows


Public Class SelectionPanelViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' These parameters are set from the list selection and read by the view's command bindings;
    ''' SelectedListElementsChanged resets both to Nothing when the list selection is empty.
    ''' </summary>
    Private m_SelectInTreeParameter As SingleEntryCommandParameter
    Private m_DeleteAssignParameter As AssignCommandParameter
    Private m_SelectInTreeCommand As UICommand
    Private m_DeleteAssignCommand As UICommand

    ''' <summary>
    ''' Starts as True, so every list or HID selection also executes the select-in-tree command
    ''' until the view turns this off.
    ''' </summary>
    Private m_SyncWithObjectTree As Boolean = True
    Private m_SyncFirstElement As Boolean = False
    Private m_EntryClipboard As ObjectModel.ObservableCollection(Of PIDXEntry)
    Private m_SelectedAssignType As AssignType
    ''' <summary>
    ''' Holds the RKVId of each selected drawing object that passes the assign type's Gewerk filter,
    ''' or "" for an object without one. Each selection refresh replaces the list instead of
    ''' changing it.
    ''' </summary>
    Friend m_SelectedRooms As New List(Of String)

    Private m_ListSource As ObjectModel.ObservableCollection(Of PIDXEntry)
    ''' <summary>
    ''' The list control's current selection, stored by SelectedListElementsChanged. The CanExecute
    ''' checks for select-in-tree and delete need exactly one item here.
    ''' </summary>
    Private m_ListSelectedItems As IList
    ''' <summary>
    ''' Created once and later cleared and refilled in place. Bindings to this collection therefore
    ''' stay attached, because the setter raises no change notification.
    ''' </summary>
    Private m_SelectedHIDElements As New ObjectModel.ObservableCollection(Of PIDXEntry)
    Private m_SelectedHIDElement As PIDXEntry

    ''' <summary>
    ''' Stores its dependencies first, because the command lookups and the AssignTypes query read
    ''' m_AppSpace.
    ''' </summary>
    Sub New(AppSpace As ApplicationSpace, ds As ISHDataSource, eventaggregator As IEventAggregator)
        MyBase.New()

        m_AppSpace = AppSpace
        m_ds = ds
        m_Eventaggregator = eventaggregator

        ' Keeps the same composite UICommand objects that the handlers below are registered on.
        ' The view binds to them, and this class calls Execute and RaiseCanExecuteChanged on them.
        m_SelectInTreeCommand = AppSpace.GetCommand("TORRANOR_SelectInObjectTree")
        m_DeleteAssignCommand = AppSpace.GetCommand("TORRANOR_DeleteAssign")

        ' Each Prism DelegateCommand pairs an execute handler with a CanExecute check and is added
        ' to the application-wide command of the same name.
        Dim cmd_vis_Edit As New DelegateCommand(Of SingleEntryCommandParameter)(AddressOf OnEdit, AddressOf OnCanEdit)
        m_AppSpace.GetCommand("TORRANOR_Object_Edit").RegisterCommand(cmd_vis_Edit)

        Dim cmd_vis_SelectInTree As New DelegateCommand(Of Object)(AddressOf OnSelectInTree, AddressOf OnCanSelectInTree)
        m_AppSpace.GetCommand("TORRANOR_SelectInObjectTree").RegisterCommand(cmd_vis_SelectInTree)

        Dim cmd_vis_DeleteAssign As New DelegateCommand(Of AssignCommandParameter)(AddressOf OnDeleteAssign, AddressOf OnCanDeleteAssign)
        m_AppSpace.GetCommand("TORRANOR_DeleteAssign").RegisterCommand(cmd_vis_DeleteAssign)

        Dim cmd_vis_Assign As New DelegateCommand(Of AssignCommandParameter)(AddressOf OnAssign, AddressOf OnCanAssign)
        m_AppSpace.GetCommand("TORRANOR_Assign").RegisterCommand(cmd_vis_Assign)

        ' Picks the first assign type visible to this space. Its setter already refreshes the
        ' panel. With no visible types, SelectedAssignType stays Nothing, the refresh builds an
        ' empty key, and no query case matches.
        Dim slist = AssignTypes
        If slist.Count > 0 Then
            SelectedAssignType = slist(0)
        End If

        ' Reads the stored user preference, defaulting to False, and raises its change so the
        ' view's checkbox shows it.
        SyncFirstElement = PropertyService.Get(Of Boolean)("RKVView.SelectionPanel.SyncFirstElement", False)

    End Sub

    ''' <summary>
    ''' Synchronisiert die Ansicht mit dem Objektbaum. Beim Auswählen 
    ''' im Tree wird der Eintrag in der Liste selektiert, beim Selektieren
    ''' in der Liste wird der Eintrag im Baum selektiert
    ''' </summary>
    Public Property SyncWithObjectTree As Boolean
        Get
            Return m_SyncWithObjectTree
        End Get
        Set(value As Boolean)
            m_SyncWithObjectTree = value
        End Set
    End Property

    Public Property SyncFirstElement As Boolean
        Get
            Return m_SyncFirstElement
        End Get
        Set(value As Boolean)
            m_SyncFirstElement = value
            OnPropertyChanged("SyncFirstElement")
        End Set
    End Property

    Public Property EntryClipboard As ObjectModel.ObservableCollection(Of PIDXEntry)
        Get
            Return m_EntryClipboard
        End Get
        Set(value As ObjectModel.ObservableCollection(Of PIDXEntry))
            m_EntryClipboard = value
            OnPropertyChanged("EntryClipboard")
        End Set
    End Property

    Public Property AssignTypes As List(Of AssignType)
        Get
            ' Rebuilt on every read: keeps the assign types that are global (AppSpaceId is
            ' Guid.Empty) or belong to this application space.
            Return (From atyp In m_AppSpace.AssignTypes.Values
                   Where atyp.AppSpaceId = Guid.Empty OrElse atyp.AppSpaceId = m_AppSpace.Id).ToList
        End Get
        Set(value As List(Of AssignType))

        End Set
    End Property

    Public Property SelectedAssignType As AssignType
        Get
            Return m_SelectedAssignType
        End Get
        Set(value As AssignType)
            ' The change is raised before the refresh, so bound controls already show the new type
            ' while the assignments are reloaded for the current graph and IFC selection.
            m_SelectedAssignType = value
            OnPropertyChanged("SelectedAssignType")

            ' Any exception from the refresh is swallowed, so setting the assign type never
            ' throws, even when no document is open.
            Try


                Dim elements = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects
                Dim ifcElements = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc.IfcViewer?.SelectedElements
                UI.SelectionPanel.SelectedElementsChanged(elements, ifcElements)
            Catch ex As Exception

            End Try

        End Set
    End Property

    Public Property ListItemsSource As ObjectModel.ObservableCollection(Of PIDXEntry)
        Get
            Return m_ListSource
        End Get
        Set(value As ObjectModel.ObservableCollection(Of PIDXEntry))
            m_ListSource = value
            OnPropertyChanged("ListItemsSource")
        End Set
    End Property


    ''' <summary>
    ''' Derived from the count with no change notification of its own;
    ''' SelectedElementsChangedInternal raises "SelectedHIDElementsListVisibility" after each
    ''' refill.
    ''' </summary>
    ReadOnly Property SelectedHIDElementsListVisibility As Windows.Visibility
        Get
            If m_SelectedHIDElements.Count > 0 Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Property SelectedHIDElements As ObjectModel.ObservableCollection(Of PIDXEntry)
        Get
            Return m_SelectedHIDElements
        End Get
        Set(value As ObjectModel.ObservableCollection(Of PIDXEntry))
            m_SelectedHIDElements = value
        End Set
    End Property

    Property SelectedHIDElement As PIDXEntry
        Get
            Return m_SelectedHIDElement
        End Get
        Set(value As PIDXEntry)
            ' For a non-null entry, builds the select-in-tree parameter from its HID and GUID and
            ' runs the command when sync is on. Errors are only logged, and the change
            ' notification is still raised afterward.
            m_SelectedHIDElement = value
            Try
                If value IsNot Nothing Then
                    SelectInTreeCommandParameter = New SingleEntryCommandParameter(value.HID, value.GUID, value)
                    If SyncWithObjectTree Then
                        SelectInTreeCommand.Execute(SelectInTreeCommandParameter)
                    End If
                End If
            Catch ex As Exception
                LogHandler.ShowError(GetType(SelectionPanelViewModel), "Fehler beim ermitteln des Eintrags.", ex)
            End Try

            OnPropertyChanged("SelectedHIDElement")
        End Set
    End Property

    ReadOnly Property SelectInTreeCommand As UICommand
        Get
            Return m_SelectInTreeCommand
        End Get
    End Property

    ReadOnly Property DeleteAssignCommand As UICommand
        Get
            Return m_DeleteAssignCommand
        End Get
    End Property

    Public Property SelectInTreeCommandParameter As SingleEntryCommandParameter
        Get
            Return m_SelectInTreeParameter
        End Get
        Set(value As SingleEntryCommandParameter)
            m_SelectInTreeParameter = value

            OnPropertyChanged("SelectInTreeCommandParameter")
        End Set
    End Property

    Public Property DeleteAssignCommandParameter As AssignCommandParameter
        Get
            Return m_DeleteAssignParameter
        End Get
        Set(value As AssignCommandParameter)
            m_DeleteAssignParameter = value

            OnPropertyChanged("DeleteAssignCommandParameter")
        End Set
    End Property

    Private Function OnCanEdit() As Boolean
        Return True
    End Function

    Private Sub OnEdit(param As SingleEntryCommandParameter)

    End Sub

    Private Function OnCanSelectInTree() As Boolean
        ' Enabled only for exactly one selected list item, so that one item identifies the tree
        ' node.
        Return (m_ListSelectedItems IsNot Nothing AndAlso m_ListSelectedItems.Count = 1)
    End Function

    Private Sub OnSelectInTree(param As Object)


    End Sub

    Private Function OnCanDeleteAssign() As Boolean
        Return (m_ListSelectedItems IsNot Nothing AndAlso m_ListSelectedItems.Count = 1)
    End Function

    ''' <summary>
    ''' Asks for confirmation, then deletes one assignment per id in param.Id2 against param.Id1
    ''' under the current user's UID. It then refreshes the panel and redraws. Deletions done before
    ''' an exception stay in place, and the error is shown in a message box.
    ''' </summary>
    Private Sub OnDeleteAssign(param As AssignCommandParameter)


        Try
            Dim result = MsgBox("Wollen Sie diese Zuweisung wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Zuweisung löschen...")

            If result = MsgBoxResult.Yes Then

                For Each id2 In param.Id2
                    DataElements.DeleteAssign(m_ds, param.AssignType, param.Id1, id2, m_AppSpace.SecurityProvider.UID)
                    ' For the Standort assign type, the selected list row is also dropped locally.
                    ' ObservableCollection.Remove returns False once the item is gone, so
                    ' repeating it for later ids leaves the list unchanged.
                    If m_AppSpace.AssignTypes(param.AssignType).Name = AssignTypeNames.Standort Then
                        m_ListSource.Remove(CType(m_ListSelectedItems(0), PIDXEntry))
                    End If
                Next

                Dim elements = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects
                Dim ifcElements = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc.IfcViewer?.SelectedElements
                UI.SelectionPanel.SelectedElementsChanged(elements, ifcElements)

                ApplicationSpace.OnUpdateDrawingData(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Löschen der Zuweisung!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Zuweisung löschen...")
        End Try

    End Sub

    Private Function OnCanAssign() As Boolean
        ' Assigning needs at least one selected drawing object that passed the Gewerk filter in
        ' the last selection refresh.
        Return m_SelectedRooms IsNot Nothing AndAlso m_SelectedRooms.Count > 0
    End Function

    Private Sub OnAssign(param As AssignCommandParameter)

        ' Runs only for the Standort assign type. It inserts one assignment from param.Id1 to each
        ' selected room id, and param.Id2 is not used.
        If m_SelectedRooms IsNot Nothing AndAlso m_SelectedRooms.Count > 0 AndAlso m_AppSpace.AssignTypes(param.AssignType).Name = AssignTypeNames.Standort Then
            Try
                For Each id2 In m_SelectedRooms
                    DataElements.InsertAssign(m_AppSpace.SecurityProvider.UID, m_ds, param.AssignType, param.Id1, id2, Nothing, Nothing)


                Next


                UI.SelectionPanel.SelectedElementsChanged(XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects, XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc.IfcViewer?.SelectedElements)
                ApplicationSpace.OnUpdateDrawingData(Me, EventArgs.Empty)
            Catch ex As Exception
                MsgBox("Fehler beim Zuweisen!" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the assignment list and the HID list from the given selections. The query side
    ''' comes from the key "LeftKey-RightKey" of SelectedAssignType. Errors, including the
    ''' NotImplementedException for unsupported key pairs, end up in the message box at the bottom.
    ''' </summary>
    Friend Sub SelectedElementsChangedInternal(ByVal elements As ISHHashArrayList, ByVal ifcElements As List(Of ISHIfcElement))
        Try
            Dim listDS As DataTable = Nothing

            m_SelectedRooms = New List(Of String)
            If elements IsNot Nothing AndAlso elements.Count > 0 Then
                ' m_SelectedRooms is filled only when drawing objects are selected, else it stays empty.
                ' OnCanAssign, OnAssign and the delete parameter read it.
                m_SelectedRooms = GetAssignableElementsFromCurrentSelection()
                If m_SelectedRooms.Count > 0 Then
                    Dim currentAssignType As String = ""
                    If SelectedAssignType IsNot Nothing Then
                        currentAssignType = SelectedAssignType.LeftKey & "-" & SelectedAssignType.RightKey
                    End If

                    ' HID-RKV looks the room ids up on the left side and RKV-HID on the right
                    ' side. HID-IFC also queries with the room ids, but the IFC block below may
                    ' replace that result.
                    Select Case currentAssignType
                        Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.HID
                            Throw New NotImplementedException("Diese Art der Zuweisung wird derzeit nicht unterstützt.")

                        Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.RKV
                            listDS = DataElements.SelectAssignedElements(m_ds, m_AppSpace, SelectedAssignType.Id, m_SelectedRooms.ToArray(), DataElements.Side.Left, False)
                        Case AssignType.AssignSideKeyTypes.RKV & "-" & AssignType.AssignSideKeyTypes.HID
                            listDS = DataElements.SelectAssignedElements(m_ds, m_AppSpace, SelectedAssignType.Id, m_SelectedRooms.ToArray(), DataElements.Side.Right, False)

                        Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.IFC
                            listDS = DataElements.SelectAssignedElements(m_ds, m_AppSpace, SelectedAssignType.Id, m_SelectedRooms.ToArray(), DataElements.Side.Left, False)
                    End Select


                End If
            End If
            ' When IFC elements are selected and the type is HID-IFC, this query with their
            ' GlobalIds overwrites listDS. With both rooms and IFC elements selected, the IFC
            ' result is the one shown.
            If (ifcElements IsNot Nothing AndAlso ifcElements.Count > 0) Then
                Dim currentAssignType As String = ""
                If SelectedAssignType IsNot Nothing Then
                    currentAssignType = SelectedAssignType.LeftKey & "-" & SelectedAssignType.RightKey
                End If
                Dim globalids = New List(Of String)
                For Each ifcElement In ifcElements
                    globalids.Add(ifcElement.GlobalId)
                Next
                Select Case currentAssignType

                    Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.IFC
                        listDS = DataElements.SelectAssignedElements(m_ds, m_AppSpace, SelectedAssignType.Id, globalids.ToArray(), DataElements.Side.Left, False)
                End Select
            End If

            If listDS IsNot Nothing AndAlso listDS.Rows.Count > 0 Then

                ' TypeName is added so rows can be sorted and labelled. A row whose TYPE_UID is
                ' not a known object type is deleted, and AcceptChanges commits that before the
                ' view is built, so such rows never reach the list.
                listDS.Columns.Add("TypeName", GetType(String))
                For Each row As DataRow In listDS.Rows
                    If m_AppSpace.ObjectTypes.ContainsKey(CType(row("TYPE_UID"), Guid)) Then
                        row("TypeName") = m_AppSpace.ObjectTypes(CType(row("TYPE_UID"), Guid)).Name
                    Else
                        row.Delete()
                    End If
                Next
                listDS.AcceptChanges()

                ' No row filter; sorting by TypeName, Name and then HID sets the order of the list
                ' entries.
                Dim sortedView = New DataView(listDS, "", "TypeName,Name,HID", DataViewRowState.CurrentRows)

                Dim pidxSource = New ObjectModel.ObservableCollection(Of PIDXEntry)

                ' Groups the sorted rows by ID1 into one PIDXEntry per assigned object, built from
                ' the group's first row and carrying one assign per row. Rows (A,r1), (A,r2) and
                ' (B,r1) give entry A with two assigns and entry B with one. Groups keep the sort
                ' order of their first rows.
                For Each groupRow In (From dr As DataRowView In sortedView
                                      Select TypeName = dr("TypeName"), HID = dr("HID"), Id1 = dr("ID1"), Id2 = dr("ID2"), Row = dr
                                      Group By Id1 Into Group)

                    pidxSource.Add(PIDXEntry.FromRow(groupRow.Group.First().Row.Row, Nothing))

                    If groupRow.Group IsNot Nothing AndAlso groupRow.Group.Count > 0 Then
                        For Each ass In groupRow.Group
                            pidxSource(pidxSource.Count - 1).Assigns.Add(New PIDXEntryAssign(SelectedAssignType.Id, CStr(ass.Id1), CStr(ass.Id2)))
                        Next

                    End If
                Next

                ' Assigning a new collection raises ListItemsSource; Nothing empties the list when
                ' the query found no rows or no case matched.
                ListItemsSource = pidxSource

            Else
                ListItemsSource = Nothing
            End If

            ' Xml mit HID Einträge für ifc properties laden
            Dim HIDEntries = Me.GetElementsWithHID(elements, ifcElements)
            ' GetElementsWithHID returns Nothing rather than an empty list, so both branches clear
            ' the collection and re-raise the visibility.
            If HIDEntries IsNot Nothing AndAlso HIDEntries.Count > 0 Then
                SelectedHIDElements.Clear()
                For Each entry In HIDEntries
                    SelectedHIDElements.Add(entry)
                Next
                OnPropertyChanged("SelectedHIDElementsListVisibility")
            Else
                SelectedHIDElements.Clear()
                OnPropertyChanged("SelectedHIDElementsListVisibility")
            End If

            ' Selecting the first HID entry goes through the SelectedHIDElement setter, which can
            ' move the object tree to it.
            If Me.SyncFirstElement AndAlso SelectedHIDElements.Count > 0 Then
                Me.SelectedHIDElement = SelectedHIDElements.Item(0)
            End If

        Catch ex As Exception
            MsgBox("Fehler beim Auswerten der Zuweisungen!" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' selectedItems must not be Nothing. Only the first selected item is used to build the command
    ''' parameters.
    ''' </summary>
    Friend Sub SelectedListElementsChanged(selectedItems As IList, source As FrameworkElement)
        m_ListSelectedItems = selectedItems
        If selectedItems.Count > 0 Then
            Dim item = selectedItems(0)

            If TypeOf item Is PIDXEntry Then
                Dim e = CType(item, PIDXEntry)
                ' The delete parameter and drag-and-drop are enabled only when the security
                ' provider allows the delete command for this entry's HID.
                If m_AppSpace.SecurityProvider.IsCommandAviable(DeleteAssignCommand.Id, e.HID.ToString) Then
                    ' For IFC assign types, the delete targets are the IFC viewer's selected
                    ' GlobalIds; otherwise they are the rooms from the last refresh. Id1 comes
                    ' from the entry's first assign, and entries built by
                    ' SelectedElementsChangedInternal always have at least one.
                    If SelectedAssignType.RightKey = AssignType.AssignSideKeyTypes.IFC Then
                        Dim ifc_elements = GetAssignableIfcElementsFromCurrentSelection()
                        DeleteAssignCommandParameter = New AssignCommandParameter(SelectedAssignType.Id, e.Assigns(0).Id1, ifc_elements.ToArray)
                    Else
                        DeleteAssignCommandParameter = New AssignCommandParameter(SelectedAssignType.Id, e.Assigns(0).Id1, m_SelectedRooms.ToArray)
                    End If

                    DragDropHandler.SetHandlerState(source, True)
                Else
                    DragDropHandler.SetHandlerState(source, False)
                End If


                SelectInTreeCommandParameter = New SingleEntryCommandParameter(e.HID, e.GUID, e)
                If SyncWithObjectTree Then
                    SelectInTreeCommand.Execute(SelectInTreeCommandParameter)
                End If
            End If
        Else
            SelectInTreeCommandParameter = Nothing
            DeleteAssignCommandParameter = Nothing
        End If

        ' Makes bound buttons re-run the exactly-one-item checks against the new
        ' m_ListSelectedItems.
        m_DeleteAssignCommand.RaiseCanExecuteChanged()
        m_SelectInTreeCommand.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' Needs an open current document, since CurrentXMLDoc and GraphDoc are read without null
    ''' checks. Returns Nothing when there is no selection list, and an empty list when
    ''' SelectedAssignType is Nothing.
    ''' </summary>
    Private Function GetAssignableElementsFromCurrentSelection() As List(Of String)

        Dim result = New List(Of String)

        Dim selectedElements = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects

        If selectedElements IsNot Nothing Then
            For Each selectedElement As ISHGBase In selectedElements

                If SelectedAssignType IsNot Nothing Then
                    If SelectedAssignType.GewerkIds = String.Empty Then
                        ' nur "RAUM" zulassen, da keine Gewerke erlaubt
                        Const allowed = "49;" & "46;" & "47;" & "188;"
                        ' Both sides are wrapped in semicolons so only whole ids match. GewerkID
                        ' 49 gives ";49;", which is found in ";49;46;47;188;", while 4 gives
                        ' ";4;", which is not.
                        If (";" & allowed).Contains(";" & selectedElement.GewerkID.ToString & ";") Then
                            result.Add(If(selectedElement.RKVId, ""))
                        End If
                    Else
                        ' Only ids followed by ";" in GewerkIds can match, so the last id in that
                        ' list is accepted only if the list ends with a semicolon.
                        If (";" & SelectedAssignType.GewerkIds).Contains(";" & selectedElement.GewerkID.ToString & ";") Then
                            result.Add(If(selectedElement.RKVId, ""))

                        End If
                    End If
                End If


            Next
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Collects the GlobalId of each element selected in the IFC viewer, or returns Nothing when
    ''' the viewer has no selection list.
    ''' </summary>
    Private Function GetAssignableIfcElementsFromCurrentSelection() As List(Of String)

        Dim result = New List(Of String)

        Dim selectedIfcElements = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc?.IfcViewer.SelectedElements

        If selectedIfcElements IsNot Nothing Then
            For Each selectedElement As ISHIfcElement In selectedIfcElements
                result.Add(selectedElement.GlobalId)
            Next
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Looks up each distinct non-empty HID once, checking drawing objects first and then IFC
    ''' elements. A HID shared by both is fetched only once, and HIDs not found in the data source
    ''' are skipped.
    ''' </summary>
    Private Function GetElementsWithHID(ByVal selectedObjects As ISHHashArrayList, ifcElements As List(Of ISHIfcElement)) As List(Of PIDXEntry)

        Dim entries As New Dictionary(Of String, PIDXEntry)

        If selectedObjects IsNot Nothing Then
            For Each selectedElement As ISHGBase In selectedObjects
                If selectedElement.HID <> String.Empty AndAlso Not entries.ContainsKey(selectedElement.HID) Then
                    Dim el = DataElements.SelectElement(m_ds, New HID(selectedElement.HID), "")
                    If el IsNot Nothing Then
                        entries.Add(selectedElement.HID, el)
                    End If
                End If
            Next
        End If

        If ifcElements IsNot Nothing Then
            For Each ifcElement In ifcElements
                If ifcElement.HID <> String.Empty AndAlso Not entries.ContainsKey(ifcElement.HID) Then
                    Dim el = DataElements.SelectElement(m_ds, New HID(ifcElement.HID), "")
                    If el IsNot Nothing Then
                        entries.Add(ifcElement.HID, el)
                    End If
                End If
            Next
        End If

        ' Callers test for Nothing, so an empty result is returned as Nothing rather than as an
        ' empty list.
        If entries.Count > 0 Then
            Return entries.Values.ToList
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Fügt die Zuweisung zwischen den Objekten im Tree und dem Fokus im Viewer hinzu
    ''' </summary>
    Friend Sub ItemDrop(tEntry As PIDXEntry)

        Try

            ' A view entry that keeps an OriginalHID is assigned under that HID instead of its
            ' own.
            Dim id1_hid = ""
            If TypeOf tEntry Is PIDXViewEntry AndAlso CType(tEntry, PIDXViewEntry).OriginalHID <> String.Empty Then
                id1_hid = CType(tEntry, PIDXViewEntry).OriginalHID
            Else
                id1_hid = tEntry.HID
            End If

            Dim hasAssign As Boolean = False


            ' SelectedAssignType must be set; otherwise this line throws, and the exception is
            ' logged at the end.
            Dim currentAssignType = SelectedAssignType.LeftKey & "-" & SelectedAssignType.RightKey
            Select Case currentAssignType
                Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.HID
                    Throw New NotImplementedException("Diese Art der Zuweisung wird derzeit nicht unterstützt.")


                Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.RKV


                    ' The whole drop is aborted if no room is selected or any selected object has
                    ' no RKVId, which shows up here as "".
                    Dim id2_rkvids = GetAssignableElementsFromCurrentSelection()

                    If id2_rkvids Is Nothing OrElse id2_rkvids.Count = 0 Then
                        MsgBox("Es wurden keine Elemente in der Grafik gewählt.", MsgBoxStyle.Exclamation, "Zuweisen...")
                        Return
                    Else
                        For Each rkvid In id2_rkvids
                            If rkvid = String.Empty Then
                                MsgBox("Es wurde ein oder mehrere Elemente ohne gültiger RKV-Id gewählt.", MsgBoxStyle.Exclamation, "Zuweisen...")
                                Return
                            End If
                        Next
                    End If

                    ' With more than one room, a single ValidateMultipleAssigns call decides for
                    ' all of them and the per-room check is skipped. With three rooms and a
                    ' positive result, all three are inserted; with one room, ValidateAssign
                    ' checks it alone.
                    Dim resultMulipleValidation As ValidateAssignResult = Nothing
                    Dim swMultipleValidation As Boolean = False
                    If id2_rkvids.Count > 1 Then
                        swMultipleValidation = True
                        resultMulipleValidation = DataElements.ValidateMultipleAssigns(m_ds, SelectedAssignType.Id, id1_hid, id2_rkvids, m_AppSpace.ObjectTypes(tEntry.TypeId), m_AppSpace)
                    End If

                    If resultMulipleValidation IsNot Nothing AndAlso Not resultMulipleValidation.Positiv Then
                        MsgBox("Zuweisungen konnten nicht erfolgen." & vbNewLine & resultMulipleValidation.Msg, MsgBoxStyle.Exclamation, "Zuweisen...")
                    Else

                        For Each id2_rkvid In id2_rkvids

                            Dim resultValidation As ValidateAssignResult = Nothing
                            If Not swMultipleValidation Then
                                resultValidation = DataElements.ValidateAssign(m_ds, SelectedAssignType.Id, id1_hid, id2_rkvid, m_AppSpace.ObjectTypes(tEntry.TypeId), Nothing, m_AppSpace)
                            End If

                            ' A failed check skips only this room. If nothing was inserted,
                            ' hasAssign stays False and no refresh happens.
                            If resultValidation IsNot Nothing AndAlso Not resultValidation.Positiv Then
                                MsgBox("Zuweisung konnte nicht erfolgen." & vbNewLine & resultValidation.Msg, MsgBoxStyle.Exclamation, "Zuweisen...")
                            Else


                                DataElements.InsertAssign(m_AppSpace.SecurityProvider.UID, m_ds, SelectedAssignType.Id, id1_hid, id2_rkvid, Nothing, Nothing)
                                hasAssign = True
                            End If

                        Next
                    End If
                Case AssignType.AssignSideKeyTypes.RKV & "-" & AssignType.AssignSideKeyTypes.HID
                    Throw New NotImplementedException("Diese Art der Zuweisung wird derzeit nicht unterstützt.")

                Case AssignType.AssignSideKeyTypes.HID & "-" & AssignType.AssignSideKeyTypes.IFC
                    ' IFC assignments are inserted without validation, one for each selected
                    ' GlobalId.
                    Dim id2_globalIds = GetAssignableIfcElementsFromCurrentSelection()

                    If id2_globalIds Is Nothing OrElse id2_globalIds.Count = 0 Then
                        MsgBox("Es wurden keine Elemente in der Grafik gewählt.", MsgBoxStyle.Exclamation, "Zuweisen...")
                        Return
                    Else
                        For Each globalid In id2_globalIds
                            DataElements.InsertAssign(m_AppSpace.SecurityProvider.UID, m_ds, SelectedAssignType.Id, id1_hid, globalid, Nothing, Nothing)
                            hasAssign = True
                        Next
                    End If
                    If hasAssign Then
                        ' Subscribers get the changing event and then the changed event, with the
                        ' same arguments, after the inserts.
                        Dim args = New Events.IfcModelChangedEventArgs(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc, m_AppSpace.InfrastructureContainer)
                        m_Eventaggregator.GetEvent(Of Events.IfcModelChangingEvent)().Publish(args)
                        m_Eventaggregator.GetEvent(Of Events.IfcModelChangedEvent)().Publish(args)
                    End If


            End Select


            ' The panel is reloaded and the drawing data updated only when at least one insert
            ' happened.
            If hasAssign Then
                Dim elements = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects
                Dim ifcElements = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc.IfcViewer?.SelectedElements
                UI.SelectionPanel.SelectedElementsChanged(elements, ifcElements)

                ApplicationSpace.OnUpdateDrawingData(Me, EventArgs.Empty)
            End If

        Catch ex As Exception
            ' Inserts made before an exception are not undone; the error is only logged and shown.
            LogHandler.ShowError(GetType(SelectionPanelViewModel), "Fehler beim Zuweisen!" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

End Class

' A WPF panel that mirrors the current graph and IFC selection and lets users move PIDX entries by
' drag and drop between its lists and the shared entry clipboard. Each time the panel loads, it
' resolves a view model from the Unity container and adds it to a shared static list, so the
' static SelectedElementsChanged broadcast reaches every loaded panel until Dispose removes it.
' Drops on the graph list are checked for permission while dragging, then unwrapped and passed to
' the view model's ItemDrop. Dropping a list entry on the clipboard moves it there and, for
' location lists, deletes its assignment to each selected room.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports ISH
Imports ISH.ISHCollections
Imports ISH.ISH2DEngine.ISHIfc
Imports ISH.Wpf.Controls
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity

Namespace UI

''' <summary>
''' Interaction logic for SelectionPanel.xaml
''' </summary>
Public Class SelectionPanel
    Implements IDisposable

#Region "Member"

    ''' <summary>
    ''' Used here only to delete assignments when an entry is dropped on the clipboard.
    ''' </summary>
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Private m_SelectionPanelViewModel As SelectionPanelViewModel

    Private m_SelectInTreeCommand As DelegateCommand(Of SingleEntryCommandParameter)
    Private m_AssignCommand, m_DeleteAssignCommand As DelegateCommand(Of AssignCommandParameter)

#End Region

    ''' <summary>
    ''' Liste aller SelectionPanels
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_Panels As New List(Of SelectionPanelViewModel)

    Public Sub New(ByVal ds As ISHDataSource, ByVal AppSpace As ApplicationSpace)
        InitializeComponent()
        m_ds = ds
        m_AppSpace = AppSpace

        ' Für die Drop-Operation müssen Typen angegeben werden, die vom Ziel akteptiert werden.
        lstGraphItems.Tag = AssignTypeNames.Standort
        ' Besides filtering drops, these tags are read back in lstClipboard_Drop, where the source
        ' list's tag decides which kind of assignment is removed.
        lstObjectTreeItems.Tag = AssignTypeNames.Objektbaum
    End Sub

    ''' <summary>
    ''' A fresh view model is resolved on every Loaded, so the previous one is removed from the
    ''' shared list first; otherwise broadcasts would keep reaching a model no longer bound to this
    ''' panel.
    ''' </summary>
    Private Sub SelectionPanel_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles MyBase.Loaded
        If m_SelectionPanelViewModel IsNot Nothing Then
            m_Panels.Remove(m_SelectionPanelViewModel)
        End If
        m_SelectionPanelViewModel = m_AppSpace.UnityContainer.Resolve(Of SelectionPanelViewModel)()
        m_SelectionPanelViewModel.EntryClipboard = m_AppSpace.EntryClipboard

        DataContext = m_SelectionPanelViewModel

        ' DragDrop für ListView'S registrieren
        DragDropHandler.Register(lstGraphItems, ListView.SelectedItemProperty, True, DragDropEffects.Link Or DragDropEffects.Copy, GetType(PIDXEntry), GetType(PIDXNode))
        ' Clipboard entries can only be moved, and OnClipboardDragCompleted removes the dragged
        ' entry from the clipboard when the drag ends.
        AddHandler DragDropHandler.Register(lstClipboard, ListView.SelectedItemProperty, True, DragDropEffects.Move, GetType(PIDXEntry)).DragCompleted, AddressOf OnClipboardDragCompleted

        m_Panels.Add(m_SelectionPanelViewModel)

        Dim Elements As ISHHashArrayList
        ' The null-conditional chains yield Nothing when there is no current document, graph
        ' document or viewer, and the view model is seeded only if at least one selection exists.
        Elements = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects

        Dim ifcElements As List(Of ISHIfcElement)
        ifcElements = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.IfcViewer?.SelectedElements

        If Elements IsNot Nothing OrElse ifcElements IsNot Nothing Then
            m_SelectionPanelViewModel.SelectedElementsChangedInternal(Elements, ifcElements)
        End If

    End Sub

    ''' <summary>
    ''' Only view models of panels that have loaded and not been disposed are in the list, so only
    ''' those receive the new selection.
    ''' </summary>
    Public Shared Sub SelectedElementsChanged(ByVal elements As ISHHashArrayList, ifcElements As List(Of ISHIfcElement))
        For Each Panel As SelectionPanelViewModel In m_Panels
            Panel.SelectedElementsChangedInternal(elements, ifcElements)
        Next
    End Sub

    Private Sub lstGraphItems_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        m_SelectionPanelViewModel.SelectedListElementsChanged(lstGraphItems.SelectedItems, lstGraphItems)
    End Sub

    ''' <summary>
    ''' Handles both DragEnter and DragOver, and only the first format found is read, in the order
    ''' TreeNode array, PIDXNode, PIDXEntry. Effects start as None, and one permitted item is
    ''' enough: with three dragged items of which only the second passes the check, Effects becomes
    ''' Link Or Copy.
    ''' </summary>
    Private Sub lstGraphItems_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles lstGraphItems.DragEnter, lstGraphItems.DragOver
        ' Es können Daten vom Typ VTreeView.TreeNode(), PIDXNode und PIDXEntry verarbeitet werden.
        ' Wenn keines der Formate dabei ist, wird e.Effect auf none gesetzt

        Try
            Dim Items As New List(Of Object)
            Dim Formats() As String

            Formats = e.Data.GetFormats

            If Formats.Contains(GetType(VTreeView.TreeNode()).FullName) Then
                ' Der ListBoxItem-Datacontext enthält ein Array der selektierten TreeNodes 
                Items.AddRange(e.Data.GetData(GetType(VTreeView.TreeNode()).FullName))

            ElseIf Formats.Contains(GetType(PIDXNode).FullName) Then
                Items.Add(e.Data.GetData(GetType(PIDXNode).FullName))

            ElseIf Formats.Contains(GetType(PIDXEntry).FullName) Then
                Items.Add(e.Data.GetData(GetType(PIDXEntry).FullName))

            End If

            e.Effects = DragDropEffects.None

            If Items.Count > 0 Then
                ' Wenn zumindest ein Element verarbeitet werden kann,
                ' werden effects und handled gesetzt
                For Each item As Object In Items
                    Dim Identifier As String = ""
                    If TypeOf (item) Is PIDXNode Then
                        Identifier = DirectCast(item, PIDXNode).HID
                    Else
                        ' Every item that is not a PIDXNode is cast to PIDXEntry; if the cast
                        ' throws, the catch below only logs it and Effects keeps the None set
                        ' above.
                        Identifier = DirectCast(item, PIDXEntry).HID.ToString()
                    End If
                    ' Permission is checked per item, by its HID, against the TORRANOR_Assign
                    ' command.
                    If m_AppSpace.SecurityProvider.IsCommandAviable(m_AppSpace.GetCommand("TORRANOR_Assign").Id, Identifier) Then
                        e.Effects = DragDropEffects.Link Or DragDropEffects.Copy
                        e.Handled = True
                    End If
                Next
            End If
        Catch ex As Exception
            ' Only logged, with no message shown, unlike the error path of the drop handler.
            LogHandler.LogError(GetType(SelectionPanel), ex.ToString, ex)
        End Try
    End Sub

    Private Sub lstGraphItems_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            ' A drop back onto the list the drag started from is ignored.
            If Not DragDropHandler.InDragDropHandler Is Nothing Then
                If sender.Equals(DragDropHandler.InDragDropHandler.DragSource) Then
                    Exit Sub
                End If
            End If

            Dim Items As New List(Of Object)
            Dim Formats() As String

            Formats = e.Data.GetFormats

            If Formats.Contains(GetType(VTreeView.TreeNode()).FullName) Then
                ' Der ListBoxItem-Datacontext enthält ein Array der selektierten TreeNodes 
                Items.AddRange(e.Data.GetData(GetType(VTreeView.TreeNode()).FullName))

            ElseIf Formats.Contains(GetType(PIDXNode).FullName) Then
                Items.Add(e.Data.GetData(GetType(PIDXNode).FullName))

            ElseIf Formats.Contains(GetType(PIDXEntry).FullName) Then
                Items.Add(e.Data.GetData(GetType(PIDXEntry).FullName))

            End If

            ' Es können sowohl PIDXNode als auch PIDXNodeEntry-Elemente in die Liste gezogen werden
            For Each item In Items
                If TypeOf item Is PIDXNode Then
                    ' Nodes are passed on as their PIDXElement, every other item directly as a
                    ' PIDXEntry.
                    m_SelectionPanelViewModel.ItemDrop(DirectCast(item, PIDXNode).PIDXElement)
                Else
                    m_SelectionPanelViewModel.ItemDrop(DirectCast(item, PIDXEntry))
                End If
            Next

        Catch ex As Exception
            ' Drop failures are shown to the user, not only logged.
            LogHandler.ShowError(GetType(SelectionPanel), "Fehler beim Drop Vorgang!" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on drags started through DragDropHandler, whose drag source is the list the entry
    ''' came from.
    ''' </summary>
    Private Sub lstClipboard_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim dropHandler = DragDropHandler.InDragDropHandler
        If dropHandler IsNot Nothing Then
            Dim list As ListView = dropHandler.DragSource
            Dim source As ObservableCollection(Of PIDXEntry) = list.ItemsSource
            Dim DroppedEntry As PIDXEntry = e.Data.GetData(GetType(PIDXEntry))

            ' Removing the entry from the source list's bound collection before adding it to the
            ' clipboard makes this a move, not a copy.
            source.Remove(DroppedEntry)
            m_AppSpace.EntryClipboard.Add(DroppedEntry)

            ' das hier ist ein bisserl durcheinander
            Select Case CStr(list.Tag)
                Case AssignTypeNames.Standort
                    ' Unzuordnung
                    For Each Room In m_SelectionPanelViewModel.m_SelectedRooms
                        DataElements.DeleteAssign(m_ds, list.Tag, DroppedEntry.HID, Room, m_AppSpace.SecurityProvider.UID)
                    Next

                Case AssignTypeNames.Objektbaum
                    Throw New NotImplementedException("Anweisung wird nicht unterstüzt.")

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs for drags that start in the clipboard list, and removes the dragged entry from the
    ''' clipboard's bound collection.
    ''' </summary>
    Private Sub OnClipboardDragCompleted(ByVal sender As Object, e As DragCompletedEventArgs)
        Dim list As ListView = e.DragSource.DragSource
        Dim Entry As PIDXEntry = e.DragElement

        ' Aus dem Clipboard-Element entfernen, da es in die ItemsList gezogen wurde
        Dim source As ObservableCollection(Of PIDXEntry) = list.ItemsSource
        source.Remove(Entry)
    End Sub

    ''' <summary>
    ''' CanExecute is refreshed each time the context menu opens, so its items match the current
    ''' selection.
    ''' </summary>
    Private Sub mnuGraphList_Opened(sender As Object, e As RoutedEventArgs) Handles mnuGraphList.Opened
        m_SelectionPanelViewModel.DeleteAssignCommand.RaiseCanExecuteChanged()
        m_SelectionPanelViewModel.SelectInTreeCommand.RaiseCanExecuteChanged()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' Dient zur Erkennung redundanter Aufrufe.

    ''' <summary>
    ''' The view model is removed from the shared list only once, whatever the disposing flag, and
    ''' after that it no longer receives selection broadcasts; a later Loaded would add a new one
    ''' again.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            m_Panels.Remove(m_SelectionPanelViewModel)
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace

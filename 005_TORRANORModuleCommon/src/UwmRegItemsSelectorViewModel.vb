' Lets the user pick a register catalog, its definition items and object types, and keeps the
' item-to-type assignments in the data source in step with checkbox edits. The constructor loads
' the reference catalogs and selects the first one. Selecting a catalog loads its items with a
' client-side IsChecked column. Selecting an object type checks the items assigned to it.
' Selecting a definition row checks the tree nodes assigned to it. Grid edits (RowChanged) and
' tree edits (CheckedNodes changes) are written as add or remove calls. Programmatic check resets
' are kept out of the data source by the "Updating" extended property and
' m_RejectNodeCheckedEvent.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports System.Collections.Generic
Imports ISH.LogHandler
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports Microsoft.Practices.Prism.Commands
Imports ISH.BLL
Imports ISH.XMLStructure

Public Class UwmRegItemsSelectorViewModel
  Inherits ViewModelBase

  Private m_RegCatalog As DataView
  ''' <summary>
  ''' In practice this holds a DataRowView from RegCatalogs, because LoadDefinitionItemsTable casts
  ''' it to one.
  ''' </summary>
  Private m_SelectedRegCatalog As Object
  Private m_DefinitionTable As DataView
  Private m_DefinitionTableTypes As DataView
  Private m_SelectedRegDefinition As DataRowView
  Private m_SelectedObjectType As Object
  Private m_IsGridEnabled As Boolean
  Private m_ShowOnlySelected As Boolean
  Private m_ShowOnlySelectedTypes As Boolean
  Private m_ObjectTypeCheckedNodes As ObservableCollection(Of ObjectTypeNode)
  ''' <summary>
  ''' Becomes True after the first assignment, so only the first collection handed in gets the
  ''' OnCheckedNodesChanged subscription.
  ''' </summary>
  Private m_ObjectTypeCheckedHandlerAdded As Boolean
  ''' <summary>
  ''' True while UnCheckObjectTypeTree rewrites node checks, so collection notifications raised
  ''' meanwhile are not written back as assignments.
  ''' </summary>
  Private m_RejectNodeCheckedEvent As Boolean

  Public Property RegCatalogs As DataView
    Get
      Return m_RegCatalog
    End Get
    Set(ByVal value As DataView)
      m_RegCatalog = value
      OnPropertyChanged("RegCatalogs")
    End Set
  End Property

  Public Property SelectedRegDefinitionCatalog As Object
    Get
      Return m_SelectedRegCatalog
    End Get
    Set(ByVal value As Object)
      m_SelectedRegCatalog = value
      OnPropertyChanged("SelectedRegDefinitionCatalog")
      ' The order matters: the new item table must exist before UnCheckDefinitonTable sets
      ' IsChecked on its rows for the current object type.
      LoadDefinitionItemsTable()
      UnCheckDefinitonTable()
    End Set
  End Property

  Public Property SelectedRegDefinition As DataRowView
    Get
      Return m_SelectedRegDefinition
    End Get
    Set(ByVal value As DataRowView)
      m_SelectedRegDefinition = value
      OnPropertyChanged("SelectedRegDefinition")
      ' IsObjectTypeTreeEnabled depends on this field. Filtering runs after the tree is rechecked
      ' because node visibility depends on the fresh IsChecked values.
      OnPropertyChanged("IsObjectTypeTreeEnabled")
      UnCheckObjectTypeTree()
      Me.FilterCheckedNodes()
    End Set
  End Property

  Public Property DefinitionTable As DataView
    Get
      Return m_DefinitionTable
    End Get
    Set(ByVal value As DataView)
      m_DefinitionTable = value
      OnPropertyChanged("DefinitionTable")
      If Not DefinitionTable Is Nothing Then
        ' This reapplies the current filter to the new view. With ShowOnlySelected True, a fresh
        ' table whose IsChecked values are all DBNull shows no rows until some are set to True.
        DefinitionTable.RowFilter = If(ShowOnlySelected, "IsChecked=True", String.Empty)
      End If
    End Set
  End Property

  Public Property DefinitionTableTypes As DataView
    Get
      Return m_DefinitionTableTypes
    End Get
    Set(ByVal value As DataView)
      m_DefinitionTableTypes = value
      OnPropertyChanged("DefinitionTable")
    End Set
  End Property

  Public Property SelectedObjectType As Object
    Get
      Return m_SelectedObjectType
    End Get
    Set(ByVal value As Object)
      m_SelectedObjectType = value
      OnPropertyChanged("SelectedObjectType")
      ' Changing the type recomputes the grid checks from the assignments stored for that type.
      UnCheckDefinitonTable()
    End Set
  End Property

  ''' <summary>
  ''' Filled by the view when the tree loads. UnCheckObjectTypeTree and FilterCheckedNodes iterate
  ''' it, so it must be set before a definition is selected.
  ''' </summary>
  Public Property AllObjectTypeNodes As List(Of ObjectTypeNode)

  Public Property ObjectTypeCheckedNodes As ObservableCollection(Of ObjectTypeNode)
    Set(value As ObservableCollection(Of ObjectTypeNode))
      m_ObjectTypeCheckedNodes = value
      If m_ObjectTypeCheckedHandlerAdded = False Then
        m_ObjectTypeCheckedHandlerAdded = True
        AddHandler value.CollectionChanged, AddressOf OnCheckedNodesChanged
      End If
    End Set
    Get
      Return m_ObjectTypeCheckedNodes
    End Get
  End Property

  Public Property IsGridEnabled As Boolean
    Get
      Return m_IsGridEnabled
    End Get
    Set(ByVal value As Boolean)
      m_IsGridEnabled = value
      OnPropertyChanged("IsGridEnabled")
    End Set
  End Property

  ''' <summary>
  ''' True once a definition row is selected. OnCheckedNodesChanged reads that row's autoid.
  ''' </summary>
  Public ReadOnly Property IsObjectTypeTreeEnabled As Boolean
    Get
      Return Not m_SelectedRegDefinition Is Nothing
    End Get
  End Property

  Public Property ShowOnlySelected As Boolean
    Get
      Return m_ShowOnlySelected
    End Get
    Set(ByVal value As Boolean)
      m_ShowOnlySelected = value
      OnPropertyChanged("ShowOnlySelected")
      ' DefinitionTable is also notified so bindings to the view refresh after its RowFilter
      ' changes.
      OnPropertyChanged("DefinitionTable")
      If Not DefinitionTable Is Nothing Then
        DefinitionTable.RowFilter = If(ShowOnlySelected, "IsChecked=True", String.Empty)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gives the same expression that the setters apply to DefinitionTable.RowFilter.
  ''' </summary>
  Public ReadOnly Property ShowOnlySelectedFilter As String
    Get
      If ShowOnlySelected = False Then
        Return String.Empty
      Else
        Return "IsChecked=True"
      End If
    End Get
  End Property

  Public Property ShowOnlySelectedTypes As Boolean
    Get
      Return m_ShowOnlySelectedTypes
    End Get
    Set(ByVal value As Boolean)
      m_ShowOnlySelectedTypes = value
      OnPropertyChanged("ShowOnlySelectedTypes")
      Me.FilterCheckedNodes()
    End Set
  End Property

#Region "CTOR"

  Sub New(eventaggregator As IEventAggregator,
        appSpace As ApplicationSpace,
        container As IUnityContainer,
        ds As ISHDataSource)
    MyBase.New(eventaggregator, appSpace, container, ds)
    ' The grid stays disabled until an object-type selection has checked the items.
    Me.IsGridEnabled = False
    Me.LoadRefCatalogs()
    ' Selecting the first catalog runs its setter, which loads that catalog's items.
    If SelectedRegDefinitionCatalog Is Nothing AndAlso Not RegCatalogs Is Nothing AndAlso RegCatalogs.Count > 0 Then
      Me.SelectedRegDefinitionCatalog = RegCatalogs(0)
    End If
  End Sub

#End Region

#Region "Base Overrides"

  Protected Overrides Sub OnCommandExecuted(ByVal e As TORRANOR.Framework.Core.Events.CommandExecutedEventArgs)
    Try
      Select Case e.Command.Name
        Case "TORRANOR_Object_View", "TORRANOR_Object_Edit"
          Dim param1 = DirectCast(e.Param, SingleEntryCommandParameter)
          ' Only a chapter part exactly 6 characters long is queried. Any other length leaves
          ' RegCatalogs as Nothing.
          Dim hChapter As String = HID.GetHIDPart(CStr(param1.HID), param1.HID.Level)
          ' The list is cleared first, so an empty or failed lookup leaves no stale catalogs.
          Me.RegCatalogs = Nothing
          If hChapter.Length = 6 Then
            Dim table As DataTable = ISH.BLL.FMUmweltRechtsregisterLayer.SelectRechtsregisterIns(m_ds, hChapter)
            If Not table Is Nothing AndAlso table.Rows.Count > 0 Then
              Me.RegCatalogs = table.DefaultView
              ' The last row of the result is selected, which loads its definition items.
              Me.SelectedRegDefinitionCatalog = Me.RegCatalogs.Item(Me.RegCatalogs.Count - 1)
            End If
          End If
      End Select
    Catch ex As Exception
      ShowError(GetType(UwmRegItemsSelectorViewModel), "Fehler beim laden der Rechtsregister.", ex)
    End Try
  End Sub

#End Region

#Region "Methods"

  Private Sub LoadRefCatalogs()
    Dim table As DataTable = ISH.BLL.FMUmweltRechtsregisterLayer.SelectRechtsregisterRef(m_ds)
    Me.RegCatalogs = table.DefaultView
  End Sub

  Private Sub LoadDefinitionItemsTable()
    Try
      If Not m_SelectedRegCatalog Is Nothing Then
        Dim regcatalog = DirectCast(m_SelectedRegCatalog, DataRowView)
        Dim table As DataTable = DBLayerUwm.SelectUwmRegCatalogItems(m_ds, CInt(regcatalog.Item("AutoId")))
        ' IsChecked exists only in memory and starts as DBNull for every row.
        table.Columns.Add("IsChecked", GetType(Boolean))
        Me.DefinitionTable = table.DefaultView
        ' Each newly loaded table gets its own RowChanged subscription for assignment writes.
        AddHandler table.RowChanged, AddressOf OnDefinitionItemRowChanged
      End If
    Catch ex As Exception
      ShowError(GetType(UwmRegItemsSelectorViewModel), "Fehler beim laden der Rechtsregisterdefinitionen.", ex)
    End Try
  End Sub

  Private Sub UnCheckDefinitonTable()

    ' The grid is enabled again only in the branch where an object-type node is selected.
    Me.IsGridEnabled = False
    Try

      If Not Me.DefinitionTable Is Nothing Then
        If TypeOf Me.SelectedObjectType Is ObjectTypeNode Then   ' Typenauswahl
          Dim otNode = DirectCast(Me.SelectedObjectType, ObjectTypeNode)
          Dim typeitems As DataTable = Nothing
          typeitems = DBLayerUwm.SelectedAssignedItems(m_ds, CInt(Me.SelectedRegDefinitionCatalog("AutoId")), otNode.Type.TypeId)

          ' While this marker is present, OnDefinitionItemRowChanged skips data source writes. The
          ' Finally block removes it even if a row update throws. Add throws if the key is already
          ' present.
          Me.DefinitionTable.Table.ExtendedProperties.Add("Updating", "")
          Try
            ' Every row is cleared first, and then only the assigned items are set to True.
            For Each rowview In Me.DefinitionTable
              rowview("IsChecked") = False
            Next
            For Each row In typeitems.Rows
              ' A filter expression is built from the item id, for example ItemId 42 gives
              ' "AutoId=42". Only the first match is checked.
              Dim rows = Me.DefinitionTable.Table.Select("AutoId=" & row("ItemId"))
              If Not rows Is Nothing AndAlso rows.Length > 0 Then
                rows(0)("IsChecked") = True
              End If
            Next
          Finally
            Me.DefinitionTable.Table.ExtendedProperties.Remove("Updating")
          End Try
          Me.IsGridEnabled = True
        Else
          Me.DefinitionTable.Table.ExtendedProperties.Add("Updating", "")
          For Each rowview In Me.DefinitionTable
            rowview("IsChecked") = False
          Next
          Me.DefinitionTable.Table.ExtendedProperties.Remove("Updating")
        End If

        ' Pumps the WinForms message loop before the command's CanExecute is requeried.
        System.Windows.Forms.Application.DoEvents()
        ' CanExecute depends on the selected type and on row IsChecked values, which were just
        ' changed.
        CommandLiegZuw.RaiseCanExecuteChanged()
      End If
    Catch ex As Exception
      ' Failures here are only logged and are not shown to the user.
      LogError(GetType(UwmRegItemsSelectorViewModel), ex.ToString, ex)
    End Try
  End Sub

  Private Sub UnCheckObjectTypeTree()

    Dim regdef As DataRowView = m_SelectedRegDefinition

    ' Alle unchecken:
    m_RejectNodeCheckedEvent = True
    ' Every node is unchecked first. Then each assignment row checks every node whose TypeId
    ' equals its ObjectTypeId.
    For Each n In Me.AllObjectTypeNodes
      n.IsChecked = False
    Next

    If Not regdef Is Nothing Then
      ' Die der Definition zugewiesenen types checken
      Dim types As DataTable = DBLayerUwm.SelectedAssignedItemsByItemDef(m_ds, CInt(regdef("autoid")))
      For Each dr As DataRow In types.Rows
        For Each node In Me.AllObjectTypeNodes
          If node.Type.TypeId = DirectCast(dr.Item("ObjectTypeId"), Guid) Then
            node.IsChecked = True
          End If
        Next
      Next
    End If

    m_RejectNodeCheckedEvent = False

  End Sub

  ''' <summary>
  ''' A node is collapsed only when ShowOnlySelectedTypes is on and the node is unchecked. With the
  ''' option off, every node is visible.
  ''' </summary>
  Private Sub FilterCheckedNodes()
    Dim visible As Visibility
    For Each n In Me.AllObjectTypeNodes
      If Me.ShowOnlySelectedTypes = True AndAlso n.IsChecked = False Then
        visible = Visibility.Collapsed
      Else
        visible = Visibility.Visible
      End If
      n.Visibility = visible
    Next
  End Sub

  ''' <summary>
  ''' An Add notification adds an assignment and a Remove notification removes one. Only the first
  ''' entry of NewItems or OldItems is used, and other actions are ignored. A catalog and a
  ''' definition must both be selected.
  ''' </summary>
  Private Sub OnCheckedNodesChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

    ' Zuweisungs-Tabelle (RegeinDefs zu item-types) aktualisieren
    If Not Me.m_RejectNodeCheckedEvent Then
      Dim catid As Object = Me.m_SelectedRegCatalog("autoid")
      Dim regdefid As Object = Me.m_SelectedRegDefinition("autoid")

      If e.Action = NotifyCollectionChangedAction.Add Then
        DBLayerUwm.AddItemToTypeAssign(Me.m_ds, catid, regdefid, DirectCast(e.NewItems(0), ObjectTypeNode).Type.TypeId)
      ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
        DBLayerUwm.RemoveItemToTypeAssign(Me.m_ds, catid, regdefid, DirectCast(e.OldItems(0), ObjectTypeNode).Type.TypeId)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Writes the assignment for the edited item row against the selected object type. This requires
  ''' SelectedObjectType to be an ObjectTypeNode, and the grid is enabled only in that case.
  ''' </summary>
  Private Sub OnDefinitionItemRowChanged(sender As Object, e As DataRowChangeEventArgs)
    If Not Me.DefinitionTable.Table.ExtendedProperties.ContainsKey("Updating") Then
      If CBool(e.Row.Item("isChecked")) Then
        DBLayerUwm.AddItemToTypeAssign(Me.m_ds, Me.SelectedRegDefinitionCatalog("AutoId"), e.Row.Item("AutoId"), DirectCast(Me.SelectedObjectType, ObjectTypeNode).Type.TypeId)
      Else
        DBLayerUwm.RemoveItemToTypeAssign(Me.m_ds, Me.SelectedRegDefinitionCatalog("AutoId"), e.Row.Item("AutoId"), DirectCast(Me.SelectedObjectType, ObjectTypeNode).Type.TypeId)
      End If
      CommandLiegZuw.RaiseCanExecuteChanged()
    End If
  End Sub

#End Region

#Region "Commands"

  Private m_ChangeSelectionCommand As New DelegateCommand(Of String)(AddressOf OnChangeSelection)

  Public ReadOnly Property ChangeSelectionCommand As DelegateCommand(Of String)
    Get
      Return m_ChangeSelectionCommand
    End Get
  End Property

  ''' <summary>
  ''' No "Updating" marker is set here, so each row change fires RowChanged and one data source
  ''' write. For example, "Invert" on a row whose IsChecked is True sets it to False and removes its
  ''' assignment.
  ''' </summary>
  Private Sub OnChangeSelection(param As String)
    For Each obj In Me.DefinitionTable
      Select Case param
        Case "All"
          obj("IsChecked") = True
        Case "None"
          obj("IsChecked") = False
        Case "Invert"
          obj("IsChecked") = Not obj("IsChecked")
      End Select
    Next
  End Sub

  Private m_CommandLiegZuw As New DelegateCommand(Of DataRowView)(AddressOf OnLiegZuw, AddressOf OnCanLiegZuw)

  Public ReadOnly Property CommandLiegZuw As DelegateCommand(Of DataRowView)
    Get
      Return m_CommandLiegZuw
    End Get
  End Property

  ''' <summary>
  ''' Opens a modal WinForms dialog for the row's autoid and the selected object type, in
  ''' DefinitionByType mode.
  ''' </summary>
  Private Sub OnLiegZuw(param As DataRowView)

    Try
      Dim definfo As New ISH.BLL.Uwm.CatalogItemRightsRef
      definfo.DbId = CInt(param.Item("autoid"))
      Dim frm = New ISH.BLL.FLiegItemZuw(Me.m_ds, definfo, DirectCast(Me.SelectedObjectType, ObjectTypeNode).Type.TypeId, ISH.BLL.FLiegItemZuw.TableModes.DefinitionByType)
      frm.Text = "Zuweisung Liegenschaften"
      frm.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      frm.ShowDialog()
    Catch ex As Exception
      ShowError(GetType(UwmRegItemsSelectorViewModel), "Fehler beim öffnen des Fensters " & ex.Message, ex)
    End Try
  End Sub

  ''' <summary>
  ''' Enabled only when an object-type node is selected, a row is given and that row's IsChecked is
  ''' True.
  ''' </summary>
  Private Function OnCanLiegZuw(param As DataRowView) As Boolean
    If TypeOf Me.SelectedObjectType Is ObjectTypeNode AndAlso Not param Is Nothing AndAlso CBool(param.Item("IsChecked")) Then
      Return True
    Else
      Return False
    End If
  End Function

#End Region

End Class

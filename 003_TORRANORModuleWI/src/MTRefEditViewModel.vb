' View model for a dialog that edits the reference filters of one maintenance assignment, keyed by
' MTAssignId. The constructor resolves a selection tree view model, subscribes to its node check
' changes and loads the lookup views. Setting MTAssignId reloads the stored filters and checks the
' tree nodes of existing HID filters. The add command chooses the filter kind from the Tag of the
' selected tab, writes it to the database and reloads the list. Checking or unchecking a tree node
' inserts or deletes an HID filter at once. Every insert uses MTAssignId, so it has to be set
' before any filter is added.
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI
Imports TORRANOR.Framework
Imports ISH
Imports ISH.Wpf.Controls.VTreeView
Imports TORRANOR.Framework.Core.Interfaces

Public Class MTRefEditViewModel
    Inherits DialogViewModel


#Region "FIELDS"

    'MT Schnittstelle
    Dim m_AssignUid As Guid

    'MT Intervall
    Dim m_SelectedIntervall As Integer

    'MT Intervall Type
    Dim m_SelectedIntervallType As Integer

    'Wartungstyp
    Dim m_SelectedMTType As Integer = -1

    'Elementtyp
    Dim m_SelectedObjectType As Guid = Guid.Empty

    'Wartungsdefinition
    Dim m_SelectedMTDefinition As Guid = Guid.Empty

    'Referenzfilter
    'Intervall
    Public Property IntervallTypes As DataView

    Public Property SelectedIntervallType As Integer
        Get
            Return m_SelectedIntervallType
        End Get
        Set(ByVal value As Integer)
            m_SelectedIntervallType = value
            OnPropertyChanged("SelectedIntervallType")
        End Set
    End Property

    Public Property Intervall As Integer
        Get
            Return m_SelectedIntervall
        End Get
        Set(ByVal value As Integer)
            m_SelectedIntervall = value
            OnPropertyChanged("Intervall")
        End Set
    End Property

    'Wartungstyp
    Public Property MTTypes As DataView

    ''' <summary>
    ''' Holds -1 while no maintenance type is chosen; OnAddFilter treats -1 as "nothing selected"
    ''' and refuses to insert.
    ''' </summary>
    Public Property SelectedMTType As Integer
        Get
            Return m_SelectedMTType
        End Get
        Set(ByVal value As Integer)
            m_SelectedMTType = value
            OnPropertyChanged("SelectedMTType")
        End Set
    End Property

    'Elementtyp
    Public Property ElementTypes As DataView

    ''' <summary>
    ''' Guid.Empty means no element type is chosen, and OnAddFilter blocks the insert in that case.
    ''' </summary>
    Public Property SelectedElementType As Guid
        Get
            Return m_SelectedObjectType
        End Get
        Set(ByVal value As Guid)
            m_SelectedObjectType = value
            OnPropertyChanged("SelectedElementType")
        End Set
    End Property

    'Wartungsdefinition
    Public Property MTDefinitions As DataView
    Public Property SelectedMTDefinition As Guid
        Get
            Return m_SelectedMTDefinition
        End Get
        Set(ByVal value As Guid)
            m_SelectedMTDefinition = value
            OnPropertyChanged("SelectedMTDefinition")
        End Set
    End Property

    'HID
    Public Property HIDFilter As String
    ''' <summary>
    ''' The same scope value goes to manually added HID filters and to filters created by checking a
    ''' tree node.
    ''' </summary>
    Public Property HIDScopeFilter As Integer

    'Filterliste
    Public Property FilterElements As DataView
    ''' <summary>
    ''' Enables the remove command through OnCanRemoveFilter; its "ID" column is converted to
    ''' Integer to delete the row.
    ''' </summary>
    Public Property SelectedFilter As DataRowView

    ''' <summary>
    ''' Only the Tag of this control is read, and OnAddFilter matches it against fixed strings to
    ''' choose the filter kind.
    ''' </summary>
    Public Property SelectedTabItem As System.Windows.Controls.Control

    Public Property ButtonName As String
    ''' <summary>
    ''' Not used for filtering here; it is passed on to the result list dialog.
    ''' </summary>
    Public Property HID As String

#End Region

#Region "PROPERTIES"

    Public Property MTAssignId As Guid
        Get
            Return m_AssignUid
        End Get
        Set(ByVal value As Guid)
            m_AssignUid = value

            ' Passing True also syncs the tree's checked nodes with the stored HID filters, which
            ' only happens when the assignment changes.
            RefreshFilterList(True)
        End Set
    End Property

    Public Property CommandOK As DelegateCommand(Of Object)
    Public Property CommandAbort As DelegateCommand(Of Object)

    Public Property CommandAddFilter As DelegateCommand(Of Object)
    Public Property CommandRemoveFilter As DelegateCommand(Of Object)

    Public Property CommandShowFilterList As DelegateCommand(Of Object)

    Public Property SelectionTreeViewModel As MTRefEditSelectionTreeViewModel


#End Region

#Region "CONSTRUCTOR"

    Public Sub New(ByVal eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator, ByVal appSpace As ApplicationSpace, ByVal container As Unity.IUnityContainer, ByVal ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New(eventaggregator, appSpace, container, ds)

        ' The tree view model comes from the container, and its root is the selected element held
        ' by the base class.
        SelectionTreeViewModel = m_Container.Resolve(Of MTRefEditSelectionTreeViewModel)()
        SelectionTreeViewModel.SetTreeRootElement(m_SelectedElement)

        ' Each later check change in the tree goes straight to the database through
        ' OnHIDFilter_CheckedNodesChanged.
        AddHandler SelectionTreeViewModel.CheckedNodesChanged, AddressOf OnHIDFilter_CheckedNodesChanged

        FillInitData()

        ButtonName = "Hinzufügen"

        CommandOK = New DelegateCommand(Of Object)(AddressOf OnOK)
        CommandAbort = New DelegateCommand(Of Object)(AddressOf OnAbort)

        CommandAddFilter = New DelegateCommand(Of Object)(AddressOf OnAddFilter)
        ' Remove is only executable while a filter row is selected, as reported by
        ' OnCanRemoveFilter.
        CommandRemoveFilter = New DelegateCommand(Of Object)(AddressOf OnRemoveFilter, AddressOf OnCanRemoveFilter)

        CommandShowFilterList = New DelegateCommand(Of Object)(AddressOf OnShowReferenceFilterList)
    End Sub

#End Region

#Region "PRIVATE METHODES"

    Private Sub FillInitData()
        Me.IntervallTypes = DBLayerWI.SelectMTIntervallTypes(m_ds).DefaultView
        Me.MTTypes = DBLayerWI.SelectMaintainTypes(m_ds, m_AppSpace).DefaultView
        Me.ElementTypes = DataTypes.SelectObjectTypes(m_ds, m_AppSpace.Id).DefaultView
        Me.MTDefinitions = DBLayerWI.SelectAllMaintainDefinitions(m_ds, False, False, m_AppSpace.Id).DefaultView
        ' Adds a computed display column. For example, with type "A", no basis name, name "B" and
        ' interval "C", it gives "A -  B (C)": the null basis name becomes an empty string, so two
        ' spaces remain.
        Me.MTDefinitions.Table.Columns.Add("NAME_ALL", GetType(String), "MTTYPE_TYPENAME + ' - ' + IIF(MTGRUNDLAGE_Name IS NULL,'',MTGRUNDLAGE_Name) + ' ' + NAME + ' (' + ITYPE_INTERVALLNAME + ')'")

        ' Defaults are interval 1, interval type 0 and no maintenance definition selected.
        Me.Intervall = 1
        Me.SelectedIntervallType = 0

        Me.SelectedMTDefinition = Guid.Empty
    End Sub

    Private Sub RefreshFilterList(Optional ByVal SetCheckedNodes As Boolean = False)
        ' Each call queries the database again and replaces the view, rather than changing the
        ' current one.
        Me.FilterElements = DBLayerWI.SelectMaintainReferenceFilter(m_ds, Me.MTAssignId).DefaultView

        If SetCheckedNodes Then
            'check HID nodes
            Dim dv As New DataView(Me.FilterElements.Table, "FILTER_TYPE='H'", "", DataViewRowState.CurrentRows)
            SelectionTreeViewModel.SetCheckedNodes(dv)
        End If

        ' FilterElements is an auto-property, so the change is announced here by hand so the bound
        ' list reloads.
        OnPropertyChanged("FilterElements")
    End Sub

#End Region

#Region "EVENTHANDLER"

    Private Sub OnOK(ByVal param As Object)
        ' The close flag is set before the OK event is raised, so the base dialog can close on OK.
        MyBase.m_CloseOnOK = True
        MyBase.RaiseOKEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub OnAbort(ByVal param As Object)

    End Sub

    Private Sub OnAddFilter(ByVal param As Object)
        ' The command parameter, converted to a string, fills the same argument slot where the
        ' tree handler passes "OR". A tag that matches none of the cases inserts nothing.
        Select Case Me.SelectedTabItem.Tag
            Case "INTERVALL"
                ' The interval filter is inserted without any check, using the current interval
                ' and interval type.
                DBLayerWI.InsertMaintainReferenceFilterIntervall(m_ds, Me.MTAssignId, CStr(param), Me.Intervall, Me.SelectedIntervallType)
            Case "MTTYPE"
                If Me.SelectedMTType = -1 Then
                    MsgBox("Bitte wählen Sie zuerst einen Wartungstyp aus.", MsgBoxStyle.Exclamation, "Filter anlegen...")
                Else
                    DBLayerWI.InsertMaintainReferenceFilterMTType(m_ds, Me.MTAssignId, CStr(param), Me.SelectedMTType)
                End If
            Case "ELEMTYP"
                If Me.SelectedElementType = Guid.Empty Then
                    MsgBox("Bitte wählen Sie zuerst einen Elementtyp aus.", MsgBoxStyle.Exclamation, "Filter anlegen...")
                Else
                    DBLayerWI.InsertMaintainReferenceFilterElementType(m_ds, Me.MTAssignId, CStr(param), Me.SelectedElementType)
                End If
            Case "HID"
                ' In VB an unset (Nothing) string compares equal to String.Empty, so a missing key
                ' also shows the message.
                If HIDFilter = String.Empty Then
                    MsgBox("Bitte füllen Sie zuerst den Schlüssel aus.", MsgBoxStyle.Exclamation, "Filter anlegen...")
                Else
                    DBLayerWI.InsertMaintainReferenceFilterHID(m_ds, Me.MTAssignId, CStr(param), Me.HIDFilter, Me.HIDScopeFilter)
                End If
            Case "MTDEF"
                If Me.SelectedMTDefinition = Guid.Empty Then
                    MsgBox("Bitte wählen Sie zuerst eine Wartungsdefinition aus.", MsgBoxStyle.Exclamation, "Filter anlegen...")
                Else
                    DBLayerWI.InsertMaintainReferenceFilterMTDef(m_ds, Me.MTAssignId, CStr(param), Me.SelectedMTDefinition)
                End If
        End Select

        ' The list is reloaded after every case, including ones that only showed a validation
        ' message.
        RefreshFilterList()
    End Sub

    Private Sub OnRemoveFilter(ByVal param As Object)
        Try
            ' Deletes only after the user answers Yes; any failure, such as an ID that can't be
            ' converted, is shown through LogHandler.ShowError.
            If MsgBox("Wollen Sie den Filtereintrag wirklich löschen?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Filter löschen...") = MsgBoxResult.Yes Then
                DBLayerWI.DeleteMaintainReferenceFilter(m_ds, CInt(Me.SelectedFilter.Item("ID")))
                RefreshFilterList()
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(MTRefEditViewModel), "Fehler beim löschen des Filtereintrags.", ex)
        End Try
    End Sub

    Private Function OnCanRemoveFilter(ByVal param As Object) As Boolean
        Return (Me.SelectedFilter IsNot Nothing)
    End Function

    Private Sub OnHIDFilter_CheckedNodesChanged(ByVal sender As Object, ByVal e As IsCheckedChangedEventArgs)
        Try
            ' The tree node is cast to PIDXNode so that the element's HID can serve as the filter
            ' key.
            Dim node As PIDXNode = CType(CObj(e.TreeNode), PIDXNode)
            ' A checked node adds an HID filter with "OR" and the current scope; an unchecked node
            ' deletes the filter with that HID for this assignment.
            If e.TreeNode.IsChecked Then
                DBLayerWI.InsertMaintainReferenceFilterHID(m_ds, Me.MTAssignId, "OR", node.PIDXElement.HID.ToString(), Me.HIDScopeFilter)
            Else
                DBLayerWI.DeleteMaintainReferenceFilterHID(m_ds, Me.MTAssignId, node.PIDXElement.HID.ToString())
            End If
            RefreshFilterList()

        Catch ex As Exception
            ' Errors here are only logged, not shown to the user.
            LogHandler.LogError(GetType(MTRefEditViewModel), "OnTreeNodeIsChekcedChanged", ex)
        End Try
    End Sub

    Private Sub OnShowReferenceFilterList(ByVal param As Object)
        Try
            ' The result dialog gets the assignment and the HID before it is shown; each of these
            ' setters makes its list query again.
            Dim dialog As FDialog = FDialog.CreateDialog(Of MTRefFilterResultList, MTRefFilterResultListViewModel)("Liste der Elemente und Wartungen...", m_Container, True)
            DirectCast(DirectCast(dialog.UIPart, IUIPart).ViewModel, MTRefFilterResultListViewModel).AssignId = Me.MTAssignId
            DirectCast(DirectCast(dialog.UIPart, IUIPart).ViewModel, MTRefFilterResultListViewModel).HID = HID
            dialog.ShowDialog()

        Catch ex As Exception
            LogHandler.ShowError(GetType(MTEditViewModel), "Fehler beim anzeigen der Filterliste.", ex)
        End Try
    End Sub

#End Region

End Class

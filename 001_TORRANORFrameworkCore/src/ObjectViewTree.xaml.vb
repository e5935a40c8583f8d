' Hosts an object tree that shows the elements of one named projection and can filter them by the
' current user's project and function permissions. ObjectViewTree is the WPF control: on Loaded it
' resolves an ObjectViewTreeViewModel from the region manager's Unity container, copies its own
' ViewName and UseFMSRights into it, and hands it to the inner myObjectTree.
' ObjectViewTreeViewModel then builds the root nodes in LoadTreeData. It remaps selections and
' deletions between projection entries and their original HIDs, runs searches and limits drops.
' SelectedNodeChangedEventArgs carries the entries that are announced when the selection is
' restored or a search hit is selected.
Imports TORRANOR.Framework.Core.UI
Imports ISH.Wpf.Controls.VTreeView
Imports ISH.XMLStructure
Imports System.Windows
Imports Microsoft.Practices.Unity

''' <summary>
''' Interaktionslogik für ObjectViewTree.xaml
''' </summary>
Partial Public Class ObjectViewTree
    Inherits System.Windows.Controls.UserControl

#Region "Definitions"
    ''' <summary>
    ''' DependencyProperty for the ViewModel
    ''' </summary>
    Public Shared ViewModelProperty As DependencyProperty = DependencyProperty.Register("ViewModel", GetType(Object), GetType(ObjectViewTree), New PropertyMetadata(AddressOf OnPropertViewModelChanged))

#End Region 'Definitions

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="ObjectViewTree"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Markup at the place where the control is used sets its attributes after the constructor
        ' runs, so this only supplies the default for when UseFMSRights is not set there.
        UseFMSRights = False

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

#End Region 'Constructor

#Region "Properties"

    ''' <summary>
    ''' Only read in ObjectViewTree_Loaded, where it is copied into a newly resolved view model;
    ''' later changes do not reach that view model.
    ''' </summary>
    Public Property ViewName As String
        Get
            Return _ViewName
        End Get
        Set(value As String)
            _ViewName = value
        End Set
    End Property
    Private _ViewName As String

    ''' <summary>
    ''' Same as ViewName: copied once at Loaded, and only if the inner tree had no view model yet.
    ''' </summary>
    Public Property UseFMSRights As Boolean
        Get
            Return _UseFMSRights
        End Get
        Set(value As Boolean)
            _UseFMSRights = value
        End Set
    End Property
    Private _UseFMSRights As Boolean

    Public Property ViewModel() As Object
        Get
            Return GetValue(ViewModelProperty)
        End Get
        Set(value As Object)
            SetValue(ViewModelProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Exposes the VTreeView inside myObjectTree, so callers can reach the tree control directly.
    ''' </summary>
    Public ReadOnly Property TreeView() As VTreeView
        Get
            Return myObjectTree.TreeView
        End Get
    End Property

#End Region 'Properties

#Region "Private Methods"
    Private Sub ObjectViewTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A view model that was set earlier through ViewModel or SetViewModel takes priority, so
        ' one is only created when none exists. If no region manager is found above this control,
        ' the tree stays without a view model.
        If myObjectTree.ViewModel Is Nothing Then
            Dim m_RegionManager As TORRANORRegionManager = DirectCast(TORRANORRegionManager.FindRegionManager(Me), TORRANORRegionManager)
            If m_RegionManager IsNot Nothing Then
                Dim treeViewModel As ObjectViewTreeViewModel = m_RegionManager.AppSpace.UnityContainer.Resolve(Of ObjectViewTreeViewModel)()
                treeViewModel.ViewName = ViewName
                treeViewModel.UseFMSRights = UseFMSRights
                myObjectTree.ViewModel = treeViewModel
            End If
        End If
    End Sub


    Private Shared Sub OnPropertViewModelChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim sender As ObjectViewTree = DirectCast(d, ObjectViewTree)
        ' Nothing passes through the DirectCast unchanged. Any value that is not an
        ' ObjectTreeViewModel throws InvalidCastException here.
        sender.SetViewModel(e.NewValue)
    End Sub

#End Region 'Private Methods

#Region "Public Methods"

    Public Sub SetViewModel(ByVal model As Object)
        myObjectTree.ViewModel = DirectCast(model, ObjectTreeViewModel)
    End Sub

#End Region 'Public Methods

End Class

''' <summary>
''' View model for a projection tree: the root rows come from the view named by ViewName, and nodes
''' hold PIDXViewEntry objects that carry the HID of the original element.
''' </summary>
Public Class ObjectViewTreeViewModel
    Inherits ObjectTreeViewModel

    ''' <summary>
    ''' Name der Projektion, die im Objektbaum verwendet werden soll...
    ''' </summary>
    Public Property ViewName As String
        Get
            Return m_ViewName
        End Get
        Set(value As String)
            m_ViewName = value
            OnPropertyChanged("ViewName")
        End Set
    End Property
    ''' <summary>
    ''' The empty default makes LoadTreeData do nothing until a view name is assigned.
    ''' </summary>
    Private m_ViewName As String = String.Empty

    ''' <summary>
    ''' Child counts per key for the view, refreshed on each load and shared with TreeData so nodes
    ''' can report children before they are expanded.
    ''' </summary>
    Private m_ChildCountDict As Dictionary(Of String, Integer)

    Public Property UseFMSRights As Boolean
        Get
            Return m_UseFMSRights
        End Get
        Set(value As Boolean)
            m_UseFMSRights = value
            OnPropertyChanged("UseFMSRights")
        End Set
    End Property
    Private m_UseFMSRights As Boolean = False

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace, treeData As TreeData, ev As Microsoft.Practices.Prism.Events.EventAggregator, container As Unity.UnityContainer)
        MyBase.New(ds, appSpace, treeData, ev, container)
    End Sub

    ''' <summary>
    ''' Read tree data from RDBKVIEW
    ''' </summary>
    Public Overrides Sub LoadTreeData()
        ' The selected entry is saved before ClearAll, because clearing discards the node that
        ' SelectedNode points to.
        If TreeData IsNot Nothing AndAlso ViewName <> String.Empty Then
            Dim m_SaveSelectedNode As PIDXEntry = Nothing
            If SelectedNode IsNot Nothing Then
                m_SaveSelectedNode = SelectedNode.PIDXElement
            End If
            TreeData.ClearAll()

            Dim m_RootDt As DataTable = DataElements.SelectRootElementFromView(m_ds, m_ViewName)

            ''Kindknoten-Dictionary ermitteln
            m_ChildCountDict = DataElements.SelectObjectViewChildCounts(m_ds, m_ViewName)
            TreeData.ChildCountDictionary = m_ChildCountDict


            If UseFMSRights Then
                'Status-Rechte filtern
                ' Berechtigung für Projekt ermitteln
                Dim projectTable As DataTable = ISH.BLL.FMCommon.GetProjectsByUserID(m_ds, ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                'Selektierte Projekte in eine HashTable hinzufügen
                Dim projHashset As New HashSet(Of String)
                ' Projects are matched by their RKV_KEY text, and function definitions by their
                ' integer ID from the team table.
                If projectTable.Rows.Count > 0 Then
                    For Each prj As DataRow In projectTable.Rows
                        projHashset.Add(prj("RKV_KEY").ToString)
                    Next
                End If

                ' Berechtigung für FunktionDefinitionen ermitteln
                Dim teamTable As DataTable = ISH.BLL.FMCommon.GetOTYPByPNR(m_ds, ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.PNR)
                Dim FktHashset As New HashSet(Of Integer)
                If teamTable.Rows.Count > 0 Then
                    For Each prj As DataRow In teamTable.Rows
                        FktHashset.Add(CInt(prj("ID")))
                    Next
                End If

                'Rechte-Check
                For Each cur As DataRow In m_RootDt.Rows
                    '-> Funktions-Definitionen filtern
                    If cur("HID_TYPEID") = 30 AndAlso FktHashset.Contains(CInt(cur("HID"))) Then
                        Continue For
                    End If

                    '-> Projekte  filtern
                    If cur("HID_TYPEID") = 2 AndAlso projHashset.Contains(If(cur("RKV_ID").ToString.Length > 14, Left(cur("RKV_ID").ToString, 14), cur("RKV_ID").ToString)) Then
                        Continue For
                    End If

                    ' Alle Prozesse, Funktions-Definitionen, Migrationen, usw
                    ' die nicht zu den selektierten Projekten gehören/nicht berechtigt sind  die Datensätze werden rausgefiltert
                    If cur("HID_TYPEID") = 30 OrElse cur("HID_TYPEID") = 2 Then
                        cur.Delete()
                    End If
                Next

                ' Removes the rows marked deleted from the table, so the loop that builds nodes
                ' below sees only the rows that were kept.
                m_RootDt.AcceptChanges()
            End If

            ' Rootknoten als PIDXNode hinzufügen
            Dim treeList As New List(Of PIDXEntry)
            For Each row As DataRow In m_RootDt.Rows
                Dim pidxElement As PIDXViewEntry = PIDXViewEntry.FromRow(row, Nothing)

                pidxElement.View_Name = m_ViewName
                pidxElement.UseFMSRights = UseFMSRights

                ' Entries without an original HID are always shown. Projection entries are shown
                ' only if the security provider reports their original HID as assigned.
                If pidxElement.OriginalHID = String.Empty OrElse m_AppSpace.SecurityProvider.IsHidAssigned(pidxElement.OriginalHID) Then
                    treeList.Add(pidxElement)
                End If
            Next

            treeList = SortElements(treeList)

            For Each pidxElement As PIDXEntry In treeList
                Dim newItem As New PIDXNode(pidxElement, Nothing, m_ds, m_AppSpace, False)
                newItem.TreeData = TreeData
                TreeData.AddRootItem(newItem)
            Next pidxElement

            ' A saved selection is restored by announcing its PIDXEntry, because the old node
            ' object is gone. Without a saved selection, the first root node is selected, if there
            ' is one.
            If m_SaveSelectedNode IsNot Nothing Then
                RaiseSelectedNodeChanged(Me, New SelectedNodeChangedEventArgs(m_SaveSelectedNode))
            Else
                If TreeData.Items.Count > 0 Then
                    SelectedNode = TreeData.Items(0)
                End If
            End If
        End If
    End Sub


    Public Overrides Property SelectedNode As PIDXNode
        Get
            Return MyBase.SelectedNode
        End Get
        Set(value As PIDXNode)
            MyBase.SelectedNode = value

            If value IsNot Nothing Then
                Dim OrgHID As String

                ' Projection entries are identified by their original HID, and any other entry by
                ' its own HID.
                If TypeOf value.PIDXElement Is PIDXViewEntry Then
                    OrgHID = DirectCast(value.PIDXElement, PIDXViewEntry).OriginalHID
                Else
                    OrgHID = value.PIDXElement.HID.ToString()
                End If

                If OrgHID <> String.Empty Then
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds one delete parameter per selected node and returns an empty list when nothing is
    ''' selected. For projection entries the original HID is passed, so the delete is aimed at the
    ''' source element rather than at the projection row.
    ''' </summary>
    Public Overrides ReadOnly Property DeleteElementCommandParameter As List(Of SingleEntryCommandParameter)
        Get
            Dim m_CommandParameter As New List(Of SingleEntryCommandParameter)
            If SelectedNodes IsNot Nothing AndAlso SelectedNodes.Count > 0 Then
                For Each curSelNode As PIDXNode In SelectedNodes
                    'Wenn View-Knoten erzeugen Original-HID des Produkts verwenden!!
                    If TypeOf curSelNode.PIDXElement Is PIDXViewEntry AndAlso DirectCast(curSelNode.PIDXElement, PIDXViewEntry).OriginalHID <> String.Empty Then
                        m_CommandParameter.Add(New SingleEntryCommandParameter(DirectCast(curSelNode.PIDXElement, PIDXViewEntry).OriginalHID, curSelNode.PIDXElement.GUID, curSelNode.PIDXElement))
                    Else
                        m_CommandParameter.Add(New SingleEntryCommandParameter(curSelNode.PIDXElement.HID.ToString(), curSelNode.PIDXElement.GUID, curSelNode.PIDXElement))
                    End If
                Next
            End If
            Return m_CommandParameter
        End Get
    End Property

    ''' <summary>
    ''' Select a tree element 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Protected Overrides Sub OnSelect(param As Object)
        Try
            If TypeOf param Is SingleEntryCommandParameter Then

                Dim para As SingleEntryCommandParameter = DirectCast(param, SingleEntryCommandParameter)
                Dim pidxElement As PIDXEntry = para.PIDXEntry

                'Wenn Element-Projektion im Original-Baum gezeigt wird,
                'das Element selber suchen, ... 
                'Die Projektions-Daten nicht mit den Original-Daten überschreiben...
                If Not TypeOf para.PIDXEntry Is PIDXViewEntry Then
                    Dim foundElement As PIDXViewEntry = DataElements.SelectElementByOriginalHID(m_ds, pidxElement.HID, ViewName)
                    If foundElement IsNot Nothing Then
                        pidxElement = foundElement
                    End If
                End If

                RaiseSelectedNodeChanged(Me, New SelectedNodeChangedEventArgs(pidxElement))

            ElseIf TypeOf param Is MultiEntryCommandParameter Then
                Dim para As MultiEntryCommandParameter = DirectCast(param, MultiEntryCommandParameter)

                ' Unlike the single case, every entry is looked up whatever its type. Matches
                ' replace the items in the caller's PIDXEntries array itself, and that same array
                ' is then announced.
                For n As Integer = 0 To para.PIDXEntries.Length - 1
                    Dim pidxElement As PIDXEntry = para.PIDXEntries(n)

                    'Wenn Element-Projektion im Original-Baum gezeigt wird,
                    'das Element selber suchen, ... 
                    'Die Projektions-Daten nicht mit den Original-Daten überschreiben...
                    Dim foundElement As PIDXViewEntry = DataElements.SelectElementByOriginalHID(m_ds, pidxElement.HID, ViewName)
                    If foundElement IsNot Nothing Then
                        para.PIDXEntries(n) = foundElement
                    End If
                Next

                RaiseSelectedNodeChanged(Me, New SelectedNodeChangedEventArgs(para.PIDXEntries))
            End If

        Catch ex As Exception
            ' Any failure during the lookup is reported in a message box instead of being passed
            ' on.
            MsgBox("Fehler beim Suchen im Objektbaum." & vbNewLine & ex.Message, vbCritical, "Fehler...")
        End Try
    End Sub

    Public Overrides Sub PerformSearch()
        Try
            ' The result list is reset to the single Search placeholder entry. The window messages
            ' are then processed twice around a 100 ms pause, so the UI can show the cleared state
            ' before the query blocks.
            m_SearchResult.Clear()
            FoundElementCount = 0
            OnPropertyChanged("FoundElementCount")
            SearchInfo = ""
            m_SearchResult.Add(DataElements.FoundElement.Search)

            Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
            Forms.Application.DoEvents()

            If Trim(SearchText) <> String.Empty Then
                Dim objectType As New ObjectType(m_ds, m_AppSpace.InfrastructureContainer, Guid.Empty, "", "", "", "", "", CStr(0), Guid.Empty, True, True, Guid.Empty, Guid.Empty)
                Dim field As ObjectTypeFieldDefinition = Nothing
                objectType.Fields.Add(-1000, New ObjectTypeFieldDefinition(-1000, Guid.Empty, "ALLE", GetType(String).Name, 500, False, String.Empty, "Standardeigenschaften", "Alle Felder...", Nothing, Nothing, False, True, False, 100, False, False, Nothing))
                ' Keys of zero or below are looked up in the temporary object type, which holds
                ' only the "ALLE" field under key -1000. Positive keys use the field of the
                ' selected object type in the application space.
                If m_SelectObjectTypeField.Key <= 0 Then
                    field = objectType.Fields(m_SelectObjectTypeField.Key)
                Else
                    field = m_AppSpace.ObjectTypes(m_SelectObjectType.Key).Fields(m_SelectObjectTypeField.Key)
                End If

                Dim rootNodeIds As New List(Of String)
                ' Only nodes without a parent count as roots. Their HIDs are used below to limit
                ' results in template regions.
                For Each rootNode As PIDXNode In TreeData.Items
                    If rootNode.Parent Is Nothing Then
                        rootNodeIds.Add(rootNode.PIDXElement.HID.ToString)
                    End If
                Next

                Dim rootHIDs As String = Join(rootNodeIds.ToArray, vbCr)
                Dim searchResult = DataElements.SelectElementsByFilter(m_ds, m_AppSpace, m_SelectObjectType.Key, field, SearchText, False, "PIDX", "", ShowDeletedElements)

                'nur filtern, wenn IsTemplateRegion = True ist. damit wird berueksichtigt, dass haeufig HID als parent vorkommen
                If IsTemplateRegion Then
                    For Each rootNode As PIDXNode In TreeData.Items
                        If rootNode.Parent Is Nothing Then
                            rootNodeIds.Add(rootNode.PIDXElement.HID.ToString)
                        End If
                    Next
                End If

                ' When FilterTree is set, the placeholder list is left as it is and
                ' FilterSearchResult does the work. Otherwise the placeholder is replaced by the
                ' actual hits.
                If Not FilterTree Then
                    m_SearchResult.Clear()

                    If searchResult IsNot Nothing AndAlso searchResult.Count > 0 Then
                        ' A count of 1000 or more is reported as a limited search through
                        ' SearchInfo.
                        If searchResult.Count >= 1000 Then
                            SearchInfo = "(Suche wurde eingeschränkt!)"
                        End If

                        For Each foundItem As DataElements.FoundElement In searchResult
                            If IsTemplateRegion Then
                                ' In a template region a hit is kept only if its HID starts with
                                ' "@" and also starts with one of the root HIDs. Exit For stops at
                                ' the first match, so a hit is added once even if several roots
                                ' match.
                                If foundItem.HID.StartsWith("@") Then
                                    For Each rootHID As String In rootNodeIds
                                        If foundItem.HID.StartsWith(rootHID) Then
                                            m_SearchResult.Add(foundItem)
                                            Exit For
                                        End If
                                    Next
                                End If
                            Else
                                m_SearchResult.Add(foundItem)

                            End If
                        Next
                    End If
                End If
            End If


            ' Runs whether the search text was empty or not and whether FilterTree was set, and
            ' passes the view name on.
            FilterSearchResult(True, ViewName)

        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(Object), "Fehler beim Suchen.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Aktion, die beim Drop ausgeführt wird... 
    ''' </summary>
    ''' <param name="node">Knoten, auf den das Element gezogen wird</param>
    ''' <remarks>
    ''' Beim Drop in den Objektbaum werden alle Elemente konvertiert!
    ''' </remarks>
    Public Overrides Sub OnDrop(node As Object, parentNode As PIDXNode)
        ' Drops on nodes of type 1 always go to the base handler. Drops on type 2 or higher go
        ' there only for projection entries with a non-empty CreateParent_HID. Every other drop is
        ' ignored.
        If parentNode.PIDXElement.HIDTypeId = 1 Then
            MyBase.OnDrop(node, parentNode)
        ElseIf parentNode.PIDXElement.HIDTypeId >= 2 AndAlso TypeOf parentNode.PIDXElement Is PIDXViewEntry AndAlso DirectCast(parentNode.PIDXElement, PIDXViewEntry).CreateParent_HID <> String.Empty Then
            MyBase.OnDrop(node, parentNode)
        End If
    End Sub

End Class

''' <summary>
''' Event data for a selection change. It can hold one or several entries, depending on how many
''' OnSelect or LoadTreeData passes in.
''' </summary>
Public Class SelectedNodeChangedEventArgs
    Inherits EventArgs

    Public Property Entry As PIDXEntry()


    ''' <summary>
    ''' ParamArray lets callers pass either a single PIDXEntry or a whole array; both end up as an
    ''' array in Entry.
    ''' </summary>
    Public Sub New(ParamArray entry As PIDXEntry())
        Me.Entry = entry
    End Sub

End Class

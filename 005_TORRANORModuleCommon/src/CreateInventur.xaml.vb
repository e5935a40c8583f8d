' Dialog content for building an inventory: items dragged onto lstSourceItems are unwrapped into
' PIDXEntry objects and appended to the view model's SourceItems. The abort and save buttons set
' the dialog outcome and raise the close event. The constructor registers the list with
' DragDropHandler for the payload types the Drop handler understands. During a drop, the
' IsDropping flag holds back the SourceItemsView refresh until every entry is added, and then one
' OnSourceElementsChanged call publishes them all.
Imports Microsoft.Practices.Prism.Events
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.DataElements
Imports ISH.Wpf.Common
Imports ISH.Wpf.Controls
Imports ISH.PlugInLib
Imports System.Windows.Media.Animation
Imports ISH.XMLStructure
Imports System.Windows
Imports System.Windows.Controls


Public Class CreateInventur
    Inherits TORRANOR.Framework.Core.DialogUIPart
    Implements IUIPart(Of CreateInventurViewModel)

    ''' <summary>
    ''' Set once from the first non-null DataContext and used only to hook PropertyChanged.
    ''' </summary>
    Dim m_ViewModel As CreateInventurViewModel
    Dim m_ds As ISHDataSource
    ''' <summary>
    ''' Mirrors DialogResult so a caller can read the outcome after the close event: True only after
    ''' Save, False by default and after Abort.
    ''' </summary>
    Public Property Result As Boolean = False

    Public Sub New(Container As IUnityContainer, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInManager)
        ' This call is required by the designer.
        InitializeComponent()
        Me.m_ds = ds
        ' Each type listed here has a branch in spanSourceItems_Drop, with PIDXNode and PIDXEntry
        ' sharing one branch.
        Dim avSupportedDataType() As Type = {GetType(TORRANOR.Framework.Core.PIDXEntry), GetType(TORRANOR.Framework.Core.PIDXNode), GetType(ISH.Wpf.Controls.VTreeView.TreeNode()), GetType(IEnumerable), GetType(FoundElement), GetType(FoundElement())}
        DragDropHandler.Register(lstSourceItems, ListView.SelectedItemProperty, True, DragDropEffects.Move Or DragDropEffects.Copy, avSupportedDataType)
    End Sub

    Private Sub OnViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    ''' <summary>The view model, typed as the inventory list that opens this dialog reads it.</summary>
    Private Property TypedViewModel As CreateInventurViewModel Implements IUIPart(Of CreateInventurViewModel).ViewModel
        Get
            Return DataContext
        End Get
        Set(value As CreateInventurViewModel)
            DataContext = value
        End Set
    End Property

    Private Sub GeraeteList_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Only the first non-null DataContext is hooked; a later replacement keeps the old
        ' m_ViewModel and its handler.
        If Not IsNothing(DataContext) AndAlso IsNothing(m_ViewModel) Then
            m_ViewModel = DataContext
            AddHandler m_ViewModel.PropertyChanged, AddressOf Me.OnViewModelPropertyChanged
        End If

    End Sub


    ''' <summary>
    ''' Eventhandler für Drop Ereignis Verknüpfungen und Geräte
    ''' </summary>
    Private Sub spanSourceItems_Drop(sender As Object, e As System.Windows.DragEventArgs) Handles lstSourceItems.Drop
        ' A drag started from this same list is ignored, so moving items within it never
        ' duplicates them.
        If Not IsNothing(DragDropHandler.InDragDropHandler) Then
            ' Beim Move nicht in die gleiche Liste kopieren
            If sender.Equals(DragDropHandler.InDragDropHandler.DragSource) Then
                Exit Sub
            End If
        End If
        ' Suppresses SourceItemsView notifications while entries are appended one by one.
        ViewModel.IsDropping = True
        Try
        Dim vm As CreateInventurViewModel = Nothing
        ' If DataContext is not a CreateInventurViewModel, nothing is added, and Finally still
        ' clears the flag.
        If Not IsNothing(Me.DataContext) AndAlso TypeOf (Me.DataContext) Is CreateInventurViewModel Then
            vm = DataContext
            Dim pobj As PIDXEntry = Nothing
            ' Branches are tried in order and only the first matching format is used. In a
            ' sequence, PIDXNode items give their PIDXElement, FoundElement items give their
            ' Entry, and anything else is skipped, so two nodes and one string add two entries.
            If e.Data.GetDataPresent(GetType(IEnumerable)) Then
                Dim ec As IEnumerable = e.Data.GetData(GetType(IEnumerable))
                For Each item In ec
                    If TypeOf (item) Is PIDXNode Then
                        vm.SourceItems.Add(CType(item, PIDXNode).PIDXElement)
                    ElseIf TypeOf (item) Is FoundElement Then
                        vm.SourceItems.Add(CType(item, FoundElement).Entry)
                    End If
                Next
            ElseIf e.Data.GetDataPresent(GetType(PIDXNode)) OrElse _
                e.Data.GetDataPresent(GetType(PIDXEntry)) Then
                ' A PIDXNode payload wins; the PIDXEntry format is read only when no node is
                ' present, and a Nothing result adds nothing.
                Dim element As PIDXNode = e.Data.GetData(GetType(PIDXNode))
                If Not IsNothing(element) Then
                    pobj = element.PIDXElement
                Else
                    pobj = e.Data.GetData(GetType(PIDXEntry))
                End If
                If Not IsNothing(pobj) Then vm.SourceItems.Add(pobj)
            ElseIf e.Data.GetData(GetType(VTreeView.TreeNode())) IsNot Nothing Then
                ' Drop der Daten aus dem VTreeView
                Dim oDragTreeNodeItems() As VTreeView.TreeNode = CType(e.Data.GetData(GetType(VTreeView.TreeNode())), VTreeView.TreeNode())
                Debug.Assert(Not IsNothing(oDragTreeNodeItems))
                ' Each tree node is cast to PIDXNode to reach its PIDXElement.
                For Each dr As PIDXNode In oDragTreeNodeItems
                    vm.SourceItems.Add(dr.PIDXElement)
                Next
            ElseIf e.Data.GetDataPresent(GetType(FoundElement)) Then
                Dim elemente As FoundElement = e.Data.GetData(GetType(FoundElement))
                ' The shared FoundElement.Empty instance is compared by reference and never added.
                If Not IsNothing(elemente) AndAlso Not elemente Is FoundElement.Empty Then
                    vm.SourceItems.Add(elemente.Entry)
                End If
            ElseIf e.Data.GetDataPresent(GetType(FoundElement())) Then
                Dim elemente() As FoundElement = e.Data.GetData(GetType(FoundElement()))
                For Each elem As FoundElement In elemente
                    If Not IsNothing(elem) AndAlso Not elem Is FoundElement.Empty Then
                        vm.SourceItems.Add(elem.Entry)
                    End If
                Next
            End If
            ' The flag is cleared before the notification because OnSourceElementsChanged skips
            ' its work while IsDropping is True.
            ViewModel.IsDropping = False
            ViewModel.OnSourceElementsChanged()
        End If
        Finally
            ' Clears the flag even when a cast or an add throws, so later drops and clears still
            ' refresh the view.
            ViewModel.IsDropping = False
        End Try
    End Sub


    Private Sub bAbort_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' DialogResult and Result are set before the close event so that handlers of that event
        ' see the outcome.
        MyBase.DialogResult = False
        Result = False
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub bSave_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        MyBase.DialogResult = True
        Result = True
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub
End Class

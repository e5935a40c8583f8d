' Shows a list of drawing references bound to a view model from the Unity container, and forwards
' the list's selection and open actions to that view model. Clicking a column header sorts the
' list's default collection view by that column's binding path. The fields m_LastHeaderClicked and
' m_LastDirection carry the sort state from one header click to the next. ResetSort clears that
' state only.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Microsoft.Practices.Unity

Partial Public Class DrawingRef
    Inherits UserControl

#Region "private members"

    ''' <summary>
    ''' The view model for this view.
    ''' </summary>
    Private m_ViewModel As DrawingRefViewModel

    ''' <summary>
    ''' Sort properties
    ''' </summary>
    ''' <remarks></remarks>
    Private m_LastHeaderClicked As GridViewColumnHeader = Nothing
    ''' <summary>
    ''' Together with m_LastHeaderClicked, this decides whether the next click on the same header
    ''' flips the direction.
    ''' </summary>
    Private m_LastDirection As ListSortDirection = ListSortDirection.Ascending

#End Region

#Region "Constructors"

    ''' <summary>
    ''' We use the Unity containter to resolve our UI view.
    ''' </summary>
    Public Sub New(Container As Unity.IUnityContainer, eventaggregator As Microsoft.Practices.Prism.Events.IEventAggregator,
                   ds As ISH.XMLStructure.ISHDataSource, pm As ISH.PlugInLib.PlugInManager)
        MyBase.New()

        Me.InitializeComponent()
        ' The view model comes from the container, so its own dependencies are resolved there. It
        ' becomes the DataContext, which the XAML bindings and the handlers below use.
        m_ViewModel = Container.Resolve(Of DrawingRefViewModel)()
        Me.DataContext = m_ViewModel

    End Sub
#End Region

#Region "Events..."

    ''' <summary>
    ''' Selektion Aktualisieren
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lstRefs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstRefs.SelectionChanged
        ' SelectedItems is the list's live collection, not a copy. With nothing selected the view
        ' model gets Nothing, not an empty list.
        If lstRefs.SelectedItems.Count > 0 Then
            m_ViewModel.SelectedDrawingRefs = lstRefs.SelectedItems
        Else
            m_ViewModel.SelectedDrawingRefs = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Referenz öffnen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lstRefs_MouseDoubleClick_1(sender As Object, e As MouseButtonEventArgs)
        ' Passing Nothing leaves the command to work on the current selection.
        If m_ViewModel IsNot Nothing Then m_ViewModel.OpenDrawingRefCommand.Execute(Nothing)
    End Sub

    Private Sub cmdQuickOpen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The clicked button's DataContext is the row item, so a quick open targets that row
        ' whatever is selected. It is wrapped in a one-element array.
        If m_ViewModel IsNot Nothing Then m_ViewModel.OpenDrawingRefCommand.Execute(New Object() {sender.DataContext})
    End Sub

    Private Sub cmdQuickOpenColor_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Same as the quick open, but the array has "COLOR" as its second element.
        If m_ViewModel IsNot Nothing Then m_ViewModel.OpenDrawingRefCommand.Execute(New Object() {sender.DataContext, "COLOR"})
    End Sub
#End Region

#Region "Sort"

    ''' <summary>
    ''' Sortierung zurücksetzen
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetSort()
        ' Only the stored state is reset. The view keeps its current SortDescriptions until the
        ' next header click.
        m_LastDirection = ListSortDirection.Ascending
        m_LastHeaderClicked = Nothing
    End Sub

    ''' <summary>
    ''' Sortieren
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lstRefsColumnHeaderClicked(sender As Object, e As RoutedEventArgs)
        Try
            'header object
            Dim oHeader As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
            ' Padding headers fill the space to the right of the last column and have no column to
            ' sort by.
            If (oHeader IsNot Nothing) AndAlso (oHeader.Role <> GridViewColumnHeaderRole.Padding) Then
                Dim direction As ListSortDirection
                ' A new header always starts ascending. On the same header, ascending becomes
                ' descending and descending becomes ascending again. For example, three clicks on
                ' one header give Asc, Desc, Asc, and then a click on another header gives Asc.
                If (Not (oHeader Is m_LastHeaderClicked)) OrElse (m_LastDirection = ListSortDirection.Descending) Then
                    direction = ListSortDirection.Ascending
                Else
                    direction = ListSortDirection.Descending
                End If
                ' Only columns with a DisplayMemberBinding give a path. Template columns give
                ' Nothing through the null-conditionals and are not sorted. A binding of another
                ' type makes the cast throw, which the Catch handles.
                Dim sortBy As String = (CType(oHeader.Column.DisplayMemberBinding, System.Windows.Data.Binding)?.Path?.Path)
                If Not String.IsNullOrEmpty(sortBy) Then
                    Me.Sort(sortBy, direction)
                    ' The state is stored only after a successful sort, so a failed or skipped
                    ' click does not change the toggle.
                    m_LastHeaderClicked = oHeader
                    m_LastDirection = direction
                End If
            End If
        Catch ex As Exception
            ' After a failure all sorting is removed, so the list falls back to source order and
            ' does not stay in a half-applied state.
            Dim failedView As ICollectionView = CollectionViewSource.GetDefaultView(lstRefs.ItemsSource)
            If failedView IsNot Nothing Then failedView.SortDescriptions.Clear()
            ISH.LogHandler.ShowError(GetType(DrawingRef), "Fehler beim Sortieren der Planverweise.", ex)
        End Try
        ' Marked handled in every case, so the header click does not route further up the tree.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Sortieren
    ''' </summary>
    ''' <param name="sortBy"></param>
    ''' <param name="direction"></param>
    ''' <remarks></remarks>
    Private Sub Sort(sortBy As String, direction As ListSortDirection)
        Dim view As ICollectionView = CollectionViewSource.GetDefaultView(lstRefs.ItemsSource)
        ' Clearing first keeps exactly one sort key, so sorting is by the last clicked column
        ' only.
        view.SortDescriptions.Clear()
        Dim sD As New SortDescription(sortBy, direction)
        view.SortDescriptions.Add(sD)
        ' Refresh re-sorts the view at once.
        view.Refresh()
    End Sub
#End Region

End Class

' Code-behind for a person grid whose DataContext is a BestMainViewModel resolved from the Unity
' container. On first load it builds one checkable menu item per bound column that has both a
' header and a binding path. Checking or unchecking an item adds or removes that path in the view
' model's FilterColumns. Header clicks on lstPerson edit the view model's SortedColumns and then
' call Sort. Expanded rows get a freshly resolved Zuweisungen, and the Filtering event is answered
' with this view's Dispatcher.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Regions
Imports ISH.XMLStructure

''' <summary>
''' Interaktionslogik für BestMain.xaml
''' </summary>
Public Class BestMain
    ''' <summary>
    ''' WithEvents is needed so the Filtering handler below can be attached through Handles.
    ''' </summary>
    Private WithEvents m_ViewModel As BestMainViewModel
    Public ReadOnly Property ViewModel As BestMainViewModel
        Get
            Return m_ViewModel
        End Get
    End Property

    Private m_Container As IUnityContainer
    ''' <summary>
    ''' Filled once in Loaded and reused by the select-all, select-none and invert buttons.
    ''' </summary>
    Private m_FilterColItems As New List(Of MenuItem)

    Public Sub New(ByVal container As IUnityContainer)

        Me.InitializeComponent()
        m_Container = container
        ' The same instance becomes the DataContext, so Checked_Changed's DirectCast of
        ' DataContext reaches this object.
        m_ViewModel = container.Resolve(Of BestMainViewModel)
        Me.DataContext = m_ViewModel

    End Sub

    Private Sub ContextMenu_Opened(sender As Object, e As RoutedEventArgs)

        ' Each command must really be a DelegateCommand(Of Object), or the cast throws. Raising
        ' CanExecuteChanged on open makes the menu re-evaluate whether each assign entry is
        ' enabled.
        DirectCast(cmdAssignKunde.Command, Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)).RaiseCanExecuteChanged()
        DirectCast(cmdAssignInteressent.Command, Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)).RaiseCanExecuteChanged()
        DirectCast(cmdAssignBestatteter.Command, Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)).RaiseCanExecuteChanged()

    End Sub

    Private Sub cmdDetails_Click(sender As Object, e As RoutedEventArgs)

        ' If the button is not inside a row, the lookup yields Nothing and the click does nothing.
        ' An undetermined IsChecked counts as False and collapses the details.
        Dim row As DataGridRow = DataGridRow.GetRowContainingElement(sender)
        Dim btn As System.Windows.Controls.Primitives.ToggleButton = sender

        If row IsNot Nothing Then
            If btn.IsChecked Then
                row.DetailsVisibility = Visibility.Visible
            Else
                row.DetailsVisibility = Visibility.Collapsed
            End If
        End If

    End Sub

    Private Sub BestMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Loaded can fire again when the view is re-attached, so this guard stops the menu from
        ' getting duplicate entries.
        If m_FilterColItems.Count > 0 Then Exit Sub

        For Each col As DataGridColumn In lstPerson.Columns

            If TypeOf col Is DataGridBoundColumn Then

                Dim bcol As DataGridBoundColumn = col
                Dim oHeader As Object = col.Header
                Dim bind As Binding = bcol.Binding
                Dim Path As String = ""

                If bind IsNot Nothing Then
                    Path = bind.Path.Path
                End If

                ' Columns without a header or a binding path get no menu item.
                If oHeader <> String.Empty AndAlso Path <> String.Empty Then

                    Dim mi As New MenuItem
                    mi.Header = oHeader
                    mi.Tag = Path
                    mi.IsCheckable = True
                    AddHandler mi.Checked, AddressOf Checked_Changed
                    AddHandler mi.Unchecked, AddressOf Checked_Changed
                    ' The handlers are attached before this line, so setting True raises Checked,
                    ' and every column path starts out in FilterColumns.
                    mi.IsChecked = True
                    menuFilterCols.Items.Add(mi)

                    m_FilterColItems.Add(mi)

                End If

            End If

        Next

    End Sub

    Private Sub cmdSelAll_Click(sender As Object, e As RoutedEventArgs)
        ' Only items whose value actually changes raise Checked or Unchecked and so reach
        ' Checked_Changed.
        For Each mi In m_FilterColItems
            mi.IsChecked = True
        Next
    End Sub

    Private Sub cmdSelNone_Click(sender As Object, e As RoutedEventArgs)
        For Each mi In m_FilterColItems
            mi.IsChecked = False
        Next
    End Sub

    Private Sub cmdInvSel_Click(sender As Object, e As RoutedEventArgs)
        For Each mi In m_FilterColItems
            mi.IsChecked = Not mi.IsChecked
        Next
    End Sub

    Private Sub Checked_Changed(sender As Object, e As RoutedEventArgs)

        ' The list is changed in place and then assigned back, so the property setter runs after
        ' every toggle.
        Dim fColls As List(Of String) = DirectCast(Me.DataContext, BestMainViewModel).FilterColumns

        If TypeOf sender Is MenuItem Then

            Dim mi As MenuItem = sender

            If mi.IsChecked Then
                ' The Contains check keeps each path in the list only once.
                If fColls.Contains(mi.Tag) = False Then fColls.Add(mi.Tag)
            Else
                If fColls.Contains(mi.Tag) Then fColls.Remove(mi.Tag)
            End If

        End If

        DirectCast(Me.DataContext, BestMainViewModel).FilterColumns = fColls

    End Sub

    ''' <summary>
    ''' The ByRef argument hands this view's Dispatcher back to the view model when it raises
    ''' Filtering.
    ''' </summary>
    Private Sub m_ViewModel_Filtering(ByRef Disp As Dispatcher) Handles m_ViewModel.Filtering
        Disp = Me.Dispatcher
    End Sub

    ''' <summary>
    ''' wird aufgerufen, sobald ein Datensatz aufgeklappt wird
    ''' hier kann man dann die zugehörigen Details erzeugen bzw. nachladen
    ''' </summary>
    ''' <param name="sender">quellobjekt</param>
    ''' <param name="e">ereignisdaten</param>
    Private Sub lstPerson_LoadingRowDetails(sender As Object, e As System.Windows.Controls.DataGridRowDetailsEventArgs) Handles lstPerson.LoadingRowDetails

        ' A Zuweisungen is resolved each time details load. If the template has no element named
        ' expZuw, the next assignment throws.
        Dim zuw As Zuweisungen = m_Container.Resolve(Of Zuweisungen)

        ' jetzt: Details laden
        Dim exp As Expander = e.DetailsElement.FindName("expZuw")
        exp.Content = zuw

    End Sub
    Private Sub lstPerson_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs)

        ' Walk up the visual tree from the clicked element until a column header is found; clicks
        ' outside a header end at Nothing and are ignored.
        Dim DepObj As DependencyObject = CType(e.OriginalSource, DependencyObject)

        While DepObj IsNot Nothing AndAlso Not TypeOf (DepObj) Is DataGridColumnHeader
            DepObj = VisualTreeHelper.GetParent(DepObj)
        End While

        If TypeOf DepObj Is DataGridColumnHeader Then

            ' Right clicks on a header are marked handled so they go no further than this handler.
            If e.ChangedButton = MouseButton.Right Then e.Handled = True

            Dim ColHead As DataGridColumnHeader = DirectCast(DepObj, DataGridColumnHeader)
            Dim SortColumn As String = ColHead.Column.SortMemberPath

            ' Sorting applies only when ItemsSource is a DataView whose table has a column named
            ' by SortMemberPath.
            If SortColumn <> String.Empty AndAlso DirectCast(lstPerson.ItemsSource, DataView).Table.Columns.Contains(SortColumn) Then

                If e.ChangedButton = MouseButton.Left Then
                    ' A first left click adds Ascending, a second switches to Descending, and a
                    ' third goes back to Ascending.
                    If Not ViewModel.SortedColumns.ContainsKey(SortColumn) Then
                        ViewModel.SortedColumns.Add(SortColumn, System.ComponentModel.ListSortDirection.Ascending)
                    ElseIf ViewModel.SortedColumns(SortColumn) = System.ComponentModel.ListSortDirection.Ascending Then
                        ViewModel.SortedColumns(SortColumn) = System.ComponentModel.ListSortDirection.Descending
                    Else
                        ViewModel.SortedColumns(SortColumn) = System.ComponentModel.ListSortDirection.Ascending
                    End If
                    ColHead.Column.SortDirection = ViewModel.SortedColumns(SortColumn)
                ElseIf e.ChangedButton = MouseButton.Right Then
                    ViewModel.SortedColumns.Remove(SortColumn)
                    ' Clearing SortDirection removes the header's sort arrow along with the entry.
                    ColHead.Column.SortDirection = Nothing
                End If

                ' Sort runs after any mouse-up on a sortable header, even when another button left
                ' SortedColumns unchanged.
                ViewModel.Sort()

            End If

        End If

    End Sub

    Private Sub lstPerson_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        If lstPerson.SelectedItem IsNot Nothing Then
            ' This keeps a selection made in code visible in the grid.
            lstPerson.ScrollIntoView(lstPerson.SelectedItem)
        End If

    End Sub

End Class

' Code-behind for a template tree with an edit panel. On Loaded it resolves a
' TemplateObjectTreeViewModel from the Unity container, hands it to trvTemplates and to
' DataContext, and docks the view model's OEP control into dockpanEditPanel; Unloaded undoes this
' and disposes the view model. The other handlers forward symbol-grid selection changes to the
' view model. They also make Enter in a row's text box continue editing in the same column of the
' next row, with CurrentColumn carrying the column name from the key handler to the selection
' handler.
Imports ISH.XMLStructure.ISHDataSource
Imports ISH.XMLStructure
Imports ISH.Wpf.Controls.TreeGrid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Practices.Unity
Imports ISH.BL
Imports ISH.BLL

Partial Public Class TemplateObjectTree
    Inherits UserControl

    ''' <summary>
    ''' Name of the TextBox to focus in a newly selected row. It starts as txtName and takes the
    ''' name of the box in which Enter was last pressed.
    ''' </summary>
    Dim CurrentColumn As String = "txtName"

#Region " Commands "

    Private Sub TemplateObjectTree_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim rgnmngr As TORRANORRegionManager = TORRANORRegionManager.FindRegionManager(Me)
        If rgnmngr IsNot Nothing Then
            Dim myCommand As UICommand = rgnmngr.AppSpace.GetCommand("TORRANOR_EditTemplates")
            ' The new-elements expander is hidden only when the edit command exists and the
            ' security provider denies it; a missing command leaves it visible.
            If myCommand IsNot Nothing AndAlso rgnmngr.AppSpace.SecurityProvider.IsCommandAviable(myCommand.Id) = False Then
                expNewElements.Visibility = Windows.Visibility.Collapsed
            End If

            ' The view model is created only when none is set, so repeated Loaded events do not add
            ' the edit panel to dockpanEditPanel a second time.
            If trvTemplates.ViewModel Is Nothing Then
                Dim ViewModel As TemplateObjectTreeViewModel = rgnmngr.AppSpace.UnityContainer.Resolve(Of TemplateObjectTreeViewModel)()
                trvTemplates.ViewModel = ViewModel
                DataContext = ViewModel
                ViewModel.View = Me
                ViewModel.OEP.VerticalAlignment = Windows.VerticalAlignment.Stretch
                ViewModel.OEP.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
                ' NaN width and height let the panel size itself from its container instead of
                ' using fixed dimensions.
                ViewModel.OEP.Width = Double.NaN
                ViewModel.OEP.Height = Double.NaN

                ' A local value of Nothing stops OEP from inheriting the view model as its
                ' DataContext through dockpanEditPanel.
                ViewModel.OEP.DataContext = Nothing
                dockpanEditPanel.Children.Add(ViewModel.OEP)
            End If
        End If
    End Sub

    Private Sub TemplateObjectTree_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TemplateObjectTreeViewModel Then
            Dim vm As TemplateObjectTreeViewModel = DirectCast(Me.DataContext, TemplateObjectTreeViewModel)
            dockpanEditPanel.Children.Remove(vm.OEP)
            trvTemplates.ViewModel = Nothing
            DataContext = Nothing
            ' Because trvTemplates.ViewModel is cleared, a later Loaded creates and docks a fresh
            ' view model.
            vm.Dispose()
        End If
    End Sub

    Private Sub dgSymbRepresentations_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is TemplateObjectTreeViewModel Then
            Dim vm As TemplateObjectTreeViewModel = DirectCast(DataContext, TemplateObjectTreeViewModel)
            Dim odrv As DataRowView = Nothing
            ' The previous row is passed only when one was deselected and it is a DataRowView;
            ' otherwise the view model gets Nothing.
            If e.RemovedItems.Count > 0 AndAlso TypeOf (e.RemovedItems(0)) Is DataRowView Then
                odrv = DirectCast(e.RemovedItems(0), DataRowView)
            End If


            vm.SymbolRowChanged(dgSymbRepresentations.SelectedItem, odrv)
        End If
    End Sub

    Private Sub TreeView_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If TypeOf e.OriginalSource Is TextBox Then
            Dim Box As TextBox = CType(e.OriginalSource, TextBox)
            If e.Key = Key.Enter AndAlso Box IsNot Nothing Then
                ' Marking the key as handled keeps the tree from processing Enter itself. Focus
                ' then moves down, and the box's name becomes the column to focus in the next
                ' selected row.
                e.Handled = True
                Box.MoveFocus(New TraversalRequest(FocusNavigationDirection.Down))
                CurrentColumn = Box.Name
            End If
        End If
    End Sub

    Private Sub TreeView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim treeview As ListView = TryCast(sender, ListView)
        If treeview IsNot Nothing Then
            If treeview.SelectedIndex >= 0 Then
                ' Searches the selected item's container for the TextBox named by CurrentColumn,
                ' so after Enter in txtName of one row, editing continues in txtName of the next
                ' row.
                Dim tb As TextBox = TryCast(Tools.GetDescendantByType(DirectCast(treeview.ItemContainerGenerator.ContainerFromIndex(treeview.SelectedIndex), ListViewItem), GetType(TextBox), CurrentColumn), TextBox)

                If tb IsNot Nothing Then
                    Tools.FocusHelper(tb)
                    tb.SelectAll()
                End If

            End If
        End If
    End Sub

#End Region

End Class

' Code-behind for a WPF panel that takes its view model from the application's Unity container and
' narrows a group tree and a type grid as the user types. Picking a tree item sets the view
' model's SelectedGroup, and each filter box swaps a predicate on the default collection view of
' its list.
Imports System.Windows
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports Microsoft.Practices.Unity


Partial Public Class TypeSelectorPanel
    Private m_ds As ISHDataSource
    Private m_AppSpace As ApplicationSpace

    Public Sub New(ds As ISHDataSource, appSpace As ApplicationSpace)
        InitializeComponent()
        m_ds = ds
        m_AppSpace = appSpace

        ' Setting the resolved view model as DataContext is what the selection handler later casts
        ' back to.
        Dim VM = m_AppSpace.UnityContainer.Resolve(Of TypeSelectorPanelViewModel)()
        DataContext = VM
    End Sub

    Private Sub TypeEditPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub


    Private Sub trvGroups_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        DirectCast(DataContext, TypeSelectorPanelViewModel).SelectedGroup = CType(e.NewValue, ObjectTypeGroup)
    End Sub


    Private Sub txtTypeFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim FilterView As System.ComponentModel.ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(dgTypes.ItemsSource)
        If FilterView IsNot Nothing Then
            ' Empty text removes the filter so every item shows again; assigning a filter
            ' refreshes the view.
            If txtTypeFilter.Text = String.Empty Then
                FilterView.Filter = Nothing
            Else
                FilterView.Filter = AddressOf FilterTypes
            End If
        End If
    End Sub

    Private Sub txtGroupFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim FilterView As System.ComponentModel.ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(trvGroups.ItemsSource)
        If txtGroupFilter.Text = String.Empty Then
            FilterView.Filter = Nothing
        Else
            FilterView.Filter = AddressOf FilterGroups
        End If
    End Sub

    ''' <summary>
    ''' Both sides are lowercased, so "top" matches a group named "MyTopics".
    ''' </summary>
    Private Function FilterGroups(Group As ObjectTypeGroup) As Boolean
        Return Group.Name.ToLower.Contains(txtGroupFilter.Text.ToLower)
    End Function

    ''' <summary>
    ''' Same case-insensitive substring test as for groups, applied to type names.
    ''' </summary>
    Private Function FilterTypes(Type As ObjectTypeViewModel) As Boolean
        Return Type.Name.ToLower.Contains(txtTypeFilter.Text.ToLower)
    End Function

End Class

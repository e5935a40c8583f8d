' Code-behind of the inventory list: it remembers the first view model placed in DataContext. It
' copies the data grid's selection into that view model's SelectedInventuren whenever the
' selection changes.
Imports Microsoft.Practices.Prism.Events
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core
Imports ISH.Wpf.Common
Imports ISH.PlugInLib
Imports System.Windows.Media.Animation
Imports ISH.XMLStructure


Partial Public Class InventurListe
    Inherits System.Windows.Controls.UserControl

    Dim m_ViewModel As InventurListeViewModel
    Dim m_SelectInTreeCommand As UICommand
    Dim m_ds As ISHDataSource

    Public Sub New(Container As IUnityContainer, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInManager)
        ' This call is required by the designer.
        InitializeComponent()

        Me.m_ds = ds
    End Sub

    Private Sub OnViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

    End Sub


    Private Sub GeraeteList_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Only the first non-null DataContext is captured, and selection changes before that point
        ' are ignored.
        If Not IsNothing(Me.DataContext) AndAlso IsNothing(m_ViewModel) Then
            m_ViewModel = Me.DataContext
            AddHandler m_ViewModel.PropertyChanged, AddressOf Me.OnViewModelPropertyChanged
        End If

    End Sub

    Private Sub dgGeraete_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not IsNothing(m_ViewModel) Then
            ' Passes the grid's SelectedItems collection itself, so the view model receives every
            ' selected row, not just the current one.
            m_ViewModel.SelectedInventuren = dgGeraete.SelectedItems
        End If
    End Sub
End Class

' Device list view that keeps its Filter control and grid selection in step with a
' GeraeteListViewModel taken from DataContext. Only the first non-null DataContext is cast and
' subscribed to, so later DataContext changes leave the handler on that first view model.
' ManualFilter changes flow into the filter control, and selection changes flow back to the view
' model.
Imports System.Windows.Controls
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Prism.Events
Imports ISH.PlugInLib
Imports System.Windows

Public Class GeraeteList
    Inherits UserControl

#Region "Member"
    Private m_ViewModel As GeraeteListViewModel
    Private m_SelectInTreeCommand As UICommand
    Private m_ds As ISHDataSource
#End Region

    Public Sub New(Container As IUnityContainer, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInManager)

        InitializeComponent()

        m_ds = ds
    End Sub

    Private Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Lower-casing makes the match ignore case, so "ManualFilter" and "manualFilter" both
        ' match.
        If e.PropertyName.ToLower = "manualfilter" Then
            Filter.ManualFilter = m_ViewModel.ManualFilter
        End If
    End Sub

    Private Sub GeraeteList_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If DataContext IsNot Nothing AndAlso m_ViewModel Is Nothing Then
            m_ViewModel = CType(DataContext, GeraeteListViewModel)
            AddHandler m_ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
        End If
    End Sub

    Private Sub dgGeraete_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgGeraete.SelectionChanged
        ' Selection events can fire before any DataContext arrives; until then they are ignored.
        If m_ViewModel IsNot Nothing Then
            m_ViewModel.SelectedGeraete = dgGeraete.SelectedItems
        End If
    End Sub
End Class

' Code-behind for the inventory list view that copies the view model's manual filter into the
' Filter element. It captures the view model from the first non-null DataContext and subscribes to
' its PropertyChanged event. From then on, each "manualfilter" notification pushes ManualFilter
' into Filter.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports Microsoft.Practices.Prism.Events
Imports ISH.PlugInLib
Imports ISH.Wpf.Common
Imports ISH.LogHandler
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports ISH.Wpf.Controls
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows

Public Class InventarListe
    Private m_ViewModel As InventarListeViewModel
    Private m_SelectInTreeCommand As UICommand
    Private m_ds As ISHDataSource

    Public Sub New(Container As IUnityContainer, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInManager)
        InitializeComponent()
        m_ds = ds
    End Sub

    Private Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName.ToLower = "manualfilter" Then
            Filter.ManualFilter = m_ViewModel.ManualFilter
        End If
    End Sub

    Private Sub GeraeteList_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles MyClass.DataContextChanged
        If Not Me.DataContext Is Nothing Then
            ' Later DataContext changes are ignored, so the handler stays attached only to the
            ' first view model. CType throws if the context is not an InventarListeViewModel.
            If m_ViewModel Is Nothing Then
                m_ViewModel = CType(Me.DataContext, InventarListeViewModel)
                AddHandler m_ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
            End If
        End If
    End Sub
End Class

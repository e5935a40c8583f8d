' Dialog content that shows the changes of one inventory element, with its
' InventurChangesViewModel held as DataContext. Unlike the create dialog, it registers no drag and
' drop and sets no result, and the loading logic lives entirely in the view model.
Imports Microsoft.Practices.Prism.Events
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.DataElements
Imports ISH.Wpf.Common
Imports ISH.PlugInLib
Imports System.Windows.Media.Animation
Imports ISH.XMLStructure
Imports System.Windows


Public Class InventurChanges
    Inherits TORRANOR.Framework.Core.DialogUIPart
    Implements IUIPart(Of InventurChangesViewModel)

    Dim m_ViewModel As InventurChangesViewModel
    Dim m_ds As ISHDataSource

    Public Sub New(Container As IUnityContainer, eventaggregator As IEventAggregator, ds As ISHDataSource, pm As PlugInManager)
        ' This call is required by the designer.
        InitializeComponent()
        Me.m_ds = ds
    End Sub

    Private Sub OnViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    ''' <summary>The view model, typed as the inventory list that opens this dialog reads it.</summary>
    Private Property TypedViewModel As InventurChangesViewModel Implements IUIPart(Of InventurChangesViewModel).ViewModel
        Get
            Return DataContext
        End Get
        Set(value As InventurChangesViewModel)
            ' Assigning the view model through the interface sets DataContext, which triggers
            ' GeraeteList_DataContextChanged below.
            DataContext = value
        End Set
    End Property


    Private Sub GeraeteList_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Only the first non-null DataContext is kept in m_ViewModel and subscribed to; later
        ' replacements are not followed.
        If Not IsNothing(DataContext) AndAlso IsNothing(m_ViewModel) Then
            m_ViewModel = DataContext
            AddHandler m_ViewModel.PropertyChanged, AddressOf Me.OnViewModelPropertyChanged
        End If

    End Sub

End Class

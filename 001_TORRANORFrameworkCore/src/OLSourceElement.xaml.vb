' Shows the name of one PIDXEntry taken from the DataContext and lets the user remove that entry.
' Removal acts on the SourceItems collection bound to the control and on the view model's own
' SourceItems. The view model is then told that its source elements changed.
Imports System.Windows
Imports System.Collections.ObjectModel

Public Class OLSourceElement
    Inherits System.Windows.Controls.UserControl

    Public Shared SourceItemsProperty As DependencyProperty = DependencyProperty.Register(
                "SourceItems", GetType(ObservableCollection(Of PIDXEntry)), GetType(OLSourceElement))

    Public Property SourceItems As ObservableCollection(Of PIDXEntry)
        Get
            Return GetValue(SourceItemsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of PIDXEntry))
            SetValue(SourceItemsProperty, value)
        End Set
    End Property

    Public Shared ObjectListViewModelProperty As DependencyProperty = DependencyProperty.Register(
                "ObjectListViewModel", GetType(ObjectListViewModel), GetType(OLSourceElement))
    Public Property ObjectListViewModel As ObjectListViewModel
        Get
            Return GetValue(ObjectListViewModelProperty)
        End Get
        Set(ByVal value As ObjectListViewModel)
            SetValue(ObjectListViewModelProperty, value)
        End Set
    End Property


    Public Sub New()
        InitializeComponent()
        ' The name is filled when the DataContext changes, not in the constructor, because the
        ' entry arrives through binding.
        AddHandler DataContextChanged, AddressOf OnDataContextChanged
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Any other DataContext leaves the previous name in the box.
        If TypeOf Me.DataContext Is PIDXEntry Then
            Dim ed As PIDXEntry = Me.DataContext
            txtEntryName.Text = ed.Name

        End If
    End Sub

    ''' <summary>
    ''' Both removals run independently. If both properties point to the same collection, the second
    ''' Remove simply finds nothing to remove.
    ''' </summary>
    Private Sub cmdRemove_Click(sender As Object, e As RoutedEventArgs) Handles cmdRemove.Click
        If SourceItems IsNot Nothing Then
            SourceItems.Remove(Me.DataContext)
        End If
        If Me.ObjectListViewModel IsNot Nothing Then
            Me.ObjectListViewModel.SourceItems.Remove(Me.DataContext)
            Me.ObjectListViewModel.OnSourceElementsChanged()
        End If
    End Sub
End Class

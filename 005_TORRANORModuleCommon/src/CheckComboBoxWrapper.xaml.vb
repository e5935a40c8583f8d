' Hosts a checkable combo box from the Xceed toolkit and fills it from the right groups of the
' DataHighlightListViewModel held in the ViewModel dependency property. The control watches that
' property only between its Loaded and Unloaded events. Each change in that window sets the combo
' box's display and value paths, its delimiter and its item source. A view model assigned before
' Loaded does not configure the box until the property changes again.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.Primitives

''' <summary>
''' Interaktionslogik für CheckComboBoxWrapper.xaml
''' </summary>
Public Class CheckComboBoxWrapper
    Inherits UserControl

    ''' <summary>
    ''' Registered without metadata, so there is no change callback; changes are seen only through
    ''' the descriptor subscription made on Loaded.
    ''' </summary>
    Public Shared ViewModelProperty As DependencyProperty = DependencyProperty.Register("ViewModel", GetType(DataHighlightListViewModel), GetType(CheckComboBoxWrapper))

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Property ViewModel As DataHighlightListViewModel
        Get
            Return CType(Me.GetValue(ViewModelProperty), DataHighlightListViewModel)
        End Get
        Set(value As DataHighlightListViewModel)
            Me.SetValue(ViewModelProperty, value)
        End Set
    End Property

    Private Sub MyCheckBox_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The descriptor keeps this handler attached to the instance until it is removed, so
        ' Unloaded detaches the same delegate and a reload attaches it again.
        DependencyPropertyDescriptor.FromProperty(ViewModelProperty, GetType(CheckComboBoxWrapper)).AddValueChanged(Me, AddressOf OnViewModelChanged)
    End Sub

    Private Sub MyCheckBox_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        DependencyPropertyDescriptor.FromProperty(ViewModelProperty, GetType(CheckComboBoxWrapper)).RemoveValueChanged(Me, AddressOf OnViewModelChanged)
    End Sub

    Private Sub MyCheckBox_DataContextChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

    End Sub

    Private Sub OnViewModelChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.cmbCheck.DisplayMemberPath = "Name"
        Me.cmbCheck.ValueMemberPath = "Id"
        ' Selected items are joined into one string using this delimiter, taking each value from
        ' the Id member.
        Me.cmbCheck.Delimiter = ";"
        Me.cmbCheck.ItemsSource = Me.ViewModel.RightGroups
        AddHandler Me.cmbCheck.ItemSelectionChanged, AddressOf OnSelectionChanged
    End Sub

    Private Sub OnSelectionChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub


End Class

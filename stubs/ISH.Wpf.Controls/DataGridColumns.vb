' Stand-in for the host's DataGrid column family of ISH.Wpf.Controls: its own column hierarchy
' (bound, text, check box, hyperlink, combo box and the host's extended columns), built on the
' WPF column base so that the columns sit in any WPF DataGrid.
Imports System.Windows.Controls.Primitives

Namespace ISH.Wpf.Controls

    Public MustInherit Class DataGridColumn
        Inherits System.Windows.Controls.DataGridColumn
    End Class

    Public MustInherit Class DataGridBoundColumn
        Inherits DataGridColumn

        Private m_Binding As BindingBase

        Public Overridable Property Binding As BindingBase
            Get
                Return m_Binding
            End Get
            Set(value As BindingBase)
                m_Binding = value
                Dim b = TryCast(value, System.Windows.Data.Binding)
                If String.IsNullOrEmpty(SortMemberPath) AndAlso b IsNot Nothing AndAlso b.Path IsNot Nothing Then
                    SortMemberPath = b.Path.Path
                End If
            End Set
        End Property

        Protected Sub ApplyBinding(target As DependencyObject, dp As DependencyProperty)
            If m_Binding IsNot Nothing Then
                BindingOperations.SetBinding(target, dp, m_Binding)
            End If
        End Sub
    End Class

    Public Class DataGridTextColumn
        Inherits DataGridBoundColumn

        Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim tb As New TextBlock()
            ApplyBinding(tb, TextBlock.TextProperty)
            Return tb
        End Function

        Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim tb As New TextBox()
            ApplyBinding(tb, TextBox.TextProperty)
            Return tb
        End Function
    End Class

    Public Class DataGridCheckBoxColumn
        Inherits DataGridBoundColumn

        Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim cb As New CheckBox() With {.IsHitTestVisible = False}
            ApplyBinding(cb, ToggleButton.IsCheckedProperty)
            Return cb
        End Function

        Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim cb As New CheckBox()
            ApplyBinding(cb, ToggleButton.IsCheckedProperty)
            Return cb
        End Function
    End Class

    Public Class DataGridHyperlinkColumn
        Inherits DataGridBoundColumn

        ''' <summary>Raised when the link of a cell is clicked.</summary>
        Public Event LinkClicked As RoutedEventHandler

        Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim run As New Run()
            ApplyBinding(run, Run.TextProperty)
            Dim link As New Hyperlink(run)
            AddHandler link.Click, Sub(sender, e) RaiseEvent LinkClicked(sender, e)
            Return New TextBlock(link)
        End Function

        Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Return GenerateElement(cell, dataItem)
        End Function
    End Class

    Public Class DataGridComboBoxColumn
        Inherits DataGridColumn

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
            DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(DataGridComboBoxColumn))

        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property DisplayMemberPath As String
        Public Property SelectedValuePath As String
        Public Property SelectedValueBinding As BindingBase

        Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim cmb = CreateComboBox()
            cmb.IsHitTestVisible = False
            Return cmb
        End Function

        Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Return CreateComboBox()
        End Function

        Protected Overridable Function CreateComboBox() As ComboBox
            Dim cmb As New ComboBox() With {.DisplayMemberPath = DisplayMemberPath, .SelectedValuePath = SelectedValuePath}
            BindingOperations.SetBinding(cmb, ItemsControl.ItemsSourceProperty, New System.Windows.Data.Binding("ItemsSource") With {.Source = Me})
            If SelectedValueBinding IsNot Nothing Then
                BindingOperations.SetBinding(cmb, Selector.SelectedValueProperty, SelectedValueBinding)
            End If
            Return cmb
        End Function
    End Class

    ''' <summary>Text column whose cells take the column's alignment.</summary>
    Public Class ExtendedTextBoxColumn
        Inherits DataGridTextColumn

        Public Property VerticalAlignment As VerticalAlignment = VerticalAlignment.Stretch
        Public Property HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Stretch

        Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As FrameworkElement
            Dim element = MyBase.GenerateElement(cell, dataItem)
            element.VerticalAlignment = VerticalAlignment
            element.HorizontalAlignment = HorizontalAlignment
            Return element
        End Function
    End Class

    ''' <summary>Combo box column whose cells take the column's alignment.</summary>
    Public Class ExtendedComboBoxColumn
        Inherits DataGridComboBoxColumn

        Public Property VerticalAlignment As VerticalAlignment = VerticalAlignment.Stretch
        Public Property HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Stretch

        Protected Overrides Function CreateComboBox() As ComboBox
            Dim cmb = MyBase.CreateComboBox()
            cmb.VerticalAlignment = VerticalAlignment
            cmb.HorizontalAlignment = HorizontalAlignment
            Return cmb
        End Function
    End Class

    ''' <summary>Combo box column over a fixed list of values.</summary>
    Public Class FixedComboBoxColumn
        Inherits DataGridComboBoxColumn
    End Class

End Namespace

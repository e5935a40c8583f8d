Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

''' <summary>
''' A list of labelled editors, grouped in expandable categories. Source is the object the grid
''' describes; the rows are given as children in XAML.
''' </summary>
Public Class PropertyGrid
    Inherits ItemsControl

    Public Shared ReadOnly SourceProperty As DependencyProperty = DependencyProperty.Register("Source", GetType(Object), GetType(PropertyGrid))

    Public Property Source As Object
        Get
            Return GetValue(SourceProperty)
        End Get
        Set(value As Object)
            SetValue(SourceProperty, value)
        End Set
    End Property

End Class

''' <summary>
''' An expandable group of rows of a PropertyGrid.
''' </summary>
<ContentProperty("Items")>
Public Class PropertyGridCategory
    Inherits Expander

    Private ReadOnly m_Items As New StackPanel

    Public Sub New()
        Content = m_Items
    End Sub

    Public ReadOnly Property Items As UIElementCollection
        Get
            Return m_Items.Children
        End Get
    End Property

End Class

''' <summary>
''' A group of rows inside a PropertyGridCategory.
''' </summary>
Public Class PropertyGridSubCategory
    Inherits PropertyGridCategory

    Public Sub New()
        Margin = New Thickness(10, 0, 0, 0)
    End Sub

End Class

''' <summary>
''' One row of a PropertyGrid: a label and its editor.
''' </summary>
Public Class PropertyItem
    Inherits ContentControl

    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(PropertyItem), New PropertyMetadata(String.Empty, AddressOf OnPartChanged))
    Public Shared ReadOnly EditorProperty As DependencyProperty = DependencyProperty.Register("Editor", GetType(UIElement), GetType(PropertyItem), New PropertyMetadata(Nothing, AddressOf OnPartChanged))

    Public Property Label As String
        Get
            Return CStr(GetValue(LabelProperty))
        End Get
        Set(value As String)
            SetValue(LabelProperty, value)
        End Set
    End Property

    Public Property Editor As UIElement
        Get
            Return DirectCast(GetValue(EditorProperty), UIElement)
        End Get
        Set(value As UIElement)
            SetValue(EditorProperty, value)
        End Set
    End Property

    Private Shared Sub OnPartChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim item = DirectCast(d, PropertyItem)
        Dim row As New DockPanel
        Dim label As New TextBlock With {.Text = item.Label, .Width = 120, .VerticalAlignment = VerticalAlignment.Center}
        DockPanel.SetDock(label, Dock.Left)
        row.Children.Add(label)
        ' The editor moves from the old row into the new one.
        If item.Editor IsNot Nothing Then
            Dim oldRow = TryCast(LogicalTreeHelper.GetParent(item.Editor), Panel)
            If oldRow IsNot Nothing Then oldRow.Children.Remove(item.Editor)
            row.Children.Add(item.Editor)
        End If
        item.Content = row
    End Sub

End Class

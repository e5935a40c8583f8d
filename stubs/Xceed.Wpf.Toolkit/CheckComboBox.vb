' Stand-in for Xceed's WPF toolkit: the check combo box. Each item shows as a check box; the
' values of the checked items, joined by Delimiter, make SelectedValue, and setting SelectedValue
' checks the items whose values it lists.
Imports System.ComponentModel

Namespace Xceed.Wpf.Toolkit

    ''' <summary>
    ''' Xceed's CheckComboBox derives from its own Selector and opens its items in a drop-down; this
    ''' stub is a plain items control, so every item shows in place as a check box, with no
    ''' drop-down and no selected-items list.
    ''' </summary>
    Public Class CheckComboBox
        Inherits ItemsControl

        Public Shared ReadOnly ValueMemberPathProperty As DependencyProperty = DependencyProperty.Register("ValueMemberPath", GetType(String), GetType(CheckComboBox),
            New PropertyMetadata(String.Empty, AddressOf OnSelectedValueChanged))
        Public Shared ReadOnly DelimiterProperty As DependencyProperty = DependencyProperty.Register("Delimiter", GetType(String), GetType(CheckComboBox),
            New PropertyMetadata(",", AddressOf OnSelectedValueChanged))
        Public Shared ReadOnly SelectedValueProperty As DependencyProperty = DependencyProperty.Register("SelectedValue", GetType(String), GetType(CheckComboBox),
            New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedValueChanged))

        Private m_Updating As Boolean

        ''' <summary>
        ''' Raised with the routed arguments of the check box that changed, unlike Xceed's, whose
        ''' arguments name the item and whether it is now selected.
        ''' </summary>
        Public Event ItemSelectionChanged As RoutedEventHandler

        Public Property ValueMemberPath As String
            Get
                Return CStr(GetValue(ValueMemberPathProperty))
            End Get
            Set(value As String)
                SetValue(ValueMemberPathProperty, value)
            End Set
        End Property

        Public Property Delimiter As String
            Get
                Return CStr(GetValue(DelimiterProperty))
            End Get
            Set(value As String)
                SetValue(DelimiterProperty, value)
            End Set
        End Property

        Public Property SelectedValue As String
            Get
                Return CStr(GetValue(SelectedValueProperty))
            End Get
            Set(value As String)
                SetValue(SelectedValueProperty, value)
            End Set
        End Property

        Private Function ValueOf(ByVal item As Object) As String
            If item Is Nothing OrElse String.IsNullOrEmpty(ValueMemberPath) Then Return Convert.ToString(item)
            Return Convert.ToString(TypeDescriptor.GetProperties(item)(ValueMemberPath)?.GetValue(item))
        End Function

        Private Function SelectedValues() As String()
            Return If(SelectedValue, String.Empty).Split(New String() {Delimiter}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New CheckBox
        End Function

        Protected Overrides Function IsItemItsOwnContainerOverride(ByVal item As Object) As Boolean
            Return TypeOf item Is CheckBox
        End Function

        Protected Overrides Sub PrepareContainerForItemOverride(ByVal element As DependencyObject, ByVal item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            Dim box = DirectCast(element, CheckBox)
            box.IsChecked = SelectedValues.Contains(ValueOf(item))
            AddHandler box.Checked, AddressOf OnItemChecked
            AddHandler box.Unchecked, AddressOf OnItemChecked
        End Sub

        Private Sub OnItemChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If m_Updating Then Return
            Dim values As New List(Of String)
            For Each item In Items
                Dim box = TryCast(ItemContainerGenerator.ContainerFromItem(item), CheckBox)
                If box IsNot Nothing AndAlso box.IsChecked = True Then values.Add(ValueOf(item))
            Next
            m_Updating = True
            SelectedValue = String.Join(Delimiter, values)
            m_Updating = False
            RaiseEvent ItemSelectionChanged(Me, e)
        End Sub

        Private Shared Sub OnSelectedValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim combo = DirectCast(d, CheckComboBox)
            If combo.m_Updating Then Return
            combo.m_Updating = True
            Dim values = combo.SelectedValues
            For Each item In combo.Items
                Dim box = TryCast(combo.ItemContainerGenerator.ContainerFromItem(item), CheckBox)
                If box IsNot Nothing Then box.IsChecked = values.Contains(combo.ValueOf(item))
            Next
            combo.m_Updating = False
        End Sub

    End Class

End Namespace

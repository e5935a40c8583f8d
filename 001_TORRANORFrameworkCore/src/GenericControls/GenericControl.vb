Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports TORRANOR.Framework.Core.GenericControls.Behaviors

Namespace GenericControls

    ''' <summary>
    ''' A header and one input control of the kind ContentType names, whose value is bound
    ''' two-way to Binding.
    ''' </summary>
    Public Class GenericControl
        Inherits UserControl

        ''' <summary>
        ''' BindsTwoWayByDefault makes a binding on Binding two-way without setting Mode, so edits
        ''' in the inner input flow back to the bound source.
        ''' </summary>
        Public Shared ReadOnly BindingProperty As DependencyProperty = DependencyProperty.Register("Binding", GetType(Object), GetType(GenericControl), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
        ''' <summary>
        ''' Every layout property shares OnLayoutChanged, so changing any of them builds a new set
        ''' of inner controls. Binding has no callback because the inner input is bound to it
        ''' directly.
        ''' </summary>
        Public Shared ReadOnly ContentTypeProperty As DependencyProperty = DependencyProperty.Register("ContentType", GetType(GenericControlContentType), GetType(GenericControl), New PropertyMetadata(GenericControlContentType.TextBlock, AddressOf OnLayoutChanged))
        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(String), GetType(GenericControl), New PropertyMetadata(String.Empty, AddressOf OnLayoutChanged))
        Public Shared ReadOnly HeaderOrientationProperty As DependencyProperty = DependencyProperty.Register("HeaderOrientation", GetType(Orientation), GetType(GenericControl), New PropertyMetadata(Orientation.Vertical, AddressOf OnLayoutChanged))
        Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(GenericControl), New PropertyMetadata(False, AddressOf OnLayoutChanged))

        Public Sub New()
            ' Built once from the default values, so the control shows a text block with an empty
            ' header before any property is set.
            BuildContent()
        End Sub

        Public Property Binding As Object
            Get
                Return GetValue(BindingProperty)
            End Get
            Set(value As Object)
                SetValue(BindingProperty, value)
            End Set
        End Property

        Public Property ContentType As GenericControlContentType
            Get
                Return DirectCast(GetValue(ContentTypeProperty), GenericControlContentType)
            End Get
            Set(value As GenericControlContentType)
                SetValue(ContentTypeProperty, value)
            End Set
        End Property

        Public Property Header As String
            Get
                Return CStr(GetValue(HeaderProperty))
            End Get
            Set(value As String)
                SetValue(HeaderProperty, value)
            End Set
        End Property

        Public Property HeaderOrientation As Orientation
            Get
                Return DirectCast(GetValue(HeaderOrientationProperty), Orientation)
            End Get
            Set(value As Orientation)
                SetValue(HeaderOrientationProperty, value)
            End Set
        End Property

        Public Property IsReadOnly As Boolean
            Get
                Return CBool(GetValue(IsReadOnlyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsReadOnlyProperty, value)
            End Set
        End Property

        Private Shared Sub OnLayoutChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            ' Each rebuild replaces the input control, so its focus and any edit not yet pushed to
            ' Binding are lost.
            DirectCast(d, GenericControl).BuildContent()
        End Sub

        Private Sub BuildContent()
            Dim panel As New StackPanel With {.Orientation = HeaderOrientation}
            ' With a horizontal header the label is at least 150 wide, so inputs of stacked
            ' controls start at the same x while their headers are shorter than that. Vertical
            ' headers take their natural width.
            panel.Children.Add(New TextBlock With {.Text = Header, .MinWidth = If(HeaderOrientation = Orientation.Horizontal, 150, 0), .VerticalAlignment = VerticalAlignment.Center})
            Dim input As FrameworkElement
            Dim valueProperty As DependencyProperty
            Select Case ContentType
                Case GenericControlContentType.TextBox
                    ' Text-style inputs take IsReadOnly. Check box, radio button, date picker and
                    ' password box are disabled instead.
                    input = New TextBox With {.IsReadOnly = IsReadOnly, .MinWidth = 150}
                    valueProperty = TextBox.TextProperty
                Case GenericControlContentType.ComboBox
                    ' The box is editable, so the binding goes through Text and values outside any
                    ' item list can be entered. No items source is set here.
                    input = New ComboBox With {.IsEditable = True, .IsReadOnly = IsReadOnly, .MinWidth = 150}
                    valueProperty = ComboBox.TextProperty
                Case GenericControlContentType.CheckBox
                    input = New CheckBox With {.IsEnabled = Not IsReadOnly}
                    valueProperty = CheckBox.IsCheckedProperty
                Case GenericControlContentType.RadioButton
                    input = New RadioButton With {.IsEnabled = Not IsReadOnly}
                    valueProperty = RadioButton.IsCheckedProperty
                Case GenericControlContentType.RichTextBox
                    input = New RichTextBox With {.IsReadOnly = IsReadOnly, .MinWidth = 150}
                    ' The binding targets the attached DocumentTextProperty of
                    ' RichTextBindingBehavior, which is attached to this box first.
                    RichTextBindingBehavior.SetAttach(input, True)
                    valueProperty = RichTextBindingBehavior.DocumentTextProperty
                Case GenericControlContentType.DatePicker
                    input = New DatePicker With {.IsEnabled = Not IsReadOnly}
                    valueProperty = DatePicker.SelectedDateProperty
                Case GenericControlContentType.PasswordBox
                    input = New PasswordBox With {.IsEnabled = Not IsReadOnly, .MinWidth = 150}
                    ' PasswordBox.Password is not a dependency property, so the binding targets
                    ' the behavior's attached PasswordProperty. SetAttach receives the box itself
                    ' as its value.
                    PasswordBoxBindingBehavior.SetAttach(input, input)
                    valueProperty = PasswordBoxBindingBehavior.PasswordProperty
                Case Else
                    ' Any value not listed, including the default TextBlock, gives a text block
                    ' that only displays the value.
                    input = New TextBlock
                    valueProperty = TextBlock.TextProperty
            End Select
            ' Source = Me binds to this control's own Binding property, not to the DataContext. A
            ' text block gets OneWay because it cannot edit; every other kind is TwoWay. For
            ' example, CheckBox binds IsChecked both ways to Binding.
            input.SetBinding(valueProperty, New Binding("Binding") With {.Source = Me, .Mode = If(ContentType = GenericControlContentType.TextBlock, BindingMode.OneWay, BindingMode.TwoWay)})
            panel.Children.Add(input)
            ' Replacing Content drops the previous panel together with its input and that input's
            ' binding.
            Content = panel
        End Sub

    End Class

End Namespace

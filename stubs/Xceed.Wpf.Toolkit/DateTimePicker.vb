' Stand-in for Xceed's WPF toolkit: the date and time picker. A WPF date picker whose Value keeps
' the time of day as well.
Namespace Xceed.Wpf.Toolkit

    ''' <summary>
    ''' Xceed's enum has many more formats, such as ShortTime, LongTime, FullDateTime and Custom;
    ''' this stub has only these two.
    ''' </summary>
    Public Enum DateTimeFormat
        ShortDate
        LongDate
    End Enum

    ''' <summary>
    ''' Xceed's DateTimePicker is an up-down text box with a drop-down calendar and time picker;
    ''' this stub is a WPF date picker, so the time of day in Value is kept but cannot be edited,
    ''' and the text shows only the date.
    ''' </summary>
    Public Class DateTimePicker
        Inherits DatePicker

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Date?), GetType(DateTimePicker),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged))
        Public Shared ReadOnly FormatProperty As DependencyProperty = DependencyProperty.Register("Format", GetType(DateTimeFormat), GetType(DateTimePicker),
            New PropertyMetadata(DateTimeFormat.ShortDate, AddressOf OnFormatChanged))

        Public Property Value As Date?
            Get
                Return CType(GetValue(ValueProperty), Date?)
            End Get
            Set(value As Date?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Format As DateTimeFormat
            Get
                Return CType(GetValue(FormatProperty), DateTimeFormat)
            End Get
            Set(value As DateTimeFormat)
                SetValue(FormatProperty, value)
            End Set
        End Property

        Private Shared Sub OnValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim picker = DirectCast(d, DateTimePicker)
            Dim newValue = CType(e.NewValue, Date?)
            picker.SelectedDate = If(newValue.HasValue, newValue.Value.Date, CType(Nothing, Date?))
        End Sub

        Private Shared Sub OnFormatChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DateTimePicker).SelectedDateFormat = If(CType(e.NewValue, DateTimeFormat) = DateTimeFormat.LongDate, DatePickerFormat.Long, DatePickerFormat.Short)
        End Sub

        ''' <summary>
        ''' A day picked in the calendar keeps the time of day that Value had.
        ''' </summary>
        Protected Overrides Sub OnSelectedDateChanged(ByVal e As SelectionChangedEventArgs)
            MyBase.OnSelectedDateChanged(e)
            If Not SelectedDate.HasValue Then
                Value = Nothing
            ElseIf Not Value.HasValue OrElse Value.Value.Date <> SelectedDate.Value.Date Then
                Value = SelectedDate.Value.Date + If(Value.HasValue, Value.Value.TimeOfDay, TimeSpan.Zero)
            End If
        End Sub

    End Class

End Namespace

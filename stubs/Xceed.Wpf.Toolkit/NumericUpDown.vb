' Stand-in for Xceed's WPF toolkit: the numeric up-down boxes. A text box that holds a number
' between Minimum and Maximum; the Up and Down keys step it by one.
Imports System.Globalization

Namespace Xceed.Wpf.Toolkit

    ''' <summary>
    ''' The step is fixed at one here; the toolkit's numeric boxes step by their Increment property,
    ''' which this stub does not have.
    ''' </summary>
    Public MustInherit Class NumericUpDown(Of T As {Structure, IComparable(Of T)})
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(T?), GetType(NumericUpDown(Of T)),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf ValueChangedCallback, AddressOf CoerceValue))
        Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", GetType(T?), GetType(NumericUpDown(Of T)),
            New PropertyMetadata(Nothing, AddressOf OnRangeChanged))
        Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", GetType(T?), GetType(NumericUpDown(Of T)),
            New PropertyMetadata(Nothing, AddressOf OnRangeChanged))

        Private m_Updating As Boolean

        Public Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)

        Public Property Value As T?
            Get
                Return CType(GetValue(ValueProperty), T?)
            End Get
            Set(value As T?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Minimum As T?
            Get
                Return CType(GetValue(MinimumProperty), T?)
            End Get
            Set(value As T?)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Property Maximum As T?
            Get
                Return CType(GetValue(MaximumProperty), T?)
            End Get
            Set(value As T?)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        Protected MustOverride Function TryParse(ByVal text As String, ByRef result As T) As Boolean

        Protected MustOverride Function Add(ByVal value As T, ByVal steps As Integer) As T

        Private Shared Function CoerceValue(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
            Dim box = DirectCast(d, NumericUpDown(Of T))
            If baseValue Is Nothing Then Return Nothing
            Dim v = DirectCast(baseValue, T)
            If box.Minimum.HasValue AndAlso v.CompareTo(box.Minimum.Value) < 0 Then v = box.Minimum.Value
            If box.Maximum.HasValue AndAlso v.CompareTo(box.Maximum.Value) > 0 Then v = box.Maximum.Value
            Return v
        End Function

        Private Shared Sub OnRangeChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            d.CoerceValue(ValueProperty)
        End Sub

        Private Shared Sub ValueChangedCallback(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            DirectCast(d, NumericUpDown(Of T)).OnValueChanged(e.OldValue, e.NewValue)
        End Sub

        Private Sub OnValueChanged(ByVal oldValue As Object, ByVal newValue As Object)
            If Not m_Updating Then
                m_Updating = True
                Text = If(newValue Is Nothing, String.Empty, Convert.ToString(newValue, CultureInfo.CurrentCulture))
                m_Updating = False
            End If
            RaiseEvent ValueChanged(Me, New RoutedPropertyChangedEventArgs(Of Object)(oldValue, newValue))
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            If m_Updating Then Return
            Dim parsed As T
            m_Updating = True
            If Text.Trim = String.Empty Then
                Value = Nothing
            ElseIf TryParse(Text, parsed) Then
                Value = parsed
            End If
            m_Updating = False
        End Sub

        Protected Overrides Sub OnPreviewKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnPreviewKeyDown(e)
            Dim steps = If(e.Key = Key.Up, 1, If(e.Key = Key.Down, -1, 0))
            If steps <> 0 Then
                Value = Add(Value.GetValueOrDefault(Minimum.GetValueOrDefault), steps)
                e.Handled = True
            End If
        End Sub

    End Class

    Public Class IntegerUpDown
        Inherits NumericUpDown(Of Integer)

        Protected Overrides Function TryParse(ByVal text As String, ByRef result As Integer) As Boolean
            Return Integer.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, result)
        End Function

        Protected Overrides Function Add(ByVal value As Integer, ByVal steps As Integer) As Integer
            Return value + steps
        End Function

    End Class

    Public Class DoubleUpDown
        Inherits NumericUpDown(Of Double)

        Protected Overrides Function TryParse(ByVal text As String, ByRef result As Double) As Boolean
            Return Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, result)
        End Function

        Protected Overrides Function Add(ByVal value As Double, ByVal steps As Integer) As Double
            Return value + steps
        End Function

    End Class

End Namespace

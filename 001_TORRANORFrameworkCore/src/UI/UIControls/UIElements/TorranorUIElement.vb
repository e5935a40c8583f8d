Imports System.Windows
Imports System.Windows.Controls

Namespace UI.UIControls.UIElements

    ''' <summary>
    ''' A data-sheet element with a header and a description, shown as a header above its content
    ''' and the description as its tool tip.
    ''' </summary>
    Public Class TorranorUIElement
        Inherits HeaderedContentControl

        Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(TorranorUIElement), New PropertyMetadata(String.Empty, AddressOf OnDescriptionChanged))

        Public Property Description As String
            Get
                Return CStr(GetValue(DescriptionProperty))
            End Get
            Set(value As String)
                SetValue(DescriptionProperty, value)
            End Set
        End Property

        Private Shared Sub OnDescriptionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, TorranorUIElement).ToolTip = If(CStr(e.NewValue) = String.Empty, Nothing, e.NewValue)
        End Sub

    End Class

    ''' <summary>
    ''' The header element of a data sheet.
    ''' </summary>
    Public Class TorranorHeader
        Inherits TorranorUIElement
    End Class

    ''' <summary>
    ''' A data-sheet element that shows an assigned object.
    ''' </summary>
    Public Class TorranorAssigneObject
        Inherits TorranorUIElement
    End Class

    ''' <summary>
    ''' A data-sheet element that shows a referenced item; its content is the reference.
    ''' </summary>
    Public Class TorranorReference
        Inherits TorranorUIElement

        Public Shared ReadOnly ReferenceProperty As DependencyProperty = DependencyProperty.Register("Reference", GetType(Object), GetType(TorranorReference), New PropertyMetadata(Nothing, AddressOf OnReferenceChanged))

        Public Property Reference As Object
            Get
                Return GetValue(ReferenceProperty)
            End Get
            Set(value As Object)
                SetValue(ReferenceProperty, value)
            End Set
        End Property

        Private Shared Sub OnReferenceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, TorranorReference).Content = e.NewValue
        End Sub

    End Class

End Namespace

' Stand-in for Xceed's WPF toolkit: the property grid and its items, which TORRANOR's styles
' target. They hold the properties that the styles set.
Namespace Xceed.Wpf.Toolkit

    ''' <summary>
    ''' The toolkit's grid lists and edits the properties of the object it is given; this stub shows
    ''' nothing and only stores the comparer that styles set.
    ''' </summary>
    Public Class PropertyGrid
        Inherits Control

        Public Shared ReadOnly PropertyComparerProperty As DependencyProperty = DependencyProperty.Register("PropertyComparer", GetType(IComparer), GetType(PropertyGrid))

        Public Property PropertyComparer As IComparer
            Get
                Return CType(GetValue(PropertyComparerProperty), IComparer)
            End Get
            Set(value As IComparer)
                SetValue(PropertyComparerProperty, value)
            End Set
        End Property

    End Class

    Public Class PropertyItem
        Inherits Control

        Public Shared ReadOnly DisplayNameProperty As DependencyProperty = DependencyProperty.Register("DisplayName", GetType(String), GetType(PropertyItem))
        Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(PropertyItem))
        Public Shared ReadOnly CategoryProperty As DependencyProperty = DependencyProperty.Register("Category", GetType(String), GetType(PropertyItem))
        Public Shared ReadOnly DisplayNameBindingProperty As DependencyProperty = DependencyProperty.Register("DisplayNameBinding", GetType(String), GetType(PropertyItem))

        Public Property DisplayName As String
            Get
                Return CStr(GetValue(DisplayNameProperty))
            End Get
            Set(value As String)
                SetValue(DisplayNameProperty, value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return CStr(GetValue(DescriptionProperty))
            End Get
            Set(value As String)
                SetValue(DescriptionProperty, value)
            End Set
        End Property

        Public Property Category As String
            Get
                Return CStr(GetValue(CategoryProperty))
            End Get
            Set(value As String)
                SetValue(CategoryProperty, value)
            End Set
        End Property

        Public Property DisplayNameBinding As String
            Get
                Return CStr(GetValue(DisplayNameBindingProperty))
            End Get
            Set(value As String)
                SetValue(DisplayNameBindingProperty, value)
            End Set
        End Property

    End Class

    Public Class CategoryItem
        Inherits Control

        Public Shared ReadOnly DisplayNameProperty As DependencyProperty = DependencyProperty.Register("DisplayName", GetType(String), GetType(CategoryItem))

        Public Property DisplayName As String
            Get
                Return CStr(GetValue(DisplayNameProperty))
            End Get
            Set(value As String)
                SetValue(DisplayNameProperty, value)
            End Set
        End Property

    End Class

End Namespace

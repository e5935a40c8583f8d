' Stand-in for the host's WPF control library (ISH.Wpf.Controls): the WorkBook attached properties
' that the core's styles (Ressources/Styles.xaml) set, unprefixed, on the work-book elements.
Imports System.Windows

<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.microsoft.com/winfx/2006/xaml/presentation", "ISH.Wpf.Controls.WorkBook")>

Namespace ISH.Wpf.Controls.WorkBook

    ''' <summary>
    ''' What a work-book element shows: header, description, icon colour, width, and the field path,
    ''' HID and type of the element it is bound to.
    ''' </summary>
    Public Class WorkBook

        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.RegisterAttached("Header", GetType(String), GetType(WorkBook), New PropertyMetadata(String.Empty))
        Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.RegisterAttached("Description", GetType(String), GetType(WorkBook), New PropertyMetadata(String.Empty))
        Public Shared ReadOnly IconColorProperty As DependencyProperty = DependencyProperty.RegisterAttached("IconColor", GetType(String), GetType(WorkBook), New PropertyMetadata(String.Empty))
        Public Shared ReadOnly WorkBookWidthProperty As DependencyProperty = DependencyProperty.RegisterAttached("WorkBookWidth", GetType(Double), GetType(WorkBook), New PropertyMetadata(Double.NaN))
        Public Shared ReadOnly BindingPathProperty As DependencyProperty = DependencyProperty.RegisterAttached("BindingPath", GetType(String), GetType(WorkBook), New PropertyMetadata(String.Empty))
        Public Shared ReadOnly HIDProperty As DependencyProperty = DependencyProperty.RegisterAttached("HID", GetType(String), GetType(WorkBook), New PropertyMetadata(String.Empty))
        Public Shared ReadOnly TypeUidProperty As DependencyProperty = DependencyProperty.RegisterAttached("TypeUid", GetType(String), GetType(WorkBook), New PropertyMetadata(String.Empty))

        Public Shared Function GetHeader(obj As DependencyObject) As String
            Return CStr(obj.GetValue(HeaderProperty))
        End Function

        Public Shared Sub SetHeader(obj As DependencyObject, value As String)
            obj.SetValue(HeaderProperty, value)
        End Sub

        Public Shared Function GetDescription(obj As DependencyObject) As String
            Return CStr(obj.GetValue(DescriptionProperty))
        End Function

        Public Shared Sub SetDescription(obj As DependencyObject, value As String)
            obj.SetValue(DescriptionProperty, value)
        End Sub

        Public Shared Function GetIconColor(obj As DependencyObject) As String
            Return CStr(obj.GetValue(IconColorProperty))
        End Function

        Public Shared Sub SetIconColor(obj As DependencyObject, value As String)
            obj.SetValue(IconColorProperty, value)
        End Sub

        Public Shared Function GetWorkBookWidth(obj As DependencyObject) As Double
            Return CDbl(obj.GetValue(WorkBookWidthProperty))
        End Function

        Public Shared Sub SetWorkBookWidth(obj As DependencyObject, value As Double)
            obj.SetValue(WorkBookWidthProperty, value)
        End Sub

        Public Shared Function GetBindingPath(obj As DependencyObject) As String
            Return CStr(obj.GetValue(BindingPathProperty))
        End Function

        Public Shared Sub SetBindingPath(obj As DependencyObject, value As String)
            obj.SetValue(BindingPathProperty, value)
        End Sub

        Public Shared Function GetHID(obj As DependencyObject) As String
            Return CStr(obj.GetValue(HIDProperty))
        End Function

        Public Shared Sub SetHID(obj As DependencyObject, value As String)
            obj.SetValue(HIDProperty, value)
        End Sub

        Public Shared Function GetTypeUid(obj As DependencyObject) As String
            Return CStr(obj.GetValue(TypeUidProperty))
        End Function

        Public Shared Sub SetTypeUid(obj As DependencyObject, value As String)
            obj.SetValue(TypeUidProperty, value)
        End Sub

    End Class

End Namespace

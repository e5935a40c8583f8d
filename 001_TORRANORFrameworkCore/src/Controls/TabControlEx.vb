Imports System.Windows

Namespace Controls

    ''' <summary>
    ''' Attached header of a view that is shown as a tab.
    ''' </summary>
    Public Class TabControlEx

        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.RegisterAttached("Header", GetType(String), GetType(TabControlEx), New PropertyMetadata(String.Empty))

        Public Shared Function GetHeader(obj As DependencyObject) As String
            Return CStr(obj.GetValue(HeaderProperty))
        End Function

        Public Shared Sub SetHeader(obj As DependencyObject, value As String)
            obj.SetValue(HeaderProperty, value)
        End Sub

    End Class

End Namespace

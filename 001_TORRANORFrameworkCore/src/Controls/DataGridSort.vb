Imports System.Windows

Namespace Controls

    ''' <summary>
    ''' Attached sort settings: on a column header the sort key of the column, on the grid the
    ''' paths of the view model's sort key and direction.
    ''' </summary>
    Public Class DataGridSort

        Public Shared ReadOnly PropertyNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("PropertyName", GetType(String), GetType(DataGridSort), New PropertyMetadata(String.Empty))
        Public Shared ReadOnly DirectionProperty As DependencyProperty = DependencyProperty.RegisterAttached("Direction", GetType(String), GetType(DataGridSort), New PropertyMetadata(String.Empty))

        Public Shared Function GetPropertyName(obj As DependencyObject) As String
            Return CStr(obj.GetValue(PropertyNameProperty))
        End Function

        Public Shared Sub SetPropertyName(obj As DependencyObject, value As String)
            obj.SetValue(PropertyNameProperty, value)
        End Sub

        Public Shared Function GetDirection(obj As DependencyObject) As String
            Return CStr(obj.GetValue(DirectionProperty))
        End Function

        Public Shared Sub SetDirection(obj As DependencyObject, value As String)
            obj.SetValue(DirectionProperty, value)
        End Sub

    End Class

End Namespace

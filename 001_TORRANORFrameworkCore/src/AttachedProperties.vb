Imports System.Windows

''' <summary>
''' Attached properties that layouts and views set on their elements: the region context of a
''' view, the module area (Bereich), the commands a view disables, the app spaces an element is
''' visible in, whether an object view tree filters by the user's FMS rights, and the command
''' that selects a tab (kept in ObjectList).
''' </summary>
Public Class AttachedProperties

    ''' <summary>
    ''' Elements with the command name that selects them, filled through the SelectOnCommand property.
    ''' </summary>
    Public Shared ReadOnly ObjectList As New Dictionary(Of DependencyObject, String)

    Public Shared ReadOnly RegionContextProperty As DependencyProperty = DependencyProperty.RegisterAttached("RegionContext", GetType(Object), GetType(AttachedProperties), New PropertyMetadata(Nothing))
    Public Shared ReadOnly BereichProperty As DependencyProperty = DependencyProperty.RegisterAttached("Bereich", GetType(String), GetType(AttachedProperties), New PropertyMetadata(String.Empty))
    Public Shared ReadOnly DisableCommandsProperty As DependencyProperty = DependencyProperty.RegisterAttached("DisableCommands", GetType(String), GetType(AttachedProperties), New PropertyMetadata(String.Empty))
    Public Shared ReadOnly VisibleInAppSpaceProperty As DependencyProperty = DependencyProperty.RegisterAttached("VisibleInAppSpace", GetType(String), GetType(AttachedProperties), New PropertyMetadata(String.Empty))
    Public Shared ReadOnly ObjectViewTreeFMSRightsProperty As DependencyProperty = DependencyProperty.RegisterAttached("ObjectViewTreeFMSRights", GetType(Boolean), GetType(AttachedProperties), New PropertyMetadata(False))
    Public Shared ReadOnly SelectOnCommandProperty As DependencyProperty = DependencyProperty.RegisterAttached("SelectOnCommand", GetType(String), GetType(AttachedProperties), New PropertyMetadata(String.Empty, AddressOf OnSelectOnCommandChanged))

    Public Shared Function GetRegionContext(obj As DependencyObject) As Object
        Return obj.GetValue(RegionContextProperty)
    End Function

    Public Shared Sub SetRegionContext(obj As DependencyObject, value As Object)
        obj.SetValue(RegionContextProperty, value)
    End Sub

    Public Shared Function GetBereich(obj As DependencyObject) As String
        Return CStr(obj.GetValue(BereichProperty))
    End Function

    Public Shared Sub SetBereich(obj As DependencyObject, value As String)
        obj.SetValue(BereichProperty, value)
    End Sub

    ''' <summary>
    ''' The command names, separated by commas.
    ''' </summary>
    Public Shared Function GetDisableCommands(obj As DependencyObject) As String
        Return CStr(obj.GetValue(DisableCommandsProperty))
    End Function

    Public Shared Sub SetDisableCommands(obj As DependencyObject, value As String)
        obj.SetValue(DisableCommandsProperty, value)
    End Sub

    ''' <summary>
    ''' The app space ids or names, separated by semicolons; empty means every app space.
    ''' </summary>
    Public Shared Function GetVisibleInAppSpace(obj As DependencyObject) As String
        Return CStr(obj.GetValue(VisibleInAppSpaceProperty))
    End Function

    Public Shared Sub SetVisibleInAppSpace(obj As DependencyObject, value As String)
        obj.SetValue(VisibleInAppSpaceProperty, value)
    End Sub

    Public Shared Function GetObjectViewTreeFMSRights(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(ObjectViewTreeFMSRightsProperty))
    End Function

    Public Shared Sub SetObjectViewTreeFMSRights(obj As DependencyObject, value As Boolean)
        obj.SetValue(ObjectViewTreeFMSRightsProperty, value)
    End Sub

    Public Shared Function GetSelectOnCommand(obj As DependencyObject) As String
        Return CStr(obj.GetValue(SelectOnCommandProperty))
    End Function

    Public Shared Sub SetSelectOnCommand(obj As DependencyObject, value As String)
        obj.SetValue(SelectOnCommandProperty, value)
    End Sub

    Private Shared Sub OnSelectOnCommandChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If CStr(e.NewValue) = String.Empty Then
            ObjectList.Remove(d)
        Else
            ObjectList(d) = CStr(e.NewValue)
        End If
    End Sub

End Class

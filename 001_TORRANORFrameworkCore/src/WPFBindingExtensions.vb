Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Sets a dependency property of a control from code so that its binding hands the value on to
''' the bound source at once, whatever the binding's update trigger.
''' </summary>
Public Module WPFBindingExtensions

    ''' <summary>
    ''' Called once at start; the extensions keep no state, so there is nothing to prepare.
    ''' </summary>
    Public Sub Init()
    End Sub

    <Extension()>
    Public Sub SetPropertyValue(dp As DependencyProperty, target As DependencyObject, value As Object)
        target.SetValue(dp, value)
        Dim expression = BindingOperations.GetBindingExpression(target, dp)
        If expression IsNot Nothing Then expression.UpdateSource()
    End Sub

End Module

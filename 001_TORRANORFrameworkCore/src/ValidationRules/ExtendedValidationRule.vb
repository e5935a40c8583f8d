Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace ValidationRules

    ''' <summary>
    ''' A validation rule that knows the binding it checks: before each Validate, ExtendedBindingP
    ''' holds the binding's target element and path.
    ''' </summary>
    Public MustInherit Class ExtendedValidationRule
        Inherits ValidationRule

        Public Property ExtendedBindingP As New ExtendedBindingP(Nothing, Nothing)

        Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo, owner As BindingExpressionBase) As ValidationResult
            Dim expression = TryCast(owner, BindingExpression)
            ExtendedBindingP = New ExtendedBindingP(owner?.Target, expression?.ParentBinding?.Path)
            Return Validate(value, cultureInfo)
        End Function

    End Class

    ''' <summary>
    ''' The target element and the source path of the binding an ExtendedValidationRule checks.
    ''' </summary>
    Public Class ExtendedBindingP

        Public ReadOnly Property Target As DependencyObject
        Public ReadOnly Property Path As PropertyPath

        Public Sub New(target As DependencyObject, path As PropertyPath)
            Me.Target = target
            Me.Path = path
        End Sub

    End Class

End Namespace

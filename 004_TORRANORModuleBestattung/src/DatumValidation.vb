' Checks date text in day.month.four-digit-year form for bindings whose target is a
' FrameworkElement backed by a DataRowView. A failure is recorded as a column error on the
' underlying DataRow, and a success clears that error. GetDateFromString applies the same shape
' and parse check for callers that need the parsed value.
Imports TORRANOR.Framework.Core.ValidationRules
Imports System.Windows
Imports System.Windows.Controls
Imports System.Globalization

Public Class DatumValidation
    Inherits ExtendedValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        ' Empty input, and Nothing, which VB compares equal to an empty string, passes without
        ' clearing an earlier column error.
        If value = String.Empty Then
            Return New ValidationResult(True, Nothing)
        End If

        ' Without a FrameworkElement target holding a DataRowView, the check is skipped and the
        ' value passes.
        If Not ExtendedBindingP.Target Is Nothing AndAlso TypeOf (ExtendedBindingP.Target) Is FrameworkElement Then
            Dim fe As FrameworkElement = CType(ExtendedBindingP.Target, FrameworkElement)
            If Not fe.DataContext Is Nothing AndAlso TypeOf (fe.DataContext) Is DataRowView Then
                Dim drv As DataRowView = CType(fe.DataContext, DataRowView)
                Dim dr As DataRow = drv.Row
                Dim Daten As String = value
                'Prüfen auf 10.10.2017 oder 10.9.2017 und 09.09.2017
                If Daten Like "#.#.####" OrElse Daten Like "#.##.####" OrElse Daten Like "##.#.####" OrElse Daten Like "##.##.####" Then
                    ' Each # matches one digit, so "9.10.2017" matches "#.##.####"; the shape
                    ' alone lets "31.02.2017" through, and TryParse, using the current culture,
                    ' must reject it.
                    Dim DateReturn As DateTime = Nothing
                    If Date.TryParse(Daten, DateReturn) Then

                        ' Passing Nothing removes an error set by an earlier failed entry in the
                        ' same column.
                        dr.SetColumnError(ExtendedBindingP.Path.Path, Nothing)
                        Return New ValidationResult(True, Nothing)
                    End If
                End If
                dr.SetColumnError(ExtendedBindingP.Path.Path, "Das eingegebene Datum ist nicht korrekt. Mögliche Variante (dd.MM.yyyy)")
                ' The result is still valid, so the value still reaches the source and the failure
                ' shows only through the row's column error.
                Return New ValidationResult(True, "Das eingegebene Datum ist nicht korrekt. Mögliche Variante (dd.MM.yyyy)")

            End If
        End If

        Return New ValidationResult(True, Nothing)
    End Function

    ''' <summary>
    ''' Returns Nothing for a wrong shape or an unparsable date; for example, "1.1.17" fails because
    ''' the year has fewer than four digits.
    ''' </summary>
    Public Shared Function GetDateFromString(ByVal Value As String) As Date?
        If Value Like "#.#.####" OrElse Value Like "#.##.####" OrElse Value Like "##.#.####" OrElse Value Like "##.##.####" Then
            Dim DateReturn As Date
            If Date.TryParse(Value, DateReturn) Then
                Return DateReturn
            End If
        End If
        Return Nothing
    End Function


End Class

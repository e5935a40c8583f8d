Imports System.Windows.Data
Imports ISH.IO

''' <summary>
''' Klasse die Werte Formeln auswertet.
''' </summary>
''' <remarks></remarks>   
Public Class FormulaEvaluatorConverter
    Implements IValueConverter
    Implements IMultiValueConverter

#Region "IValueConverter Member"

    Public Overloads Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            ' The parameter holds the formula, and the bound value is available in it as variable
            ' "x", passed unparsed. Errors are swallowed and give Nothing.
            If value IsNot Nothing AndAlso parameter IsNot Nothing AndAlso TypeOf parameter Is String AndAlso parameter <> String.Empty Then
                Dim Eval As New ISH.Evaluator()
                Eval.AddVariable("x", value)
                Return Eval.Eval(CType(parameter, String))
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function


#End Region

#Region "IMultiValueConverter Member"
    ''' <summary>
    ''' Konvertieren von Werten.
    ''' </summary>
    ''' <param name="values"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks>Macht die Konvertierung um mehere Werte möglich. In den Paramtern wird die Formel mitgegebn. </remarks>
    Public Overloads Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Try
            ' Values are bound to variables by position: values(0) is "a", values(1) is "b", and
            ' so on. From the 27th value on, the names run past "z".
            If values IsNot Nothing AndAlso values.Length > 0 AndAlso parameter IsNot Nothing AndAlso TypeOf parameter Is String AndAlso parameter <> String.Empty Then
                Dim Eval As New ISH.Evaluator()
                For i As Integer = 0 To values.Length - 1
                    Dim v As Double = 0
                    ' Double.TryParse uses the current culture. A value that does not parse is
                    ' passed as 0; a Nothing value throws and results in Nothing.
                    Double.TryParse(values(i).ToString, v)
                    Eval.AddVariable(Chr(97 + i).ToString, v)
                Next
                Return Eval.Eval(CType(parameter, String))
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Nicht implementiert.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' The converter only works one way; nothing is written back.
        Return Nothing
    End Function
    ''' <summary>
    ''' Konvertieren zurück.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetTypes"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
#End Region
End Class

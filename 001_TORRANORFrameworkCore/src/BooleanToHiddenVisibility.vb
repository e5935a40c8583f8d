Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Mit diesem Converter können Boolean-Werte in einen Visibility-Wert umgewandelt werden und umgekehrt, wobei im Gegensatz zum 
''' Framework-Konverter hier bei false popup und Group collapsed wird.
''' </summary>
''' <remarks></remarks>
Public Class BooleanToHiddenVisibility
    Implements IValueConverter
    ''' <summary>
    ''' Wandelt einen <see cref="Boolean" />-Wert in einen <see cref="Visibility" />-Wert um
    ''' </summary>
    ''' <param name="value">Der zu konvertierende <see cref="Boolean" /></param>
    ''' <param name="targetType">Der Ziel-Datentyp</param>
    ''' <param name="parameter">Falls gesetzt, wird ein true mit <see cref="Visibility">Visibility.Collapsed</see> verglichen, false mit <see cref="Visibility.Visible">Visibility.Visible</see>.</param>
    ''' <param name="culture">Das zu verwendende CultureInfo-Objekt</param>
    ''' <returns>Der umgewandelte Visibility-Wert</returns>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
        ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Visible is the result whenever parsing throws, for example for Nothing or for a string
        ' that is not "True" or "False".
        Dim result_Visibility As Visibility = Visibility.Visible

        Try
            ' Parsing the string form accepts both Boolean values and the strings "True" and
            ' "False".
            If (Boolean.Parse(value.ToString())) Then
                ' Any non-Nothing parameter inverts the mapping; its value is never read. Example:
                ' True with parameter "x" gives Collapsed.
                result_Visibility = If(parameter Is Nothing, Visibility.Visible, Visibility.Collapsed)
            Else
                result_Visibility = If(parameter Is Nothing, Visibility.Collapsed, Visibility.Visible)
            End If
        Catch ex As Exception

        End Try

        Return result_Visibility
    End Function
    ' Convert

    ''' <summary>
    ''' Wandelt einen <see cref="Visibility" />-Wert in einen <see cref="Boolean" />-Wert um
    ''' </summary>
    ''' <param name="value">Der zu konvertierende <see cref="Visibility" /></param>
    ''' <param name="targetType">Der Ziel-Datentyp</param>
    ''' <param name="parameter">Optional</param>
    ''' <param name="culture">Das zu verwendende CultureInfo-Objekt</param>
    ''' <returns>Der umgewandelte Boolean-Wert</returns>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
        ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The value is passed back unchanged, without converting it to Boolean.
        Return value
    End Function
    ' ConvertBack
End Class

' Converts between six-character time strings and Date values that carry today's date. The first
' two characters are the hour, the next two the minutes, and the last two the seconds. The
' instance methods serve bindings, and ConvertS and ConvertBackS do the same work for code. The
' back direction takes the last six characters of the FMCommon.ToX14Date text.
Imports System.Globalization
Imports ISH
Imports ISH.BLL
Imports System.Windows.Data

''' <summary>
''' Konvertiert einen X6-Zeitsring in ein Datum.
''' </summary>
''' <remarks></remarks>    
Public Class X6TimeToDateConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim result As Object
        ' Only text of exactly six characters is parsed; "143005" becomes today at 14:30:05.
        ' Non-digits, or an hour, minute or second out of range, make CInt or the Date constructor
        ' throw.
        If value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso value.ToString.Length = 6 Then
            result = New Date(Now.Year, Now.Month, Now.Day, CInt(value.ToString.Substring(0, 2)), CInt(value.ToString.Substring(2, 2)), CInt(value.ToString.Substring(4, 2)))
        Else
            result = Nothing
        End If
        Return result
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim result As Object
        If value IsNot Nothing AndAlso TypeOf (value) Is Date Then
            ' Takes the time part as the last six characters of the ToX14Date text; any value that
            ' is not a Date gives an empty string.
            result = Right(FMCommon.ToX14Date(CType(value, Date)), 6)
        Else
            result = ""
        End If
        Return result
    End Function

    Public Shared Function ConvertS(ByVal value As Object) As Date
        Dim result As Date
        ' Unlike Convert, this accepts only String input; any other type, DBNull included, returns
        ' Nothing, which for a Date is Date.MinValue.
        If TypeOf (value) Is String AndAlso value.ToString.Length = 6 Then
            result = New Date(Now.Year, Now.Month, Now.Day, CInt(value.ToString.Substring(0, 2)), CInt(value.ToString.Substring(2, 2)), CInt(value.ToString.Substring(4, 2)))
        Else
            result = Nothing
        End If
        Return result
    End Function
    ''' <summary>
    ''' Konvertieren in X6 Zeit.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertBackS(ByVal value As Object) As String
        Dim result As String
        If value IsNot Nothing AndAlso TypeOf (value) Is Date Then
            result = Right(BLL.FMCommon.ToX14Date(value), 6)
        Else
            result = ""
        End If
        Return result
    End Function

End Class

' Turns a semicolon-separated list of PNR values into display text with one entry per line. Each
' entry is resolved through FMCommon.GetIdentFromPNR against the "DRARALIO_SQLServer" data source.
' The conversion is one-way, since ConvertBack returns Nothing.
Imports System.Globalization
Imports System.Windows.Data
Imports ISH


''' <summary>
''' Konvertiert eine Liste von PNc zu einen Klartext.
''' </summary>
''' <remarks></remarks>   
Public Class PNRNameConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim result As String = ""
        ' DBNull and empty input return an empty string.
        If Not IsDBNull(value) AndAlso value <> String.Empty Then
            Dim tmp() As String = value.ToString().Split(";")
            For Each strPNr In tmp
                ' Empty segments, as from "A;;B" or a trailing semicolon, are skipped.
                If strPNr <> String.Empty Then
                    Dim PNRName = BLL.FMCommon.GetIdentFromPNR(XMLStructure.XMLProject.ActiveProject.GetDataSource("DRARALIO_SQLServer"), strPNr)
                    If PNRName <> String.Empty Then
                        result &= PNRName & vbNewLine
                    Else
                        ' When the lookup returns empty, the raw PNR is shown instead, so no entry
                        ' is dropped.
                        result &= strPNr & vbNewLine
                    End If
                End If
            Next
            ' Removes the line break after the last entry, so "A;B" gives two lines with no blank
            ' line at the end.
            result = result.Trim(vbNewLine.toCharArray())
        End If
        Return result
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

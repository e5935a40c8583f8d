' Looks up the person rows for a grave key with DBlayerBest.SelectPersonForGrab, using
' BestattungModule.m_ds and a Guid taken from the converter parameter. It then turns the DATE_TO
' of the first row into the remaining term through FMCommon.FromX14Date and
' FMCommon.TimeSpanToDate, measured from Now.
Imports System.Windows.Data
Imports ISH.BLL
Imports TORRANOR.Framework.Core.ModuleLayers.Best

Public Class LaufzeitConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If Not IsDBNull(value) AndAlso value <> String.Empty Then
            ' The parameter must hold Guid text; otherwise New Guid throws, and a missing
            ' parameter fails on ToString.
            Dim dt As DataTable = DBlayerBest.SelectPersonForGrab(BestattungModule.m_ds, CStr(value), New Guid(parameter.ToString()))
            Dim AuswahlEndDatum As Date
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' Only the first returned row is used, even when several match.
                With dt.Rows(0)

                    If Not IsDBNull(.Item("DATE_TO")) Then
                        AuswahlEndDatum = FMCommon.FromX14Date(.Item("DATE_TO"))
                        Dim Jahre As Integer = 0
                        Dim Monate As Integer = 0
                        Dim Tage As Integer = 0
                        Return FMCommon.TimeSpanToDate(AuswahlEndDatum, Now, Jahre, Monate, Tage)
                    End If

                End With
            End If
        End If
        ' Empty input, no matching row or a null DATE_TO all return Nothing.
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

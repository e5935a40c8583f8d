' Stand-in for the host's room converter (ISH.BLL.RaumConverter), which shows a room id (RKV_ID) as
' the room's number and use from rkv.QRR_RAUM of the active project's data source, and for the
' viewer's zoom to a floor, which this stand-in without a viewer leaves as it is.
Namespace ISH.BLL

    Public Class RaumConverter
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim ds = ISH.XMLStructure.XMLProject.ActiveProject?.DefaultDataSource
            If ds Is Nothing OrElse value Is Nothing Then Return value
            Dim dt = ds.RunQuery("SELECT TUERSNR, NUTZUNG FROM rkv.QRR_RAUM WHERE RKV_ID=@id", ds.GetNewParameter("@id", value.ToString))
            If dt.Rows.Count = 0 Then Return value.ToString
            Return (dt.Rows(0)("TUERSNR").ToString & " " & dt.Rows(0)("NUTZUNG").ToString).Trim
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    Partial Public Class FMCommon
        ''' <summary>The host's viewer shows the floor of the element; there is no viewer here.</summary>
        Public Shared Sub ZoomToElement(rkvId As String, pluginManager As ISH.PlugInLib.PlugInManager, caller As String)
        End Sub
    End Class

End Namespace

' Stand-in for the host's room converter (ISH.BLL.RaumConverter), which shows a room id (RKV_ID) as
' the room's number and use from rkv.QRR_RAUM of the active project's data source, and for the
' viewer's zoom to a floor, which this stand-in without a viewer leaves as it is, and for the counts
' of a contract's element assignments (dbo.T_PM_DOC_HID_ASSIGN).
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

    Partial Public Class FMProzessDokumente
        ''' <summary>How many elements the contract is assigned to.</summary>
        Public Shared Function SelectMDocHIDAssignCount(ds As ISH.XMLStructure.ISHDataSource, vertragsId As Integer) As Integer
            Return CInt(ds.GetValue("SELECT COUNT(*) FROM T_PM_DOC_HID_ASSIGN WHERE VERTRAGSID=@id", ds.GetNewParameter("@id", vertragsId)))
        End Function

        ''' <summary>True when maintenance (WI) assigned the contract: its assignment carries the WI assign's id.</summary>
        Public Shared Function IsWIDocument(ds As ISH.XMLStructure.ISHDataSource, vertragsId As Integer) As Boolean
            Return CInt(ds.GetValue("SELECT COUNT(*) FROM T_PM_DOC_HID_ASSIGN WHERE VERTRAGSID=@id AND ASSIGN_UID IS NOT NULL", ds.GetNewParameter("@id", vertragsId))) > 0
        End Function

        ''' <summary>The tab header's count: the contracts assigned to the element.</summary>
        Public Shared Function GetHeaderForVertrag(ds As ISH.XMLStructure.ISHDataSource, hid As String) As String
            Return GetAssignedPMDocFromHID(ds, hid).Count.ToString
        End Function
    End Class

    Partial Public Class FMCommon
        ''' <summary>The host's viewer shows the floor of the element; there is no viewer here.</summary>
        Public Shared Sub ZoomToElement(rkvId As String, pluginManager As ISH.PlugInLib.PlugInManager, caller As String)
        End Sub
    End Class

End Namespace

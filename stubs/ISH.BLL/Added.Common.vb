' Stand-in for the host's room converter (ISH.BLL.RaumConverter), which shows a room id (RKV_ID) as
' the room's number and use from rkv.QRR_RAUM of the active project's data source, and for the
' viewer's zoom to a floor, which this stand-in without a viewer leaves as it is, and for the counts
' of a contract's element assignments (dbo.T_PM_DOC_HID_ASSIGN), the text of an order state
' (dbo.ATV_Status), the personnel number of a host user (dbo.T_FMS_USER),
' and the environmental register: its catalogues (dbo.T_UMW_KATALOG: reference catalogues without a
' site, a site's registers with the catalogue they follow) and the site assignment dialog of an item.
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

    Public Class StatusTextConverter
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Dim ds = ISH.XMLStructure.XMLProject.ActiveProject?.DefaultDataSource
            If ds Is Nothing OrElse Not FMCommon.IsSomething(value) Then Return value
            Dim text = ds.GetValue("SELECT StatusText FROM ATV_Status WHERE StatusNum=@num", ds.GetNewParameter("@num", value))
            Return If(FMCommon.IsSomething(text), text, value)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    Public Class FMUmweltRechtsregisterLayer
        ''' <summary>The reference catalogues.</summary>
        Public Shared Function SelectRechtsregisterRef(ds As ISH.XMLStructure.ISHDataSource) As DataTable
            Return ds.RunQuery("SELECT AUTOID AS AutoId, NAME FROM T_UMW_KATALOG WHERE LIEGID IS NULL ORDER BY NAME")
        End Function

        ''' <summary>The registers of a site (the HID's first part), oldest first.</summary>
        Public Shared Function SelectRechtsregisterIns(ds As ISH.XMLStructure.ISHDataSource, liegId As String) As DataTable
            Return ds.RunQuery("SELECT AUTOID AS AutoId, NAME, CATALOGIDREF AS CatalogIdRef, GUELTIGBIS AS gueltigbis FROM T_UMW_KATALOG WHERE LIEGID=@lieg ORDER BY GUELTIGBIS",
                               ds.GetNewParameter("@lieg", liegId))
        End Function
    End Class

    ''' <summary>Assigns a register item to sites; the host's dialog.</summary>
    Public Class FLiegItemZuw
        Inherits System.Windows.Forms.Form

        Public Enum TableModes
            DefinitionByType
        End Enum

        Public Sub New(ds As ISH.XMLStructure.ISHDataSource, item As Uwm.CatalogItemRightsRef, objectTypeId As Guid, mode As TableModes)
        End Sub
    End Class

    Partial Public Class FMCommon
        ''' <summary>The personnel number of a host user (T_FMS_USER), or the empty string.</summary>
        Public Shared Function GetPNRbyUID(ds As ISH.XMLStructure.ISHDataSource, userId As Integer) As String
            Dim pnr = ds.GetValue("SELECT PNR FROM T_FMS_USER WHERE ID=@id", ds.GetNewParameter("@id", userId))
            Return If(IsSomething(pnr), pnr.ToString, String.Empty)
        End Function

        ''' <summary>The host's viewer shows the floor of the element; there is no viewer here.</summary>
        Public Shared Sub ZoomToElement(rkvId As String, pluginManager As ISH.PlugInLib.PlugInManager, caller As String)
        End Sub
    End Class

End Namespace

Namespace ISH.BLL.Uwm

    ''' <summary>A register item by its database id.</summary>
    Public Class CatalogItemRightsRef
        Public Property DbId As Integer
    End Class

End Namespace

' Stand-in for the host's construction-documentation report helpers (ISH.BLL.Baudoku): the report
' parameter with its plan-image settings and a document's image turned upright and scaled. The plan
' renderer (FMWebPlan: projects, web plan layers, areas and plan images) is the host's and is not
' rebuilt: it finds no plans, areas or images.
Namespace ISH.BLL.Baudoku

    Public Class BaudokuReportParam
        Public Property Settings As New BaudokuReportSettings
    End Class

    Public Class BaudokuReportSettings
        Public Property PlanOverviewDepth As Integer
        Public Property PlanOverviewCadWidth As Double
        Public Property PlanOverviewCadHeight As Double
        Public Property PlanOverviewImgWidth As Integer
        Public Property PlanOverviewImgHeight As Integer
        Public Property PlanSnipCadWidth As Double
        Public Property PlanSnipCadHeight As Double
        Public Property PlanSnipImgWidth As Integer
        Public Property PlanSnipImgHeight As Integer
        Public Property DrawIconMarker As Boolean
    End Class

    ''' <summary>The view of a web plan (its section and scale).</summary>
    Public Class ViewInfo
    End Class

    ''' <summary>An area of a web plan, as its outline.</summary>
    Public Class PlanArea
        Public Property Points As New List(Of ISH.ISHGeometrics.ISHPoint)
    End Class

    Public Class FMWebPlan
        ''' <summary>The renderer finds no project: a row whose name is empty.</summary>
        Public Shared Function GetProjectWithName(ds As ISH.XMLStructure.ISHDataSource, projectId As Object, withArchived As Boolean) As DataRow
            Dim project As New DataTable
            project.Columns.Add("Fullname")
            Return project.NewRow
        End Function

        Public Shared Function GetAreas(ds As ISH.XMLStructure.ISHDataSource, projectId As Object, areaType As Integer, rkvId As String) As List(Of PlanArea)
            Return New List(Of PlanArea)
        End Function

        Public Shared Function SelectWebPlanLayerByPlanId(ds As ISH.XMLStructure.ISHDataSource, planId As Guid) As DataTable
            Return Nothing
        End Function

        Public Shared Function GetViewInfo(ds As ISH.XMLStructure.ISHDataSource, planId As Guid) As ViewInfo
            Return New ViewInfo
        End Function

        Public Shared Function GetPlanOverview(ds As ISH.XMLStructure.ISHDataSource, planId As Guid, layers As Object, depth As Integer, point As ISH.ISHGeometrics.ISHPoint, cadWidth As Double, cadHeight As Double,
                                               imgWidth As Integer, imgHeight As Integer, layerId As Guid, view As ViewInfo, overview As Byte(), withOverview As Boolean) As Tuple(Of Byte(), Byte())
            Return New Tuple(Of Byte(), Byte())(Nothing, Nothing)
        End Function

        Public Shared Function GetPlanImageFromPoint(ds As ISH.XMLStructure.ISHDataSource, planId As Guid, layers As Object, point As ISH.ISHGeometrics.ISHPoint, cadWidth As Double, cadHeight As Double,
                                                     imgWidth As Integer, imgHeight As Integer, drawMarker As Boolean, layerId As Guid, view As ViewInfo) As Byte()
            Return Nothing
        End Function
    End Class

    Public Module BaudokuImages
        ''' <summary>The document's image turned upright by its EXIF orientation and scaled to size
        ''' (a side of 0 keeps the aspect ratio; Nothing keeps the size), as PNG.</summary>
        Public Function GetDocumentImageCorrected(ds As ISH.XMLStructure.ISHDataSource, docId As Integer, size As System.Drawing.Size?) As Byte()
            Using stream = Documents.DocumentHelper.OpenDocumentAsStream(docId, ds, True), image = System.Drawing.Image.FromStream(stream)
                If image.PropertyIdList.Contains(&H112) Then
                    Dim flips = {System.Drawing.RotateFlipType.RotateNoneFlipNone, System.Drawing.RotateFlipType.RotateNoneFlipNone, System.Drawing.RotateFlipType.RotateNoneFlipX,
                                 System.Drawing.RotateFlipType.Rotate180FlipNone, System.Drawing.RotateFlipType.RotateNoneFlipY, System.Drawing.RotateFlipType.Rotate90FlipX,
                                 System.Drawing.RotateFlipType.Rotate90FlipNone, System.Drawing.RotateFlipType.Rotate270FlipX, System.Drawing.RotateFlipType.Rotate270FlipNone}
                    Dim orientation = BitConverter.ToUInt16(image.GetPropertyItem(&H112).Value, 0)
                    If orientation < flips.Length Then image.RotateFlip(flips(orientation))
                End If
                Dim width = If(size.HasValue, size.Value.Width, image.Width), height = If(size.HasValue, size.Value.Height, image.Height)
                If width = 0 Then width = CInt(image.Width * height / image.Height)
                If height = 0 Then height = CInt(image.Height * width / image.Width)
                Using scaled As New System.Drawing.Bitmap(image, width, height), result As New IO.MemoryStream
                    scaled.Save(result, System.Drawing.Imaging.ImageFormat.Png)
                    Return result.ToArray
                End Using
            End Using
        End Function
    End Module

End Namespace

Namespace ISH.BLL.Report

    Partial Public Class ExcelReportConfig
        Public Property BoldHeader As Boolean
        ''' <summary>False: the worksheets start with the data, without a header row.</summary>
        Public Property WriteHeaders As Boolean = True
        Public Property DataStartCell As String = "A1"
    End Class

End Namespace

' Fills in data from stored assignments and plans through two handlers. When the IFC model
' changes, each HID-to-IFC assignment row writes its HID onto the viewer element whose key matches
' the row's ID2. For the inventar_summary report, the incoming table is copied, given extra image
' and name columns, and filled row by row. Each row gets plan and location names, a plan snippet
' and an overview placed at the room's label point from GetAnnPnt, and the still-valid documents
' of its HID. Documents beyond the first become extra rows. Project names, plan layers and
' overviews are cached per call, and extra rows are appended only after the row loop ends.
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports ISH
Imports ISH.BLL.FMBauDoku
Imports Microsoft.Practices.Prism.Modularity
Imports Microsoft.Practices.Prism.Regions
Imports TORRANOR.Framework.Core
Imports ISH.XMLStructure
Imports ISH.PlugInLib
Imports ISH.BLL.DRARALIO
Imports ISH.BLL
Imports ISH.BLL.Baudoku
Imports ISH.ISHGeometrics
Imports ISH.LogHandler
Imports System.Reflection
Imports ISH.BLL.Functions
Imports ISH.DataLayer
Imports ISH.ISH2DEngine

Partial Public Class CommonModule
    Implements IModule

#Region "Sonderfunktionen"
    ''' <summary>
    ''' Walks every assignment type whose left side is keyed by HID and right side by IFC, and skips
    ''' all other assignment kinds. Any exception from loading or writing is caught and shown as an
    ''' error rather than passed to the caller, so elements that already received their HID keep it.
    ''' </summary>
    Private Sub OnIfcModelChanging(ByVal e As TORRANOR.Framework.Core.Events.IfcModelChangedEventArgs)
        Try
            For Each xAssign In m_AppSpace.AssignTypes.Values
                If xAssign.LeftKey = AssignType.AssignSideKeyTypes.HID AndAlso xAssign.RightKey = AssignType.AssignSideKeyTypes.IFC Then
                    Dim dtElementeLaden = TORRANOR.Framework.Core.DataElements.SelectAssigns(m_ds, m_AppSpace, xAssign.Id)
                    If dtElementeLaden IsNot Nothing AndAlso dtElementeLaden.Rows.Count > 0 Then
                        For Each drAssign In dtElementeLaden.Rows
                            ' ID2 holds the IFC element key and ID1 the HID. Rows whose key is not
                            ' in the viewer's element set are ignored without a message.
                            Dim xElementID As String = drAssign("ID2").ToString
                            If e.IfcViewer.Elements.ContainsKey(xElementID) Then
                                e.IfcViewer.Elements(xElementID).SetHid(drAssign("ID1").ToString)
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            LogHandler.ShowError(GetType(CommonModule), "Fehler beim laden der IFC Verweise", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when the lowered report name equals inventar_summary. Like is given no wildcard
    ''' characters here, so it acts as an exact comparison.
    ''' </summary>
    Shared Sub InventarSummaryReport(ByVal sender As Object, ByVal e As UpdateReportDataSetEventArgs)
        If e.ReportName.ToLower Like "inventar_summary" Then
            ' The cast throws if the parameter is not a BaudokuReportParam. Its Settings supply
            ' every size used for the plan images below.
            Dim param = CType(e.Param, BaudokuReportParam)

            ' Copy duplicates both schema and data, so the columns and rows added below never
            ' touch e.Data.
            e.UpdatedData = e.Data.Copy
            ' An empty result skips all enrichment, but AcceptChanges still runs on the copy.
            If e.UpdatedData?.Rows.Count > 0 Then
                Dim dtExtraTable = New List(Of DataRow)


                'Projektübersichten verfügbar machen
                Dim sqlgettemplates = "Select isnull(docid,0) from T_DOC_EXT
where CategoryID = 5 And wid = 15
And Schlagwoerter Like '%Projektuebersicht%'
and rkv_id = @ligid
"

                ' The template lookup is keyed on the first row's LIEGID alone.
                Dim templatedocid = e.Ds.GetValue(sqlgettemplates, e.Ds.GetNewParameter("@ligid", e.UpdatedData.Rows(0)("LIEGID").ToString))
                ' A DBNull result is folded into 0, so the comparison that follows never sees a
                ' null.
                If IsDBNull(templatedocid) OrElse templatedocid = 0 Then
                    templatedocid = 0
                End If
                If templatedocid <> 0 Then
                    GetDocumentImageCorrected(e.Ds, CInt(templatedocid), Nothing)
                End If

                ' Per-call caches hold project names by project id and, for each plan, its layer
                ' id, view info and overview bytes. This way a plan that appears in many rows is
                ' rendered as an overview only once.
                Dim dicGefundeneProjekte As New Dictionary(Of Integer, String)
                Dim dicColorProject As New Dictionary(Of Guid, Tuple(Of Guid, ViewInfo, Byte()))

                ' Each added column is guarded by Contains. A source table that already carries a
                ' column is not given a duplicate, which DataTable would reject.
                If Not e.UpdatedData.Columns.Contains("UebersichtBildGross") Then
                    Dim dcImageSnipGross As New DataColumn("UebersichtBildGross", GetType(Byte()))
                    e.UpdatedData.Columns.Add(dcImageSnipGross)
                End If
                If Not e.UpdatedData.Columns.Contains("UebersichtBildKlein") Then
                    Dim dcImageSnipKlein As New DataColumn("UebersichtBildKlein", GetType(Byte()))
                    e.UpdatedData.Columns.Add(dcImageSnipKlein)
                End If

#Region "VedocInfo"

                If Not e.UpdatedData.Columns.Contains("Plan_Name") Then
                    Dim dcVedocInfo_Plan_Name = New DataColumn("Plan_Name", GetType(String))
                    e.UpdatedData.Columns.Add(dcVedocInfo_Plan_Name)
                End If
                If Not e.UpdatedData.Columns.Contains("Standort_Name") Then
                    Dim dcVedocInfo_Standort_Name = New DataColumn("Standort_Name", GetType(String))
                    e.UpdatedData.Columns.Add(dcVedocInfo_Standort_Name)
                End If

                If Not e.UpdatedData.Columns.Contains("PinUrlQR") Then
                    Dim dcPinUrlQR = New DataColumn("PinUrlQR", GetType(Byte()))
                    e.UpdatedData.Columns.Add(dcPinUrlQR)
                End If
                If Not e.UpdatedData.Columns.Contains("MangelNr") Then
                    Dim dcMangelNr = New DataColumn("MangelNr", GetType(String))
                    e.UpdatedData.Columns.Add(dcMangelNr)
                End If

                If Not e.UpdatedData.Columns.Contains("PinUrl") Then
                    Dim dcPinUrl = New DataColumn("PinUrl", GetType(String))
                    e.UpdatedData.Columns.Add(dcPinUrl)
                End If
                If Not e.UpdatedData.Columns.Contains("BildLR") Then
                    Dim dcBildLR = New DataColumn("BildLR", GetType(String))
                    e.UpdatedData.Columns.Add(dcBildLR)
                End If

                If Not e.UpdatedData.Columns.Contains("bild1Name") Then
                    Dim dcAnderenMaengelNummern = New DataColumn("bild1Name", GetType(String))
                    e.UpdatedData.Columns.Add(dcAnderenMaengelNummern)
                End If
                If Not e.UpdatedData.Columns.Contains("bild1") Then
                    Dim dcbild1 = New DataColumn("bild1", GetType(Byte()))
                    e.UpdatedData.Columns.Add(dcbild1)
                End If


                'bild1
                Dim sqlDateienController = "Select doc.id, doc.crdat, HID from ixDoc doc
inner join T_DOC_EXT ext on ext.DocID = doc.ID
where HID in (select PNR from dbo.spSplitString(@HID, ';')) and isnull(LaufzeitBis,DATEADD(DAY, 1, GETDATE())) > GETDATE()
"

                ' The distinct HIDs of all rows become one semicolon-joined parameter. The
                ' separator must match the one passed to spSplitString in the query.
                Dim hids As New HashSet(Of String)
                For Each dr In e.UpdatedData.Rows
                    If Not hids.Contains(dr("HID").ToString) Then
                        hids.Add(dr("HID").ToString)
                    End If
                Next
                ' With no HIDs, DBNull is sent instead of a list. The query keeps only documents
                ' whose LaufzeitBis lies in the future, and a null LaufzeitBis is treated as
                ' tomorrow, so undated documents always count.
                Dim dtImagesController = e.Ds.RunQuery(sqlDateienController, e.Ds.GetNewParameter("@HID", If(hids.Count <= 0, DBNull.Value, String.Join(";", hids))))

                ' Groups the returned document rows by HID in query order, so each report row
                ' finds its documents with one lookup.
                Dim dictImagesController = New Dictionary(Of String, List(Of DataRow))
                If dtImagesController?.Rows.Count > 0 Then
                    For Each dr In dtImagesController.Rows
                        Dim xKey = dr("HID").ToString
                        If Not dictImagesController.ContainsKey(xKey) Then dictImagesController.Add(xKey, New List(Of DataRow))
                        dictImagesController(xKey).Add(dr)
                    Next
                End If
                'bild1

#End Region


                ' Caches each plan's web-plan layer table so it is queried at most once per call.
                Dim dicPlaene As New Dictionary(Of Guid, DataTable)
                For Each dr As DataRow In e.UpdatedData.Rows
                    If Not IsDBNull(dr("PROJECT_ID")) Then
                        Dim drkey = dr("PROJECT_ID")

                        ' The full name is fetched once per project id, and later rows reuse the
                        ' cached name.
                        If Not dicGefundeneProjekte.ContainsKey(drkey) Then
                            dicGefundeneProjekte.Add(drkey, FMWebPlan.GetProjectWithName(e.Ds, drkey, False)("Fullname").ToString)
                        End If
                        dr("Plan_Name") = dicGefundeneProjekte(drkey)
                    End If

                    If Not IsDBNull(dr("RKV_ID")) Then
                        dr("Standort_Name") = FMWebLayer.GetStandortForRaumID(e.Ds, dr("RKV_ID"))
                    End If

                    If Not IsDBNull(dr("PLAN_ID")) Then
                        Dim planid = CType(dr("PLAN_ID"), Guid)
                        ' X and Y must be non-null here because CDbl of DBNull throws. PLAN_ID
                        ' must likewise be a Guid.
                        Dim mangelpnt = New ISHPoint(CDbl(dr("X")), CDbl(dr("Y")))
                        Dim areas = FMWebPlan.GetAreas(e.Ds, dr("PROJECT_ID"), 49, dr("RKV_ID").ToString)
                        ' The row's X/Y is replaced by the label point of the first area found
                        ' for its room. When no candidate qualifies, the row's X/Y is kept.
                        If areas?.Count > 0 Then
                            ' Passing False makes GetAnnPnt recompute instead of returning the
                            ' point it stored for an earlier row.
                            Dim annPnt = GetAnnPnt(areas(0).Points.ToArray(), False)
                            If annPnt IsNot Nothing Then mangelpnt = annPnt
                        End If

                        'Projekt Übersicht speichern
                        If Not dicColorProject.ContainsKey(planid) Then
                            If Not dicPlaene.ContainsKey(planid) Then
                                dicPlaene.Add(planid, FMWebPlan.SelectWebPlanLayerByPlanId(e.Ds, planid))
                            End If

                            Dim dtvedoclayers = dicPlaene(planid)
                            ' A plan without web-plan layer rows gets no cache entry, so its rows
                            ' get no overview or snippet image.
                            If dtvedoclayers?.Rows.Count > 0 Then
                                Dim dtvedoclayerRow As DataRow = dtvedoclayers.Rows(0)
                                Dim vedoclayerid = CType(dtvedoclayerRow("layer_id"), Guid)
                                Dim vedocviewinfo = FMWebPlan.GetViewInfo(e.Ds, planid)

                                ' With True as the last argument, the overview is built around the
                                ' point of the first row that reaches this plan. Only Item2 is
                                ' kept, as the base that later rows of the same plan reuse.
                                Dim planoverviews = FMWebPlan.GetPlanOverview(e.Ds, planid, Nothing, param.Settings.PlanOverviewDepth, mangelpnt, param.Settings.PlanOverviewCadWidth, param.Settings.PlanOverviewCadHeight, param.Settings.PlanOverviewImgWidth, param.Settings.PlanOverviewImgHeight, vedoclayerid, vedocviewinfo, Nothing, True)

                                dicColorProject.Add(planid, New Tuple(Of Guid, ViewInfo, Byte())(vedoclayerid, vedocviewinfo, planoverviews.Item2))
                            End If
                        End If

                        ' Each row gets its own snippet around its point. Its small overview is
                        ' derived from the cached base by passing it in with False, and only Item1
                        ' of that result is stored.
                        If dicColorProject.ContainsKey(planid) Then
                            Dim vedoclayerid = dicColorProject(planid).Item1
                            Dim vedocviewinfo = dicColorProject(planid).Item2
                            Dim planoverviews = dicColorProject(planid).Item3
                            Dim planImageSnipGross = FMWebPlan.GetPlanImageFromPoint(e.Ds, planid, Nothing, mangelpnt, param.Settings.PlanSnipCadWidth, param.Settings.PlanSnipCadHeight, param.Settings.PlanSnipImgWidth, param.Settings.PlanSnipImgHeight, param.Settings.DrawIconMarker, vedoclayerid, vedocviewinfo)
                            Dim planImageUebersichtKlein = FMWebPlan.GetPlanOverview(e.Ds, planid, Nothing, param.Settings.PlanOverviewDepth, mangelpnt, param.Settings.PlanOverviewCadWidth, param.Settings.PlanOverviewCadHeight, param.Settings.PlanOverviewImgWidth, param.Settings.PlanOverviewImgHeight, vedoclayerid, vedocviewinfo, planoverviews, False)
                            dr("UebersichtBildGross") = planImageSnipGross
                            dr("UebersichtBildKlein") = planImageUebersichtKlein.Item1
                        End If
                    End If


                    ' lfd counts this HID's documents from 1. It decides whether the existing row
                    ' is reused and what BildLR holds: odd counts give 1 and even counts give 2,
                    ' so documents 1, 2, 3 get 1, 2, 1.
                    Dim lfd As Integer = 0
                    If dictImagesController.ContainsKey(dr("HID").ToString) Then
                        For Each drcc As DataRow In dictImagesController(dr("HID").ToString)
                            lfd += 1
                            ' Single quotes in the HID are doubled so it can sit inside the
                            ' filter literal. The first document of the HID is written to the
                            ' first matching row, and each further document gets a new row.
                            Dim drExistingControllers = e.UpdatedData.Select($"HID = '{dr("HID").ToString.Replace("'", "''")}'")
                            If drExistingControllers.Length > 0 AndAlso lfd = 1 Then
                                ' The image is requested with size 0 by 1000. The creation time is
                                ' formatted as year.month.day hours:minutes in 24-hour form.
                                drExistingControllers(0)("bild1") = GetDocumentImageCorrected(e.Ds, CInt(drcc("id")), New Drawing.Size(0, 1000))
                                drExistingControllers(0)("bild1Name") = CDate(drcc("CRDAT")).ToString("yyyy.MM.dd HH:mm")
                                ' BildLR is a String column, so the integer is stored as its text.
                                drExistingControllers(0)("BildLR") = If(lfd Mod 2 = 0, 2, 1)
                            Else
                                ' New rows carry only HID and the image fields, and every other
                                ' column keeps its default. They are collected instead of added
                                ' here, because adding to Rows while For Each walks it breaks the
                                ' enumeration.
                                Dim newRow = e.UpdatedData.NewRow
                                newRow("HID") = dr("HID")


                                newRow("bild1") = GetDocumentImageCorrected(e.Ds, CInt(drcc("id")), New Drawing.Size(0, 1000))
                                newRow("bild1Name") = CDate(drcc("CRDAT")).ToString("yyyy.MM.dd HH:mm")
                                newRow("BildLR") = If(lfd Mod 2 = 0, 2, 1)
                                dtExtraTable.Add(newRow)
                            End If
                        Next
                    End If
                Next
                ' Extra rows are appended only after the outer loop has finished, for that same
                ' enumeration reason.
                For Each xrow In dtExtraTable
                    e.UpdatedData.Rows.Add(xrow)
                Next
                ' This column is added after all rows exist, and its DefaultValue, the current
                ' user's name, fills Ersteller for every row.
                Dim dcErsteller As New DataColumn
                dcErsteller.DataType = Type.GetType("System.String")
                dcErsteller.DefaultValue = PlugInManager.Instance.SecurityProvider.CurrentUser.Name
                dcErsteller.Unique = False
                dcErsteller.ColumnName = "Ersteller"
                e.UpdatedData.Columns.Add(dcErsteller)
            End If
            ' Marks every row, appended ones included, as unchanged, so the copy holds no pending
            ' edits.
            e.UpdatedData.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Picks a label point inside a polygon. Each edge midpoint is pushed along the two opposite
    ''' directions that PointNormalDist yields, each ray is cut at the polygon boundary, and the
    ''' point midway to that hit becomes a candidate. The winner is kept in a Static that is shared
    ''' by every call for the life of the process. When isReadonly is True and a point is already
    ''' stored, the points argument is ignored and that point is returned.
    ''' </summary>
    Private Shared Function GetAnnPnt(ByVal points As ISHPoint(), ByVal isReadonly As Boolean) As ISHPoint
        Static lastPoint As ISHPoint = Nothing

        ' Recomputes when asked to or when nothing is stored yet. The result overwrites the stored
        ' point, even when it is Nothing.
        If isReadonly = False OrElse lastPoint Is Nothing Then
            Dim potAnnPnts As New List(Of ISHPoint)

            Dim ext = ISH2DEngine.Math.Math.Extends(points)
            ' The distance between the two points returned by Extends is used as the length of
            ' every ray cast from an edge midpoint.
            Dim maxExtensionLen = ISH2DEngine.Math.Math.GetDist2d(ext(0), ext(1))

            'Alle passenden Mittelpunkte sammeln
            For i = 0 To points.Length - 1
                ' The Mod closes the ring. For a four-point polygon, i = 3 pairs point 3 with
                ' point 0, so the last edge is visited too.
                Dim midPnt = ISH2DEngine.Math.Math.GetMidPoint(points(i), points((i + 1) Mod points.Length))
                Dim ang = ISH2DEngine.Math.Math.AngleFromXAxis(points(i), points((i + 1) Mod points.Length))

                Dim x1 = ISH2DEngine.Math.Math.PointNormalDist(midPnt, ang, maxExtensionLen)
                Dim x2 = ISH2DEngine.Math.Math.PointNormalDist(midPnt, ang + System.Math.PI, maxExtensionLen)

                Dim normalLine(0 To 1) As ISHPoint
                normalLine(0) = midPnt
                normalLine(1) = x2
                ' Each ray's far end is replaced by where it meets the polygon, or by Nothing when
                ' IntersectionWithArea finds no hit.
                x2 = ISH2DEngine.Math.Math.IntersectionWithArea(normalLine, points)
                normalLine(0) = midPnt
                normalLine(1) = x1
                x1 = ISH2DEngine.Math.Math.IntersectionWithArea(normalLine, points)

                ' With one hit, the candidate is the point midway toward it. With two hits, a
                ' midway point is dropped when PointInArea returns 0 for it, and of the survivors
                ' the one nearer the edge midpoint wins. Equal distances pick the x2 side.
                Dim annPtn As ISHPoint
                If x2 Is Nothing AndAlso x1 IsNot Nothing Then
                    annPtn = ISH2DEngine.Math.Math.GetMidPoint(midPnt, x1)
                ElseIf x2 IsNot Nothing AndAlso x1 Is Nothing Then
                    annPtn = ISH2DEngine.Math.Math.GetMidPoint(midPnt, x2)
                ElseIf x2 Is Nothing AndAlso x1 Is Nothing Then
                    annPtn = Nothing
                Else
                    Dim x3 = ISH2DEngine.Math.Math.GetMidPoint(midPnt, x1)
                    If x3 IsNot Nothing AndAlso ISH2DEngine.Math.Math.PointInArea(x3, points) = 0 Then x3 = Nothing
                    Dim x4 = ISH2DEngine.Math.Math.GetMidPoint(midPnt, x2)
                    If x4 IsNot Nothing AndAlso ISH2DEngine.Math.Math.PointInArea(x4, points) = 0 Then x4 = Nothing
                    If x3 Is Nothing AndAlso x4 Is Nothing Then
                        annPtn = Nothing
                    ElseIf x3 Is Nothing AndAlso x4 IsNot Nothing Then
                        annPtn = x4
                    ElseIf x4 Is Nothing AndAlso x3 IsNot Nothing Then
                        annPtn = x3
                    ElseIf ISH2DEngine.Math.Math.GetDist2d(midPnt, x3) < ISH2DEngine.Math.Math.GetDist2d(midPnt, x4) Then
                        annPtn = x3
                    Else
                        annPtn = x4
                    End If
                End If

                If annPtn IsNot Nothing Then potAnnPnts.Add(annPtn)
            Next

            ' The first pass scores each candidate with GetPntBewertung and tracks the highest
            ' score, starting from 0, so scores at or below 0 never raise it.
            Dim bestBewertung As Double = 0
            Dim bestAnnPnt As ISHPoint = Nothing
            Dim hoechsteBewertungPnts As New List(Of ISHPoint)
            Dim bewertungen As New List(Of Double)
            For Each potAnnPnt In potAnnPnts
                Dim bewertung = ISH2DEngine.Math.Math.GetPntBewertung(potAnnPnt, points)
                bewertungen.Add(bewertung)
                If bewertung > bestBewertung Then bestBewertung = bewertung
            Next
            ' The 90% threshold compares against the best score of all candidates.
            ' Scores 10, 5, 9.5 keep 10 and 9.5, and scores 1 then 10 keep only 10. Only
            ' scores above 0 are kept.
            For j As Integer = 0 To potAnnPnts.Count - 1
                If bewertungen(j) > 0.9 * bestBewertung Then hoechsteBewertungPnts.Add(potAnnPnts(j))
            Next
            ' Reset so the same variable can hold the best secondary score.
            bestBewertung = 0
            ' A single front-runner is taken directly. Otherwise GetPntBewertung3 with 40 breaks
            ' the tie, and the first strictly positive highest score wins. An empty list, or
            ' scores all at or below 0, leave the stored point as Nothing.
            If hoechsteBewertungPnts.Count = 1 Then
                lastPoint = hoechsteBewertungPnts(0)
            Else
                For Each potAnnPnt In hoechsteBewertungPnts
                    Dim bewertung = ISH2DEngine.Math.Math.GetPntBewertung3(potAnnPnt, points, 40)
                    If bewertung > bestBewertung Then
                        bestAnnPnt = potAnnPnt
                        bestBewertung = bewertung
                    End If
                Next
                lastPoint = bestAnnPnt
            End If

        End If

        ' The returned point may be Nothing, so callers must check for it.
        Return lastPoint
    End Function
#End Region

End Class

' Shows rows of ISH_TORRANOR.OT_HW_HINWEISPFEILER, joined with PIDX, as script icons on a map
' document named STADTPLAN, and handles their painting, hit testing and selection. The constructor
' registers the handler and subscribes to command events. OnXmlDocChanged and matching save
' commands call DrawIcons, which queries rows and builds one ISHGScriptIcon per HID. Each icon
' gets a TagDataHinweisScript holding its row and a HINWEISPFEILER theme node. Draw reads that tag
' on every paint, caches per HID whether any linked sign is a "schaukasten", and writes the
' painted pixel rectangle back into the tag, which GetBounds and PointInObject then read.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports ISH.ISHGeometrics
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.Math
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports Microsoft.Practices.Prism.Events


Public Class HinweispfeilerScriptIconHandler
    Inherits TorranorScriptIconHandler

    ''' <summary>
    ''' Data source given to the constructor and used by every query here; OnXmlDocChanged passes it
    ''' instead of its own ds parameter.
    ''' </summary>
    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Per-icon state kept in ISHGScriptIcon.Tag: Row supplies HID, X, Y and theme values; Bounds
    ''' is the last painted rectangle in screen pixels and stays empty until the first Draw.
    ''' </summary>
    Private Class TagDataHinweisScript
        Public Property Row As DataRow
        Public Property Bounds As RectangleF

        Public Sub New(ByVal row As DataRow, bounds As RectangleF)
            Me.Row = row
            Me.Bounds = bounds
        End Sub
    End Class

    ''' <summary>
    ''' Passed to the base class and also written to each icon's ScriptName in DrawIcons.
    ''' </summary>
    Public Const HandlerName As String = "TORRANOR_HW_HINWEISPFEILER"

    Public Sub New(ds As ISHDataSource, ev As IEventAggregator)
        MyBase.New(HandlerName, "Hinweispfeilerdarsteller")

        m_ds = ds
        ISHGScriptIconManager.RegisterHandler(Me)

        ' OnCommandExecuted redraws a single element after it is saved.
        ev.GetEvent(Of CommandExecutedEvent).Subscribe(New Action(Of CommandExecutedEventArgs)(AddressOf OnCommandExecuted))
    End Sub

    Public Overrides Sub OnXmlDocChanged(xmlDoc As XMLDoc, ds As ISHDataSource, appSpace As ApplicationSpace)
        Try
            ' Without an application space or the HW_ShowMap permission, nothing is drawn.
            If appSpace Is Nothing OrElse Not appSpace.SecurityProvider.IsCommandAviable(Commands.HW_ShowMap) Then Return

            Dim Path = IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(xmlDoc.XMLPath))

            ' A Nothing row means a full reload: every themed icon is removed before redrawing.
            DrawIcons(m_ds, Nothing, xmlDoc)
        Catch ex As Exception
            Call LogHandler.ShowError(GetType(BaumScriptIconHandler), "Fehler beim laden der Baumkatasterdaten.", ex)
        End Try
    End Sub

    Public Sub DrawIcons(ds As ISHDataSource, dr As DataRow, xmlDoc As XMLDoc)
        Try
            ' Strips two extensions, e.g. "Stadtplan.map.xml" becomes "Stadtplan.map", then
            ' "Stadtplan", which matches "STADTPLAN" after ToUpper; any other document is left
            ' untouched.
            Dim Path = IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(xmlDoc.XMLPath))
            If Not Path.ToUpper = "STADTPLAN" Then Return

            Dim sql = "SELECT hw.*,pidx.COMMENT" & vbNewLine
            sql &= "FROM ISH_TORRANOR.OT_HW_HINWEISPFEILER as hw" & vbNewLine
            sql &= "INNER JOIN ISH_TORRANOR.PIDX as pidx on hw.UID = pidx.UID" & vbNewLine
            ' Only PIDX entries in state 10 are drawn; pidx.COMMENT later fills the ANMERKUNG
            ' field.
            sql &= "WHERE pidx.[STATE] = 10" & vbNewLine
            ' With a row whose uid is non-empty, the query is narrowed to that one element; single
            ' quotes in the uid are doubled.
            If dr IsNot Nothing Then If Not dr("uid").ToString = String.Empty Then sql &= "and hw.uid='" & dr("uid").ToString.Replace("'", "''") & "'"

            Dim dt = ds.RunQuery(sql)

            ' With no rows, no icon is removed and nothing is published; only the schaukasten
            ' cache is cleared.
            If dt.Rows.Count > 0 Then
                Call AddTheme()
                ' Both documents stay suspended while icons are removed and added; the Finally
                ' block resumes both even if a row fails.
                xmlDoc.GraphDoc.SuspendAE()
                xmlDoc.SuspendAE()
                Try

                ' Rows sharing a HID produce one icon, built from the first such row in query
                ' order.
                Dim drawnHIDs As New HashSet(Of String)

                ' Every icon with the HINWEISPFEILER theme is removed before the rows in dt are
                ' drawn again, unless dt was narrowed to one uid.
                If dr Is Nothing OrElse dr("uid").ToString = String.Empty Then
                ' ToList copies the matches first, so removing from GraphObjects does not disturb
                ' the enumeration.
                For Each pfeilerIcon As ISHGIcon In (From tBase As ISHGBase In xmlDoc.GraphDoc.GraphObjects Where TypeOf tBase Is ISHGIcon AndAlso
                                  tBase.AttachedObjects IsNot Nothing AndAlso
                                  TypeOf tBase.AttachedObjects Is XMLStructure.ISHGraphNode AndAlso
                                  DirectCast(tBase.AttachedObjects, XMLStructure.ISHGraphNode).ThemeStr = "HINWEISPFEILER"
                                  Select tBase).ToList

                    xmlDoc.GraphDoc.GraphObjects.Remove(pfeilerIcon.GetKey)
                Next
                End If

                For Each dRow As DataRow In dt.Rows
                    If drawnHIDs.Contains(dRow("HID")) Then
                        Continue For
                    End If
                    drawnHIDs.Add(dRow("HID"))

                    Dim y = dRow("Y").ToString
                    Dim x = dRow("X").ToString

                    Dim tmp As Double = 0
                    ' Rows whose X or Y does not parse as Double are skipped; tmp is only a parse
                    ' target, and the point is built from the strings.
                    If Double.TryParse(y, tmp) Then
                        If Double.TryParse(x, tmp) Then
                            Dim uid = dRow("UID").ToString
                            Dim tmpIGI As ISHGScriptIcon

                            ' The uid is the graph key, so any object already stored under it is
                            ' dropped before AddScriptIcon; in the single-uid case this replaces
                            ' the old icon.
                            If xmlDoc.GraphDoc.GraphObjects.ContainsKey(uid) Then
                                xmlDoc.GraphDoc.GraphObjects.Remove(uid)
                            End If

                            tmpIGI = xmlDoc.GraphDoc.AddScriptIcon(dRow("UID").ToString, New ISH.ISHGeometrics.ISHPoint(x, y))


                            tmpIGI.ScriptName = TORRANOR.Module.Common.HinweispfeilerScriptIconHandler.HandlerName
                            ' Bounds starts empty, so GetBounds gives zero width and height until
                            ' Draw has run once.
                            tmpIGI.Tag = New TagDataHinweisScript(dRow, New RectangleF())


                            tmpIGI.HID = dRow("HID").ToString
                            tmpIGI.IsReadonly = True

                            ' Cancels the document rotation, e.g. a document rotated by 30 gives
                            ' the icon -30.
                            If xmlDoc.GraphDoc.Rotation <> 0 Then
                                tmpIGI.Rotation = -xmlDoc.GraphDoc.Rotation
                            End If

                            ' The node links back to the icon via GElement; its ThemeStr is what
                            ' the removal query above matches.
                            Dim tmpGN As New XMLStructure.ISHGraphNode
                            tmpIGI.AttachedObjects = tmpGN
                            tmpGN.GElement = tmpIGI
                            tmpGN.ThemeStr = "HINWEISPFEILER"

                            SetNodeThemeFieldValues(tmpGN, dRow)

                        End If
                    End If
                Next

                Finally
                xmlDoc.GraphDoc.ResumeAE()
                xmlDoc.ResumeAE()
                End Try

                ' Publishes the whole document through the BaseObjectData provider only when that
                ' provider is registered.
                If PlugInManager.Instance.ElementsDataProviders.ContainsKey("BaseObjectData") Then
                    PlugInManager.Instance.ElementsDataProviders("BaseObjectData").PublishAll(xmlDoc)
                End If
            End If

            ' Cleared on every call, so the next Draw queries the sign types again.
            m_IsSchaukasten.Clear()
        Catch ex As Exception
            Call LogHandler.ShowError(GetType(BaumScriptIconHandler), "Fehler beim laden der Baumkatasterdaten.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the HINWEISPFEILER theme to MainXMLDoc only once; its seven VarChar fields must match
    ''' the keys set in SetNodeThemeFieldValues.
    ''' </summary>
    Private Sub AddTheme()
        If Not XMLDoc.MainXMLDoc.Themes.ContainsKey("HINWEISPFEILER") Then
            Dim xTheme As New ISHTheme("HINWEISPFEILER")

            AddField(xTheme, "STRASSE", "STRASSE")
            AddField(xTheme, "HAUSNR", "HAUSNR")
            AddField(xTheme, "STANDORT", "STANDORT")
            AddField(xTheme, "ART", "ART")
            AddField(xTheme, "FOTO_NUMMER", "FOTO_NUMMER")
            AddField(xTheme, "ANMERKUNG", "ANMERKUNG")
            AddField(xTheme, "HID", "HID")

            XMLDoc.MainXMLDoc.Themes.Add(xTheme, xTheme.ThemeName)
        End If
    End Sub
    ''' <summary>
    ''' Builds one row in the theme's field table with name, display name and type VarChar.
    ''' </summary>
    Private Sub AddField(theme As ISHTheme, name As String, displayName As String)
        Dim nRow As DataRow
        nRow = theme.FieldTable.NewRow
        nRow(ISHTheme.ThemeFieldCols.Name) = name
        nRow(ISHTheme.ThemeFieldCols.DisplayName) = displayName
        nRow(ISHTheme.ThemeFieldCols.TypeInt) = ISHTheme.ThemeFieldDataTyp.VarChar
        theme.AddField(nRow)
    End Sub
    ''' <summary>
    ''' Copies row columns into the node's theme values under the field names from AddTheme;
    ''' ANMERKUNG comes from the joined COMMENT column, so the row must contain it.
    ''' </summary>
    Private Sub SetNodeThemeFieldValues(node As XMLStructure.ISHGraphNode, row As DataRow)
        XMLDoc.CurrentXMLDoc.SuspendAE()
        XMLDoc.CurrentXMLDoc.GraphDoc.SuspendAE()

        Dim ftvs As ISHTypeDescriptor
        ftvs = node.ThemeFieldValues
        ftvs("STRASSE") = row("STRASSE").ToString
        ftvs("HAUSNR") = row("HAUSNR").ToString
        ftvs("STANDORT") = row("STANDORT").ToString
        ftvs("ART") = row("ART").ToString
        ftvs("FOTO_NUMMER") = row("FOTO_NUMMER").ToString
        ftvs("ANMERKUNG") = row("COMMENT").ToString
        ftvs("HID") = row("HID").ToString
        XMLDoc.CurrentXMLDoc.ResumeAE()
        XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()
    End Sub


    Private Sub OnCommandExecuted(e As CommandExecutedEventArgs)

        If e.Command.Name = "TORRANOR_Save" Then
            ' Reacts only to saves of a single entry whose PIDX type is HWP_Pfeiler.
            If TypeOf e.Param Is SingleEntryCommandParameter AndAlso DirectCast(e.Param, SingleEntryCommandParameter).PIDXEntry.TypeId = FixedGUIDs.HWP_Pfeiler Then
                Dim param = DirectCast(e.Param, SingleEntryCommandParameter)

                ' Cleared before the redraw so Draw reloads the signs of the saved element.
                m_IsSchaukasten.Clear()

                ' Element already on the map: the narrowed DrawIcons call replaces its icon under
                ' the same key.
                If XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.ContainsKey(param.GUID) Then
                    Dim sIcon = DirectCast(XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects(param.GUID), ISHGScriptIcon)
                    Dim pidx = DataElements.SelectElement(m_ds, param.GUID, "")
                    Dim row = DataElements.SelectFullElement(m_ds, pidx)

                    DrawIcons(m_ds, row, XMLDoc.CurrentXMLDoc)

                    DirectCast(sIcon.Tag, TagDataHinweisScript).Row = row
                    SetNodeThemeFieldValues(sIcon.AttachedObjects, row)
                    ' Both branches end by publishing "Eigenschaftenfärbung" and "Beschriften"
                    ' with the key TORRANOR_HW_HANDLER.
                    PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "TORRANOR_HW_HANDLER", Nothing, Nothing)
                    PlugInManager.Instance.PublishInformation("Beschriften", "TORRANOR_HW_HANDLER", Nothing, Nothing)
                Else
                    ' Element not yet on the map: the same narrowed query draws it as a new icon.
                    Dim pidx = DataElements.SelectElement(m_ds, param.GUID, "")
                    Dim row = DataElements.SelectFullElement(m_ds, pidx)

                    DrawIcons(m_ds, row, XMLDoc.CurrentXMLDoc)

                    PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "TORRANOR_HW_HANDLER", Nothing, Nothing)
                    PlugInManager.Instance.PublishInformation("Beschriften", "TORRANOR_HW_HANDLER", Nothing, Nothing)
                End If
            End If
        ElseIf e.Command.Name = "TORRANOR_SaveHinweisschilder" Then
            ' Saving signs can change which HID has a schaukasten, so the cache is reset.
            m_IsSchaukasten.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Keyed by HID: Nothing means not yet checked, True or False is the cached result. Draw fills
    ''' it lazily, and DrawIcons and OnCommandExecuted clear it.
    ''' </summary>
    Private m_IsSchaukasten As New Dictionary(Of String, Boolean?)

    Public Overrides Sub Draw(g As System.Drawing.Graphics, icon As ISHGScriptIcon)
        Try
            ' Screen position of the icon anchor; used for the plain sign image and for Bounds.
            Dim pt = icon.Document.TransformPoint(icon)

            Dim tag = DirectCast(icon.Tag, TagDataHinweisScript)
            If tag Is Nothing Then Return
            Dim dr = tag.Row

            ' A new HID is added as Nothing, which triggers the lookup below exactly once until
            ' the cache is cleared.
            If Not m_IsSchaukasten.ContainsKey(dr("HID").ToString) Then m_IsSchaukasten.Add(dr("HID").ToString, Nothing)
            If Not m_IsSchaukasten(dr("HID").ToString).HasValue Then
                ' Set to False before querying, so a HID without a matching sign, or with a
                ' failing query, is not queried again on later paints.
                m_IsSchaukasten(dr("HID").ToString) = False
                Dim dt = DBLayerSchilder.SelectSchilder(m_ds, dr("HID").ToString, False)
                For Each tmpRow As DataRow In dt.Rows
                    ' Case-insensitive, so "Schaukasten" also matches.
                    If tmpRow("ART").ToString.ToLower = "schaukasten" Then
                        m_IsSchaukasten(dr("HID").ToString) = True
                        Exit For
                    End If
                Next
            End If


            Dim IconWidth As Integer
            ' Converts 10 drawing units to pixels; the image is square with this side length.
            IconWidth = icon.Document.TransformDist2d(10)

            If m_IsSchaukasten(dr("HID").ToString).Value Then
                ' The schaukasten image is placed from the row's X and Y instead of the icon
                ' position.
                Dim tmppt = icon.Document.TransformPoint(New ISHPoint(dr("X"), dr("y")))
                g.DrawImage(My.Resources.schaukasten, tmppt.X, tmppt.Y - IconWidth, IconWidth, IconWidth)
            Else
                ' The image sits above the anchor, e.g. pt (200,150) with IconWidth 24 covers
                ' (200,126) to (224,150).
                g.DrawImage(My.Resources.schild, pt.X, pt.Y - IconWidth, IconWidth, IconWidth)
            End If

            ' Always taken from the icon anchor, even when the schaukasten image was drawn from
            ' the row coordinates.
            tag.Bounds = New RectangleF(pt.X, pt.Y - IconWidth, IconWidth, IconWidth)

            If icon.Selected Then
                DrawSelectionBorder(g, tag.Bounds.Location, IconWidth, IconWidth)
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fills the area with half-transparent red (alpha 128) and outlines it with a 2-pixel red pen,
    ''' 2 pixels outside each edge, so the outline is width + 4 by height + 4.
    ''' </summary>
    Private Sub DrawSelectionBorder(ByVal g As Graphics, ByVal basePoint As PointF, ByVal width As Single, ByVal height As Single)
        Using selFill As New SolidBrush(Color.FromArgb(128, 200, 0, 0)), selPen As New Pen(Color.Red, 2)
            g.FillRectangle(selFill, basePoint.X, basePoint.Y, width, height)
            g.DrawRectangle(selPen, basePoint.X - 2, basePoint.Y - 2, width + 4, height + 4)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a rectangle centred on the icon position with the GetBounds size, e.g. icon (100,50)
    ''' and size 4x6 give Left 98, Right 102, Bottom 47, Top 53; an empty size leaves a zero-sized
    ''' rectangle at the point.
    ''' </summary>
    Public Overrides Function AreaIntersects(area() As ISHPoint, icon As ISHGScriptIcon) As Boolean
        Dim r = icon.GetBounds

        Dim rect As New ISHRectangle(icon.X, icon.Y, 0, 0)
        If r <> Nothing Then
            rect.Left -= r.Width / 2
            rect.Bottom -= r.Height / 2
            rect.Right = rect.Left + r.Width
            rect.Top = rect.Bottom + r.Height
        End If
        Dim IP = Math.IntersectionAreaWithArea(area, rect.ToPointArray)
        Return IP IsNot Nothing AndAlso IP.Count > 0
    End Function

    ''' <summary>
    ''' Removes the grip point that SelectMe stores under Name &amp; "ICO_0".
    ''' </summary>
    Public Overrides Sub DeselectMe(icon As ISHGScriptIcon)
        With icon
            .Document.SuspendAE()
            .SetSelection(False)
            .Document.GripPoints.Remove((.Name & "ICO_0"))
            ' vgl. DeselectMe in ISHG"XXX" 
            .RemoveSelectedObject(icon, False)
            .Document.ResumeAE()
        End With
    End Sub

    ''' <summary>
    ''' Origin is the icon position in drawing units; width and height come from the pixel size
    ''' saved by Draw, converted through TransformDist2d, so the box extends from the anchor in
    ''' positive X and Y.
    ''' </summary>
    Public Overrides Function GetBounds(icon As ISHGScriptIcon) As RectangleF
        Dim ret = DirectCast(icon.Tag, TagDataHinweisScript).Bounds
        Dim r As New RectangleF
        r.X = icon.X
        r.Y = icon.Y
        r.Width = icon.Document.TransformDist2d(New Point(0, 0), New Point(ret.Width, 0)).X
        r.Height = icon.Document.TransformDist2d(New Point(0, 0), New Point(0, ret.Height)).Y
        Return r
    End Function

    ''' <summary>
    ''' Left empty, so dragging a grip point does not move the icon.
    ''' </summary>
    Public Overrides Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As ISHGeometrics.ISHPoint, icon As ISHGScriptIcon)

    End Sub

    ''' <summary>
    ''' Point is compared with GetBounds, in drawing units like Point. Without a Tag the result
    ''' is False.
    ''' </summary>
    Public Overrides Function PointInObject(Point As ISHGeometrics.ISHPoint, icon As ISHGScriptIcon) As Boolean
        If icon.Tag IsNot Nothing Then
            Dim bounds = GetBounds(icon)

            Dim loc = bounds.Location
            Dim siz = New SizeF(bounds.Width, bounds.Height)

            ' Edges count as inside, e.g. bounds from (10,20) with size 5x5 accept (15,25).
            If Point.X >= loc.X AndAlso Point.X <= (loc.X + siz.Width) _
                AndAlso Point.Y >= loc.Y AndAlso Point.Y <= (loc.Y + siz.Height) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Always -1, so no point ever counts as lying on the icon outline.
    ''' </summary>
    Public Overrides Function PointOnObject(Point As ISHGeometrics.ISHPoint, icon As ISHGScriptIcon) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Left empty, so the icon offers no snap points.
    ''' </summary>
    Public Overrides Sub PopulateSnapPoint(Point As ISHGeometrics.ISHPoint, icon As ISHGScriptIcon)

    End Sub

    ''' <summary>
    ''' An existing "ICO_0" grip point means the icon is already selected, so repeated calls only
    ''' suspend and resume the document.
    ''' </summary>
    Public Overrides Sub SelectMe(icon As ISHGScriptIcon, Optional MultiSelect As Boolean = False)
        With icon
            .Document.SuspendAE()
            If .Document.GripPoints.Item(.Name & "ICO_0") Is Nothing Then
                If .ShowGripPoints Then
                    If .FixedScreen Then
                        ' Fixed-screen icons get their grip at the screen point, and the grip is
                        ' marked fixed-screen too; it takes the icon's IsReadonly value, which
                        ' DrawIcons sets to True.
                        .Document.GripPoints.Add(New ISHGGripPoint(New ISHPoint(icon.ScreenPoint.X, icon.ScreenPoint.Y), icon.Document, -1, icon, .IsReadonly), .Name & "ICO_" & CStr(0))
                        CType(.Document.GripPoints.Item(.Name & "ICO_" & CStr(0)), ISHGGripPoint).FixedScreen = .FixedScreen
                    Else
                        .Document.GripPoints.Add(New ISHGGripPoint(New ISHPoint(icon.X, icon.Y), icon.Document, -1, icon, .IsReadonly), .Name & "ICO_" & CStr(0))
                    End If
                End If

                ' vgl. SelectMe in ISHG"XXX" 
                .Add2SelectedObject(icon, True, MultiSelect)
                .SetSelection(True)
                ' Subscribers are notified only when the selection actually changed.
                .Document.NotifySelectionChangedSubscribers()
            End If
            .Document.ResumeAE()
        End With
    End Sub

    ''' <summary>
    ''' Left empty, like MoveGripPoint, so finishing a grip drag changes nothing.
    ''' </summary>
    Public Overrides Sub MoveGripPointEnd(GripPoint As ISHGGripPoint, Point As ISHPoint, icon As ISHGScriptIcon)

    End Sub
End Class

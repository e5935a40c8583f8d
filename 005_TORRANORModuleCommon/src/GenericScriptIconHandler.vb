' Loads position records for the open drawing and shows each as a read-only script icon, either a
' location-pin bitmap or a palette symbol, with name and HID labels. The constructor registers the
' handler with the icon manager and subscribes to executed commands. OnXmlDocChanged rebuilds this
' handler's icons for the current app space, and OnCommandExecuted refreshes one icon after a
' save. Each icon carries a TagDataGenericScript holding its data row and palette item. Draw fills
' in that tag's screen bounds and its lazily built group instance, and GetBounds, AreaIntersects
' and PointInObject later read them. The pin bitmap is loaded once and shared by every icon of the
' handler.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHLayers
Imports ISH.ISHCollections
Imports ISH.ISHGeometrics
Imports ISH.LogHandler
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports Markup.Core

Public Class GenericScriptIconHandler
    Inherits TorranorScriptIconHandler

#Region "Member"

    ''' <summary>
    ''' Data source kept from construction so that OnCommandExecuted, whose event carries none, can
    ''' query element and position data.
    ''' </summary>
    Private m_ds As ISHDataSource

    ''' <summary>
    ''' App space kept from construction; OnCommandExecuted reads the current user's ID from its
    ''' security provider.
    ''' </summary>
    Private m_AppSpace As ApplicationSpace

    ''' <summary>
    ''' Passed to the base class as Name, which is then reused as the script name, the theme name,
    ''' the default layer name and the filter for removing this handler's old icons.
    ''' </summary>
    Public Const HandlerName As String = "TORRANOR_GENERIC"

    ''' <summary>
    ''' Loaded from the resources on the first pin draw and reused for all later icons.
    ''' </summary>
    Private m_LocationPin As Bitmap

    ''' <summary>
    ''' Pixel in the unscaled pin bitmap that is placed on the icon's screen point; it is multiplied
    ''' by the same scale as the bitmap.
    ''' </summary>
    Private m_LocationPinNullPos As Point = New Point(72, 190)

    ''' <summary>
    ''' Pin width in drawing units before the icon's ScaleX is applied.
    ''' </summary>
    Private m_LocationPinWidthModel As Double = 1.0

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Registration and subscription both happen here, so the handler gets draw callbacks and save
    ''' commands from the moment it is built.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, ev As Microsoft.Practices.Prism.Events.IEventAggregator, appSpace As ApplicationSpace)
        MyBase.New(HandlerName, "Allgemeinersymboldarsteller")

        m_ds = ds
        m_AppSpace = appSpace

        'Register this ScriptIconHandler so that it gets called.
        ISHGScriptIconManager.RegisterHandler(Me)

        ev.GetEvent(Of CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted)
    End Sub

#End Region

#Region "Overrides"

    Public Overrides Sub OnXmlDocChanged(doc As XMLDoc, ds As ISHDataSource, appSpace As ApplicationSpace)
        Try
            ' Returning here happens before DropNotifySubscribers is set, so the restore after the
            ' Try block has nothing to undo.
            If appSpace Is Nothing Then Return

            ' Damit bei der Verschiebung nicht "außversehen git objekt verschibeben" aufgerufen wird.
            XMLDoc.CurrentXMLDoc.GraphDoc.DropNotifySubscribers = True

            ' Strips three extensions before appending ".dwf": "plan.dwf.abc.xml" becomes
            ' "plan.dwf.abc", then "plan.dwf", then "plan", giving "plan.dwf".
            Dim docName As String = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(doc.XMLPath))) + ".dwf"
            Dim dwfname As String = Path.GetFileNameWithoutExtension(doc.DWGPath) + ".dwg"
            Dim representationId As Guid = appSpace.RepresentationId

            ' The generic symbol representation is swapped for the user's configured one, and an
            ' empty result falls back to the generic one again. Writing it back to the app space
            ' lets later calls see the resolved ID.
            If representationId = FixedGUIDs.SymbolRepresentation Then
                representationId = DataSettings.SpecialFunctions.GetSymbRepresentation(ds, appSpace)
            End If

            If representationId = Guid.Empty Then
                representationId = FixedGUIDs.SymbolRepresentation
            End If
            appSpace.RepresentationId = representationId

            Dim dt = DataElementPosition.SelectPositionsByDwfName(ds, docName, MyBase.Name, representationId)

            ' Caches palette lookups per symbol name. Only hits are stored, so a name that is not
            ' found is searched again for every row that uses it.
            Dim paletts = New Dictionary(Of String, PaletteItem)

            ' The matching icons are collected into an array before removal, so the collection is
            ' not changed while the query is still enumerating it. Only icons of this handler and
            ' this app space are removed.
            Dim tmpGraphOjects = (From tBase In XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects Select CType(tBase, ISHGBase)).Where(Function(tBase) tBase.GraphObjectType = GraphObjectType.ScriptIcon AndAlso CType(tBase, ISHGScriptIcon).ScriptHandler.Name = Name AndAlso CType(tBase, ISHGScriptIcon).AppSpaceUID = appSpace.Id).ToArray()

            For i As Integer = 0 To tmpGraphOjects.Length - 1
                XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Remove(tmpGraphOjects(i).Name)
            Next

            ' With no rows, the old icons are still removed but nothing is added and the theme is
            ' left as it was.
            If dt.Rows.Count > 0 Then
                AddTheme()

                ' Change notifications on the XML and graph document stay off while icons are
                ' added; the Finally block turns them back on even if a row fails.
                doc.GraphDoc.SuspendAE()
                doc.SuspendAE()
                Try

                For Each dr As DataRow In dt.Rows
                    ' Rows whose HID the security provider does not assign are skipped entirely.
                    If appSpace.SecurityProvider.IsHidAssigned(dr("HID").ToString) Then
                        Dim symbolName = dr("SYMBOL_NAME").ToString()
                        Dim isPaletteSymbol = False
                        If symbolName <> String.Empty Then
                            If Not paletts.ContainsKey(symbolName) Then
                                ' Searches every palette list for an item whose block name equals
                                ' the symbol name; the first match is used.
                                Dim res = (From _list In Markup.Core.Markup.Instance.Paletts.PalettsItems.Values From item In _list Where item.Item.BlockName = symbolName Select item)
                                If res.Count > 0 Then
                                    paletts.Add(symbolName, res(0))
                                End If
                            End If
                            isPaletteSymbol = paletts.ContainsKey(symbolName)
                        End If

                        Dim ID As String = dr("PIDX_UID").ToString
                        ' An object with the same ID, whatever created it, is replaced.
                        If doc.GraphDoc.GraphObjects.ContainsKey(ID) Then doc.GraphDoc.GraphObjects.Remove(ID)

                        ' Height is Z plus Z_REL, with a null Z_REL counted as 0; for example, Z
                        ' 10 and Z_REL 2.5 give 12.5.
                        Dim scriptIcon As ISHGScriptIcon = doc.GraphDoc.AddScriptIcon(ID, New ISHPoint(CDbl(dr("X")), CDbl(dr("Y")), CDbl(dr("Z") + If(IsDBNull(dr("Z_REL")), 0, dr("Z_REL")))))
                        scriptIcon.AppSpaceUID = appSpace.Id
                        scriptIcon.ScriptName = MyBase.Name
                        ' Bounds start empty and are only set by Draw, so hit tests before the
                        ' first paint see a zero-size icon.
                        scriptIcon.Tag = New TagDataGenericScript(dr, New RectangleF)
                        scriptIcon.HID = dr("HID").ToString()
                        scriptIcon.IsReadonly = True

                        scriptIcon.SetGripPointVisible(False)

                        ' Counter-rotates the icon against the document rotation.
                        If doc.GraphDoc.Rotation <> 0 Then
                            scriptIcon.Rotation = -doc.GraphDoc.Rotation
                        End If

                        Dim layer = GetLayer(doc, dr("LAYER_NAME").ToString())
                        scriptIcon.LayerName = layer.Name

                        ' Node and icon point at each other; the node carries the theme values
                        ' used for display.
                        Dim node As New ISHGraphNode

                        scriptIcon.AttachedObjects = node
                        node.GElement = scriptIcon

                        'Node Thema an für Darstellung
                        node.ThemeStr = MyBase.Name
                        SetNodeThemeFieldValues(node, dr)

                        If isPaletteSymbol Then
                            Dim paletteItem = paletts(symbolName)
                            ' The palette's group definition is copied into this document once per
                            ' symbol name, so the group instance built in Draw can resolve its
                            ' block name here.
                            If Not doc.GraphDoc.GeomGroupDefinitions.ContainsKey(symbolName) Then
                                doc.GraphDoc.GeomGroupDefinitions.Add(paletteItem.XMLDoc.GraphDoc.GeomGroupDefinitions(symbolName), symbolName)
                            End If
                            CType(scriptIcon.Tag, TagDataGenericScript).PaletteItem = paletteItem
                        End If

                        ' SCALE is applied evenly to both axes.
                        scriptIcon.ScaleX = CDbl(dr("SCALE"))
                        scriptIcon.ScaleY = CDbl(dr("SCALE"))
                    End If
                Next

                Finally
                doc.GraphDoc.ResumeAE()
                doc.ResumeAE()
                End Try
            End If

        Catch ex As Exception
            ' Icons already built before the error stay in the document.
            ShowError(GetType(GenericScriptIconHandler), "Fehler beim Laden der Positionsdaten.", ex)
        End Try

        ' Runs after both success and a caught error: notifications are re-enabled and one refresh
        ' with an empty rectangle is sent.
        If XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then
            XMLDoc.CurrentXMLDoc.GraphDoc.DropNotifySubscribers = False
            XMLDoc.CurrentXMLDoc.GraphDoc.NotifySubscribers(New RectangleF(), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' A DBNull layer column reaches here as an empty string through ToString, so the empty check
    ''' sends it to the handler's own layer.
    ''' </summary>
    Private Function GetLayer(doc As XMLDoc, layerName As String) As ISHLayer
        If IsDBNull(layerName) OrElse layerName = String.Empty Then layerName = MyBase.Name
        Dim layer As ISHLayer = doc.GraphDoc.LayerManager.GetLayer(layerName)
        If layer Is Nothing Then
            ' After adding, the layer is fetched again to get the created object.
            doc.GraphDoc.LayerManager.AddLayer(layerName, "ISH")
            layer = doc.GraphDoc.LayerManager.GetLayer(layerName)
        End If
        ' These settings are applied on every call, overwriting whatever a layer of the same name
        ' had before.
        layer.InheritFromParent = False
        layer.PrintAble = True
        layer.DrawOrder = 80
        layer.IsVirtual = True
        Return layer
    End Function

    ''' <summary>
    ''' The theme is replaced on every load that has rows. Its name equals node.ThemeStr, and its
    ''' fields match the keys written by SetNodeThemeFieldValues.
    ''' </summary>
    Private Sub AddTheme()
        If XMLDoc.MainXMLDoc.Themes.ContainsKey(MyBase.Name) Then
            XMLDoc.MainXMLDoc.Themes.Remove(MyBase.Name)
        End If

        Dim ishTheme As New ISHTheme(MyBase.Name)
        XMLDoc.MainXMLDoc.Themes.Add(ishTheme, ishTheme.ThemeName)

        AddUpdateField(ishTheme, "NAME", "Name")
        AddUpdateField(ishTheme, "HID", "Schlüssel")
    End Sub

    ''' <summary>
    ''' Adds a VarChar field only if the theme lacks one of that name; for the fresh theme in
    ''' AddTheme both fields are always added.
    ''' </summary>
    Private Sub AddUpdateField(theme As ISHTheme, name As String, displayName As String)
        If theme.GetField(name) Is Nothing Then
            Dim tmpDr As DataRow = theme.FieldTable.NewRow()
            tmpDr.Item(ISHTheme.ThemeFieldCols.Name) = name
            tmpDr.Item(ISHTheme.ThemeFieldCols.DisplayName) = displayName
            tmpDr.Item(ISHTheme.ThemeFieldCols.TypeInt) = ISHTheme.ThemeFieldDataTyp.VarChar
            theme.AddField(tmpDr)
        End If
    End Sub

    ''' <summary>
    ''' Suspends notifications only if they are not already suspended, and resumes only what it
    ''' suspended itself, so a caller's suspension is not ended early.
    ''' </summary>
    Private Sub SetNodeThemeFieldValues(node As ISHGraphNode, row As DataRow)
        Dim _AeSupended = False
        If Not XMLDoc.CurrentXMLDoc.IsAESuspended Then
            XMLDoc.CurrentXMLDoc.SuspendAE()
            XMLDoc.CurrentXMLDoc.GraphDoc.SuspendAE()
            _AeSupended = True
        End If

        Dim tdata = node.ThemeFieldValues
        tdata("NAME") = row("NAME").ToString()
        tdata("HID") = row("HID").ToString()

        If _AeSupended Then
            XMLDoc.CurrentXMLDoc.ResumeAE()
            XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()
        End If
    End Sub

#End Region

#Region "Themen"

    ''' <summary>
    ''' Reacts only to TORRANOR_Save with a single-entry parameter whose GUID names an icon of this
    ''' handler. It rereads the position for the user's symbol representation in the BAUDOK app
    ''' space and updates the tag row, theme values and X/Y. It then asks the two named handlers to
    ''' recolour and relabel.
    ''' </summary>
    Private Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        Try
            If e.Command.Name = "TORRANOR_Save" AndAlso TypeOf (e.Param) Is SingleEntryCommandParameter Then
                Dim param = CType(e.Param, SingleEntryCommandParameter)
                ' With no current document the null-conditional yields Nothing, which the If
                ' treats as False.
                If XMLDoc.CurrentXMLDoc?.GraphDoc.GraphObjects.ContainsKey(param.GUID) Then
                    Dim icon = CType(XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects(param.GUID), ISHGScriptIcon)
                    If TypeOf (icon.Tag) Is TagDataGenericScript Then
                        Dim pidx = DataElements.SelectElement(m_ds, param.GUID, "")
                        Dim UserId As Integer = m_AppSpace.SecurityProvider.RKVSecurityProperty.CurrentUser.ID
                        Dim representationId As Guid = DataSettings.SpecialFunctions.GetSymbRepresentation(m_ds, FixedGUIDs.BAUDOK_AppSpaceUid, UserId)

                        Dim data = DataElementPosition.SelectPosition(m_ds, XMLDoc.CurrentXMLDoc.XMLPath, New Guid(pidx.GUID), representationId)
                        ' An empty position result throws here and ends up in the log below.
                        CType(icon.Tag, TagDataGenericScript).Row = data.Rows(0)
                        SetNodeThemeFieldValues(CType(icon.AttachedObjects, ISHGraphNode), data.Rows(0))
                        icon.X = CDbl(data.Rows(0)("X"))
                        icon.Y = CDbl(data.Rows(0)("Y"))
                        PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "TORRANOR_BK_HANDLER", Nothing, Nothing)
                        PlugInManager.Instance.PublishInformation("Beschriften", "TORRANOR_BK_HANDLER", Nothing, Nothing)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors here are only logged, unlike load errors, which are shown to the user.
            LogError(GetType(GenericScriptIconHandler), "Error in handling CommandExecuted.", ex)
        End Try
    End Sub

#End Region

#Region "Drawing"

    ''' <summary>
    ''' Per-icon state. Row is the position record; Bounds holds the screen rectangle from the last
    ''' Draw. PaletteItem is set at load for palette symbols, and PaletteItemInstance is built on
    ''' the first Draw.
    ''' </summary>
    Class TagDataGenericScript
        Public Property Row As DataRow
        Public Property Bounds As RectangleF
        Public Property PaletteItem As PaletteItem
        Public Property PaletteItemInstance As ISHGBase

        Public Sub New(row As DataRow, bounds As RectangleF)
            Me.Row = row
            Me.Bounds = bounds
        End Sub
    End Class

    Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics, ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)
        Try
            Dim tPoint = icon.Document.TransformPoint(icon)
            Dim tagData = CType(icon.Tag, TagDataGenericScript)
            If tagData IsNot Nothing Then
                Dim dr = tagData.Row

                ' The original transform is restored at the end of each branch, because the labels
                ' may be drawn under a rotation.
                Dim oldTransform = g.Transform.Clone()
                ' A null TEXTSCALE counts as 1; zero or below suppresses both labels.
                Dim txtsize = CDbl(If(IsDBNull(tagData.Row("TEXTSCALE")), 1, tagData.Row("TEXTSCALE")))
                If tagData.PaletteItem Is Nothing Then
                    If m_LocationPin Is Nothing Then
                        m_LocationPin = My.Resources.LocationPin
                    End If
                    ' Pin width in pixels is the model width times ScaleX, converted to screen.
                    ' The height keeps the bitmap's aspect ratio. If catW is 50 and the bitmap is
                    ' 100 px wide, scale is 0.5 and the image is shifted 36 px left and 95 px up
                    ' from the point.
                    Dim catW As Integer = CInt(icon.Document.TransformDist2d(m_LocationPinWidthModel * icon.ScaleX))
                    Dim scale = catW / m_LocationPin.Width
                    Dim catH = m_LocationPin.Height * scale

                    Dim rotTransform = g.Transform.Clone()
                    ' Rotates around the icon's screen point by the document rotation in degrees.
                    If XMLDoc.CurrentXMLDoc.GraphDoc.Rotation <> 0 Then
                        rotTransform.RotateAt(CType(ISH.ISH2DEngine.Math.Math.RadToDegree(XMLDoc.CurrentXMLDoc.GraphDoc.Rotation), Single), CType(tPoint, PointF))
                        g.Transform = rotTransform
                    End If

                    Dim offset = New Point(CInt(tPoint.X - (m_LocationPinNullPos.X * scale)), CInt(tPoint.Y - (m_LocationPinNullPos.Y * scale)))
                    g.DrawImage(m_LocationPin, offset.X, offset.Y, catW, CInt(catH))

                    ' Name text is 0.3 drawing units high and HID text 0.15, both times ScaleY and
                    ' TEXTSCALE. Labels sit 5 px below the pin, and the HID line is one "Zg"
                    ' height of the name font lower.
                    If txtsize > 0 Then
                        Dim Name = If(dr("NAME").ToString(), "")
                        Dim HID = If(dr("HID").ToString(), "")
                        Dim NameFont = New Font("Arial", CType(XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.3 * icon.ScaleY * txtsize), Single))
                        g.DrawString(Name, NameFont, Brushes.Black, CSng(offset.X), CSng(offset.Y + catH + 5))
                        Dim tSize = g.MeasureString("Zg", NameFont)
                        Dim HIDFont = New Font("Arial", CType(XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.15 * icon.ScaleY * txtsize), Single))
                        g.DrawString(HID, HIDFont, Brushes.Gray, CSng(offset.X), CSng(offset.Y + catH + tSize.Height + 5))
                        NameFont.Dispose()
                        HIDFont.Dispose()
                    End If


                    If icon.Selected Then
                        DrawSelectionBorder(g, CType(offset, PointF), catW, CSng(catH))
                    End If

                    ' Restored before storing the bounds, which hold the unrotated pixel rectangle
                    ' of the pin image.
                    g.Transform = oldTransform
                    tagData.Bounds = New RectangleF(offset.X, offset.Y, catW, CSng(catH))
                Else
                    ' The group instance is built once and reused. Its scale, rotation and colours
                    ' are taken at that moment, so later scale or rotation changes show only after
                    ' the tag is rebuilt on reload.
                    Dim GElem As ISHGGroupInstance
                    If tagData.PaletteItemInstance Is Nothing Then
                        Dim tElem As ISHGGroupInstance = CType(tagData.PaletteItem.Item, ISHGGroupInstance)

                        tagData.PaletteItemInstance = New ISHGGroupInstance(Guid.NewGuid().ToString(), tElem.BlockName, icon)

                        GElem = CType(tagData.PaletteItemInstance, ISHGGroupInstance)

                        GElem.ScaleX = tElem.ScaleX * icon.ScaleX
                        GElem.ScaleY = tElem.ScaleY * icon.ScaleY

                        ' The opposite of the document rotation, in degrees, so the symbol keeps
                        ' its screen orientation.
                        GElem.Rotation = -ISH.ISH2DEngine.Math.Math.RadToDegree(icon.Document.Rotation)

                        GElem.Document = icon.Document
                        GElem.Color = tElem.Color
                        GElem.ColorInt = tElem.ColorInt
                        GElem.UseAcadInstColor = tElem.UseAcadInstColor
                        GElem.AcadElementColorInt = tElem.AcadElementColorInt
                        GElem.AcadLayer = tElem.AcadLayer
                        ' Attributes are copied so that changes on the instance do not reach the
                        ' palette template.
                        If tElem.Attributes IsNot Nothing Then
                            For Each attr As ISHGAttribute In tElem.Attributes
                                Dim tAttr = attr.Copy()
                                GElem.Attributes.Add(tAttr)
                            Next
                        End If
                    Else
                        GElem = CType(tagData.PaletteItemInstance, ISHGGroupInstance)
                    End If

                    ' The border is drawn first, so the symbol paints over it.
                    If icon.Selected Then
                        GElem.DrawSelectionBorder(g)
                    End If
                    GElem.Draw(g)

                    Using txtRndr As New NativeTextRenderer(g, icon.Document.IsPrinting)
                        GElem.DrawTextParts(txtRndr)
                    End Using

                    ' Group bounds come in drawing units and are converted to screen pixels for
                    ' the tag.
                    Dim tBound = GElem.GetBounds
                    Dim tLoc = icon.Document.TransformPoint(ISHPoint.FromPointF(tBound.Location))
                    Dim w = icon.Document.TransformDist2d(CDbl(tBound.Width))
                    Dim h = icon.Document.TransformDist2d(CDbl(tBound.Height))
                    tagData.Bounds = New RectangleF(tLoc.X, tLoc.Y, CType(w, Single), CType(h, Single))

                    Dim name = If(dr("NAME").ToString(), "")
                    Dim HID = If(dr("HID").ToString(), "")

                    Dim rotTransform = g.Transform.Clone()
                    If XMLDoc.CurrentXMLDoc.GraphDoc.Rotation <> 0 Then
                        rotTransform.RotateAt(CType(ISH.ISH2DEngine.Math.Math.RadToDegree(XMLDoc.CurrentXMLDoc.GraphDoc.Rotation), Single), CType(tPoint, PointF))
                        g.Transform = rotTransform
                    End If

                    If txtsize > 0 Then
                        Dim NameFont = New Font("Arial", CType(XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.3 * icon.ScaleY * txtsize), Single))
                        Dim tSize = g.MeasureString("Zg", NameFont)
                        ' Labels start 0.1 drawing units right of the symbol. The name is centred
                        ' around tLoc.Y - h/2: with tLoc.Y 300, h 40 and a text height of 20, ofY
                        ' is 270, and the HID goes at 291.
                        Dim delta = XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.1)
                        Dim ofX = tLoc.X + w + delta
                        Dim ofY = tLoc.Y - h / 2 - tSize.Height / 2
                        g.DrawString(name, NameFont, Brushes.Black, CSng(ofX), CSng(ofY))

                        Dim HIDFont = New Font("Arial", CType(XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.15 * icon.ScaleY * txtsize), Single))
                        g.DrawString(HID, HIDFont, Brushes.Gray, CSng(ofX), CSng(CDbl(ofY + (tSize.Height * 1.05))))
                        NameFont.Dispose()
                        HIDFont.Dispose()
                    End If

                    g.Transform = oldTransform
                End If
            End If
        Catch ex As Exception
            ' Only logged, so painting of the remaining icons continues.
            LogError(GetType(GenericScriptIconHandler), "Error in drawing tree symbol.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the area with half-transparent red and frames it with a 2 px red pen set 2 px outside.
    ''' </summary>
    Private Sub DrawSelectionBorder(ByVal g As Graphics, ByVal basePoint As PointF, ByVal width As Single, ByVal height As Single)
        Using selFill As New SolidBrush(Color.FromArgb(128, 200, 0, 0)), selPen As New Pen(Color.Red, 2)
            g.FillRectangle(selFill, basePoint.X, basePoint.Y, width, height)
            g.DrawRectangle(selPen, basePoint.X - 2, basePoint.Y - 2, width + 4, height + 4)
        End Using
    End Sub

#End Region

#Region "Handler"

    ''' <summary>
    ''' Builds a rectangle of GetBounds' size around the icon point; with empty bounds it stays a
    ''' zero-size rectangle. For an icon at (10, 20) with 4 × 2 bounds, starting from the icon
    ''' point, it spans 8–12 by 19–21.
    ''' </summary>
    Public Overrides Function AreaIntersects(area() As ISH.ISHGeometrics.ISHPoint, icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon) As Boolean
        Dim bounds = icon.GetBounds()
        Dim rect = New ISHRectangle(icon.X, icon.Y, 0, 0)
        If bounds <> RectangleF.Empty Then
            rect.Left -= CDbl(bounds.Width / 2)
            rect.Bottom -= CDbl(bounds.Height / 2)
            rect.Right = rect.Left + bounds.Width
            rect.Top = rect.Bottom + bounds.Height
        End If

        Dim intsect = ISH.ISH2DEngine.Math.Math.IntersectionAreaWithArea(area, rect.ToPointArray())
        ' No intersection result and an empty result both count as a miss.
        Return intsect IsNot Nothing AndAlso intsect.Count > 0
    End Function

    ''' <summary>
    ''' Undoes SelectMe: the grip point is removed under the same name &amp; "ICO_0" key.
    ''' </summary>
    Public Overrides Sub DeselectMe(icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)
        icon.Document.SuspendAE()
        icon.SetSelection(False)
        icon.Document.GripPoints.Remove(icon.Name & "ICO_0")
        icon.RemoveSelectedObject(icon, False)
        icon.Document.ResumeAE()
    End Sub

    ''' <summary>
    ''' Converts the pixel size saved by Draw into drawing units and centres it on the icon's X/Y.
    ''' CInt rounds the pixel size first, and an icon without a tag gets an empty rectangle.
    ''' </summary>
    Public Overrides Function GetBounds(icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon) As RectangleF
        If icon.Tag IsNot Nothing Then
            Dim bounds = CType(icon.Tag, TagDataGenericScript).Bounds
            Dim intBounds As New RectangleF()

            intBounds.Width = icon.Document.TransformDist2d(New Point(0, 0), New Point(CInt(bounds.Width), 0)).X
            intBounds.Height = icon.Document.TransformDist2d(New Point(0, 0), New Point(0, CInt(bounds.Height))).Y

            intBounds.X = CType(icon.X - intBounds.Width / 2, Single)
            intBounds.Y = CType(icon.Y - intBounds.Height / 2, Single)

            Return intBounds
        End If

        Return New RectangleF()
    End Function

    Public Overrides Sub MoveGripPoint(GripPoint As ISH.ISH2DEngine.ISHGraphObjects.ISHGGripPoint, Point As ISH.ISHGeometrics.ISHPoint, icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)
        ' Only the icon position changes here.
        icon.X = Point.X
        icon.Y = Point.Y
        If icon.Tag IsNot Nothing Then
            Dim GElem = CType(icon.Tag, TagDataGenericScript).PaletteItemInstance
        End If
    End Sub

    ''' <summary>
    ''' The pin is hit-tested against GetBounds, in drawing units, edges included. Palette symbols
    ''' defer to their group instance.
    ''' </summary>
    Public Overrides Function PointInObject(Point As ISH.ISHGeometrics.ISHPoint, icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon) As Boolean
        If icon.Tag IsNot Nothing Then
            Dim tagData = CType(icon.Tag, TagDataGenericScript)
            If tagData.PaletteItemInstance Is Nothing Then
                Dim rect = GetBounds(icon)

                Dim leftTop = rect.Location
                Dim size = New SizeF(rect.Width, rect.Height)


                If Point.X >= leftTop.X AndAlso Point.X <= leftTop.X + size.Width AndAlso Point.Y >= leftTop.Y AndAlso Point.Y <= leftTop.Y + size.Height Then
                    Return True
                End If

                Return False
            Else
                ' The instance exists only after the first Draw, so an undrawn palette icon is
                ' still tested with the pin rectangle.
                Return tagData.PaletteItemInstance.PointInObject(Point)
            End If

        End If
        Return False
    End Function

    Public Overrides Function PointOnObject(Point As ISH.ISHGeometrics.ISHPoint, icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon) As Integer

        ' Always -1.
        Return -1
    End Function

    ''' <summary>
    ''' The icon offers no snap points.
    ''' </summary>
    Public Overrides Sub PopulateSnapPoint(Point As ISH.ISHGeometrics.ISHPoint, icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)

    End Sub

    ''' <summary>
    ''' Does nothing while the grip point already exists, so repeated calls do not add it twice. If
    ''' ShowGripPoints is off, no grip point is made and every call selects and notifies again.
    ''' </summary>
    Public Overrides Sub SelectMe(icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon, Optional MultiSelect As Boolean = False)
        icon.Document.SuspendAE()

        If icon.Document.GripPoints(icon.Name & "ICO_0") Is Nothing Then
            If icon.ShowGripPoints Then

                If icon.FixedScreen Then

                    ' Fixed-screen icons get their grip point at the screen position, others at
                    ' the model position. Inside this branch the last argument is always False.
                    icon.Document.GripPoints.Add(New ISHGGripPoint(New ISHPoint(icon.ScreenPoint.X, icon.ScreenPoint.Y, 0), icon.Document, -1, icon, Not icon.ShowGripPoints), icon.Name & "ICO_" & CStr(0))
                    CType(icon.Document.GripPoints(icon.Name & "ICO_" & CStr(0)), ISHGGripPoint).FixedScreen = icon.FixedScreen

                Else

                    icon.Document.GripPoints.Add(New ISHGGripPoint(New ISHPoint(icon.X, icon.Y, 0), icon.Document, -1, icon, Not icon.ShowGripPoints), icon.Name & "ICO_" & CStr(0))


                End If

            End If

            icon.Add2SelectedObject(icon, True, MultiSelect)
            icon.SetSelection(True)
            icon.Document.NotifySelectionChangedSubscribers()
        End If
        icon.Document.ResumeAE()
    End Sub

    ''' <summary>
    ''' Nothing runs when a grip move ends.
    ''' </summary>
    Public Overrides Sub MoveGripPointEnd(GripPoint As ISH.ISH2DEngine.ISHGraphObjects.ISHGGripPoint, Point As ISH.ISHGeometrics.ISHPoint, icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)

    End Sub

#End Region

End Class

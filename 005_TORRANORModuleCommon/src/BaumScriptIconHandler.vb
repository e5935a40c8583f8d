' Loads tree records for a map from the database when a map document changes and turns each row
' with parseable coordinates into a read-only script icon on layer BK_BAUM, attached to a graph
' node whose BK_BAUM theme fields hold the row's values. A save command for one entry re-reads
' that tree's row and updates its icon in place. Draw paints each tree as nested circles sized
' from crown diameter and trunk circumference and coloured by vitality. Draw also caches the
' crown's pixel square in the icon's tag, and GetBounds, PointInObject and AreaIntersects read
' that cache, so hit tests give a zero-sized area until the icon has been drawn once.
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events
Imports ISH
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHGeometrics
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports ISH.PlugInLib
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Practices.Prism.Events
Imports System.Data.Common

Public Class BaumScriptIconHandler
    Inherits TorranorScriptIconHandler

    ''' <summary>
    ''' Used only when refreshing after a save; OnXmlDocChanged queries through its own ds parameter
    ''' instead.
    ''' </summary>
    Private m_ds As ISHDataSource
    Public Const HandlerName As String = "TORRANOR_BK_BAUM"

#Region "Table Fields"

    ''' <summary>
    ''' Column names of the tree table that Draw reads from each icon's row.
    ''' </summary>
    Public Structure BaumTableFields
        Public Const UID As String = "UID"
        Public Const HID As String = "HID"
        Public Const BAUMART As String = "BAUMART"
        Public Const BAUMGATTUNG As String = "BAUMGATTUNG"
        Public Const BAUMNUMMER As String = "BAUMNUMMER"
        Public Const BAUMSORTE As String = "BAUMSORTE"
        Public Const BAUMTYP As String = "BAUMTYP"
        Public Const BAUMTYP_DEUTSCH As String = "BAUMTYP_DEUTSCH"
        Public Const ENTWICKLUNGSPHASE As String = "ENTWICKLUNGSPHASE"
        Public Const FUNKTION As String = "FUNKTION"
        Public Const HOEHE As String = "HOEHE"
        Public Const JAHRGANG As String = "JAHRGANG"
        Public Const KRONENDM_M As String = "KRONENDM_M"
        Public Const PFLANZUNG_JAHR As String = "PFLANZUNG_JAHR"
        Public Const RECHTLICHER_STATUS As String = "RECHTLICHER_STATUS"
        Public Const PRUEFNUMMER As String = "PRUEFNUMMER"
        Public Const STAEMMIGKEIT As String = "STAEMMIGKEIT"
        Public Const STAMMHOEHE_M As String = "STAMMHOEHE_M"
        Public Const STAMMUMFANG_CM As String = "STAMMUMFANG_CM"
        Public Const STAND As String = "STAND"
        Public Const STANDORTBESCHREIBUNG As String = "STANDORTBESCHREIBUNG"
        Public Const VITALITAETSSTUFE As String = "VITALITAETSSTUFE"
        Public Const EXT_ID As String = "EXT_ID"
        Public Const EXT_DATENHALTER As String = "EXT_DATENHALTER"
        Public Const EXT_ERFASST_VON As String = "EXT_ERFASST_VON"
        Public Const EXT_GEPRUEFT_AM As String = "EXT_GEPRUEFT_AM"
        Public Const EXT_GEPRUEFT_VON As String = "EXT_GEPRUEFT_VON"
        Public Const HOCHWERT As String = "HOCHWERT"
        Public Const RECHTSWERT As String = "RECHTSWERT"

        ''' <summary>
        ''' A Visual Basic Structure must declare at least one instance member; the constants alone
        ''' don't count, so this field exists only to make the structure legal.
        ''' </summary>
        Private placeholder As Integer
    End Structure

#End Region

    ''' <summary>
    ''' Per-icon state kept in ISHGScriptIcon.Tag: the data row behind the icon and the crown square
    ''' in screen pixels from the last Draw.
    ''' </summary>
    Private Class TagDataBaumScript
        Public Property Row As DataRow
        ''' <summary>
        ''' Set to Nothing at load, which is an empty rectangle, and filled by Draw.
        ''' </summary>
        Public Property Bounds As RectangleF

        Public Sub New(dataRow As DataRow, iconBounds As RectangleF)
            Me.Row = dataRow
            Me.Bounds = iconBounds
        End Sub
    End Class

    ''' <summary>
    ''' Registers with ISHGScriptIconManager under HandlerName, the same name each loaded icon gets
    ''' as its ScriptName, and subscribes to executed commands so saved trees can be refreshed.
    ''' </summary>
    Public Sub New(ds As ISHDataSource, ByVal ev As IEventAggregator)
        MyBase.New(HandlerName, "Baumkatasterdarsteller")
        m_ds = ds
        ISHGScriptIconManager.RegisterHandler(Me)
        ev.GetEvent(Of CommandExecutedEvent).Subscribe(AddressOf OnCommandExecuted)
    End Sub


    Public Overrides Sub OnXmlDocChanged(ByVal xmlDoc As XMLDocument.XMLDoc, ByVal ds As XMLStructure.ISHDataSource, ByVal appSpace As TORRANOR.Framework.Core.ApplicationSpace)
        Try
            ' Nothing is loaded without an application space or when the security provider doesn't
            ' offer the ShowTreeMap command.
            If appSpace Is Nothing OrElse appSpace.SecurityProvider.IsCommandAviable(Commands.ShowTreeMap) = False Then Exit Sub
            ' Takes the file name and strips up to two trailing extensions from it.
            Dim mapID As String = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetFileNameWithoutExtension(xmlDoc.XMLPath))
            If mapID Like "*_000" OrElse mapID = "xxLAND_OBEROESTERREICHxxx" Then
                ' Underscores become hyphens. For a 14-character id such as 412345_678_000,
                ' planKey is 412345-678-000 and is then cut to 412345-000 (first six characters
                ' plus characters 10 to 13). Other ids have -000-000 collapsed to -000.
                Dim planKey As String = mapID.Replace("_", "-")
                Dim text As String = "select" & vbCrLf
                text &= "p.NAME,p.HID,p.UID," & vbCrLf
                text &= "baum.[BAUMART],baum.[BAUMGATTUNG],baum.[BAUMNUMMER],baum.[BAUMSORTE],baum.[BAUMTYP],baum.[BAUMTYP_DEUTSCH],baum.[ENTWICKLUNGSPHASE],baum.[FUNKTION]" & vbCrLf
                text &= ",baum.[HOEHE],baum.[JAHRGANG],baum.[KRONENDM_M],baum.[PFLANZUNG_JAHR],baum.[RECHTLICHER_STATUS],baum.[PRUEFNUMMER],baum.[STAEMMIGKEIT],baum.[STAMMHOEHE_M]" & vbCrLf
                text &= ",baum.[STAMMUMFANG_CM],baum.[STAND],baum.[STANDORTBESCHREIBUNG],baum.[VITALITAETSSTUFE],baum.[EXT_ID],baum.[EXT_DATENHALTER]" & vbCrLf
                text &= ",baum.[EXT_ERFASST_VON],baum.[EXT_GEPRUEFT_AM],baum.[EXT_GEPRUEFT_VON],baum.[HOCHWERT],baum.[RECHTSWERT] " & vbCrLf
                text &= "from ISH_torranor.PIDX As p" & vbCrLf
                text &= "inner join ISH_torranor.OT_BAUMKATASTER As baum On p.UID = baum.UID" & vbCrLf
                ' Limits the trees to the plan. The inner query finds PIDX rows whose RKV_ID
                ' starts with or equals the plan key, or whose HID contains a hyphen followed by
                ' the key. It keeps the first row by intend in each GetHIDPart group, and a tree
                ' matches when its HID starts with one of those HIDs.
                If mapID <> "LAND_OBEROESTERREICH" Then
                    If mapID.Length = 14 Then planKey = planKey.Substring(0, 6) & planKey.Substring(10, 4) Else planKey = planKey.Replace("-000-000", "-000")
                    text &= "inner join" & vbCrLf
                    text &= "(" & vbCrLf
                    text &= "select HID " & vbCrLf
                    text &= "from (" & vbCrLf
                    text &= vbTab + "select HID , ROW_NUMBER() over(partition by ISH_TORRANOR.GetHIDPart(HID,0,0) order by intend) rn from ish_torranor.PIDX " & vbCrLf
                    text &= vbTab + "where RKV_ID like @plan + '%' or RKV_ID = @plan or  hid like '%-' + @plan +  '%'" & vbCrLf
                    text &= ") x where rn = 1 " & vbCrLf
                    text &= ") prkvid on p.hid like prkvid.HID + '%'" & vbCrLf
                End If
                Dim typeUID As String = FixedGUIDs.BKT_Baum.ToString
                ' Only tree-type entries with STATE 10 are returned; the plan key goes in as the
                ' @plan parameter, while the type id is written into the SQL text.
                text &= "where p.TYPE_UID = '" & typeUID & "' and p.STATE = 10" & vbCrLf
                Dim dt As System.Data.DataTable = ds.RunQuery(text, {ds.GetNewParameter("@plan", planKey)})


                ' The theme is rebuilt and the documents' updates are suspended only when at least
                ' one tree was found; the matching ResumeAE calls follow the loop.
                If dt.Rows.Count > 0 Then
                    'THEME hinzufügen:
                    AddTheme()
                    xmlDoc.GraphDoc.SuspendAE()
                    xmlDoc.SuspendAE()
                    'Objekte:
                    For Each row In dt.Rows
                        Dim hochwert = row("Hochwert").ToString
                        Dim rechtswert = row("Rechtswert").ToString


                        Dim ch, cr As Double
                        ' Rows whose Hochwert or Rechtswert don't parse as Double are skipped and
                        ' get no icon.
                        If Double.TryParse(hochwert, ch) AndAlso Double.TryParse(rechtswert, cr) Then
                            Dim uid = row("UID").ToString
                            ' An object already stored under the same UID is removed first, so
                            ' loading the same map again replaces icons instead of failing on a
                            ' duplicate key.
                            If xmlDoc.GraphDoc.GraphObjects.ContainsKey(uid) Then xmlDoc.GraphDoc.GraphObjects.Remove(uid)
                            ' Rechtswert is used as X and Hochwert as Y.
                            Dim icon As ISHGScriptIcon = xmlDoc.GraphDoc.AddScriptIcon(row("UID").ToString, New ISHPoint(CDbl(rechtswert), CDbl(hochwert)))
                            icon.ScriptName = HandlerName
                            icon.Tag = New TagDataBaumScript(row, Nothing)
                            icon.HID = row("HID").ToString

                            icon.IsReadonly = True
                            ' Counter-rotates the icon against the document rotation so the symbol
                            ' keeps its screen orientation.
                            If xmlDoc.GraphDoc.Rotation <> 0 Then icon.Rotation = -xmlDoc.GraphDoc.Rotation
                            Dim layerBK As ISH.ISH2DEngine.ISHLayers.ISHLayer = xmlDoc.GraphDoc.LayerManager.GetLayer("BK_BAUM")
                            ' The layer is created on the first tree that needs it and reused for
                            ' later rows.
                            If layerBK Is Nothing Then
                                xmlDoc.GraphDoc.LayerManager.AddLayer("BK_BAUM", "ISH")
                                layerBK = xmlDoc.GraphDoc.LayerManager.GetLayer("BK_BAUM")
                            End If
                            layerBK.InheritFromParent = False
                            layerBK.PrintAble = True

                            icon.LayerName = "BK_BAUM"
                            ' The node links icon and theme both ways; OnCommandExecuted later
                            ' reaches it through AttachedObjects to rewrite the field values.
                            Dim scriptNode As New ISHGraphNode
                            icon.AttachedObjects = scriptNode
                            scriptNode.GElement = icon
                            scriptNode.ThemeStr = "BK_BAUM"

                            SetNodeThemeFieldValues(scriptNode, row)
                        End If
                    Next
                    xmlDoc.GraphDoc.ResumeAE()
                    xmlDoc.ResumeAE()

                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(BaumScriptIconHandler), "Fehler beim laden der Baumkatasterdaten.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops any existing BK_BAUM theme from the main document and registers a new one, so each
    ''' load starts from the field list below. These field names are the keys
    ''' SetNodeThemeFieldValues writes.
    ''' </summary>
    Private Sub AddTheme()
        If XMLDoc.MainXMLDoc.Themes.ContainsKey("BK_BAUM") Then XMLDoc.MainXMLDoc.Themes.Remove("BK_BAUM")
        Dim theme As New ISHTheme("BK_BAUM")
        XMLDoc.MainXMLDoc.Themes.Add(theme, theme.ThemeName)
        AddUpdateField(theme, "Baumname", "Baumname")
        AddUpdateField(theme, "BAUMTYP", "Baumtyp")
        ' BAUMTYP and BAUMTYP_DEUTSCH share the display name Baumtyp.
        AddUpdateField(theme, "BAUMTYP_DEUTSCH", "Baumtyp")
        AddUpdateField(theme, "BAUMART", "Baumart")
        AddUpdateField(theme, "BAUMGATTUNG", "Baumgattung")
        AddUpdateField(theme, "BAUMNUMMER", "Baumnummer")
        AddUpdateField(theme, "BAUMSORTE", "Baumsorte")
        AddUpdateField(theme, "ENTWICKLUNGSPHASE", "Entwicklungsphase")
        AddUpdateField(theme, "FUNKTION", "Funktion")
        AddUpdateField(theme, "HOCHWERT", "Hochwert")
        AddUpdateField(theme, "RECHTSWERT", "Rechtswert")
        AddUpdateField(theme, "HOEHE", "Hoehe_geschaetzt_m")
        AddUpdateField(theme, "JAHRGANG", "Jahrgang_JJJJ")
        AddUpdateField(theme, "KRONENDM_M", "Kronendurchmesser_m")
        AddUpdateField(theme, "PFLANZUNG_JAHR", "Pflanzung_JJJJ")
        AddUpdateField(theme, "RECHTLICHER_STATUS", "Rechtlicher_Status")
        AddUpdateField(theme, "PRUEFNUMMER", "Pruefnummer")
        AddUpdateField(theme, "STAMMHOEHE_M", "Stammhoehe_m")
        AddUpdateField(theme, "STAEMMIGKEIT", "Staemmigkeit")
        AddUpdateField(theme, "STAMMUMFANG_CM", "Stammumfang_cm")
        AddUpdateField(theme, "STAND", "Stand")
        AddUpdateField(theme, "STANDORTBESCHREIBUNG", "Standortbeschreibung")
        AddUpdateField(theme, "VITALITAETSSTUFE", "Vitalitaetsstufe")
    End Sub
    ''' <summary>
    ''' Adds a VarChar field only when the theme has none of that name; an existing field keeps its
    ''' display name and type.
    ''' </summary>
    Private Sub AddUpdateField(ByVal theme As ISHTheme, ByVal name As String, ByVal displayName As String)
        If theme.GetField(name) Is Nothing Then
            Dim fieldRow As System.Data.DataRow = theme.FieldTable.NewRow
            fieldRow(ISHTheme.ThemeFieldCols.Name) = name
            fieldRow(ISHTheme.ThemeFieldCols.DisplayName) = displayName
            fieldRow(ISHTheme.ThemeFieldCols.TypeInt) = ISHTheme.ThemeFieldDataTyp.VarChar
            theme.AddField(fieldRow)
        End If
    End Sub

    ''' <summary>
    ''' Copies the row into the node's theme values under the field names from AddTheme. Baumname
    ''' comes from the NAME column, and database nulls become empty strings through ToString. The
    ''' suspend and resume calls act on the current document, not on the node's.
    ''' </summary>
    Private Sub SetNodeThemeFieldValues(node As ISHGraphNode, row As DataRow)
        XMLDoc.CurrentXMLDoc.SuspendAE()
        XMLDoc.CurrentXMLDoc.GraphDoc.SuspendAE()
        Dim typeDic = node.ThemeFieldValues
        ' Every value is stored as text, matching the VarChar type given to each field.
        typeDic("Baumname") = row("NAME").ToString
        typeDic("BAUMTYP") = row("BAUMTYP").ToString
        typeDic("BAUMTYP_DEUTSCH") = row("BAUMTYP_DEUTSCH").ToString
        typeDic("BAUMART") = row("BAUMART").ToString
        typeDic("BAUMGATTUNG") = row("BAUMGATTUNG").ToString
        typeDic("BAUMNUMMER") = row("BAUMNUMMER").ToString
        typeDic("BAUMSORTE") = row("BAUMSORTE").ToString
        typeDic("ENTWICKLUNGSPHASE") = row("ENTWICKLUNGSPHASE").ToString
        typeDic("FUNKTION") = row("FUNKTION").ToString
        typeDic("HOCHWERT") = row("HOCHWERT").ToString
        typeDic("RECHTSWERT") = row("RECHTSWERT").ToString
        typeDic("HOEHE") = row("HOEHE").ToString
        typeDic("JAHRGANG") = row("JAHRGANG").ToString
        typeDic("KRONENDM_M") = row("KRONENDM_M").ToString
        typeDic("PFLANZUNG_JAHR") = row("PFLANZUNG_JAHR").ToString
        typeDic("RECHTLICHER_STATUS") = row("RECHTLICHER_STATUS").ToString
        typeDic("PRUEFNUMMER") = row("PRUEFNUMMER").ToString
        typeDic("STAMMHOEHE_M") = row("STAMMHOEHE_M").ToString
        typeDic("STAEMMIGKEIT") = row("STAEMMIGKEIT").ToString
        typeDic("STAMMUMFANG_CM") = row("STAMMUMFANG_CM").ToString
        typeDic("STAND") = row("STAND").ToString
        typeDic("STANDORTBESCHREIBUNG") = row("STANDORTBESCHREIBUNG").ToString
        typeDic("VITALITAETSSTUFE") = row("VITALITAETSSTUFE").ToString
        XMLDoc.CurrentXMLDoc.ResumeAE()
        XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()
    End Sub

    Private Sub OnCommandExecuted(ByVal e As CommandExecutedEventArgs)
        Try
            ' Only a TORRANOR_Save of a single entry triggers a refresh.
            If e.Command.Name = "TORRANOR_Save" AndAlso TypeOf e.Param Is SingleEntryCommandParameter Then
                Dim p As SingleEntryCommandParameter = CType(e.Param, SingleEntryCommandParameter)
                If XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.ContainsKey(p.GUID) Then
                    Dim icon As ISHGScriptIcon = CType(XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Item(p.GUID), ISHGScriptIcon)
                    If TypeOf icon.Tag Is TagDataBaumScript Then
                        ' Reads the saved entry again, so the icon shows the stored values rather
                        ' than the ones from the initial load.
                        Dim pidxRow As PIDXEntry = Framework.Core.DataElements.SelectElement(m_ds, p.GUID, "")
                        Dim row = Framework.Core.DataElements.SelectFullElement(m_ds, pidxRow)
                        ' Draw reads this row, so the new crown, trunk and vitality values show on
                        ' the next paint.
                        CType(icon.Tag, TagDataBaumScript).Row = row
                        SetNodeThemeFieldValues(CType(icon.AttachedObjects, ISHGraphNode), row)
                        Dim hochwert = row("Hochwert").ToString
                        Dim rechtswert = row("Rechtswert").ToString

                        Dim ch, cr As Double
                        ' Unlike at load time, unparseable coordinates don't remove the icon; it
                        ' stays where it was.
                        If Double.TryParse(hochwert, ch) AndAlso Double.TryParse(rechtswert, cr) Then
                            icon.X = CDbl(rechtswert)
                            icon.Y = CDbl(hochwert)
                        End If

                        ' Tells other plug-ins that colouring by properties and labelling should
                        ' be refreshed.
                        PlugInLib.PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "TORRANOR_BK_HANDLER", Nothing, Nothing)
                        PlugInLib.PlugInManager.Instance.PublishInformation("Beschriften", "TORRANOR_BK_HANDLER", Nothing, Nothing)
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(BaumScriptIconHandler), "Error in handling CommandExecuted.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paints three layers centred on the icon's screen point, each covering the one before: the
    ''' semi-transparent green crown, a disk twice the trunk diameter in the vitality colour, and
    ''' the forest-green trunk disk.
    ''' </summary>
    Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics, ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)
        Try
            ' Screen position of the icon, the common centre of all circles and of the cached
            ' bounds.
            Dim GraphPoint As System.Drawing.PointF = icon.Document.TransformPoint(icon)
            Dim tag As TagDataBaumScript = CType(icon.Tag, TagDataBaumScript)
            If tag IsNot Nothing Then
                Dim row As DataRow = tag.Row
                Dim kronen As String = row(BaumTableFields.KRONENDM_M).ToString
                Dim stamm As String = row(BaumTableFields.STAMMUMFANG_CM).ToString
                Dim vitalitaet As String = row(BaumTableFields.VITALITAETSSTUFE).ToString

                ' Defaults used when a value is empty: 1 m crown and 0.4 m trunk.
                Dim kohneDmMeter As Single = 1
                Dim stammUmnfangMeter As Single = 0.4
                Dim vitalitaetsStufe As Integer = 0

                If kronen <> String.Empty Then
                    ' A value such as 4-6 is a range and yields its midpoint, 5 m. Because the
                    ' hyphen must come after the first character, a leading minus sign is read as
                    ' a single number.
                    If kronen.IndexOf("-") > 0 Then
                        Dim parts = kronen.Split("-")
                        kohneDmMeter = (CType(parts(0), Integer) + CType(parts(1), Integer)) / 2
                    Else
                        kohneDmMeter = CSng(kronen)
                    End If
                End If
                If stamm <> String.Empty Then
                    If stamm.IndexOf("-") > 0 Then
                        Dim parts = stamm.Split("-")
                        ' Range example 60-80 cm: midpoint 70 cm, 0.7 m, divided by pi gives about
                        ' 0.223 m. Dividing the circumference by pi gives the trunk diameter,
                        ' which is what the variable really holds from here on.
                        stammUmnfangMeter = ((CType(parts(0), Integer) + CType(parts(1), Integer)) / 2) / 100
                        stammUmnfangMeter = stammUmnfangMeter / System.Math.PI
                    Else
                        stammUmnfangMeter = CSng(stamm) / 100
                        stammUmnfangMeter = stammUmnfangMeter / System.Math.PI
                    End If
                End If
                ' The Single value is rounded into an Integer, and only levels 1 to 5 get their
                ' own colour; any other level stays light grey.
                If vitalitaet <> String.Empty Then vitalitaetsStufe = CSng(vitalitaet)


                Dim kroneBrush As Color = Color.FromArgb(128, 165, 208, 51)
                Dim vitalitaetBrush As Color = Drawing.Color.LightGray
                Select Case vitalitaetsStufe
                    Case 1
                        vitalitaetBrush = Drawing.Color.White
                    Case 2
                        vitalitaetBrush = Drawing.Color.Yellow
                    Case 3
                        vitalitaetBrush = Drawing.Color.Orange
                    Case 4
                        vitalitaetBrush = Drawing.Color.Red
                    Case 5
                        vitalitaetBrush = Drawing.Color.DarkRed
                End Select

                ' Converts the metre sizes into pixel lengths at the current view scale.
                Dim kronenDmPx As Integer = icon.Document.TransformDist2d(kohneDmMeter)
                Dim stammmUmfangPX As Integer = icon.Document.TransformDist2d(stammUmnfangMeter)
                Dim stammmDmPX As Integer = icon.Document.TransformDist2d(stammUmnfangMeter * 2)

                Using p As New Pen(Brushes.Black, 1), kroneFill As New SolidBrush(kroneBrush), vitalFill As New SolidBrush(vitalitaetBrush), stammFill As New SolidBrush(System.Drawing.Color.ForestGreen)

                    ' The crown outline is drawn before the fill, so the translucent fill lies
                    ' over it.
                    g.DrawEllipse(p, GraphPoint.X - CInt(kronenDmPx / 2), GraphPoint.Y - CInt(kronenDmPx / 2), kronenDmPx, kronenDmPx)
                    g.FillEllipse(kroneFill, GraphPoint.X - CInt(kronenDmPx / 2), GraphPoint.Y - CInt(kronenDmPx / 2), kronenDmPx, kronenDmPx)

                    g.FillEllipse(vitalFill, GraphPoint.X - CInt(stammmDmPX / 2), GraphPoint.Y - CInt(stammmDmPX / 2), stammmDmPX, stammmDmPX)
                    g.DrawEllipse(p, GraphPoint.X - CInt(stammmDmPX / 2), GraphPoint.Y - CInt(stammmDmPX / 2), stammmDmPX, stammmDmPX)

                    g.FillEllipse(stammFill, GraphPoint.X - CInt(stammmUmfangPX / 2), GraphPoint.Y - CInt(stammmUmfangPX / 2), stammmUmfangPX, stammmUmfangPX)
                    g.DrawEllipse(p, GraphPoint.X - CInt(stammmUmfangPX / 2), GraphPoint.Y - CInt(stammmUmfangPX / 2), stammmUmfangPX, stammmUmfangPX)
                End Using


                ' Caches the crown square in screen pixels for GetBounds and the selection
                ' overlay; it is correct only for the scale of the latest paint.
                tag.Bounds = New RectangleF(GraphPoint.X - CInt(kronenDmPx / 2), GraphPoint.Y - CInt(kronenDmPx / 2), kronenDmPx, kronenDmPx)

                If icon.Selected Then Me.DrawSelectionBorder(g, tag.Bounds.Location, kronenDmPx, kronenDmPx)

            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(BaumScriptIconHandler), "Error in drawing tree symbol.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the given square with translucent red and draws a 2-pixel red frame 2 pixels outside
    ''' it.
    ''' </summary>
    Private Sub DrawSelectionBorder(ByVal g As System.Drawing.Graphics, ByVal basePoint As System.Drawing.PointF, ByVal width As Single, ByVal height As Single)
        Using selFill As New SolidBrush(Color.FromArgb(128, 200, 0, 0)), selPen As New System.Drawing.Pen(System.Drawing.Color.Red, 2)
            g.FillRectangle(selFill, basePoint.X, basePoint.Y, width, height)
            g.DrawRectangle(selPen, basePoint.X - 2, basePoint.Y - 2, width + 4, height + 4)
        End Using
    End Sub

    ''' <summary>
    ''' Reports whether the area overlaps a square of GetBounds size centred on the icon position.
    ''' When GetBounds is empty, the rectangle stays as the constructor built it at the icon
    ''' position.
    ''' </summary>
    Public Overrides Function AreaIntersects(ByVal area As ISH.ISHGeometrics.ISHPoint(), ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon) As Boolean
        Dim iconBounds As RectangleF = icon.GetBounds
        Dim bounds As New ISHRectangle(icon.X, icon.Y, Nothing, Nothing)
        If iconBounds <> RectangleF.Empty Then
            ' Bottom is lowered and Top raised from it, so the square is built with Y growing
            ' upward.
            bounds.Left -= iconBounds.Width / 2
            bounds.Bottom -= iconBounds.Height / 2
            bounds.Right = bounds.Left + iconBounds.Width
            bounds.Top = bounds.Bottom + iconBounds.Height
        End If
        ' Any intersection point counts as an overlap; a null or empty result means none.
        Dim sp As System.Collections.Generic.List(Of ISHPoint) = ISH.ISH2DEngine.Math.Math.IntersectionAreaWithArea(area, bounds.ToPointArray)
        If sp IsNot Nothing AndAlso sp.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Clears the selection and removes the grip point under the same key that SelectMe adds it
    ''' with.
    ''' </summary>
    Public Overrides Sub DeselectMe(ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)
        icon.Document.SuspendAE()
        icon.SetSelection(False)
        icon.Document.GripPoints.Remove(icon.Name & "ICO_0")
        icon.RemoveSelectedObject(icon, False)
        icon.Document.ResumeAE()
    End Sub

    ''' <summary>
    ''' Converts the pixel size cached by Draw back into document units and centres it on the icon
    ''' position. Before the first Draw the size is zero. An icon without a tag returns Nothing,
    ''' which is an empty rectangle.
    ''' </summary>
    Public Overrides Function GetBounds(ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon) As System.Drawing.RectangleF
        If icon.Tag IsNot Nothing Then
            Dim tagData = CType(icon.Tag, TagDataBaumScript)
            Dim b As RectangleF = tagData.Bounds
            Dim ret As New RectangleF()
            ret.Width = icon.Document.TransformDist2d(New Point(0, 0), New Point(b.Width, 0)).X
            ret.Height = icon.Document.TransformDist2d(New Point(0, 0), New Point(0, b.Height)).Y

            ret.X = icon.X - (ret.Width / 2)
            ret.Y = icon.Y - (ret.Height / 2)
            Return ret
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Left empty, so dragging a grip point doesn't move the tree.
    ''' </summary>
    Public Overrides Sub MoveGripPoint(ByVal GripPoint As ISH.ISH2DEngine.ISHGraphObjects.ISHGGripPoint, ByVal Point As ISH.ISHGeometrics.ISHPoint, ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)
    End Sub

    ''' <summary>
    ''' Inclusive test against the GetBounds rectangle, so points on the edge count as inside; it
    ''' returns false when the icon has no tag.
    ''' </summary>
    Public Overrides Function PointInObject(ByVal Point As ISH.ISHGeometrics.ISHPoint, ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon) As Boolean
        If icon.Tag IsNot Nothing Then
            Dim tmp As RectangleF = GetBounds(icon)
            Dim pp As PointF = tmp.Location
            Dim ss As SizeF = New SizeF(tmp.Width, tmp.Height)
            If Point.X >= pp.X AndAlso Point.X <= pp.X + ss.Width AndAlso Point.Y >= pp.Y AndAlso Point.Y <= pp.Y + ss.Height Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Always -1, so no sub-part of the icon is reported as hit.
    ''' </summary>
    Public Overrides Function PointOnObject(ByVal Point As ISH.ISHGeometrics.ISHPoint, ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Left empty, so trees contribute no snap points.
    ''' </summary>
    Public Overrides Sub PopulateSnapPoint(ByVal Point As ISH.ISHGeometrics.ISHPoint, ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)
    End Sub

    ''' <summary>
    ''' The existing grip point acts as the already-selected marker. Selecting an icon that already
    ''' has one changes nothing, so repeated clicks don't add duplicates.
    ''' </summary>
    Public Overrides Sub SelectMe(ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon, Optional ByVal MultiSelect As Boolean = False)
        icon.Document.SuspendAE()
        If icon.Document.GripPoints(icon.Name & "ICO_0") Is Nothing Then
            If icon.ShowGripPoints Then
                ' Icons fixed to the screen get their grip at the screen point; others get it at
                ' their document coordinates.
                If icon.FixedScreen Then
                    ' The grip inherits the icon's read-only flag, which is set for every tree
                    ' loaded by OnXmlDocChanged.
                    icon.Document.GripPoints.Add(New ISHGGripPoint(New ISHPoint(icon.ScreenPoint.X, icon.ScreenPoint.Y, 0), icon.Document, -1, icon, icon.IsReadonly), icon.Name & "ICO_" & 0)
                    icon.Document.GripPoints(icon.Name & "ICO_" & 0).FixedScreen = icon.FixedScreen
                Else
                    icon.Document.GripPoints.Add(New ISHGGripPoint(New ISHPoint(icon.X, icon.Y, 0), icon.Document, -1, icon, icon.IsReadonly), icon.Name & "ICO_" & 0)
                End If
            End If
            ' The icon is added to the selection even when ShowGripPoints is off and no grip is
            ' created.
            icon.Add2SelectedObject(icon, True, MultiSelect)
            icon.SetSelection(True)
            icon.Document.NotifySelectionChangedSubscribers()
        End If
        icon.Document.ResumeAE()
    End Sub

    ''' <summary>
    ''' Left empty, like MoveGripPoint, so the end of a grip drag changes nothing.
    ''' </summary>
    Public Overrides Sub MoveGripPointEnd(ByVal GripPoint As ISH.ISH2DEngine.ISHGraphObjects.ISHGGripPoint, ByVal Point As ISH.ISHGeometrics.ISHPoint, ByVal icon As ISH.ISH2DEngine.ISHGraphObjects.ISHGScriptIcon)
    End Sub
End Class

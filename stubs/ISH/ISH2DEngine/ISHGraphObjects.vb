' Stand-in for the host's graphic objects (ISH.ISH2DEngine.ISHGraphObjects): the objects of a drawing as plain data
' (id, area id, element HID, handle, layer, attached data node); script icons hand their drawing to a registered handler.
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISHGeometrics

Namespace ISH.ISH2DEngine.ISHGraphObjects

    Public Enum GraphObjectType
        Unknown
        PolyLine
        ScriptIcon
        Icon
        GripPoint
    End Enum

    Public Class ISHGBase

        Public Sub New(document As ISHGDocument, id As String)
            Me.Document = document
            Me.ID = id
        End Sub

        Public Property Document As ISHGDocument
        Public ReadOnly Property ID As String
        Public Overridable ReadOnly Property GraphObjectType As GraphObjectType = GraphObjectType.Unknown
        Public Property Name As String
        Public Property RKVId As String
        Public Property HID As String
        Public Property AcadHandle As String
        Public Property LayerName As String
        Public Property GewerkID As Integer
        Public Property ConfigId As Integer
        Public Property AttachedObjects As Object
        Public Property Tag As Object
        Public Property Selected As Boolean
        Public Property IsReadonly As Boolean
        Public Property ShowGripPoints As Boolean
        Public Property MarkupElementId As String
        Public Property Color As System.Drawing.Color
        Public Property ColorInt As Integer

        ''' <summary>The key the object stands under in its document's GraphObjects.</summary>
        Public Function GetKey() As Object
            Return ID
        End Function

        ''' <summary>Selects the object in its document; without multiSelect it becomes the only selected one.</summary>
        Public Sub SelectMe(Optional multiSelect As Boolean = False)
            If Not multiSelect Then Document.DeselectObjects()
            Document.SelectObject(Me)
        End Sub

        Public Sub SetSelection(selected As Boolean)
            If selected Then Document.SelectObject(Me) Else RemoveSelectedObject(Me, True)
        End Sub

        Public Sub RemoveSelectedObject(graphObject As ISHGBase, notify As Boolean)
            Document.SelectedObjects.Remove(graphObject.ID)
            graphObject.Selected = False
        End Sub

        Public Overridable Function GetBounds() As System.Drawing.RectangleF
            Return System.Drawing.RectangleF.Empty
        End Function

        ''' <summary>Whether the point lies within the object's bounds.</summary>
        Public Overridable Function PointInObject(point As ISHPoint) As Boolean
            Return GetBounds().Contains(CSng(point.X), CSng(point.Y))
        End Function

        ''' <summary>Adds an object to its document's selection (clearing it first unless multiSelect).</summary>
        Public Sub Add2SelectedObject(graphObject As ISHGBase, notify As Boolean, multiSelect As Boolean)
            If Not multiSelect Then Document.DeselectObjects()
            Document.SelectObject(graphObject)
        End Sub

    End Class

    ''' <summary>A closed polyline: an area of the drawing.</summary>
    Public Class ISHGPolyLine
        Inherits ISHGBase

        Public Sub New(document As ISHGDocument, id As String, points As IEnumerable(Of ISHPoint))
            MyBase.New(document, id)
            Me.Points = points.ToArray
        End Sub

        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType = GraphObjectType.PolyLine
        Public ReadOnly Property Points As ISHPoint()

        ''' <summary>The enclosed area (shoelace formula).</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim sum As Double
                For i = 0 To Points.Length - 1
                    Dim p = Points(i), q = Points((i + 1) Mod Points.Length)
                    sum += p.X * q.Y - q.X * p.Y
                Next
                Return System.Math.Abs(sum) / 2
            End Get
        End Property

        Public Overrides Function GetBounds() As System.Drawing.RectangleF
            Dim minX = Points.Min(Function(p) p.X), minY = Points.Min(Function(p) p.Y)
            Return New System.Drawing.RectangleF(CSng(minX), CSng(minY), CSng(Points.Max(Function(p) p.X) - minX), CSng(Points.Max(Function(p) p.Y) - minY))
        End Function

    End Class

    ''' <summary>An image placed on the drawing.</summary>
    Public Class ISHGIcon
        Inherits ISHPoint

        Public Sub New(document As ISHGDocument, id As String, point As ISHPoint)
            MyBase.New(document, id, point.X, point.Y, point.Z)
        End Sub

        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType = GraphObjectType.Icon
        Public Property Image As System.Drawing.Image
        Public Property Width As Double
        Public Property Height As Double
        Public Property Scale As Double = 1
    End Class

    ''' <summary>A symbol that a script icon handler (found by ScriptName) draws and hit-tests.</summary>
    Public Class ISHGScriptIcon
        Inherits ISHPoint

        Public Sub New(document As ISHGDocument, id As String, point As ISHPoint)
            MyBase.New(document, id, point.X, point.Y, point.Z)
        End Sub

        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType = GraphObjectType.ScriptIcon
        Public Property ScriptName As String
        Public Property AppSpaceUID As Guid

        ''' <summary>Shows or hides the icon's grip points.</summary>
        Public Sub SetGripPointVisible(visible As Boolean)
            ShowGripPoints = visible
        End Sub

        Public ReadOnly Property ScriptHandler As ISHGScriptIconHandlerBase
            Get
                Return ISHGScriptIconManager.GetHandler(ScriptName)
            End Get
        End Property

        Public Overrides Function GetBounds() As System.Drawing.RectangleF
            Return If(ScriptHandler Is Nothing, MyBase.GetBounds(), ScriptHandler.GetBounds(Me))
        End Function
    End Class

    ''' <summary>A handle of a selected object that the user can drag.</summary>
    Public Class ISHGGripPoint
        Inherits ISHPoint

        Public Sub New(point As ISHPoint, document As ISHGDocument, index As Integer, owner As ISHGBase, isReadonly As Boolean)
            MyBase.New(document, Guid.NewGuid.ToString, point.X, point.Y, point.Z)
            Me.Index = index
            Me.Owner = owner
            Me.IsReadonly = isReadonly
        End Sub

        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType = GraphObjectType.GripPoint
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property Owner As ISHGBase
    End Class

    ''' <summary>Draws and hit-tests the script icons of one kind; registered with ISHGScriptIconManager under its name.</summary>
    Public MustInherit Class ISHGScriptIconHandlerBase

        Protected Sub New(name As String, displayName As String)
            Me.Name = name
            Me.DisplayName = displayName
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property DisplayName As String

        Public Overridable Sub Draw(g As System.Drawing.Graphics, icon As ISHGScriptIcon)
        End Sub

        Public Overridable Function GetBounds(icon As ISHGScriptIcon) As System.Drawing.RectangleF
            Return New System.Drawing.RectangleF(icon.ScreenPoint, System.Drawing.SizeF.Empty)
        End Function

        Public Overridable Function PointInObject(point As ISHPoint, icon As ISHGScriptIcon) As Boolean
            Return GetBounds(icon).Contains(CSng(point.X), CSng(point.Y))
        End Function

        Public Overridable Function PointOnObject(point As ISHPoint, icon As ISHGScriptIcon) As Integer
            Return If(PointInObject(point, icon), 1, 0)
        End Function

        Public Overridable Function AreaIntersects(area As ISHPoint(), icon As ISHGScriptIcon) As Boolean
            Return area.Any(Function(p) PointInObject(p, icon))
        End Function

        Public Overridable Sub SelectMe(icon As ISHGScriptIcon, Optional multiSelect As Boolean = False)
            icon.Selected = True
        End Sub

        Public Overridable Sub DeselectMe(icon As ISHGScriptIcon)
            icon.Selected = False
        End Sub

        Public Overridable Sub MoveGripPoint(gripPoint As ISHGGripPoint, point As ISHPoint, icon As ISHGScriptIcon)
        End Sub

        Public Overridable Sub MoveGripPointEnd(gripPoint As ISHGGripPoint, point As ISHPoint, icon As ISHGScriptIcon)
            icon.X = point.X
            icon.Y = point.Y
        End Sub

        Public Overridable Sub PopulateSnapPoint(point As ISHPoint, icon As ISHGScriptIcon)
        End Sub

        Protected Sub DrawSelectionBorder(g As System.Drawing.Graphics, location As System.Drawing.PointF, width As Single, height As Single)
            g.DrawRectangle(System.Drawing.Pens.Red, location.X, location.Y, width, height)
        End Sub

    End Class

    ''' <summary>The registered script icon handlers by name.</summary>
    Public Class ISHGScriptIconManager

        Public Shared ReadOnly Property RegisteredHandler As New Dictionary(Of String, ISHGScriptIconHandlerBase)

        Public Shared Sub RegisterHandler(handler As ISHGScriptIconHandlerBase)
            RegisteredHandler(handler.Name) = handler
        End Sub

        ''' <summary>The handler of that name, or Nothing.</summary>
        Public Shared Function GetHandler(name As String) As ISHGScriptIconHandlerBase
            Dim handler As ISHGScriptIconHandlerBase = Nothing
            If name IsNot Nothing Then RegisteredHandler.TryGetValue(name, handler)
            Return handler
        End Function

    End Class

End Namespace

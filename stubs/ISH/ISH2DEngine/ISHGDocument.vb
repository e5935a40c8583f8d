' Stand-in for the host's 2D drawing engine document (ISH.ISH2DEngine.ISHDocuments.ISHGDocument): the graphic objects,
' the selection, the layers, script icons and the IFC viewer of a drawing as plain collections and events; nothing is rendered.
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHIfc
Imports ISH.ISH2DEngine.ISHLayers
Imports ISH.ISHCollections
Imports ISH.ISHGeometrics

Namespace ISH.ISH2DEngine.ISHDocuments

    Public Class ISHGDocument

        Public Enum DrawCommands
            Abort
            Commit
            Delete
            PointId
        End Enum

        ''' <summary>Called when the user commits or aborts a draw command.</summary>
        Public Delegate Sub CommandCommitAbort(sender As Object, e As CommandCommitAbortEventArgs)

        Private ReadOnly m_EventHandlers As New Dictionary(Of String, [Delegate])

        Public Function ExistEventHandler(key As String) As Boolean
            Return m_EventHandlers.ContainsKey(key)
        End Function

        Public Sub AddEventHandler(key As String, handler As [Delegate])
            m_EventHandlers(key) = handler
        End Sub

        ''' <summary>The user ends the running command: commit with its result (a picked point ...), or abort.</summary>
        Public Sub EndCommand(commit As Boolean, commandObj As Object)
            Dim e As New CommandCommitAbortEventArgs(CurrentCommand, If(commit, DrawCommands.Commit, DrawCommands.Abort), commandObj)
            CurrentCommand = DrawCommands.Abort
            For Each handler In m_EventHandlers.Values.OfType(Of CommandCommitAbort).ToList
                handler(Me, e)
            Next
        End Sub

        Public Sub New(xmlDoc As XMLStructure.XMLDocument.XMLDoc)
            Me.XMLDoc = xmlDoc
        End Sub

        Public ReadOnly Property XMLDoc As XMLStructure.XMLDocument.XMLDoc
        Public ReadOnly Property GraphObjects As New ISHHashArrayList
        Public ReadOnly Property SelectedObjects As New ISHHashArrayList
        Public ReadOnly Property LayerManager As New ISHLayerManager
        Public ReadOnly Property GeomGroupDefinitions As New Dictionary(Of String, Object)
        Public ReadOnly Property GripPoints As New ISHHashArrayList
        Public Property IfcViewer As IIfcViewer
        ''' <summary>The drawing's rotation in radians.</summary>
        Public Property Rotation As Double
        ''' <summary>Model units per screen pixel.</summary>
        Public Property Scale As Double = 1
        ''' <summary>The draw command the user runs now.</summary>
        Public Property CurrentCommand As DrawCommands = DrawCommands.Abort

        Public Event SelectionChanged As EventHandler
        ''' <summary>The drawing's content changed in the given area and wants repainting.</summary>
        Public Event Changed(area As System.Drawing.RectangleF, changedObject As Object)

        ''' <summary>While set, changes are not announced.</summary>
        Public Property DropNotifySubscribers As Boolean
        Public Property IsPrinting As Boolean

        Public Enum OverlayDrawModeEnum
            Normal
            Print
        End Enum

        Public Delegate Sub ExternalDrawObjects(sender As Object, e As ExternalDrawObjectsEventArgs)

        Private ReadOnly m_ExternalDrawers As New Dictionary(Of String, Tuple(Of ExternalDrawObjects, Integer))

        ''' <summary>Registers (or replaces) a plug-in's painter of overlay objects; painters run by ascending order.</summary>
        Public Sub SetExternalDrawObjectsDelegate(name As String, painter As ExternalDrawObjects, order As Integer)
            m_ExternalDrawers(name) = Tuple.Create(painter, order)
        End Sub

        ''' <summary>What the renderer calls after drawing the objects: the plug-ins paint their overlays.</summary>
        Public Sub DrawExternalObjects(g As System.Drawing.Graphics, mode As OverlayDrawModeEnum)
            For Each drawer In m_ExternalDrawers.Values.OrderBy(Function(d) d.Item2).ToList
                drawer.Item1.Invoke(Me, New ExternalDrawObjectsEventArgs(g, mode))
            Next
        End Sub

        Public Sub NotifySubscribers(area As System.Drawing.RectangleF, changedObject As Object)
            If Not DropNotifySubscribers Then RaiseEvent Changed(area, changedObject)
        End Sub

        Public Sub NotifySelectionChangedSubscribers()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>A model point in screen pixels.</summary>
        Public Function TransformPoint(p As ISHPoint) As System.Drawing.PointF
            Return New System.Drawing.PointF(CSng(TransformDist2d(p.X)), CSng(TransformDist2d(p.Y)))
        End Function

        Public Function TransformPoints(points As IEnumerable(Of ISHPoint)) As System.Drawing.PointF()
            Return points.Select(Function(p) TransformPoint(p)).ToArray
        End Function

        Private m_SelectTransaction As Integer

        Public Function AddScriptIcon(id As String, point As ISHPoint, Optional handlerName As String = "") As ISHGScriptIcon
            Dim icon As New ISHGScriptIcon(Me, id, point) With {.ScriptName = handlerName}
            AddGraphObject(icon)
            Return icon
        End Function

        Public Function AddIcon(id As String, point As ISHPoint, image As System.Drawing.Image) As ISHGIcon
            Dim icon As New ISHGIcon(Me, id, point) With {.Image = image}
            AddGraphObject(icon)
            Return icon
        End Function

        Public Sub AddGraphObject(graphObject As ISHGBase)
            GraphObjects.Add(graphObject, graphObject.ID)
        End Sub

        Public Sub RemoveGraphObject(graphObject As ISHGBase)
            SelectedObjects.Remove(graphObject.ID)
            GraphObjects.Remove(graphObject.ID)
        End Sub

        Public Sub SelectObject(graphObject As ISHGBase)
            If SelectedObjects.ContainsKey(graphObject.ID) Then Return
            SelectedObjects.Add(graphObject, graphObject.ID)
            graphObject.Selected = True
            OnSelectionChanged()
        End Sub

        Public Sub DeselectObjects()
            For Each g As ISHGBase In SelectedObjects
                g.Selected = False
            Next
            SelectedObjects.Clear()
            OnSelectionChanged()
        End Sub

        ''' <summary>Selection changes between Begin and End announce themselves once, at the end.</summary>
        Public Sub BeginSelectTransaction()
            m_SelectTransaction += 1
        End Sub

        Public Sub EndSelectTransaction()
            If m_SelectTransaction > 0 Then m_SelectTransaction -= 1
            OnSelectionChanged()
        End Sub

        Private Sub OnSelectionChanged()
            If m_SelectTransaction = 0 Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The host's renderer holds back redraws until ResumeAE; nothing is rendered here, so there is nothing to hold back.</summary>
        Public Sub SuspendAE()
        End Sub

        Public Sub ResumeAE()
        End Sub

        Public Sub ExcecuteCmd(command As DrawCommands)
            CurrentCommand = command
        End Sub

        ''' <summary>A model distance in screen pixels.</summary>
        Public Function TransformDist2d(distance As Double) As Double
            Return distance / Scale
        End Function

    End Class

End Namespace

Namespace ISH.ISH2DEngine.ISHDocuments

    Public Class ExternalDrawObjectsEventArgs
        Inherits EventArgs

        Public Sub New(graphics As System.Drawing.Graphics, overlayDrawMode As ISHGDocument.OverlayDrawModeEnum)
            Me.Graphics = graphics
            Me.OverlayDrawMode = overlayDrawMode
        End Sub

        Public ReadOnly Property Graphics As System.Drawing.Graphics
        Public ReadOnly Property OverlayDrawMode As ISHGDocument.OverlayDrawModeEnum
    End Class

    Public Class CommandCommitAbortEventArgs
        Inherits EventArgs

        Public Sub New(commandText As ISHGDocument.DrawCommands, realCommandText As ISHGDocument.DrawCommands, commandObj As Object)
            Me.CommandText = commandText
            Me.RealCommandText = realCommandText
            Me.CommandObj = commandObj
        End Sub

        ''' <summary>The command that ran.</summary>
        Public ReadOnly Property CommandText As ISHGDocument.DrawCommands
        ''' <summary>How it ended: Commit or Abort.</summary>
        Public ReadOnly Property RealCommandText As ISHGDocument.DrawCommands
        Public ReadOnly Property CommandObj As Object
    End Class

End Namespace

Namespace ISH.ISH2DEngine.ISHLayers

    Public Class ISHLayer

        Public Sub New(name As String, Optional parentName As String = "")
            Me.Name = name
            Me.ParentName = parentName
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ParentName As String
        Public Property Color As System.Drawing.Color
        Public Property LineWidth As Single
        Public Property DrawOrder As Integer
        Public Property PrintAble As Boolean = True
        Public Property IsVirtual As Boolean
        Public Property InheritFromParent As Boolean
        Public Property Visible As Boolean = True
    End Class

    Public Class ISHLayerManager

        Public ReadOnly Property AllLayers As New List(Of ISHLayer)
        Public Property CurrentLayer As ISHLayer

        Public Function AddLayer(name As String, Optional parentName As String = "") As ISHLayer
            Dim layer = If(GetLayer(name), New ISHLayer(name, parentName))
            If Not AllLayers.Contains(layer) Then AllLayers.Add(layer)
            Return layer
        End Function

        ''' <summary>The layer of that name, or Nothing.</summary>
        Public Function GetLayer(name As String) As ISHLayer
            Return AllLayers.FirstOrDefault(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub SetCurrentLayer(name As String)
            CurrentLayer = AddLayer(name)
        End Sub

    End Class

End Namespace

Namespace ISH.ISH2DEngine.ISHIfc

    ''' <summary>An element of an IFC model, known by its HID.</summary>
    Public Class ISHIfcElement
        Public Property HID As String
        Public Property GlobalId As String
        Public Property Name As String
    End Class

    ''' <summary>The host's IFC (3D model) viewer of a drawing.</summary>
    Public Interface IIfcViewer
        ReadOnly Property Elements As IDictionary(Of String, ISHIfcElement)
        ReadOnly Property SelectedElements As List(Of ISHIfcElement)
        Sub SelectElement(element As ISHIfcElement, addToSelection As Boolean)
        Event SelectionChanged As EventHandler
        Event ModelLoaded As EventHandler
    End Interface

End Namespace

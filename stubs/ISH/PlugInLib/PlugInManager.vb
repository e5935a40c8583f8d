' Stand-in for the host's plug-in manager (ISH.PlugInLib.PlugInManager): holds the loaded plug-ins, the host's security,
' the data and search providers and extension points, forwards published information, and opens drawings in the stand-in engine.
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports WeifenLuo.WinFormsUI.Docking

Namespace ISH.PlugInLib

    Public Class PlugInManager

        Public Shared Property Instance As PlugInManager

        ''' <summary>The host's folder for application data (templates, reports ...).</summary>
        Public Shared Property AppDataPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ISH")
        Public Shared Property ReportsPath As String = IO.Path.Combine(AppDataPath, "Reports")

        Public Event GetDockContentFromPersistString(persistString As String, ByRef dockContent As IDockContent)
        Public Event ExtensionPointChangedEvent(sender As Object, e As ExtensionPointChangedEventArgs)

        Public Sub New(securityProvider As Secure.Interface.ISecurityProvider)
            Me.SecurityProvider = securityProvider
            Instance = Me
        End Sub

        Public ReadOnly Property SecurityProvider As Secure.Interface.ISecurityProvider
        Public ReadOnly Property PlugIns As New List(Of IPlugIn)
        Public ReadOnly Property ElementsDataProviders As New Dictionary(Of String, IElementsDataProvider)
        Public ReadOnly Property SearchProviders As New Dictionary(Of Guid, Search.SearchProviderBase)
        Public ReadOnly Property ExtensionPoints As New Dictionary(Of String, Object)

        ''' <summary>Loads a plug-in: hands it this manager and the current drawing.</summary>
        Public Function LoadPlugIn(plugIn As IPlugIn) As Boolean
            PlugIns.Add(plugIn)
            plugIn.PlugInManager = Me
            Dim doc = XMLDoc.CurrentXMLDoc
            Return plugIn.InitializePlugIn(doc?.GraphDoc, doc)
        End Function

        ''' <summary>Asks the plug-ins for the dock content that a saved layout names.</summary>
        Public Function GetDockContent(persistString As String) As IDockContent
            Dim content As IDockContent = Nothing
            RaiseEvent GetDockContentFromPersistString(persistString, content)
            Return content
        End Function

        Public Sub SetExtensionPoint(key As String, extensionPoint As Object)
            ExtensionPoints(key) = extensionPoint
            RaiseEvent ExtensionPointChangedEvent(Me, New ExtensionPointChangedEventArgs(key))
        End Sub

        ''' <summary>Hands information to every loaded plug-in; each picks what is addressed to it.</summary>
        Public Sub PublishInformation(receiver As String, sender As String, key As String, data As Object)
            For Each p In PlugIns.ToList
                p.PublishInformation(receiver, sender, key, data)
            Next
        End Sub

        ''' <summary>The first answer of a loaded plug-in, or Nothing.</summary>
        Public Function QueryInformation(key As String, queried As String, sender As String) As Object
            For Each p In PlugIns.ToList
                Dim answer = p.QueryInformation(key, queried, sender)
                If answer IsNot Nothing Then Return answer
            Next
            Return Nothing
        End Function

        ''' <summary>Opens a drawing as the current document and tells the plug-ins; its selection changes reach them too.</summary>
        Public Sub OpenDrawing(path As String)
            XMLDoc.CurrentXMLDoc = New XMLDoc(path)
            AddHandler XMLDoc.CurrentXMLDoc.GraphDoc.SelectionChanged, AddressOf OnSelectionChanged
            ReloadDrawing()
        End Sub

        ''' <summary>Hands the drawing's new selection to every loaded plug-in, as the host's viewer does.</summary>
        Private Sub OnSelectionChanged(sender As Object, e As EventArgs)
            Dim graphDoc = CType(sender, ISH2DEngine.ISHDocuments.ISHGDocument)
            For Each p In PlugIns.ToList
                p.SelectedGraphElementsChanged(graphDoc.SelectedObjects)
            Next
        End Sub

        Public Sub OpenDrawingWaitForNew(path As String)
            OpenDrawing(path)
        End Sub

        Public Sub ReloadDrawing()
            For Each p In PlugIns.ToList
                p.XMLDocChanged(XMLDoc.CurrentXMLDoc)
            Next
        End Sub

        Public Sub ZoomOnElement(element As ISHGBase, viewDistance As Double)
            SelectObjects({element}, True)
        End Sub

        Public Sub ZoomOnElement(drawing As String, rkvId As String, hid As String, handle As String, viewDistance As Double, addToSelection As Boolean)
            SelectElement(drawing, rkvId, hid, handle, Not addToSelection)
        End Sub

        ''' <summary>Selects the graphic objects of the current drawing with the given area id, element HID or handle; all empty deselects.</summary>
        Public Sub SelectElement(drawing As String, rkvId As String, hid As String, handle As String, clearSelection As Boolean)
            Dim graphDoc = XMLDoc.CurrentXMLDoc?.GraphDoc
            If graphDoc Is Nothing Then Return
            Dim found = graphDoc.GraphObjects.Cast(Of ISHGBase).Where(Function(g) (rkvId <> "" AndAlso g.RKVId = rkvId) OrElse (hid <> "" AndAlso g.HID = hid) OrElse (handle <> "" AndAlso g.AcadHandle = handle))
            SelectObjects(found, clearSelection)
        End Sub

        Private Shared Sub SelectObjects(objects As IEnumerable(Of ISHGBase), clearSelection As Boolean)
            Dim graphDoc = XMLDoc.CurrentXMLDoc?.GraphDoc
            If graphDoc Is Nothing Then Return
            If clearSelection Then graphDoc.DeselectObjects()
            For Each g In objects.ToList
                graphDoc.SelectObject(g)
            Next
        End Sub

        Public Shared Sub ShowHelp(parent As System.Windows.Forms.Control, link As String)
            System.Windows.Forms.Help.ShowHelp(parent, link)
        End Sub

        ''' <summary>Switches the host to another plug-in: the request goes out as a session value that the plug-in listens to.</summary>
        Public Class PluginSwitch

            ''' <summary>TORRANOR opens the space and selects the element in its tree ("space;publication HID;view").</summary>
            Public Shared Sub SwitchPluginTORRANOR(appSpaceUid As Object, elementHid As String)
                SessionService.Set(GetType(PluginSwitch).FullName, "TORRANOR_SelectInTree", appSpaceUid.ToString & ";" & elementHid & ";")
            End Sub

            Public Shared Sub SwitchPluginProzessDokumente(auftragId As Object)
                SessionService.Set(GetType(PluginSwitch).FullName, "ProzessDokumente_SelectAuftrag", auftragId)
            End Sub

        End Class

    End Class

End Namespace

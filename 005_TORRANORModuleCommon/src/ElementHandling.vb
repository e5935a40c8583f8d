' Adds plan links to the viewer document's context menu and passes host events on to the
' drawing-reference updates. ExtensionPointChanged hooks the menu's Opening event.
' SelectedGraphElementsChanged stores the current graphic selection, which
' OnViewerDocContextMenuOpening reads to insert one item per associated plan. Clicking an item
' opens that plan's drawing, selects the element there by HID and zooms to it. Items added on one
' opening are removed and disposed on the next. The error paths log through m_Log, which only
' InitElementServices creates.
Imports TORRANOR.Framework.Core
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHCollections
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core.Events
Imports TORRANOR.Framework.Core.ApplicationSpace
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms
Imports log4net
Imports ISH.PlugInLib

Public Class ElementHandling
#Disable Warning BC42105 ' Die Funktion schließt nicht alle Codepfade ab
#Disable Warning BC42106 ' Die Funktion schließt nicht alle Codepfade ab
#Disable Warning BC42105 ' Die Funktion schließt nicht alle Codepfade ab
	Private m_Elements As ISHHashArrayList
	Private m_Log As ILog
Private m_ds As ISHDataSource
    Private m_PluginManager As PluginManager
    ''' <summary>
    ''' Distance handed to ZoomOnElement after a plan has been opened.
    ''' </summary>
    Public Property ViewDistance As Double = 10
    Friend Property SelectedElement As PIDXEntry
    Private m_ContextMenuHandler As System.Delegate
    ''' <summary>
    ''' Holds the inserted items so that the next opening removes exactly these and leaves the
    ''' host's own items.
    ''' </summary>
    Private m_AddedMenuItems As New List(Of ToolStripItem)
    Public Sub New(ds As ISHDataSource, container As Unity.IUnityContainer, pm As PluginManager)
        m_ds = ds
        m_PluginManager = pm
    End Sub

    Friend Sub InitElementServices()
        m_Log = LogManager.GetLogger(GetType(ElementHandling))
    End Sub

    Public Sub OnViewerDocContextMenuOpening(sender As Object, e As CancelEventArgs)
        Try
            Dim menuToClean As ContextMenuStrip = CType(sender, ContextMenuStrip)
            For Each oldItem As ToolStripItem In m_AddedMenuItems
                menuToClean.Items.Remove(oldItem)
                oldItem.Dispose()
            Next
            m_AddedMenuItems.Clear()
            ' With no selection or more than one selected element, no plan links are added.
            If m_Elements IsNot Nothing AndAlso m_Elements.Count = 1 Then
                Dim element As ISHGBase = CType(m_Elements(0), ISHGBase)
                If element.HID <> String.Empty Then
                    ' Plans are looked up by the element's HID, its drawing handle and the current
                    ' document's DWG path.
                    Dim dt As DataTable = DataElements.GetAssociatedPlans2HID(m_ds, element.HID, element.AcadHandle, XMLDocument.XMLDoc.CurrentXMLDoc.DWGPath)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Dim cm As ContextMenuStrip = CType(sender, ContextMenuStrip)
                        ' The search runs from the end, so the links go before the last separator.
                        ' Each row is inserted at the same index, so rows A and B end up as new
                        ' separator, B, A, old separator. A menu without any separator gets no
                        ' links.
                        For i As Integer = cm.Items.Count - 1 To 0 Step -1
                            If TypeOf cm.Items(i) Is ToolStripSeparator Then
                                For Each dr As DataRow In dt.Rows
                                    ' Appending an empty string keeps a DBNull value from failing
                                    ' here. If the plugin returns no name, the label is the file
                                    ' name without extension when the file exists, otherwise
                                    ' "(leer)".
                                    Dim Name As String = GetNameForDWF(dr("DWF_NAME") & "")
                                    Dim fallbackText As String = "(leer)"
                                    If dr("DWF_NAME").ToString = String.Empty OrElse Not IO.File.Exists(dr("DWF_NAME")) Then
                                    Else
                                        fallbackText = IO.Path.GetFileNameWithoutExtension(New IO.FileInfo(dr("DWF_NAME")).FullName)
                                    End If
                                    Dim miNeu As New ToolStripMenuItem(If(Name <> String.Empty, Name, fallbackText))
                                    ' The row travels in Tag for OnPlanClick to read.
                                    miNeu.Tag = dr
                                    AddHandler miNeu.Click, AddressOf OnPlanClick
                                    cm.Items.Insert(i, miNeu)
                                    m_AddedMenuItems.Add(miNeu)
                                Next
                                Dim sepNeu As New ToolStripSeparator
                                cm.Items.Insert(i, sepNeu)
                                m_AddedMenuItems.Add(sepNeu)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            m_Log.Error("Fehler beim Erweitern des Kontextmenüs um Planreferenzen.", ex)
        End Try
    End Sub

    Private Sub OnPlanClick(sender As Object, e As EventArgs)
        Try
            Dim dr As DataRow = CType(sender.Tag, DataRow)
            If dr IsNot Nothing AndAlso dr("DWF_NAME").ToString <> String.Empty Then
                m_PluginManager.OpenDrawingWaitForNew(dr("DWF_NAME").ToString)

                ' Lets pending UI messages run between opening the drawing and selecting the
                ' element in it by HID.
                Application.DoEvents()
                m_PluginManager.SelectElement("", "", dr("HID").ToString, "", True)
                If XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc IsNot Nothing Then
                    ' The zoom happens only if the selection found something; the first selected
                    ' object is used.
                    If XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Count > 0 Then
                        Dim element As ISHGBase = DirectCast(XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects(0), ISHGBase)
                        m_PluginManager.ZoomOnElement(element, ViewDistance)
                    End If
                End If
            Else
                m_Log.Warn("Keinen Eintrag in der Planreferenz gefunden - Row oder DWF-Pfad ist leer.")
            End If
        Catch ex As Exception
            m_Log.Error("Fehler beim öffnen einer Planreferenz.", ex)
        End Try
    End Sub

    Private Function GetNameForDWF(DWFPath As String) As String
        ' The key is "dwf:" plus the lower-cased path, so the lookup ignores case differences in
        ' the path.
        Return m_PluginManager.QueryInformation("dwf:" & DWFPath.ToLower, "FMS Baum", "TORRANOR.Module.Common")
    End Function

    Friend Sub OnSelectedElementChanged(element As PIDXEntry)
        SelectedElement = element
    End Sub

    Public Sub ExtensionPointChanged(dontCare As String)
        If RKVViewExtensionPoints.ViewerDocContextMenu IsNot Nothing Then
            AddHandler RKVViewExtensionPoints.ViewerDocContextMenu.Opening, AddressOf OnViewerDocContextMenuOpening
        End If
    End Sub

    Public Sub SelectedGraphElementsChanged(e As Events.SelectedGraphElementsChangedEventArgs)
        ' Replaced on each selection change; the menu reads it only when it opens.
        m_Elements = e.Elements
    End Sub

    Public Sub XmlDocChanged(e As Events.XmlDocChangedEventArgs)
        DrawingRefUpdater.UpdateItemReferences(m_ds, e.XmlDoc)
    End Sub

    Public Sub IfcModelChanged(e As Events.IfcModelChangedEventArgs)
        DrawingRefUpdater.UpdateIfcItemReferences(m_ds, e.XmlDoc, e.IfcViewer, e.InfrastructureContainer)
    End Sub

    Public Sub IfcSelectionChanged(e As Events.IfcSelectionChangedEventArgs)
    End Sub

End Class
#Enable Warning BC42106 ' Die Funktion schließt nicht alle Codepfade ab
#Enable Warning BC42105 ' Die Funktion schließt nicht alle Codepfade ab

Imports TORRANOR.Framework.Core
Imports ISH.ISH2DEngine
Imports ISH.ISHGeometrics
Imports ISH.ISH2DEngine.Math
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports ISH.LogHandler
Imports ISH.Utilites
Imports System.Data.Common

''' <summary>
''' Die Klasse DrawingRefUpdater übernimmt die Verwaltung der Positionen für die Verortung von Elementen in Zeichnungen.<br/>
''' Sie ist dazu verantwortlich, Verknüpfungen zwischen einer Zeichnung (*.DWF, *.IFC) , der Position des referenzierten Bereichs bzw. Symbols und dem System aus HIDs herzustellen
''' </summary>
Public Class DrawingRefUpdater


    ''' <summary>
    ''' Aktualisiert die Positionen von Grafikobjekten im Cad-Dokument mit der übergebenen HID.<br/>
    ''' Bei vereinzelten Bereichssymbolen in der Zeichnung (z.B. Rauchschalder) oder auch bei Bereichen, die in einem Bereichsverbund vorhanden sind, wird dieses auf die anhand der CAD-Position zugehörigen Position verortet
    ''' </summary>
    ''' <param name="ds">Die Datasource</param>
    ''' <param name="xmlDocument">Das Cad-Dokument</param>
    Public Shared Sub UpdateItemReferences(ds As ISHDataSource, xmlDocument As XMLDoc)
        Try
            'Nur Zeichnungen
            If xmlDocument Is Nothing OrElse xmlDocument.GraphDoc Is Nothing Then Return

            Dim dwfPath = xmlDocument.DWFPath

            'Historien haben keine Positionen
            If dwfPath Like "*\DWFHistorie\*" Then Return

            ' A missing DWG path becomes an empty string so the query parameter is never
            ' Nothing.
            Dim dwgName = If(xmlDocument.DWGPath, "")
            Dim layout = xmlDocument.LayoutName

            'Einfügen der Referenzen auf die Bereichsobjekte
            Dim gobjs As New List(Of ISHGBase)
            Dim doc As ISHGDocument = xmlDocument.GraphDoc

            For Each gbase As ISHGBase In doc.GraphObjects
                ' VB treats a Nothing HID as equal to String.Empty, so objects without a HID
                ' are excluded as well.
                If Not (gbase.HID = String.Empty) Then
                    gobjs.Add(gbase)
                End If
            Next

            ' The update also runs with no HID objects, so the open references of a
            ' drawing that no longer contains any HID objects are closed.
            InsertOrUpdateReferences(ds, gobjs, dwfPath, dwgName, layout)
        Catch ex As Exception
            ' Errors are only logged and the caller is not told. Statements that already ran
            ' before the failure are not undone here.
            Call LogError(GetType(DrawingRefUpdater), "Fehler beim Updaten der Elementverweise.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Aktualisiert die Positionen von IFC-Elementen im IFC-Dokument mit der übergebenen HID.
    ''' Anhand der CAD-Position (feste Koordinaten des IFC - z.B.(0,0) wird überprüft, ob sich ein Bereichssymbol mit gleicher HID an dieser Position befindet<br/>
    ''' Wenn ja, so wird auf die Position dieses Bereichssymbols verortet.
    ''' </summary>
    ''' <param name="ds">Die Datasource</param>
    ''' <param name="xmlDocument">Das IFC-Dokument</param>
    Public Shared Sub UpdateIfcItemReferences(ds As ISHDataSource, xmlDocument As XMLDoc, ifcViewer As ISHIfc.IIfcViewer, infrastructureContainer As InfrastructureContainer)
        Try
            If xmlDocument?.GraphDoc Is Nothing OrElse ifcViewer Is Nothing Then Return


            'Einfügen der Referenzen auf die Bereichsobjekte 
            Dim gobjs As New List(Of ISH.ISH2DEngine.ISHIfc.ISHIfcElement)

            For Each gbase As ISH.ISH2DEngine.ISHIfc.ISHIfcElement In ifcViewer.Elements.Values
                If Not (gbase.HID = String.Empty) Then
                    gobjs.Add(gbase)
                End If
            Next

            If gobjs?.Count > 0 Then
                InsertOrUpdateIfcReferences(ds, infrastructureContainer, xmlDocument, ifcViewer, gobjs)
            End If
        Catch ex As Exception
            Call LogError(GetType(DrawingRefUpdater), "Fehler beim Updaten der IFC-Elementverweise.", ex)
        End Try
    End Sub

    Private Shared Sub InsertOrUpdateIfcReferences(ds As ISHDataSource, infrastructureContainer As InfrastructureContainer, doc As XMLDoc, ifcViewer As ISHIfc.IIfcViewer, hidElements As List(Of ISHIfc.ISHIfcElement))
        ' The IFC branch uses the XML path, not DWFPath, to derive the file name.
        Dim dwfPath = doc.XMLPath
        Dim dwfName = DataElementPosition.DwfFileNameFromPath(dwfPath)

        'Symbole aus Rep-Dwf laden, um Position (ggf. vorhanden?) abzufragen
        Dim dt = DataElementPosition.SelectPositionsByDwfName(ds, dwfName, "TORRANOR_GENERIC", FixedGUIDs.SymbolRepresentation)

        Dim scriptIconhandler As ISHGScriptIconHandlerBase = ISHGScriptIconManager.GetHandler("TORRANOR_GENERIC")

        For Each hidElement In hidElements
            Dim symbolPosition = hidElement.CadPosition
            ' Apostrophes are doubled because the HID is placed inside a quoted
            ' DataTable.Select expression.
            Dim row() As System.Data.DataRow = dt.Select(String.Format("HID = '{0}'", hidElement.HID.Replace("'", "''")))

            Dim rkvId As String = Nothing
            Dim gewerkId As Integer? = Nothing

            'Symbole aus Rep-Dwf laden, um Position (ggf. vorhanden?) abzufragen
            Dim torranorElement = TryCast(doc.GraphDoc.GraphObjects.Cast(Of ISHGBase) _
                  .Where(Function(base) base.GraphObjectType = GraphObjectType.PolyLine AndAlso ISH.ISH2DEngine.Math.Math.PointInArea(symbolPosition, CType(base, ISHGPolyLine).Points) > 0) _
                  .OrderBy(Function(base) CType(base, ISHGPolyLine).Area) _
                  .FirstOrDefault, ISHGBase)

            If torranorElement IsNot Nothing Then
                rkvId = torranorElement.RKVId
                gewerkId = torranorElement.GewerkID
            End If

            ' A new position is inserted only when the element can be found by its HID.
            ' Otherwise the element is silently skipped. When rows exist, only the first one
            ' is updated.
            If row.Count = 0 Then

                'neu einfügen, da noch nicht vorhanden
                Dim el = DataElements.SelectElement(ds, New HID(hidElement.HID), "")
                If el IsNot Nothing Then
                    DataElementPosition.InsertPosition(ds, New Guid(el.GUID), doc.DWGPath, doc.XMLPath, symbolPosition.X, symbolPosition.Y, symbolPosition.Z,
                                                       "GG", rkvId, gewerkId)
                End If
            Else
                'Position aktualisieren
                DataElementPosition.UpdatePosition(ds, CType(row(0)("POS_UID"), Guid), symbolPosition.X, symbolPosition.Y, symbolPosition.Z,
                                                   "GG", rkvId, gewerkId)

            End If

            'Assign anlegen 
            For Each appSpace In infrastructureContainer.AppSpaces.Values
                ' Each app space is handled independently, and only if its security provider
                ' has this HID assigned.
                If Not appSpace.SecurityProvider.IsHidAssigned(hidElement.HID) Then Continue For

                Dim elRoomXgetHidAsstId = appSpace.GetAssignTypeId("HID2ROOM")
                ' App spaces without a HID2ROOM assign type are skipped.
                If elRoomXgetHidAsstId = Guid.Empty Then Continue For

                'Zuweisung
                Dim count As Integer = DataElements.HasAssigns(ds, elRoomXgetHidAsstId, hidElement.HID, appSpace)

                ' Room assignments are only changed when there are zero or exactly one. With
                ' several existing assignments nothing is inserted or deleted. A single
                ' assignment is replaced only if it does not already point to the located
                ' room.
                If count > 0 Then
                    ' rkvId is Nothing when no polyline contains the position, and VB compares
                    ' Nothing as equal to String.Empty, so that case takes the Else branch.
                    If rkvId <> String.Empty Then
                        If Not DataElements.ExsitsAssign(ds, elRoomXgetHidAsstId, hidElement.HID, rkvId) AndAlso count = 1 Then
                            'bestehende löschen
                            DataElements.DeleteAssigns(ds, elRoomXgetHidAsstId, hidElement.HID,
                                                       DataElements.Side.Left, appSpace.SecurityProvider.UID)
                            'und neue verknüpfen
                            DataElements.InsertAssign(appSpace.SecurityProvider.UID, ds, elRoomXgetHidAsstId, hidElement.HID, rkvId, Nothing, Nothing)
                        End If
                    Else
                        ' With no room found, a single existing assignment is removed.
                        If count = 1 Then
                            'bestehende löschen
                            DataElements.DeleteAssigns(ds, elRoomXgetHidAsstId, hidElement.HID,
                                                       DataElements.Side.Left, appSpace.SecurityProvider.UID)

                        ElseIf count > 1 Then
                        End If
                    End If
                ElseIf Not rkvId = String.Empty Then
                    'Element besitzt eine Verortung, aber keine Zuweisung.
                    'Also neue Zuweisung anlegen
                    DataElements.InsertAssign(appSpace.SecurityProvider.UID, ds, elRoomXgetHidAsstId, hidElement.HID, rkvId, Nothing, Nothing)
                End If

            Next

        Next


        ' The handler is notified once per app space, after all positions and assignments have
        ' been written.
        For Each appSpace In infrastructureContainer.AppSpaces.Values
            If scriptIconhandler IsNot Nothing AndAlso TypeOf (scriptIconhandler) Is TorranorScriptIconHandler Then
                CType(scriptIconhandler, TORRANOR.Framework.Core.TorranorScriptIconHandler).OnXmlDocChanged(doc, ds, appSpace)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Einfügen oder aktualisieren der Zeichnungsreferenzen für diese Zeichnung und die übergebenen Grafikobjekte.<br/>
    ''' Der durchzuführende Befehl (z.B. INSERT, UPDATE oder DELETE) wird anhand des Zustand der jeweiligen Datensätze entschieden.
    ''' </summary>
    ''' <param name="ds">Die Datasource</param>
    ''' <param name="elements">Die Liste an zu verortenden Grafikobjekten</param>
    ''' <param name="dwfName">Dateiname der Zeichnung</param>
    ''' <param name="dwgName">Pfad der Cad-Zeichnung</param>
    ''' <param name="layout">Layout</param>
    Public Shared Sub InsertOrUpdateReferences(ds As ISHDataSource, elements As List(Of ISHGBase), dwfName As String, dwgName As String, layout As String)

        Dim dt As DataTable = GetDrawingReferences(ds, dwgName, layout)

        For Each element In elements

            ' Objects without an AutoCAD handle fall back to their name. That value is both
            ' matched against and stored in HANDLE.
            Dim hndl = If(element.AcadHandle = String.Empty, element.Name, element.AcadHandle)

            ' Only the first matching row is refreshed. A second open row with the same HID
            ' and handle stays Unchanged and is therefore closed below, so duplicates collapse
            ' to one open reference.
            Dim row() As DataRow =
                dt.Rows.Cast(Of DataRow).Where(Function(r) r("HID").ToString = element.HID _
                    And r("HANDLE").ToString = hndl).ToArray

            If row.Length > 0 Then
                ' Writing these fields is what switches the row's RowState to Modified and
                ' keeps it out of the close-out branch. Removing these assignments would close
                ' every reference that is still present.
                row(0)("UPDATE_DATE") = Now.ToString("yyyyMMdd")
                row(0)("UPDATE_TIME") = Now.ToString("HHmmss")
                row(0)("UPDATE_USER") = ISH.Utilites.Info.UserName
            Else
                Dim r = dt.NewRow
                r("HID") = element.HID
                r("GEWERK_ID") = element.GewerkID
                r("CONFIG_ID") = element.ConfigId
                r("RKV_ID") = element.RKVId
                r("DWF_NAME") = dwfName
                r("DWG_NAME") = dwgName
                r("HANDLE") = hndl
                r("LAYOUT_QUAL") = 100
                r("LAYOUT") = layout
                r("ITEM_ID") = -1
                r("UPDATE_DATE") = Now.ToString("yyyyMMdd")
                r("UPDATE_TIME") = Now.ToString("HHmmss")
                r("UPDATE_USER") = ISH.Utilites.Info.UserName
                dt.Rows.Add(r)
            End If
        Next

        Dim qry As String = ""
        Dim params As New List(Of DbParameter)

        For Each dr As DataRow In dt.Rows

            params.Clear()
            qry = String.Empty

            ' Rows loaded from the database start Unchanged; the loop above marks matched rows
            ' Modified and adds new ones as Added. Any row still Unchanged here is an open
            ' reference whose HID and handle no longer occur in the drawing, so it gets closed
            ' with an END_DATE.
            Select Case dr.RowState
                Case DataRowState.Added
                    qry = "INSERT INTO Q_ITEMS_DRAWING_REF (HID,GEWERK_ID,CONFIG_ID,RKV_ID,DWF_NAME,DWG_NAME,HANDLE,LAYOUT_QUAL,LAYOUT,ITEM_ID,UPDATE_DATE,UPDATE_TIME,UPDATE_USER) VALUES " & vbNewLine
                    qry &= "(@hid,@gewerkid,@configid,@rkv_id,@dwfname,@dwgname,@handle,@qual,@layout,@itemid,@upddate,@updtime,@upduser)"
                    params.Add(ds.GetNewParameter("@hid", dr("HID").ToString))
                    params.Add(ds.GetNewParameter("@gewerkid", dr("GEWERK_ID").ToString))
                    params.Add(ds.GetNewParameter("@configid", dr("CONFIG_ID").ToString))
                    params.Add(ds.GetNewParameter("@rkv_id", dr("RKV_ID").ToString))
                    params.Add(ds.GetNewParameter("@dwfname", dr("DWF_NAME").ToString))
                    params.Add(ds.GetNewParameter("@dwgname", dr("DWG_NAME").ToString))
                    params.Add(ds.GetNewParameter("@handle", dr("HANDLE").ToString))
                    params.Add(ds.GetNewParameter("@qual", dr("LAYOUT_QUAL").ToString))
                    params.Add(ds.GetNewParameter("@layout", dr("LAYOUT").ToString))
                    params.Add(ds.GetNewParameter("@itemid", dr("ITEM_ID").ToString))
                    params.Add(ds.GetNewParameter("@upddate", dr("UPDATE_DATE").ToString))
                    params.Add(ds.GetNewParameter("@updtime", dr("UPDATE_TIME").ToString))
                    params.Add(ds.GetNewParameter("@upduser", dr("UPDATE_USER").ToString))
                Case DataRowState.Modified
                    ' The stored name is lowercased before it is compared with dwfName. When
                    ' they are equal no statement runs, and the refreshed update date, time
                    ' and user are not written.
                    If dr("DWF_NAME").ToString.ToLower <> dwfName Then

                        qry = "UPDATE Q_ITEMS_DRAWING_REF SET UPDATE_DATE=@upddate,UPDATE_TIME=@updtime,UPDATE_USER=@upduser,DWF_NAME=@dwfname WHERE ID=@id"
                        params.Add(ds.GetNewParameter("@id", dr("ID").ToString))
                        params.Add(ds.GetNewParameter("@upddate", dr("UPDATE_DATE").ToString))
                        params.Add(ds.GetNewParameter("@updtime", dr("UPDATE_TIME").ToString))
                        params.Add(ds.GetNewParameter("@upduser", dr("UPDATE_USER").ToString))
                        params.Add(ds.GetNewParameter("@dwfname", dwfName))
                    End If
                Case DataRowState.Unchanged
                    qry = "UPDATE Q_ITEMS_DRAWING_REF SET UPDATE_DATE=@upddate,UPDATE_TIME=@updtime,UPDATE_USER=@upduser,END_DATE=@enddate WHERE ID=@id"
                    params.Add(ds.GetNewParameter("@id", dr("ID").ToString))
                    params.Add(ds.GetNewParameter("@upddate", Now.ToString("yyyyMMdd")))
                    params.Add(ds.GetNewParameter("@updtime", Now.ToString("HHmmss")))
                    params.Add(ds.GetNewParameter("@upduser", ISH.Utilites.Info.UserName))
                    ' The end stamp uses 14 digits, the 8-digit date followed by the 6-digit
                    ' time, while UPDATE_DATE and UPDATE_TIME are stored separately.
                    params.Add(ds.GetNewParameter("@enddate", Now.ToString("yyyyMMddHHmmss")))

            End Select

            If Not qry = String.Empty Then
                Call ds.ExcecuteNonQuery(qry, params.ToArray)
            End If

        Next

    End Sub


    Friend Shared Function GetDrawingReferences(ds As ISHDataSource, dwgName As String, layout As String) As DataTable
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@dwg", dwgName?.Substring(dwgName.LastIndexOf("\"c) + 1)))
        ' Only open references (END_DATE null) are loaded, so closed rows are never refreshed
        ' or reopened by this class.
        Dim qry As String = "SELECT * FROM Q_ITEMS_DRAWING_REF WHERE dbo.fnGetFileName(isnull(DWG_NAME,''),'\') = @dwg and END_DATE is NULL"

        ' Because VB string comparison treats Nothing as empty, a Nothing layout also drops
        ' the filter. All open references of the drawing, across every layout, are then loaded
        ' and can be closed.
        If Not layout = String.Empty Then
            params.Add(ds.GetNewParameter("@layout", If(layout, "")))
            qry &= " AND LAYOUT = @layout "
        End If

        Return ds.RunQuery(qry, params.ToArray)

    End Function

End Class

Imports TORRANOR.Framework.Core

Namespace Common

    ''' <summary>A successor from the tree menu, the element sheet's name and the plans an element is drawn on.</summary>
    Public Class ElementTests

        ''' <summary>A pump with its motor below a plant.</summary>
        Private Shared Sub AddPump(ds As ISH.XMLStructure.ISHDataSource)
            ' HIDs nest by "-" suffixes: plant ANL, pump ANL-001, motor ANL-001-01; the full-name
            ' test expects these three names from the root down.
            AddElement(ds, "ANL", "Anlage")
            AddElement(ds, "ANL-001", "Pumpe")
            AddElement(ds, "ANL-001-01", "Motor")
        End Sub

        <Fact>
        Public Sub CreatingASuccessorDeactivatesTheOldSubtreeAndTakesItsAssigns()
            Dim ds = TestData.Open()
            AddPump(ds)
            AddElement(ds, "ANL-002", "Ventil")
            AddElement(ds, "ANL-003", "Pumpe neu")
            AddAssign(ds, "ANL-001", "100001-001-001-01")

            ' What the successor dialog's Closed handler does once the copy ANL-003 is made.
            DataElements.DeactivateElement(ds, "ANL-001", "ANL-003", 7)
            ' Run after the deactivation; the assign of ANL-001 to room ...-01 is found again
            ' below under ID1 ANL-003.
            DataElements.CopyAssigns(ds, "ANL-001", "ANL-003")

            For Each hid In {"ANL-001", "ANL-001-01"}
                Assert.Equal(PIDXEntryState.Inactive, DataElements.SelectElement(ds, New HID(hid), "").State)
            Next
            Assert.Equal(PIDXEntryState.None, DataElements.SelectElement(ds, New HID("ANL-002"), "").State)
            Dim successor = DataElements.SelectElement(ds, New HID("ANL-003"), "")
            Assert.Equal(PIDXEntryState.None, successor.State)
            ' The successor records the replaced element as its predecessor.
            Assert.Equal("ANL-001", successor.Predecessor.ToString)
            Assert.Equal("100001-001-001-01", ds.GetValue("SELECT ID2 FROM ISH_TORRANOR.PIDX_ASSIGNS WHERE ID1='ANL-003'"))
        End Sub

        <Fact>
        Public Sub ElementSheetNamesTheElementWithItsAncestors()
            Dim ds = TestData.Open()
            AddPump(ds)
            ' Names are joined with the given separator from the root down: plant, pump, motor.
            Assert.Equal("Anlage | Pumpe | Motor", DataElements.SelectFullElementName(ds, "ANL-001-01", " | ", 0))
        End Sub

        ''' <summary>The element sheet's assign info of a door: the rooms on its inner and on its outer side.</summary>
        <Fact>
        Public Sub ElementSheetNamesBothRoomsOfADoor()
            Dim ds = TestData.Open()
            ' The door row links inner room ...-01 and outer room ...-02, each room carrying its
            ' TUERSNR and NUTZUNG.
            ds.ExcecuteNonQuery("INSERT INTO rkv.QRR_RAUM (RKV_ID,TUERSNR,NUTZUNG) VALUES ('100001-001-001-01','1.01','Büro'),('100001-001-001-02','1.02','Flur')")
            ds.ExcecuteNonQuery("INSERT INTO rkv.QRR_TUER (RKV_ID,TUERNUMMER,ZU_RAUM_INNEN,ZU_RAUM_AUSSEN) VALUES ('100001-001-001-T1','T1','100001-001-001-01','100001-001-001-02')")
            AddAssign(ds, "ANL-001", "100001-001-001-T1")
            ' The element is assigned only to the door; its single info row still resolves both
            ' rooms, giving their NUTZUNG as RAUM_INNEN_BEZ and RAUM_AUSSEN_BEZ.
            Dim info = Assert.Single(Global.TORRANOR.[Module].Common.DBLayer_ElementSheet.SelectElementAssignInfo(ds, {"ANL-001"}).Rows.Cast(Of DataRow))
            Assert.Equal({"T1", "Büro", "Flur"}, {info("TUERNUMMER"), info("RAUM_INNEN_BEZ"), info("RAUM_AUSSEN_BEZ")})
        End Sub

        ''' <summary>
        ''' Writes one drawing reference; endDate Nothing is stored as DBNull, and a NULL END_DATE
        ''' is what the open-reference count below tests for.
        ''' </summary>
        Private Shared Sub AddDrawingRef(ds As ISH.XMLStructure.ISHDataSource, hid As String, rkvId As String, handle As String, dwg As String, dwf As String, Optional endDate As String = Nothing)
            ' If() uses DBNull only when endDate is Nothing; an empty string would be stored as
            ' text, not as NULL.
            ds.ExcecuteNonQuery("INSERT INTO dbo.Q_ITEMS_DRAWING_REF (HID,RKV_ID,HANDLE,DWG_NAME,DWF_NAME,END_DATE) VALUES (@hid,@rkv,@handle,@dwg,@dwf,@end)",
                                ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@rkv", rkvId), ds.GetNewParameter("@handle", handle),
                                ds.GetNewParameter("@dwg", dwg), ds.GetNewParameter("@dwf", dwf), ds.GetNewParameter("@end", If(endDate, CObj(DBNull.Value))))
        End Sub

        ''' <summary>The drawing references tab: open references of the element, and its plan-reference assigns, with the room they lie in.</summary>
        <Fact>
        Public Sub PlansOfAnElementAreItsOpenDrawingsAndPlanAssigns()
            Dim ds = TestData.Open()
            ds.ExcecuteNonQuery("INSERT INTO rkv.QRR_RAUM (RKV_ID,TUERSNR,NUTZUNG) VALUES ('100001-001-001-01','1.01','Büro')")
            ' Four rows: an open one with a room, a closed one with END_DATE, an open one whose
            ' DWF lies in a DWFHistorie folder, and one of another element.
            AddDrawingRef(ds, "ANL-001", "100001-001-001-01", "4F2", "C:\Plaene\EG.dwg", "C:\Plaene\EG.dwf")
            AddDrawingRef(ds, "ANL-001", "", "4F3", "C:\Plaene\OG.dwg", "C:\Plaene\OG.dwf", "20240101120000")
            AddDrawingRef(ds, "ANL-001", "", "4F4", "C:\Plaene\EG.dwg", "C:\Plaene\DWFHistorie\EG.dwf")
            AddDrawingRef(ds, "ANL-002", "", "4F5", "C:\Plaene\EG.dwg", "C:\Plaene\EG.dwf")
            Dim planType = AddAssign(ds, "ANL-001", "100001-001-001-01", isPlanReference:=True)
            ' A plain room assign, not a plan reference, so it must not appear among the plans.
            AddAssign(ds, "ANL-001", "100001-001-001-02")

            Dim plans = DataElements.GetAssociatedPlans2HID(ds, "ANL-001").Rows.Cast(Of DataRow).ToList
            ' Only two rows: the first reference and the plan-reference assign; the closed row,
            ' the history-folder row, ANL-002's row and the plain assign are all left out.
            Assert.Equal(2, plans.Count)
            ' A drawing reference shows its room as NUTZUNG followed by TUERSNR in brackets, "Büro
            ' (1.01)".
            Assert.Equal({"C:\Plaene\EG.dwf", "Büro (1.01)", "Zeichnungsreferenz"}, {plans(0)("DWF_NAME"), plans(0)("ELEMENT_INFO"), plans(0)("REF_TYPE")})
            ' The assign row's REF_TYPEID is the assign type's Guid in lower case, so comparisons
            ' must not depend on case.
            Assert.Equal({"Raumzuweisung", planType.ToString.ToLower, "Büro (1.01)"}, {plans(1)("REF_TYPE"), plans(1)("REF_TYPEID"), plans(1)("ELEMENT_INFO")})
        End Sub

        ''' <summary>The viewer's menu offers the other plans of the selected symbol: not the drawing and handle it stands on.</summary>
        <Fact>
        Public Sub PlanLinksOfASymbolLeaveOutItsOwnDrawing()
            Dim ds = TestData.Open()
            ' Open references of ANL-001: the symbol's own handle 4F2 on EG.dwg, one on OG.dwg,
            ' one with empty handle and DWG, and one closed.
            AddDrawingRef(ds, "ANL-001", "", "4F2", "C:\Plaene\EG.dwg", "C:\Plaene\EG.dwf")
            AddDrawingRef(ds, "ANL-001", "", "7A1", "C:\Plaene\OG.dwg", "C:\Plaene\OG.dwf")
            AddDrawingRef(ds, "ANL-001", "", "", "", "C:\Plaene\Schema.dwf")
            AddDrawingRef(ds, "ANL-001", "", "9B9", "C:\Plaene\UG.dwg", "C:\Plaene\UG.dwf", "20240101120000")

            ' Passing the symbol's handle and DWG drops the row matching both; the closed 9B9 row
            ' is left out as well, leaving two links.
            Dim links = DataElements.GetAssociatedPlans2HID(ds, "ANL-001", "4F2", "C:\Plaene\EG.dwg").Rows.Cast(Of DataRow).Select(Function(r) r("DWF_NAME").ToString)
            ' OrderBy makes the check independent of the order the query returns rows in.
            Assert.Equal({"C:\Plaene\OG.dwf", "C:\Plaene\Schema.dwf"}, links.OrderBy(Function(n) n))
        End Sub

        ''' <summary>Reopening the viewer's menu shows the plan links of the selected symbol once.</summary>
        <Fact>
        Public Sub ReopeningTheViewerMenuListsThePlanLinksOnce()
            Dim ds = TestData.Open()
            AddDrawingRef(ds, "ANL-001", "", "7A1", "C:\Plaene\OG.dwg", "C:\Plaene\OG.dwf")
            ' The current document's DWGPath is EG.dwg, the drawing the selected symbol stands on.
            ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc = New ISH.XMLStructure.XMLDocument.XMLDoc("EG.xml") With {.DWGPath = "C:\Plaene\EG.dwg"}
            Dim symbols As New ISH.ISHCollections.ISHHashArrayList
            symbols.Add(New ISH.ISH2DEngine.ISHGraphObjects.ISHGBase(ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc, "p") With {.HID = "ANL-001", .AcadHandle = "4F2"}, "p")
            Dim handler As New TORRANOR.Module.Common.ElementHandling(ds, Nothing, New ISH.PlugInLib.PlugInManager(Core.CoreData.User(Core.CoreData.UserId)))
            ' The selection is reported before the menu opens, as in the viewer.
            handler.SelectedGraphElementsChanged(New Events.SelectedGraphElementsChangedEventArgs(symbols))
            Using menu As New System.Windows.Forms.ContextMenuStrip
                menu.Items.Add("Kopieren")
                menu.Items.Add(New System.Windows.Forms.ToolStripSeparator)
                handler.OnViewerDocContextMenuOpening(menu, New System.ComponentModel.CancelEventArgs)
                ' Second opening of the same menu: what the first call added must not be appended
                ' a second time.
                handler.OnViewerDocContextMenuOpening(menu, New System.ComponentModel.CancelEventArgs)
                ' Expected: the two preset items, then "(leer)" and one item with empty text, the
                ' text a ToolStripSeparator has by default.
                Assert.Equal({"Kopieren", "", "(leer)", ""}, menu.Items.Cast(Of System.Windows.Forms.ToolStripItem).Select(Function(i) i.Text))
            End Using
        End Sub

        ''' <summary>Each save of a drawing keeps one open reference per symbol and closes those whose symbol is gone.</summary>
        <Fact>
        Public Sub SavingADrawingKeepsOneReferencePerSymbolAndClosesTheRemovedOnes()
            Dim ds = TestData.Open()
            Dim doc As New ISH.XMLStructure.XMLDocument.XMLDoc("EG.xml") With {.DWGPath = "C:\Plaene\EG.dwg", .DWFPath = "C:\Plaene\EG.dwf"}
            Dim pump As New ISH.ISH2DEngine.ISHGraphObjects.ISHGBase(doc.GraphDoc, "p") With {.HID = "ANL-001", .AcadHandle = "4F2"}
            doc.GraphDoc.AddGraphObject(pump)
            ' Only the data source is given; no plug-in manager is needed for saving.
            Dim handler As New TORRANOR.Module.Common.ElementHandling(ds, Nothing, Nothing)
            Dim saved As New Events.XmlDocChangedEventArgs(doc)
            ' Counts open references, those whose END_DATE is NULL.
            Dim openRefs = Function() CInt(ds.GetValue("SELECT COUNT(*) FROM dbo.Q_ITEMS_DRAWING_REF WHERE END_DATE IS NULL"))

            handler.XmlDocChanged(saved)
            ' Two saves with the symbol unchanged still leave one open row, so a save does not
            ' duplicate the reference of a symbol already recorded.
            handler.XmlDocChanged(saved)
            Assert.Equal(1, openRefs())

            ' With the pump removed, the next save closes its reference and the open count drops
            ' from 1 to 0.
            doc.GraphDoc.RemoveGraphObject(pump)
            handler.XmlDocChanged(saved)
            Assert.Equal(0, openRefs())
        End Sub

        ''' <summary>The sign-posts on the city map: a post whose row has no key stops the drawing, and the map's events go on again.</summary>
        <Fact>
        Public Sub SignPostsAreDrawnOnTheCityMapAndAPostWithoutKeyLeavesItsEventsOn()
            Dim ds = TestData.Open()
            Dim unused As New ISH.PlugInLib.PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Dim map As New ISH.XMLStructure.XMLDocument.XMLDoc("C:\Plaene\Stadtplan.dat.xml")
            ISH.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc = map
            Dim handler As New TORRANOR.Module.Common.HinweispfeilerScriptIconHandler(ds, New Microsoft.Practices.Prism.Events.EventAggregator)
            ' Inserts a post at (10,20) whose UID is a new element's; for hid Nothing that element
            ' gets HID HW-2, but the post row's HID is DBNull.
            Dim addPost = Sub(hid As String) ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_HW_HINWEISPFEILER (UID,HID,X,Y) VALUES (@uid,@hid,10,20)",
                                                                 ds.GetNewParameter("@uid", AddElement(ds, If(hid, "HW-2"), "Pfeiler")), ds.GetNewParameter("@hid", If(hid, CObj(DBNull.Value))))
            addPost("HW-1")
            ' One post with key HW-1 gives exactly one graph object, carrying that HID.
            handler.DrawIcons(ds, Nothing, map)
            Assert.Equal({"HW-1"}, map.GraphDoc.GraphObjects.Cast(Of ISH.ISH2DEngine.ISHGraphObjects.ISHGBase).Select(Function(o) o.HID))

            ' The keyless post is added next to HW-1 before the map is drawn again.
            addPost(Nothing)
            handler.DrawIcons(ds, Nothing, map)
            ' The keyless row stops the drawing, yet the map's events must not be left suspended.
            Assert.False(map.IsAESuspended)
        End Sub

    End Class

End Namespace

Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.XMLStructure.XMLDocument
Imports TORRANOR.Framework.Core.DataHighlightInfo
Imports TORRANOR.Module.Common
Imports TORRANOR.Module.Common.DataHighlight

Namespace Common

    ''' <summary>The managed list of data highlights, as its dialog saves and the module loads it, and its publishing to the drawing.</summary>
    Public Class DataHighlightTests

        ''' <summary>
        ''' Both saves pass the same Id; the first follows a manager built for user 3, the second
        ''' one built for user 4, yet the single loaded row still reports CRUid 3, so the second
        ''' call updates the stored row and keeps its creator.
        ''' </summary>
        <Fact>
        Public Sub SavedHighlightKeepsItsCreatorAndIsDeletedByItsId()
            Dim ds = TestData.Open()
            Dim space = Core.CoreData.GrantedSpace(ds)
            Dim creator As New PlugInManager(Core.CoreData.User(3))
            ' Id is set here, not by the save, so the rename below reaches the same row; TextDepth
            ' and AssignedGroups are stored but not checked.
            Dim info As New DataHighlightInfo With {.Id = Guid.NewGuid, .Name = "Pumpen", .IsEnabled = True, .AssignType = Guid.NewGuid,
                .HighlightType = "ELEMENT", .TextDepth = 1, .AssignedGroups = "5;",
                .ElementHIDs = New List(Of String) From {"A-1", "A-2"}, .ElementTypes = New List(Of String)}
            DBLayerDataHighlight.InsertUpdateDataHighlightInfo(ds, info, space.Id)

            ' Another user renames it: the row is updated, its creator stays.
            Dim editor As New PlugInManager(Core.CoreData.User(4))
            info.Name = "Pumpen neu"
            ' Same Id as the first save, so SelectDataHighlightInfos must return one row for the
            ' space, not two.
            DBLayerDataHighlight.InsertUpdateDataHighlightInfo(ds, info, space.Id)

            Dim loaded = Assert.Single(DBLayerDataHighlight.SelectDataHighlightInfos(ds, space))
            Assert.Equal(info.Id, loaded.Id)
            Assert.Equal("Pumpen neu", loaded.Name)
            Assert.Equal(3, loaded.CRUid)
            Assert.Equal(info.AssignType, loaded.AssignType)
            ' The HID list comes back in the order it was saved, as the array comparison is
            ' ordered.
            Assert.Equal({"A-1", "A-2"}, loaded.ElementHIDs)
            ' A highlight read back from the table is not marked temporary.
            Assert.False(loaded.IsTemporary)

            ' Deleting needs only the loaded info; afterwards the space lists no highlights at
            ' all.
            DBLayerDataHighlight.DeteleDataHightlightInfo(ds, loaded)
            Assert.Empty(DBLayerDataHighlight.SelectDataHighlightInfos(ds, space))
        End Sub

        ''' <summary>The rooms of the loaded floor that a highlighted element is assigned to get the element's name, to its given depth.</summary>
        <Fact>
        Public Sub PublishLabelsTheRoomsOfTheHighlightedElementsOnTheLoadedFloor()
            Dim ds = TestData.Open()
            Dim space = Core.CoreData.GrantedSpace(ds)
            Dim host As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Dim collector As New Bestattung.Collector
            host.PlugIns.Add(collector)
            ' The current XMLDoc is the loaded floor: it holds one selected room with RKVId
            ' ...-01, while the valve's assign below points at room ...-02, which is not on it.
            XMLDoc.CurrentXMLDoc = New XMLDoc("plan.xml")
            Dim room As New ISHGBase(XMLDoc.CurrentXMLDoc.GraphDoc, "r") With {.RKVId = "100001-001-001-01"}
            XMLDoc.CurrentXMLDoc.GraphDoc.AddGraphObject(room)
            room.SelectMe()
            ' ANL is the parent; with TextDepth 0 the expected label is its name and the pump's
            ' name joined by " - ".
            Common.AddElement(ds, "ANL", "Anlage")
            Dim pump = Guid.NewGuid, valve = Guid.NewGuid
            Common.AddElement(ds, "ANL-001", "Pumpe", pump)
            Common.AddElement(ds, "ANL-002", "Ventil", valve)
            ' AddAssign returns the assign type that the highlight's AssignType must match; the
            ' raw insert reuses it as XID, so both assigns share that type.
            Dim assignType = Common.AddAssign(ds, "ANL-001", "100001-001-001-01")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGNS (XID,ID1,ID2) VALUES (@xid,'ANL-002','100001-001-002-01')", ds.GetNewParameter("@xid", assignType))

            ' The elements chosen in the tree, as the highlight command lists them.
            ElementHighlightDataProvider.Infos(space.Id).Add(New DataHighlightInfo With {.IsEnabled = True, .AssignType = assignType, .HighlightType = "ELEMENT", .TextDepth = 0,
                .ElementHIDs = New List(Of String) From {"ANL-001", "ANL-002"}, .ElementTypes = New List(Of String) From {pump.ToString, valve.ToString}})
            ' Only the collector plug-in is registered, so everything published ends up in its
            ' list.
            ElementHighlightDataProvider.PublishInfos(space, ds, False)

            ' Exactly one label: the valve's room is not on the loaded floor, so its assign yields
            ' nothing.
            Dim label = Assert.Single(collector.Published)
            Assert.Equal("100001-001-001-01", label.Key)
            ' The label is keyed by "TORRANOR_", the space's Id and "_DataHighLight"; its value is
            ' "Anlage - Pumpe", parent name first.
            Assert.Equal("Anlage - Pumpe", label.Value("TORRANOR_" & space.Id.ToString & "_DataHighLight").Value)
        End Sub

    End Class

End Namespace

Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Namespace ITDoc

    ''' <summary>
    ''' The jobs of the IT documentation through the data layer beneath its views (the views and their view models
    ''' are WPF): swapping and storing components, stores and minimum stock, IP addresses, the import log and its
    ''' serial-number check, lookup fields, the next inventory number, pasting a component into a store room.
    ''' </summary>
    Public Class ITDocJobTests

        <Fact>
        Public Sub SwappedComponentsTradePlaceAndNetworkData()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            Dim oldHid = ITDocData.AddComponent(ds, "K1", "10.0.0.1", "R-1")
            Dim newHid = ITDocData.AddComponent(ds, "K2", "10.0.0.2", "R-2")

            DBLayerITDoc.ChangeComponent(ds, "K1", "K2", space, Core.CoreData.UserId, False)

            Assert.Equal({"10.0.0.2", "10.0.0.1"}, {ITDocData.Component(ds, "K1")("IPAdresse").ToString, ITDocData.Component(ds, "K2")("IPAdresse").ToString})
            Assert.Equal({"R-2", "R-1"}, {ITDocData.Room(ds, oldHid), ITDocData.Room(ds, newHid)})
            Assert.Equal("K2", ds.GetValue("SELECT Nummer_b FROM ISH_TORRANOR.OT_IT_CHANGEHISTORY WHERE Nummer_a='K1'"))
        End Sub

        <Fact>
        Public Sub StoredComponentMovesIntoTheStoreRoom()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            Dim hid = ITDocData.AddComponent(ds, "K1", "10.0.0.1", "R-1")
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")
            Dim store = DBLayerITDoc.SelectLagerByName(ds, "Hauptlager")

            DBLayerITDoc.StoreComponent(ds, "K1", space, "R-9", CType(store("ID"), Guid), Core.CoreData.UserId)

            Dim stored = ITDocData.Component(ds, "K1")
            Assert.Equal({"Hauptlager", "", "R-9"}, {stored("LagerName").ToString, stored("IPAdresse").ToString, ITDocData.Room(ds, hid)})
            Assert.Equal(store("ID").ToString, DBLayerITDoc.IsComponentInLager(ds, "K1"))
        End Sub

        <Fact>
        Public Sub StoreIsCreatedForItsRoomWithAUniqueName()
            Dim ds = TestData.Open()
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")

            Assert.True(DBLayerITDoc.IsLager(ds, "R-9"))
            Assert.False(DBLayerITDoc.IsLager(ds, "R-1"))
            Assert.False(DBLayerITDoc.IsLagerNameUnique(ds, "Hauptlager"))
            Assert.Equal("Hauptlager", DBLayerITDoc.SelectLagerByRKVID(ds, "R-9")("Name"))
        End Sub

        <Fact>
        Public Sub MinimumStockIsKeptPerStoreAndRemovedAtZero()
            Dim ds = TestData.Open()
            Dim store = Guid.NewGuid, kind = Guid.NewGuid

            DBLayerITDoc.UpdateMindestbestand(ds, store, kind, 3)
            DBLayerITDoc.UpdateMindestbestand(ds, store, kind, 5)
            Assert.Equal(5, DBLayerITDoc.SelectMindestbestand(ds, kind, store))
            Assert.Equal(0, DBLayerITDoc.SelectMindestbestand(ds, kind, Guid.NewGuid))

            DBLayerITDoc.UpdateMindestbestand(ds, store, kind, 0)
            Assert.Equal(0, CInt(ds.GetValue("SELECT COUNT(*) FROM ISH_TORRANOR.OT_IT_LAGER_MINDESTBESTAND")))
        End Sub

        <Fact>
        Public Sub IPsOfARangeAreAddedInOrderAndDeleted()
            Dim ds = TestData.Open()
            Dim ips = DBLayerITDoc.SelectIPs(ds, "10.0.0.1", "10.0.0.254")
            For Each ip In {"10.0.0.20", "10.0.0.3", "10.0.1.1"}
                Dim row = ips.NewRow
                row("IP") = ip
                row("Hostname") = "host" & ip
                DBLayerITDoc.SaveIP(ds, row)
            Next

            Assert.Equal({"010.000.000.003", "010.000.000.020"}, DBLayerITDoc.SelectIPs(ds, "10.0.0.1", "10.0.0.254").Rows.Cast(Of DataRow).Select(Function(r) r("SortableIP").ToString))

            DBLayerITDoc.DeleteIP(ds, "10.0.0.3")
            Assert.Equal({"host10.0.0.20"}, DBLayerITDoc.SelectIPs(ds, "10.0.0.1", "10.0.0.254").Rows.Cast(Of DataRow).Select(Function(r) r("Hostname").ToString))
        End Sub

        <Fact>
        Public Sub ImportLogListsTheImportedElements()
            Dim ds = TestData.Open()
            Dim header = DBLayerITDoc.InsertImportLogHeader(ds, "komponenten.csv", Core.CoreData.UserId, DBLayerITDoc.ImportType.IT)
            Dim element = Guid.NewGuid
            DBLayerITDoc.InsertImportLog(ds, header, element.ToString, "INSERT")

            Dim log = ds.RunQuery("SELECT l.PIDX_UID, l.IMPORT_TYPE, h.ImportTYPE FROM ISH_TORRANOR.OT_IT_IMPORTLOG l INNER JOIN ISH_TORRANOR.OT_IT_IMPORTLOG_HEADER h ON h.UID = l.HEADER_UID").Rows(0)
            Assert.Equal(element, log("PIDX_UID"))
            Assert.Equal({"INSERT", "1"}, {log("IMPORT_TYPE").ToString, log("ImportTYPE").ToString})
        End Sub

        <Fact>
        Public Sub ComponentNumberIsUnknownValidOrDuplicate()
            Dim ds = TestData.Open()
            ITDocData.AddComponent(ds, "K1", "", "R-1")
            Assert.Equal(DBLayerITDoc.KomponentennummerExistingUniqueEnum.NotExisting, DBLayerITDoc.IsKomponentennummerExistingUnique(ds, "K9"))
            Assert.Equal(DBLayerITDoc.KomponentennummerExistingUniqueEnum.Valid, DBLayerITDoc.IsKomponentennummerExistingUnique(ds, "K1"))

            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_IT_KOMPONENTE (UID,HID,kom_komponente) VALUES (@uid,'Komponenten-X','K1')", ds.GetNewParameter("@uid", Guid.NewGuid))
            Assert.Equal(DBLayerITDoc.KomponentennummerExistingUniqueEnum.NotUnique, DBLayerITDoc.IsKomponentennummerExistingUnique(ds, "K1"))
        End Sub

        <Fact>
        Public Sub LookupFieldValuesAreListedInOrderAndDeleted()
            Dim ds = TestData.Open()
            DBLayerITDoc.InsertLookupValue(ds, "Hersteller", "Zeta")
            DBLayerITDoc.InsertLookupValue(ds, "Hersteller", "Acme")
            DBLayerITDoc.InsertLookupValue(ds, "Modell", "X1")
            Assert.Equal({"Acme", "Zeta"}, DBLayerITDoc.SelectLookupValues(ds, "Hersteller"))

            Dim acme = DBLayerITDoc.SelectLookupValuesDataView(ds, "Hersteller")(0)
            DBLayerITDoc.DeleteLookupValue(ds, CInt(acme("LOOKUPID")))
            Assert.Equal({"Zeta"}, DBLayerITDoc.SelectLookupValues(ds, "Hersteller"))
        End Sub

        <Fact>
        Public Sub ImportedSerialNumberIsRefusedWhenAnotherActiveElementHoldsIt()
            Dim ds = TestData.Open()
            ITDocData.AddComponent(ds, "K1", "", "R-1")
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.PIDX SET SERIALNR='SN-1' WHERE HID='Komponenten-K1'")
            Dim imported As New DataTable
            imported.Columns.Add("HID")
            Dim row = imported.Rows.Add()

            Assert.False(DBLayerITDoc.IsSeriennummerUnique(ds, row, "SN-1"))
            Assert.True(DBLayerITDoc.IsSeriennummerUnique(ds, row, "SN-2"))
            row("HID") = "Komponenten-K1"
            Assert.True(DBLayerITDoc.IsSeriennummerUnique(ds, row, "SN-1"))
        End Sub

        <Fact>
        Public Sub NewInventoryFromATemplateTakesTheNumberAfterTheHighest()
            Dim ds = TestData.Open()
            Assert.Equal("1", DBLayerInventar.GetNextInventarHID(ds))
            For Each hid In {"INV-0009", "INV-0010"}
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME) VALUES (@uid,@hid,1,@uid,10,0,1,'Stuhl')",
                                    ds.GetNewParameter("@uid", Guid.NewGuid), ds.GetNewParameter("@hid", hid))
            Next

            Assert.Equal("0011", DBLayerInventar.GetNextInventarHID(ds))
        End Sub

        <Fact>
        Public Sub ComponentPastedIntoAStoreRoomIsStoredThereUnderItsNewSystem()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            Dim hid = ITDocData.AddComponent(ds, "K1", "10.0.0.1", "R-1")
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")

            ' The paste's data-layer steps, as ITDocModule.OnPasteKomponente takes them into a store room.
            Dim store = DBLayerITDoc.SelectLagerByRKVID(ds, "R-9")
            DBLayerITDoc.StoreNewComponent(ds, hid, store("NAME").ToString, CType(store("ID"), Guid), Core.CoreData.UserId, space)
            DataElements.DeleteAssignByHID(ds, FixedGUIDs.QuadrigaStandortAssignType, hid, space)
            DataElements.InsertAssign(space.SecurityProvider.UID, ds, FixedGUIDs.QuadrigaStandortAssignType, hid, "R-9", Nothing, Nothing)
            DBLayerITDoc.QuadrigaElementSetKonfiguration(ds, hid, "AP-2")

            Dim pasted = ITDocData.Component(ds, "K1")
            Assert.Equal({"Hauptlager", "AP-2", "R-9"}, {pasted("LagerName").ToString, pasted("kom_konfiguration").ToString, ITDocData.Room(ds, hid)})
            Assert.Equal(store("ID").ToString, DBLayerITDoc.IsComponentInLagerByHID(ds, hid))
        End Sub

    End Class

End Namespace

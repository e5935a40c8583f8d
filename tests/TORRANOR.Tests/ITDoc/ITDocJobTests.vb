Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Namespace ITDoc

    ''' <summary>
    ''' The jobs of the IT documentation through the data layer beneath its views (the views and their view models
    ''' are WPF): swapping (single and batch), storing and unstoring components, stores and minimum stock, the
    ''' summaries and store tables, IP addresses, the import log and its serial-number check, lookup fields, the
    ''' inventory list and its next number, the person list, pasting a component into a store room, the edit masks
    ''' of the start data and their types' fields.
    ''' </summary>
    Public Class ITDocJobTests

        ''' <summary>
        ''' Checks, for the IT component table and for the inventory table, that the type of that
        ''' table in the app space opens an edit mask whose regions and view element are the
        ''' expected ones, and that the type's field rows are exactly the columns the mask binds,
        ''' each complete enough to load.
        ''' </summary>
        <Fact>
        Public Sub DataSheetOfAComponentOrInventoryItemOpensTheMaskWithTheEditRegionsAndSavesTheColumnsTheyBind()
            ' The start data must supply the types, their edit masks and their fields; without
            ' them the Single below finds no row and throws.
            Dim ds = TestData.Open(withStartData:=True)
            ' Region names sit in the attached property RegionManager.RegionName, whose XML name
            ' joins that local name with the Prism CLR namespace URI, so a bare
            ' "RegionManager.RegionName" would match no attribute.
            Dim regionName = XName.Get("RegionManager.RegionName", "clr-namespace:Microsoft.Practices.Prism.Regions;assembly=Microsoft.Practices.Prism")

            ' Each record pairs an app space with the table its type stores in, the element name
            ' of the mask's view, the regions in the order the form declares them, and the columns
            ' its fields bind. Both records have the same member names and types in the same
            ' order, so the array has one element type.
            For Each mask In {New With {.Space = FixedGUIDs.IT_AppSpaceUid, .Table = "OT_IT_KOMPONENTE", .View = "ucITMaske",
                                        .Regions = {"ITDoc_Edit_Component", "ITDoc_Edit_Article", "ITDoc_Edit_Assignment", "ITDoc_Edit_Suppliers", "ITDoc_Edit_AdditionalField", "ITDoc_Edit_LookupField__kom_hersteller"},
                                        .Bound = {"kom_komponente", "kom_hersteller", "Model", "kom_konfiguration", "Inventarnummer", "CPU", "RAM", "Festplatte", "Zoll", "DruckerTyp",
                                                  "Anwender_PNR", "Abteilung", "kom_kostenstelle", "LagerName", "kom_lieferant", "kom_ansprechp", "kom_asd", "kom_garantie",
                                                  "kom_endegarantie", "kom_finanzierung", "IPAdresse", "MAC", "Netzwerkname", "Telefonnummer", "Switch", "Switchport"}},
                              New With {.Space = FixedGUIDs.INV_AppSpaceUid, .Table = "OT_INVENTAR", .View = "ucInventarMaske", .Regions = {"Inventar_Edit_Suppliers"},
                                        .Bound = {"Anwender_PNR", "AnschaffDatum", "Lieferdatum", "Garantie", "G_frist_kurz", "Endegarantie", "Ausgabedatum", "AnschaffKosten"}}}
                ' The space's type of the table (ApplicationSpace.UpdateTypes; ObjectType holds WPF types) and the form that
                ' ObjectEditingPanel.ViewElement loads for its elements, its edit mask.
                Dim type = DataTypes.SelectObjectTypes(ds, mask.Space).Select("TABLENAME='" & mask.Table & "'").Single
                ' The cast of EDIT_UID to Guid throws on DBNull, so a type without an edit mask
                ' already fails here.
                Dim form = XDocument.Parse(DataTypes.GetEditXAMLFromEditID(ds, CType(type("EDIT_UID"), Guid)))

                ' CStr of a missing attribute gives Nothing, so the Where keeps only elements that
                ' name a region; the sequence is compared in document order, so reordering the
                ' regions in the form fails the test.
                Assert.Equal(mask.Regions, form.Descendants.Select(Function(e) CStr(e.Attribute(regionName))).Where(Function(r) r IsNot Nothing))
                ' Single fails on zero as well as on two elements of the module's view.
                Assert.Single(form.Descendants(XName.Get(mask.View, "clr-namespace:TORRANOR.Module.ITDoc;assembly=TORRANOR.Module.ITDoc")))
                ' UpdateDataElements writes a column only for a field of the element's type, as ObjectType loads them
                ' (ObjectTypeFieldDefinition.FromRow casts these columns, so none may be NULL).
                Dim fields = DataTypes.SelectObjectTypeFields(ds, CType(type("TYPE_UID"), Guid), mask.Table)
                ' Both sides are sorted, so the order in which the field rows come back doesn't
                ' matter, but a missing, extra or doubled field fails.
                Assert.Equal(mask.Bound.OrderBy(Function(n) n), fields.Select(Function(f) CStr(f("NAME"))).OrderBy(Function(n) n))
                ' Every field row must hold a value in each of these columns; a single DBNull in
                ' any of them fails the row.
                Assert.All(fields, Sub(f) Assert.DoesNotContain(DBNull.Value, {"ID", "TYPE", "CATEGORY", "IS_PROPERTY", "IS_VIRTUAL", "IS_VISIBLE", "IS_SORT", "SORTORDER", "SORTBYVALUE"}.Select(Function(c) f(c))))
            Next
        End Sub

        ''' <summary>
        ''' Swaps K1 in R-1 with K2 in R-2 through ChangeComponent, passing False and with no
        ''' transaction open.
        ''' </summary>
        <Fact>
        Public Sub SwappedComponentsTradePlaceAndNetworkData()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            Dim oldHid = ITDocData.AddComponent(ds, "K1", "10.0.0.1", "R-1")
            Dim newHid = ITDocData.AddComponent(ds, "K2", "10.0.0.2", "R-2")

            DBLayerITDoc.ChangeComponent(ds, "K1", "K2", space, Core.CoreData.UserId, False)

            ' After the swap each component holds the other's IP address and each HID's location
            ' points at the other's former room.
            Assert.Equal({"10.0.0.2", "10.0.0.1"}, {ITDocData.Component(ds, "K1")("IPAdresse").ToString, ITDocData.Component(ds, "K2")("IPAdresse").ToString})
            Assert.Equal({"R-2", "R-1"}, {ITDocData.Room(ds, oldHid), ITDocData.Room(ds, newHid)})
            ' The swap leaves a history row with K1 as Nummer_a and K2 as Nummer_b.
            Assert.Equal("K2", ds.GetValue("SELECT Nummer_b FROM ISH_TORRANOR.OT_IT_CHANGEHISTORY WHERE Nummer_a='K1'"))
        End Sub

        ''' <summary>
        ''' Stores K1, which stands in R-1, in the store created on room R-9.
        ''' </summary>
        <Fact>
        Public Sub StoredComponentMovesIntoTheStoreRoom()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            Dim hid = ITDocData.AddComponent(ds, "K1", "10.0.0.1", "R-1")
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")
            Dim store = DBLayerITDoc.SelectLagerByName(ds, "Hauptlager")

            ' StoreComponent takes both the store's room and its ID.
            DBLayerITDoc.StoreComponent(ds, "K1", space, "R-9", CType(store("ID"), Guid), Core.CoreData.UserId)

            Dim stored = ITDocData.Component(ds, "K1")
            ' The component takes the store's name, its IP address reads as empty (ToString gives
            ' "" for an empty string and for DBNull alike), and its location moves from R-1 to
            ' R-9.
            Assert.Equal({"Hauptlager", "", "R-9"}, {stored("LagerName").ToString, stored("IPAdresse").ToString, ITDocData.Room(ds, hid)})
            ' IsComponentInLager answers with the store's ID as text.
            Assert.Equal(store("ID").ToString, DBLayerITDoc.IsComponentInLager(ds, "K1"))
        End Sub

        ''' <summary>
        ''' Two pairs swapped inside one transaction either both persist or, when one swap throws,
        ''' none does, including the history rows.
        ''' </summary>
        <Fact>
        Public Sub BatchSwapCommitsAllPairsOrNoneWhenOneFails()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            ' Each component K1 to K4 stands in a room of its own, R-K1 to R-K4, with an empty IP
            ' address.
            For Each number In {"K1", "K2", "K3", "K4"}
                ITDocData.AddComponent(ds, number, "", "R-" & number)
            Next

            ' The pairs as ChangeComponentViewModel.OnMultiChangeComponent swaps them: in one transaction.
            ds.BeginTransaction()
            ' Both calls pass True and run inside the caller's transaction.
            DBLayerITDoc.ChangeComponent(ds, "K1", "K2", space, Core.CoreData.UserId, True)
            DBLayerITDoc.ChangeComponent(ds, "K3", "K4", space, Core.CoreData.UserId, True)
            ds.CommitTransaction()
            ' After the commit K1 stands in K2's former room and K4 in K3's former room.
            Assert.Equal({"R-K2", "R-K3"}, {ITDocData.Room(ds, "Komponenten-K1"), ITDocData.Room(ds, "Komponenten-K4")})

            ds.BeginTransaction()
            ' This swap of K1 and K2 would move K1 back to R-K1, but it runs in the same
            ' transaction as the failing swap below.
            DBLayerITDoc.ChangeComponent(ds, "K1", "K2", space, Core.CoreData.UserId, True)
            ' K9 was never added, so this swap must throw; any exception type passes.
            Assert.ThrowsAny(Of Exception)(Sub() DBLayerITDoc.ChangeComponent(ds, "K3", "K9", space, Core.CoreData.UserId, True))
            ds.RollbackTransaction()
            ' The rollback undoes the first swap of this transaction too, so K1 is still in R-K2
            ' as the earlier commit left it.
            Assert.Equal("R-K2", ITDocData.Room(ds, "Komponenten-K1"))
            ' Two history rows, one per committed pair; the rolled-back swap left none.
            Assert.Equal(2, CInt(ds.GetValue("SELECT COUNT(*) FROM ISH_TORRANOR.OT_IT_CHANGEHISTORY")))
        End Sub

        ''' <summary>
        ''' Unstoring one of two stored components of a standard device lowers the store's stock to
        ''' its minimum and leaves an event for the minimum stock.
        ''' </summary>
        <Fact>
        Public Sub UnstoredComponentLeavesTheStoreAndReportsTheMinimumStock()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            ' Both components refer to the same standard device PC of type Computer as their
            ' template.
            Dim device = ITDocData.AddStandardDevice(ds, "PC", ITDocData.AddType(ds, "Computer"))
            Dim hid = ITDocData.AddComponent(ds, "K1", "", "R-1", template:=device)
            ITDocData.AddComponent(ds, "K2", "", "R-1", template:=device)
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")
            Dim store = CType(DBLayerITDoc.SelectLagerByName(ds, "Hauptlager")("ID"), Guid)
            DBLayerITDoc.StoreComponent(ds, "K1", space, "R-9", store, Core.CoreData.UserId)
            DBLayerITDoc.StoreComponent(ds, "K2", space, "R-9", store, Core.CoreData.UserId)
            ' The minimum of 1 for the device in this store stands against a stock of 2.
            DBLayerITDoc.UpdateMindestbestand(ds, store, device, 1)
            ' A component's HID leads to the UID of its standard device.
            Assert.Equal(device, DBLayerITDoc.SelectLagerKompIDByHID(ds, hid))

            ' Unstoring K1 lowers the device's stock in the store from 2 to 1, the minimum.
            DBLayerITDoc.UnStoreComponent(ds, "K1", space)

            Assert.True(IsDBNull(ITDocData.Component(ds, "K1")("LagerID")))
            Assert.Equal(1, DBLayerITDoc.SelectKomponentenBestandInLager(ds, device, store))
            ' The event is filed under the area ITDoc and subarea Mindestbestand with the store's
            ' ID as its key.
            Assert.Equal(store.ToString, ds.GetValue("SELECT EventKey FROM T_PM_EVROOT WHERE Bereich='ITDoc' AND SubBereich='Mindestbestand'").ToString)
        End Sub

        ''' <summary>
        ''' A store created on R-9 marks only that room as a store and takes its name.
        ''' </summary>
        <Fact>
        Public Sub StoreIsCreatedForItsRoomWithAUniqueName()
            Dim ds = TestData.Open()
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")

            Assert.True(DBLayerITDoc.IsLager(ds, "R-9"))
            Assert.False(DBLayerITDoc.IsLager(ds, "R-1"))
            ' The name is no longer unique once a store carries it.
            Assert.False(DBLayerITDoc.IsLagerNameUnique(ds, "Hauptlager"))
            Assert.Equal("Hauptlager", DBLayerITDoc.SelectLagerByRKVID(ds, "R-9")("Name"))
        End Sub

        ''' <summary>
        ''' The minimum of a device per store is overwritten, read as 0 where none was set, and
        ''' removed when set to 0.
        ''' </summary>
        <Fact>
        Public Sub MinimumStockIsKeptPerStoreAndRemovedAtZero()
            Dim ds = TestData.Open()
            Dim store = Guid.NewGuid, kind = Guid.NewGuid

            DBLayerITDoc.UpdateMindestbestand(ds, store, kind, 3)
            ' The second call overwrites the first: the result is 5, not 3 plus 5.
            DBLayerITDoc.UpdateMindestbestand(ds, store, kind, 5)
            Assert.Equal(5, DBLayerITDoc.SelectMindestbestand(ds, kind, store))
            ' A store without a minimum for the device reads 0 rather than failing.
            Assert.Equal(0, DBLayerITDoc.SelectMindestbestand(ds, kind, Guid.NewGuid))

            ' Setting 0 deletes the row instead of storing a zero, so the whole table is empty.
            DBLayerITDoc.UpdateMindestbestand(ds, store, kind, 0)
            Assert.Equal(0, CInt(ds.GetValue("SELECT COUNT(*) FROM ISH_TORRANOR.OT_IT_LAGER_MINDESTBESTAND")))
        End Sub

        ''' <summary>
        ''' The minimum stock lists each standard device as "name (type name)" with the store's
        ''' minimum.
        ''' </summary>
        <Fact>
        Public Sub MinimumStockListsTheStandardDevicesByNameAndType()
            Dim ds = TestData.Open()
            Dim store = Guid.NewGuid
            Dim device = ITDocData.AddStandardDevice(ds, "PC", ITDocData.AddType(ds, "Computer"))
            DBLayerITDoc.UpdateMindestbestand(ds, store, device, 3)

            ' The first row is the only standard device, PC of type Computer.
            Dim minimum = DBLayerITDoc.SelectLagerMindestbestand(ds, store).Rows(0)

            Assert.Equal({"PC (Computer)", "3"}, {minimum("NAME").ToString, minimum("Mindestbestand").ToString})
            ' Another store, without a minimum of its own, lists the device with 0.
            minimum = DBLayerITDoc.SelectLagerMindestbestand(ds, Guid.NewGuid).Rows(0)
            ' The device is listed for any store, with 0 where that store has no minimum.
            Assert.Equal({"PC (Computer)", "0"}, {minimum("NAME").ToString, minimum("Mindestbestand").ToString})
        End Sub

        ''' <summary>
        ''' The summaries count components outside stores, per type and per property.
        ''' </summary>
        <Fact>
        Public Sub SummaryCountsTheComponentsOutsideTheStoresPerTypeAndProperty()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            Dim computer = ITDocData.AddType(ds, "Computer"), printer = ITDocData.AddType(ds, "Drucker")
            ' The property 123456 is named Zentrale; the rooms below carry its ID as the first
            ' part of their keys.
            ds.ExcecuteNonQuery("INSERT INTO T_LIEGENSCHAFT (LIEGID,WIRTSCHAFTSKOERPER) VALUES ('123456','Zentrale')")
            ITDocData.AddComponent(ds, "K1", "", "123456-A01-001", computer)
            ITDocData.AddComponent(ds, "K2", "", "123456-A01-002", computer)
            ITDocData.AddComponent(ds, "K3", "", "123456-A01-002", printer)
            ITDocData.AddComponent(ds, "K4", "", "123456-A01-003", computer)
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")
            ' Storing K4 moves it to R-9, so two computers and one printer remain counted, all
            ' three in rooms of the property.
            DBLayerITDoc.StoreComponent(ds, "K4", space, "R-9", CType(DBLayerITDoc.SelectLagerByName(ds, "Hauptlager")("ID"), Guid), Core.CoreData.UserId)

            ' Each summary row shows the name with its count in brackets.
            Assert.Equal({"Computer (2)", "Drucker (1)"}, DBLayerITDoc.SelectComponentSummary(ds).Rows.Cast(Of DataRow).Select(Function(r) r("Anzeige").ToString))
            Assert.Equal({"Zentrale (3)"}, DBLayerITDoc.SelectComponentSummaryPerLieg(ds).Rows.Cast(Of DataRow).Select(Function(r) r("Anzeige").ToString))
        End Sub

        ''' <summary>
        ''' The store tables count each standard device's stock against the store's minimum, for
        ''' components and for inventory items, and list a store on a property only for a signed-in
        ''' user who holds that property.
        ''' </summary>
        <Fact>
        Public Sub StoreTablesCountTheStockAgainstItsMinimum()
            Dim ds = TestData.Open()
            ' Created only for its effect; the loop at the end shows that the store tables follow
            ' the user of the most recently created manager.
            Dim unused As New ISH.PlugInLib.PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Dim space = ITDocData.ITSpace(ds)
            Dim computer = ITDocData.AddType(ds, "Computer")
            Dim device = ITDocData.AddStandardDevice(ds, "PC", computer)
            ITDocData.AddComponent(ds, "K1", "", "R-1", computer, device)
            ' A virtual store has no room, so StoreComponent gets an empty room.
            DBLayerITDoc.InsertVirtualLager(ds, "Hauptlager")
            Dim store = CType(DBLayerITDoc.SelectLagerByName(ds, "Hauptlager")("ID"), Guid)
            DBLayerITDoc.StoreComponent(ds, "K1", space, "", store, Core.CoreData.UserId)
            DBLayerITDoc.UpdateMindestbestand(ds, store, device, 3)
            ' Another store's minimum of the same device counts nothing here.
            DBLayerITDoc.UpdateMindestbestand(ds, Guid.NewGuid, device, 5)

            ' Each table is named "store name;room", so the virtual store's name ends in a bare
            ' semicolon, and "Alle Lager;" comes first.
            Dim tables = DBLayerITDoc.SelectLagerTables(ds, DBLayerITDoc.ImportType.IT)

            Assert.Equal({"Alle Lager;", "Hauptlager;"}, tables.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
            Dim stock = tables.Tables("Hauptlager;").Rows(0)
            ' Worked: one PC stocked against a minimum of 3 gives Rest 1 minus 3, that is -2; the
            ' display text has two spaces before the count in brackets.
            Assert.Equal({"PC (Computer)  (1)", "1", "3", "-2"}, {stock("Anzeige").ToString, stock("Anzahl").ToString, stock("Mindestbestand").ToString, stock("Rest").ToString})
            ' The table carries its store's ID in its extended properties.
            Assert.Equal(store, tables.Tables("Hauptlager;").ExtendedProperties("LagerId"))

            ' The inventory table of the store counts an inventory item of the device the same way.
            Dim item = Guid.NewGuid
            ' An inventory item made from the same device, INV-1, is placed in the same store.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME,REF_TEMPLATE_UID) VALUES (@uid,'INV-1',1,@type,10,0,1,'PC 1',@device)",
                                ds.GetNewParameter("@uid", item), ds.GetNewParameter("@type", computer), ds.GetNewParameter("@device", device))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_INVENTAR (UID,HID,Inventarnummer,LagerID) VALUES (@uid,'INV-1','1',@store)", ds.GetNewParameter("@uid", item), ds.GetNewParameter("@store", store))
            ' The inventory kind counts OT_INVENTAR rows and gives the same numbers for its single
            ' item.
            stock = DBLayerITDoc.SelectLagerTables(ds, DBLayerITDoc.ImportType.Inventar).Tables("Hauptlager;").Rows(0)
            Assert.Equal({"PC (Computer)  (1)", "1", "3", "-2"}, {stock("Anzeige").ToString, stock("Anzahl").ToString, stock("Mindestbestand").ToString, stock("Rest").ToString})

            ' A store on a property is listed only while a user who holds the property is signed in.
            ds.ExcecuteNonQuery("INSERT INTO T_FMS_USER_PROJECT (USER_ID,RKV_KEY) VALUES (@user,'123456')", ds.GetNewParameter("@user", Core.CoreData.UserId))
            ' A store on a room of the property 123456, which the test user holds through
            ' T_FMS_USER_PROJECT and user 8 does not.
            DBLayerITDoc.InsertLager(ds, "123456-A01-001", "Nebenlager")
            ' Signing in as user 8, then the test user, then user 8 again shows that the table
            ' appears for the holder only and disappears once the other user is signed in again.
            For Each user In {8, Core.CoreData.UserId, 8}
                Dim signedIn As New ISH.PlugInLib.PlugInManager(Core.CoreData.User(user))
                Assert.Equal(user = Core.CoreData.UserId, DBLayerITDoc.SelectLagerTables(ds, DBLayerITDoc.ImportType.IT).Tables.Contains("Nebenlager;123456-A01-001"))
            Next
        End Sub

        ''' <summary>
        ''' IP addresses saved into the table of a range come back in numeric order, only those
        ''' inside the range, and one is deleted by its address.
        ''' </summary>
        <Fact>
        Public Sub IPsOfARangeAreAddedInOrderAndDeleted()
            Dim ds = TestData.Open()
            ' The range's table gives the row layout that SaveIP takes.
            Dim ips = DBLayerITDoc.SelectIPs(ds, "10.0.0.1", "10.0.0.254")
            ' The third address has 1 as its third octet and lies beyond the range's end.
            For Each ip In {"10.0.0.20", "10.0.0.3", "10.0.1.1"}
                Dim row = ips.NewRow
                row("IP") = ip
                row("Hostname") = "host" & ip
                DBLayerITDoc.SaveIP(ds, row)
            Next

            ' SortableIP pads each octet to three digits, so text order equals numeric order: 3
            ' becomes "003" and sorts before "020", where the unpadded text would put the twenty
            ' first.
            Assert.Equal({"010.000.000.003", "010.000.000.020"}, DBLayerITDoc.SelectIPs(ds, "10.0.0.1", "10.0.0.254").Rows.Cast(Of DataRow).Select(Function(r) r("SortableIP").ToString))

            ' Only the address deleted here disappears; the other keeps its host name.
            DBLayerITDoc.DeleteIP(ds, "10.0.0.3")
            Assert.Equal({"host10.0.0.20"}, DBLayerITDoc.SelectIPs(ds, "10.0.0.1", "10.0.0.254").Rows.Cast(Of DataRow).Select(Function(r) r("Hostname").ToString))
        End Sub

        ''' <summary>
        ''' The import log lists the headers of one import kind with the name of their user, and an
        ''' updating import assigns a contract by its number.
        ''' </summary>
        <Fact>
        Public Sub ImportLogListsTheImportsOfItsKindWithTheirUser()
            Dim ds = TestData.Open()
            ' The header list takes the user's name from ixuser as its User column.
            ds.ExcecuteNonQuery("INSERT INTO ixuser (Id,Name) VALUES (@id,'Admin')", ds.GetNewParameter("@id", Core.CoreData.UserId))
            ' InsertImportLogHeader returns the header's UID.
            Dim header = DBLayerITDoc.InsertImportLogHeader(ds, "komponenten.csv", Core.CoreData.UserId, DBLayerITDoc.ImportType.IT)
            DBLayerITDoc.InsertImportLogHeader(ds, "inventar.csv", Core.CoreData.UserId, DBLayerITDoc.ImportType.Inventar)

            ' The Inventar header is not of the IT kind and is left out.
            Dim headers = DBLayerITDoc.SelectImportLogHeaders(ds, DBLayerITDoc.ImportType.IT)

            Assert.Equal(1, headers.Rows.Count)
            Assert.Equal({header.ToString, "komponenten.csv", "Admin"}, {headers.Rows(0)("UID").ToString, headers.Rows(0)("Filename").ToString, headers.Rows(0)("User").ToString})

            ' An imported row's contract number assigns the newest contract of that number to the device.
            Dim hid = ITDocData.AddComponent(ds, "K1", "", "R-1")
            ' Two contracts carry V-7, with IDs 3 and 4; V-8 stays unassigned.
            ds.ExcecuteNonQuery("INSERT INTO T_PM_DOC (ID,NUMMER) VALUES (3,'V-7'),(4,'V-7'),(5,'V-8')")
            Dim imported As New DataTable
            ' The import action column comes first; Rows.Add below fills the columns in this
            ' order.
            For Each column In {DBLayerITDoc.ImportTypeColumn, "HID", "TYPE_UID", "Nummer", "Vertragsnummer"}
                imported.Columns.Add(column)
            Next
            DBLayerITDoc.Import(ds, imported.Rows.Add(DBLayerITDoc.ImportTypeUPDATE, hid, Guid.NewGuid.ToString, "K1", "V-7"), Core.CoreData.UserId, Nothing)
            ' Of the two V-7 contracts only ID 4, the higher one, is assigned to the component.
            Assert.Equal({4}, ISH.BLL.FMProzessDokumente.GetAssignedPMDocFromHID(ds, hid).Keys)
        End Sub

        ''' <summary>
        ''' A component number that no row holds is NotExisting, one row gives Valid, two rows give
        ''' NotUnique.
        ''' </summary>
        <Fact>
        Public Sub ComponentNumberIsUnknownValidOrDuplicate()
            Dim ds = TestData.Open()
            ITDocData.AddComponent(ds, "K1", "", "R-1")
            Assert.Equal(DBLayerITDoc.KomponentennummerExistingUniqueEnum.NotExisting, DBLayerITDoc.IsKomponentennummerExistingUnique(ds, "K9"))
            Assert.Equal(DBLayerITDoc.KomponentennummerExistingUniqueEnum.Valid, DBLayerITDoc.IsKomponentennummerExistingUnique(ds, "K1"))

            ' A second component row under another HID carries the same number K1.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_IT_KOMPONENTE (UID,HID,kom_komponente) VALUES (@uid,'Komponenten-X','K1')", ds.GetNewParameter("@uid", Guid.NewGuid))
            Assert.Equal(DBLayerITDoc.KomponentennummerExistingUniqueEnum.NotUnique, DBLayerITDoc.IsKomponentennummerExistingUnique(ds, "K1"))
        End Sub

        ''' <summary>
        ''' Lookup values are listed per field, sorted by value, and deleted by their ID.
        ''' </summary>
        <Fact>
        Public Sub LookupFieldValuesAreListedInOrderAndDeleted()
            Dim ds = TestData.Open()
            DBLayerITDoc.InsertLookupValue(ds, "Hersteller", "Zeta")
            DBLayerITDoc.InsertLookupValue(ds, "Hersteller", "Acme")
            DBLayerITDoc.InsertLookupValue(ds, "Modell", "X1")
            ' Acme is inserted after Zeta but listed before it; Modell's value stays out of the
            ' Hersteller list.
            Assert.Equal({"Acme", "Zeta"}, DBLayerITDoc.SelectLookupValues(ds, "Hersteller"))

            ' The data view is sorted the same way, so its first row is Acme, whose LOOKUPID
            ' deletes it.
            Dim acme = DBLayerITDoc.SelectLookupValuesDataView(ds, "Hersteller")(0)
            DBLayerITDoc.DeleteLookupValue(ds, CInt(acme("LOOKUPID")))
            Assert.Equal({"Zeta"}, DBLayerITDoc.SelectLookupValues(ds, "Hersteller"))
        End Sub

        ''' <summary>
        ''' A serial number is refused only when another element holds it.
        ''' </summary>
        <Fact>
        Public Sub ImportedSerialNumberIsRefusedWhenAnotherActiveElementHoldsIt()
            Dim ds = TestData.Open()
            ITDocData.AddComponent(ds, "K1", "", "R-1")
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.PIDX SET SERIALNR='SN-1' WHERE HID='Komponenten-K1'")
            Dim imported As New DataTable
            imported.Columns.Add("HID")
            ' The new row's HID is DBNull, as for an element not stored yet.
            Dim row = imported.Rows.Add()

            ' K1 holds SN-1, so the new row may not take it, while SN-2 is free.
            Assert.False(DBLayerITDoc.IsSeriennummerUnique(ds, row, "SN-1"))
            Assert.True(DBLayerITDoc.IsSeriennummerUnique(ds, row, "SN-2"))
            row("HID") = "Komponenten-K1"
            ' Once the row is K1 itself, its own serial number is no conflict.
            Assert.True(DBLayerITDoc.IsSeriennummerUnique(ds, row, "SN-1"))
        End Sub

        ''' <summary>
        ''' The next inventory number follows the highest number among the inventory HIDs, taken as
        ''' a number.
        ''' </summary>
        <Fact>
        Public Sub NewInventoryFromATemplateTakesTheNumberAfterTheHighest()
            Dim ds = TestData.Open()
            ' With no inventory item the first number is 1.
            Assert.Equal("1", DBLayerInventar.GetNextInventarHID(ds))
            For Each hid In {"INV-9", "INV-10"}
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME) VALUES (@uid,@hid,1,@uid,10,0,1,'Stuhl')",
                                    ds.GetNewParameter("@uid", Guid.NewGuid), ds.GetNewParameter("@hid", hid))
            Next

            ' The numbers compare as integers: 10 beats 9, so the next is 11; a text comparison
            ' would pick 9 and give 10.
            Assert.Equal("11", DBLayerInventar.GetNextInventarHID(ds))
        End Sub

        ''' <summary>
        ''' The inventory list shows each item with its store name and the names of its location's
        ''' property, building, floor and room.
        ''' </summary>
        <Fact>
        Public Sub InventoryListShowsEachActiveItemWithItsStoreRoomAndLocationNames()
            Dim ds = TestData.Open()
            ' The room key chains property 123456, building A01, floor E01 and room 001; each
            ' level's name comes from its own table.
            Dim room = "123456-A01-E01-001"
            ds.ExcecuteNonQuery("INSERT INTO T_LIEGENSCHAFT (LIEGID,WIRTSCHAFTSKOERPER) VALUES ('123456','Zentrale')")
            ds.ExcecuteNonQuery("INSERT INTO T_OBJEKT (LIEGID,OBJID,BEZ) VALUES ('123456','A01','Haus A')")
            ds.ExcecuteNonQuery("INSERT INTO fmsProject (RKV_KEY,NAME,ClassId) VALUES ('123456-A01-E01','Erdgeschoss',4)")
            ds.ExcecuteNonQuery("INSERT INTO QRR_RAUM (RKV_ID,TUERSNR) VALUES (@room,'E.001')", ds.GetNewParameter("@room", room))
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")
            ' The two items differ only in HID; the one starting with @ must be left out of the
            ' list.
            For Each hid In {"INV-1", "@INV-Stuhl"}
                Dim uid = Guid.NewGuid
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME) VALUES (@uid,@hid,1,@uid,10,0,1,'Stuhl')",
                                    ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid))
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_INVENTAR (UID,HID,Inventarnummer,LagerID) VALUES (@uid,@hid,'1',@store)",
                                    ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@store", DBLayerITDoc.SelectLagerByName(ds, "Hauptlager")("ID")))
                ' The inventory's room assignment places each item in the room.
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGNS (XID,ID1,ID2) VALUES (@xid,@hid,@room)",
                                    ds.GetNewParameter("@xid", FixedGUIDs.INV_RaumzuweisungAssignUID), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@room", room))
            Next

            Dim list = DBLayerInventar.SelectInventarMainList(ds)

            Assert.Equal(1, list.Rows.Count)
            ' Property, building and floor names come from T_LIEGENSCHAFT, T_OBJEKT and
            ' fmsProject, the room from its door number.
            Assert.Equal({"INV-1", "Hauptlager", "Zentrale", "Haus A", "Erdgeschoss", "E.001"},
                         {"hid", "LagerName", "ASSIGN_Liegenschaft", "ASSIGN_Objekt", "ASSIGN_Geschoss", "ASSIGN_Raum"}.Select(Function(c) list.Rows(0)(c).ToString))
        End Sub

        ''' <summary>An inventory item keeps the stored values that a save or an update import does not carry.</summary>
        <Fact>
        Public Sub InventoryItemKeepsItsStoredValuesWhenSavedOrUpdatedByImport()
            Dim ds = TestData.Open()
            ' Created only for its effect: a manager for the signed-in test user.
            Dim unused As New ISH.PlugInLib.PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Dim uid = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME,COMMENT) VALUES (@uid,'INV-1',1,@uid,10,0,1,'Stuhl','Besprechung')",
                                ds.GetNewParameter("@uid", uid))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_INVENTAR (UID,HID,Inventarnummer,Bezeichnung,Kostenstelle) VALUES (@uid,'INV-1','1','Drehstuhl','K-7')",
                                ds.GetNewParameter("@uid", uid))

            ' Loading the item and writing it back unchanged in update mode must keep COMMENT in
            ' PIDX and the number, name and cost centre in OT_INVENTAR.
            InventarEntry.Load(ds, uid).WriteToDB(ds, ISH.BLL.InsertUpateManager.Mode.Update)
            Dim item = ds.RunQuery("SELECT p.COMMENT, i.Inventarnummer, i.Bezeichnung, i.Kostenstelle FROM ISH_TORRANOR.PIDX p JOIN ISH_TORRANOR.OT_INVENTAR i ON i.UID = p.UID").Rows(0)
            Assert.Equal({"Besprechung", "1", "Drehstuhl", "K-7"}, {"COMMENT", "Inventarnummer", "Bezeichnung", "Kostenstelle"}.Select(Function(c) item(c).ToString))

            Dim imported As New DataTable
            ' The import carries Bezeichnung but no Inventarnummer, so the stored number must
            ' survive the update.
            For Each column In {DBLayerITDoc.ImportTypeColumn, "HID", "TYPE_UID", "Bezeichnung"}
                imported.Columns.Add(column)
            Next
            DBLayerITDoc.ImportInventar(ds, imported.Rows.Add(DBLayerITDoc.ImportTypeUPDATE, "INV-1", uid.ToString, "Bürostuhl"), Core.CoreData.UserId, Nothing)
            ' The imported name replaces the old one while the number stays 1.
            Assert.Equal({"1", "Bürostuhl"}, {"Inventarnummer", "Bezeichnung"}.Select(Function(c) ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_INVENTAR").Rows(0)(c).ToString))
        End Sub

        ''' <summary>
        ''' The person list shows each device that has a user, with the person's name, the device's
        ''' type, its room and whether the newest confirmation is confirmed.
        ''' </summary>
        <Fact>
        Public Sub PersonListShowsTheUsersDevicesWithTheirLatestConfirmation()
            Dim ds = TestData.Open()
            Dim hid = ITDocData.AddComponent(ds, "K1", "", "R-1", ITDocData.AddType(ds, "Computer"))
            ITDocData.AddComponent(ds, "K2", "", "R-1", ITDocData.AddType(ds, "Drucker"))
            ' The user field holds person numbers each followed by a semicolon; K2 gets none and
            ' so is not listed.
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.OT_IT_KOMPONENTE SET Anwender_PNR='P1;' WHERE kom_komponente='K1'")
            ds.ExcecuteNonQuery("INSERT INTO T_FMS_PERSON (PNR,IDENT) VALUES ('P1','Muster')")
            ' The room has an empty door number, so the room column joins room book number and
            ' use: "B12 - Lab".
            ds.ExcecuteNonQuery("INSERT INTO QRR_RAUM (RKV_ID,TUERSNR,RAUMBUCHNUMMER,NUTZUNG) VALUES ('R-1','','B12','Lab')")
            ' The older log row stays unconfirmed and the newer one is confirmed, so the newer one
            ' decides and BESTAETIGT is True.
            For Each confirmation In {({"2024-01-01", Nothing}), ({"2024-02-01", "2024-02-03"})}
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_IT_Geraete_Bestaetigung_Log (pidx_hid,CRDAT,Bestaetigt_am) VALUES (@hid,@crdat,@confirmed)",
                                    ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@crdat", CDate(confirmation(0))), ds.GetNewParameter("@confirmed", If(confirmation(1) Is Nothing, Nothing, CObj(CDate(confirmation(1))))))
            Next

            Dim persons = DBLayerITDoc.SelectComponentConfirmations(ds)

            Assert.Equal(1, persons.Rows.Count)
            Assert.Equal({"K1", "Muster", "Computer", "B12 - Lab", "True"},
                         {"kom_komponente", "IDENT", "Art", "raum1", "BESTAETIGT"}.Select(Function(c) persons.Rows(0)(c).ToString))
        End Sub

        ''' <summary>
        ''' A component pasted into a store room under a new system is stored there and moves below
        ''' that system's node in the IT view.
        ''' </summary>
        <Fact>
        Public Sub ComponentPastedIntoAStoreRoomIsStoredThereUnderItsNewSystem()
            Dim ds = TestData.Open()
            Dim space = ITDocData.ITSpace(ds)
            Dim hid = ITDocData.AddComponent(ds, "K1", "10.0.0.1", "R-1")
            ' K2 already stands in R-9 under system AP-1, so the IT view has a node for AP1 under
            ' R-9 but none for AP2.
            ITDocData.AddComponent(ds, "K2", "10.0.0.2", "R-9")
            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")

            ' The duplicate check of ITDocModule.OnPasteKomponente: the target room's AP of the new system in the IT view.
            Assert.NotNull(DataElements.SelectElement(ds, TORRANOR.Framework.Core.HID.Combine("R-9", "AP-1".Replace("-", "")), TORRANOR.Module.ITDoc.ITDocModule.PIDX_View_Objektbaum_Name))
            ' Combine joins the room with the system name stripped of its hyphen, here R-9 and
            ' AP2.
            Assert.Null(DataElements.SelectElement(ds, TORRANOR.Framework.Core.HID.Combine("R-9", "AP-2".Replace("-", "")), TORRANOR.Module.ITDoc.ITDocModule.PIDX_View_Objektbaum_Name))

            ' K1 moves from R-1 into R-9 under the new system AP-2, with R-9's store.
            DBLayerITDoc.PasteComponent(ds, space, hid, "R-9", "AP-2", DBLayerITDoc.SelectLagerByRKVID(ds, "R-9"), Core.CoreData.UserId)

            Dim pasted = ITDocData.Component(ds, "K1")
            ' The pasted component takes the store's name, the new system and the location R-9.
            Assert.Equal({"Hauptlager", "AP-2", "R-9"}, {pasted("LagerName").ToString, pasted("kom_konfiguration").ToString, ITDocData.Room(ds, hid)})
            ' In the IT view the element made from K1's HID now sits below R-9-AP2, the key
            ' combined as in the check above.
            Assert.Equal("R-9-AP2", DataElements.SelectElementByOriginalHID(ds, hid, TORRANOR.Module.ITDoc.ITDocModule.PIDX_View_Objektbaum_Name).HID.Parent.ToString)
        End Sub

    End Class

End Namespace

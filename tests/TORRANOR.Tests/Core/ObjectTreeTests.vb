Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

Namespace Core

    ''' <summary>The PIDX elements and assigns beneath the object, view and template trees.</summary>
    Public Class ObjectTreeTests

        ''' <summary>
        ''' Default type for Insert, also registered in TYPES by the tests that need a TYPES row. It
        ''' is shared by all tests of the class.
        ''' </summary>
        Private Shared ReadOnly TypeUid As Guid = Guid.NewGuid()
        ''' <summary>
        ''' Id of the Raum assignment type, whose rows pair an HID on the left with an RKV key on
        ''' the right.
        ''' </summary>
        Private Shared ReadOnly RoomAssign As Guid = Guid.NewGuid()

        ''' <summary>
        ''' Leaving type out gives Guid.Empty, which falls back to TypeUid.
        ''' </summary>
        Private Shared Function Insert(ds As ISHDataSource, hid As String, name As String, Optional type As Guid = Nothing) As String
            ' Element 0 of InsertElement's result is the new element's UID as a string;
            ' PositionIsStoredMovedAndRemoved parses it back into a Guid.
            Return DataElements.InsertElement(ds, hid, If(type = Guid.Empty, TypeUid, type), name, String.Empty, 1)(0)
        End Function

        ''' <summary>
        ''' The granted space seeing the subtree of A, with the room assignment. Its object types stay unloaded: their
        ''' field definitions hold WPF converters, which don't load under Mono; so the trees' children here are virtual
        ''' rooms, which a tree shows without a type of the space.
        ''' </summary>
        Private Shared Function Space(ds As ISHDataSource) As ApplicationSpace
            ' The Subtree row for A goes in before GrantedSpace creates the SecurityProvider, so
            ' the provider is built with that scope already in SEC_ASSIGN.
            CoreData.AddSecAssign(ds, SecTreeAssignment.TreeScope.Subtree, CoreData.GroupId.ToString, "A")
            Dim result = CoreData.GrantedSpace(ds)
            AddType(ds, TypeUid, "Anlage")
            ' The assignment type is stored both as a PIDX_ASSIGN_TYPES row and in the space's
            ' AssignTypes dictionary under the same id.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGN_TYPES (ID, NAME, LEFT_KEY, RIGHT_KEY) VALUES (@id, 'Raum', 'HID', 'RKV')", ds.GetNewParameter("@id", RoomAssign))
            result.AssignTypes(RoomAssign) = New AssignType(RoomAssign, "Raum", "Raum", "HID", "RKV", Guid.Empty)
            Return result
        End Function

        Private Shared Sub AddType(ds As ISHDataSource, type As Guid, name As String, Optional table As String = Nothing)
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID, NAME, TABLENAME) VALUES (@t, @name, @table)",
                                ds.GetNewParameter("@t", type), ds.GetNewParameter("@name", name), ds.GetNewParameter("@table", table))
        End Sub

        ''' <summary>
        ''' Reads an element's state by HID, passing an empty string as the second argument.
        ''' </summary>
        Private Shared Function State(ds As ISHDataSource, hid As String) As PIDXEntryState
            Return DataElements.SelectElement(ds, New HID(hid), "").State
        End Function

        ''' <summary>A new element stands below its parent, and the tree counts the children of each node.</summary>
        <Fact>
        Public Sub TreeCountsTheChildrenOfCreatedElements()
            Dim ds = TestData.Open()
            Dim created = DataElements.InsertElement(ds, "A", TypeUid, "Anlage", String.Empty, 1)
            ' A root element returns a single UID. A child's result also carries its parent's UID
            ' at index 1, as the next assert checks.
            Assert.Single(created)
            Dim child = DataElements.InsertElement(ds, "A-1", TypeUid, "Pumpe", String.Empty, 1)
            Assert.Equal(created(0), child(1))
            Insert(ds, "A-2", "Ventil")
            Insert(ds, "A-1-X", "Motor")

            Dim entry = DataElements.SelectElement(ds, New HID("A-1"))
            Assert.Equal("Pumpe", entry.Name)
            ' Intend is 1 for a child of a root.
            Assert.Equal(1, CInt(entry.Intend))
            ' Only A is passed in, yet the result also holds a count for A-1. A has A-1 and A-2,
            ' while A-1 has A-1-X.
            Dim counts = DataElements.SelectElementChildCounts(ds, New List(Of PIDXEntry) From {DataElements.SelectElement(ds, New HID("A"))})
            Assert.Equal(2, counts("A"))
            Assert.Equal(1, counts("A-1"))
        End Sub

        ''' <summary>Expanding a node lists its own children, not its grandchildren.</summary>
        <Fact>
        Public Sub ExpandingANodeListsItsChildren()
            Dim ds = TestData.Open()
            Dim sp = Space(ds)
            Insert(ds, "A", "Anlage")
            ' These children use the virtual room type, so the tree lists them without a type
            ' loaded into the space.
            Insert(ds, "A-1", "Raum 1", FixedGUIDs.PidxView_VirtualRoom_TypeUid)
            Insert(ds, "A-2", "Raum 2", FixedGUIDs.PidxView_VirtualRoom_TypeUid)
            Insert(ds, "A-1-1", "Nische", FixedGUIDs.PidxView_VirtualRoom_TypeUid)

            ' A-1-1 is a grandchild of A and must not appear among A's children.
            Dim children = DataElements.SelectElements(ds, sp, DataElements.SelectElement(ds, New HID("A"), ""))
            Assert.Equal({"A-1", "A-2"}, children.Select(Function(c) c.HID.ToString).OrderBy(Function(h) h))
        End Sub

        ''' <summary>Delete marks the subtree deleted; restore brings it back, but not below a deleted parent.</summary>
        <Fact>
        Public Sub DeleteMarksTheSubtreeAndRestoreNeedsALiveParent()
            Dim ds = TestData.Open()
            ' DeleteElement and RestoreElement run here with the type registered in TYPES.
            AddType(ds, TypeUid, "Anlage")
            Insert(ds, "A", "Anlage")
            Dim pump = Insert(ds, "A-1", "Pumpe")
            Insert(ds, "A-1-1", "Motor")
            Insert(ds, "A-10", "Nachbar")

            DataElements.DeleteElement(ds, pump, CoreData.UserId)
            ' A-10 shares the text A-1 but lies outside its subtree, so it keeps None while A-1
            ' and A-1-1 turn Deleted.
            Assert.Equal({PIDXEntryState.None, PIDXEntryState.Deleted, PIDXEntryState.Deleted, PIDXEntryState.None}, {State(ds, "A"), State(ds, "A-1"), State(ds, "A-1-1"), State(ds, "A-10")})
            DataElements.RestoreElement(ds, pump, CoreData.UserId)
            ' Restoring A-1 also brings back A-1-1, which was deleted along with it.
            Assert.Equal({PIDXEntryState.None, PIDXEntryState.None}, {State(ds, "A-1"), State(ds, "A-1-1")})

            DataElements.DeleteElement(ds, DataElements.SelectElement(ds, New HID("A"), "").GUID, CoreData.UserId)
            ' Once A itself is deleted, restoring A-1 would place a live element under a deleted
            ' parent, so the call throws.
            Assert.Throws(Of InvalidOperationException)(Sub() DataElements.RestoreElement(ds, pump, CoreData.UserId))
        End Sub

        ''' <summary>Deactivating an element marks it and its subtree, dated, and not its neighbour with a longer number.</summary>
        <Fact>
        Public Sub DeactivateMarksTheSubtreeOnly()
            Dim ds = TestData.Open()
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID, NAME) VALUES (@t, 'Typ')", ds.GetNewParameter("@t", TypeUid))
            Insert(ds, "A", "Anlage")
            Dim pump = Insert(ds, "A-1", "Pumpe")
            Insert(ds, "A-1-1", "Motor")
            Insert(ds, "A-10", "Nachbar")

            ' Deactivating A-1 marks it and A-1-1 Inactive, while A and the neighbour A-10 keep
            ' None.
            DataElements.UpdateElementState(ds, pump, PIDXEntryState.Inactive, 1)
            Dim state = Function(hid As String) DataElements.SelectElement(ds, New HID(hid), "").State
            Assert.Equal({PIDXEntryState.None, PIDXEntryState.Inactive, PIDXEntryState.Inactive, PIDXEntryState.None}, {state("A"), state("A-1"), state("A-1-1"), state("A-10")})
            ' Deactivation also stamps a date on the descendants, not only on A-1.
            Assert.NotNull(DataElements.SelectElement(ds, New HID("A-1-1"), "").AusDat)
            ' So does the deactivation that a successor makes.
            DataElements.DeactivateElement(ds, "A-1", "", 1)
            ' DeactivateElement uses the same subtree rule and must not reach A-10.
            Assert.Equal(PIDXEntryState.None, state("A-10"))
        End Sub

        ''' <summary>Removing an element removes its children and its assignments, not its neighbour.</summary>
        <Fact>
        Public Sub RemoveTakesTheChildrenAndAssignsAlong()
            Dim ds = TestData.Open()
            Dim sp = Space(ds)
            Insert(ds, "A", "Anlage")
            Dim pump = Insert(ds, "A-1", "Pumpe")
            Insert(ds, "A-1-1", "Motor")
            Insert(ds, "A-10", "Nachbar")
            ' The room assignment on A-1 lets the test show that RemoveElement deletes assignments
            ' as well as rows.
            DataElements.InsertAssign(0, ds, RoomAssign, "A-1", "R-1")

            DataElements.RemoveElement(ds, pump, sp)
            ' RemoveElement deletes the rows outright, so SelectElement returns Nothing instead of
            ' a Deleted state.
            Assert.Null(DataElements.SelectElement(ds, New HID("A-1"), ""))
            Assert.Null(DataElements.SelectElement(ds, New HID("A-1-1"), ""))
            Assert.NotNull(DataElements.SelectElement(ds, New HID("A-10"), ""))
            Assert.False(DataElements.ExsitsAssign(ds, RoomAssign, "A-1", "R-1"))
        End Sub

        ''' <summary>Assigns: one of a kind, copied with the element, deleted on their own.</summary>
        <Fact>
        Public Sub AssignsAreUniqueFollowACopyAndAreDeleted()
            Dim ds = TestData.Open()
            Insert(ds, "A", "Anlage")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGN_TYPES (ID, NAME, LEFT_KEY, RIGHT_KEY) VALUES (@id, 'Raum', 'HID', 'RKV')", ds.GetNewParameter("@id", RoomAssign))
            DataElements.InsertAssign(0, ds, RoomAssign, "A", "R-1")
            ' A second identical triple of type, HID and room throws instead of adding a
            ' duplicate.
            Assert.Throws(Of InvalidOperationException)(Sub() DataElements.InsertAssign(0, ds, RoomAssign, "A", "R-1"))

            ' B is never inserted as an element; CopyAssigns copies by key alone, and the copy is
            ' still found.
            DataElements.CopyAssigns(ds, "A", "B")
            Assert.True(DataElements.ExsitsAssign(ds, RoomAssign, "B", "R-1"))

            ' Deleting A's assignment leaves B's copy untouched, because the copy is an
            ' independent row.
            DataElements.DeleteAssign(ds, RoomAssign, "A", "R-1", 0)
            Assert.False(DataElements.ExsitsAssign(ds, RoomAssign, "A", "R-1"))
            Assert.True(DataElements.ExsitsAssign(ds, RoomAssign, "B", "R-1"))
        End Sub

        ''' <summary>A view tree reads its roots and its child counts from the view.</summary>
        <Fact>
        Public Sub ViewTreeReadsRootsAndChildCountsFromTheView()
            Dim ds = TestData.Open()
            ' WHERE 0 matches no row, so V_TEST gets PIDX's columns and stays empty until the
            ' insert below.
            ds.ExcecuteNonQuery("CREATE TABLE ISH_TORRANOR.V_TEST AS SELECT * FROM ISH_TORRANOR.PIDX WHERE 0")
            Insert(ds, "A", "Anlage")
            Insert(ds, "A-1", "Pumpe")
            Insert(ds, "B", "Bau")
            ' The table copies every PIDX row except B, so B exists in PIDX but not in the view
            ' tree.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.V_TEST SELECT * FROM ISH_TORRANOR.PIDX WHERE HID <> 'B'")

            Dim roots = DataElements.SelectRootElementFromView(ds, "V_TEST")
            ' B is a root in PIDX but absent from V_TEST, so only A is listed.
            Assert.Equal({"A"}, roots.Rows.Cast(Of DataRow).Select(Function(r) r("HID").ToString()).ToArray())
            Dim counts = DataElements.SelectObjectViewChildCounts(ds, "V_TEST")
            ' A's one child in the view is A-1.
            Assert.Equal(1, counts("A"))
        End Sub

        ''' <summary>A node of a view tree lists the view's children below it.</summary>
        <Fact>
        Public Sub ViewNodeListsItsChildrenFromTheView()
            Dim ds = TestData.Open()
            Dim sp = Space(ds)
            ' V_TEST is a view this time, not a copied table, so rows inserted into PIDX later
            ' show up in it at once. Besides PIDX's columns, it supplies ORIG_HID and an empty
            ' CREATEPARENT_HID.
            ds.ExcecuteNonQuery("CREATE VIEW ISH_TORRANOR.V_TEST AS SELECT *, HID AS ORIG_HID, '' AS CREATEPARENT_HID FROM ISH_TORRANOR.PIDX")
            Insert(ds, "A", "Anlage")
            Insert(ds, "A-1", "Raum 1", FixedGUIDs.PidxView_VirtualRoom_TypeUid)
            Insert(ds, "A-1-1", "Nische", FixedGUIDs.PidxView_VirtualRoom_TypeUid)

            ' The root node is built from the view's single root row, and View_Name is set on it
            ' before its children are read.
            Dim root = PIDXViewEntry.FromRow(Assert.Single(DataElements.SelectRootElementFromView(ds, "V_TEST").Rows.Cast(Of DataRow)), Nothing)
            root.View_Name = "V_TEST"
            Dim children = DataElements.SelectElementsFromView(ds, "V_TEST", root, sp)
            ' A-1-1 is a grandchild of A, so only A-1 is listed.
            Assert.Equal("A-1", Assert.Single(children).HID.ToString)

            ' Expanding the node again reloads its children from the view.
            root.LoadChildren(ds, sp, True)
            ' A-2 is added after the first load, and the view shows it without any copy step.
            Insert(ds, "A-2", "Raum 2", FixedGUIDs.PidxView_VirtualRoom_TypeUid)
            root.LoadChildren(ds, sp, True)
            ' The second forced load lists A-2 beside A-1.
            Assert.Equal({"A-1", "A-2"}, root.Children.Values.Select(Function(c) c.HID.ToString).OrderBy(Function(h) h))
        End Sub

        ''' <summary>The template tree lists the space's root templates, typed, and their children.</summary>
        <Fact>
        Public Sub TemplateTreeListsTheRootTemplatesOfTheSpaceAndTheirChildren()
            Dim ds = TestData.Open()
            Dim space = Guid.NewGuid
            ' Only the root template @1 is linked to the space below, so @2 stays unlisted even
            ' though it also has no parent.
            Dim root = DataElements.InsertElement(ds, "@1", TypeUid, "Vorlage", String.Empty, 1)(0)
            DataElements.InsertElement(ds, "@1-1", TypeUid, "Teil", String.Empty, 1)
            DataElements.InsertElement(ds, "@2", TypeUid, "Fremd", String.Empty, 1)
            ' The link stores the template root's UID in lower case as ID1 and the space id as
            ' ID2.
            CoreData.AddSecAssign(ds, SecAssignEnum.TemplateUid_Appspace, root.ToLower, space.ToString)

            Dim roots = DataTemplates.SelectTemplateRootElements(ds, space)
            Assert.Equal("@1", Assert.Single(roots).HID.ToString)
            ' The root is returned with its type, here TypeUid.
            Assert.Equal(TypeUid, roots(0).TypeId)
            Assert.Equal("@1-1", Assert.Single(DataTemplates.SelectTemplateElements(ds, roots(0))).HID.ToString)
        End Sub

        ''' <summary>An element's own sort order rules its children: by HID, where the data layer reads them by name.</summary>
        <Fact>
        Public Sub ChildrenFollowTheSortOrderOfTheirParent()
            ' Zylinder sorts before Achse by HID but after it by name, so the two orders give
            ' different lists.
            Dim ds = TestData.Open()
            Dim space = Guid.NewGuid
            Dim root = Insert(ds, "@1", "Vorlage")
            Insert(ds, "@1-1", "Zylinder")
            Insert(ds, "@1-2", "Achse")
            CoreData.AddSecAssign(ds, SecAssignEnum.TemplateUid_Appspace, root.ToLower, space.ToString)
            ' The sort order is set on the parent @1, and LoadChildren below follows it for @1's
            ' children.
            DataElements.UpdateEntrySortOrder(ds, PIDXEntrySortTypeEnum.HID, Nothing, New HID("@1"))

            Dim template = DataTemplates.SelectTemplateRootElements(ds, space)(0)
            template.LoadChildren(ds, Nothing, True)
            ' By name the list would start with @1-2 (Achse); by HID, @1-1 comes first.
            Assert.Equal({"@1-1", "@1-2"}, template.Children.Values.Select(Function(c) c.HID.ToString))
        End Sub

        ''' <summary>The templates of a type, at any depth below the space's template roots.</summary>
        <Fact>
        Public Sub TemplatesOfATypeStandBelowTheSpacesRoots()
            Dim ds = TestData.Open()
            Dim appSpace = Guid.NewGuid
            Dim other = Guid.NewGuid
            ' The root and @1-2 have the other type, while @1-1, @1-1-1 and @2 have TypeUid.
            Dim root = Insert(ds, "@1", "Vorlagen", other)
            Insert(ds, "@1-1", "Pumpe")
            Insert(ds, "@1-1-1", "Kleinpumpe")
            Insert(ds, "@1-2", "Motor", other)
            Insert(ds, "@2", "Fremd")
            CoreData.AddSecAssign(ds, SecAssignEnum.TemplateUid_Appspace, root.ToLower, appSpace.ToString)

            ' @1-1-1 sits two levels below the linked root and is still found. @2 has the right
            ' type but no link to the space, and the root and @1-2 have the wrong type.
            Dim templates = DataTemplates.SelectTemplatesForType(ds, TypeUid, appSpace)
            Assert.Equal({"@1-1", "@1-1-1"}, templates.Select(Function(t) t.HID.ToString).OrderBy(Function(h) h))
        End Sub

        ''' <summary>The data sheet reads the element's row with the columns of its type's table.</summary>
        <Fact>
        Public Sub DataSheetReadsTheElementWithItsTypesTable()
            Dim ds = TestData.Open()
            ' The type's own table holds extra columns keyed by the element's UID and HID.
            ds.ExcecuteNonQuery("CREATE TABLE ISH_TORRANOR.OT_TEST (UID UNIQUEIDENTIFIER, HID NVARCHAR(255), LEISTUNG NVARCHAR(50))")
            Dim sp = CoreData.GrantedSpace(ds)
            Dim type = Guid.NewGuid
            AddType(ds, type, "Anlage", "OT_TEST")
            ' Passing the table name makes InsertElement add a row to OT_TEST under the element's
            ' UID; the UPDATE below relies on that row existing.
            Dim uid = DataElements.InsertElement(ds, "A", type, "Anlage", "OT_TEST", 1)(0)
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.OT_TEST SET LEISTUNG='5 kW' WHERE UID=@uid", ds.GetNewParameter("@uid", New Guid(uid)))

            ' The returned row combines PIDX's NAME with OT_TEST's LEISTUNG.
            Dim row = DataElements.SelectFullElement(ds, sp, DataElements.SelectElement(ds, New HID("A"), ""))
            Assert.Equal("Anlage", row("NAME"))
            Assert.Equal("5 kW", row("LEISTUNG"))
        End Sub

        ''' <summary>The selection panel lists each assignment of the selected rooms to an element that the user may see, until it is deleted.</summary>
        <Fact>
        Public Sub SelectionPanelListsTheVisibleElementsOfTheRooms()
            Dim ds = TestData.Open()
            ' Only A's subtree is visible, so B's assignment to R-1 should stay out of the list.
            CoreData.AddSecAssign(ds, SecTreeAssignment.TreeScope.Subtree, CoreData.GroupId.ToString, "A")
            Dim space = CoreData.GrantedSpace(ds)
            space.AssignTypes(RoomAssign) = New AssignType(RoomAssign, "Raum", "Raum", "HID", "RKV", Guid.Empty)
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGN_TYPES (ID, NAME, LEFT_KEY, RIGHT_KEY) VALUES (@id, 'Raum', 'HID', 'RKV')", ds.GetNewParameter("@id", RoomAssign))
            Insert(ds, "A", "Anlage")
            Insert(ds, "B", "Bau")
            DataElements.InsertAssign(0, ds, RoomAssign, "A", "R-1")
            DataElements.InsertAssign(0, ds, RoomAssign, "B", "R-1")
            DataElements.InsertAssign(0, ds, RoomAssign, "A", "R-2")

            ' Each result row is reduced to its HID and room key. The list is sorted, so the
            ' assert does not depend on row order.
            Dim listed = Function() DataElements.SelectAssignedElements(ds, space, RoomAssign, {"R-1", "R-2"}, DataElements.Side.Left, False).Rows.Cast(Of DataRow).Select(Function(r) r("HID").ToString() & " " & r("ID2").ToString()).OrderBy(Function(a) a).ToArray()
            ' Three assignments exist, but B's falls outside the visible subtree, which leaves A
            ' with R-1 and R-2.
            Assert.Equal({"A R-1", "A R-2"}, listed())
            ' After this delete, only A's assignment to R-2 remains listed.
            DataElements.DeleteAssign(ds, RoomAssign, "A", "R-1", CoreData.UserId)
            Assert.Equal({"A R-2"}, listed())
        End Sub

        ''' <summary>A change of location moves each element and its location keys; the list offers the types below its source element.</summary>
        <Fact>
        Public Sub ListMovesElementsAndOffersTheTypesBelow()
            Dim ds = TestData.Open()
            Dim sp = Space(ds)
            Dim second = Guid.NewGuid, third = Guid.NewGuid
            AddType(ds, second, "Pumpe")
            AddType(ds, third, "Motor")
            Insert(ds, "A", "Anlage")
            Insert(ds, "A-1", "Pumpe", second)
            Insert(ds, "A-1-1", "Motor", third)
            ' B gets a new type with no TYPES row, outside A.
            Insert(ds, "B", "Bau", Guid.NewGuid)

            ' A change of location of an element whose type takes one room, as UpdateElementAssign makes it.
            DataElements.InsertAssign(0, ds, RoomAssign, "A-1", "000001-001-001-00001")
            ' Each of A and A-1 has its room rows removed before the new key goes in, so A-1's
            ' earlier room is replaced rather than added to.
            For Each hid In {"A", "A-1"}
                DataElements.DeleteAssignByHID(ds, RoomAssign, hid, sp)
                DataElements.InsertAssign(0, ds, RoomAssign, hid, "000001-002-003-00004")
            Next
            Dim moved = DataElements.SelectAssignFromRoomInfoView(ds, "A-1", RoomAssign)
            ' The room info view splits the key 000001-002-003-00004 at its hyphens into growing
            ' prefixes: 000001, then 000001-002, then 000001-002-003, and finally the full key.
            Assert.Equal({"000001", "000001-002", "000001-002-003", "000001-002-003-00004"},
                         {moved.Rows(0)("ASSIGN_Liegenschaft"), moved.Rows(0)("ASSIGN_Objekt"), moved.Rows(0)("ASSIGN_Geschoss"), moved.Rows(0)("ASSIGN_Raum")})
            ' A holds one room row, because the delete before the insert kept it from having two.
            Assert.Equal(1, DataElements.SelectAssignFromRoomInfoView(ds, "A", RoomAssign).Rows.Count)

            Dim types = DataElements.SelectTypeIdByParent(ds, sp, DataElements.SelectElement(ds, New HID("A"), ""))
            ' The three rows match the three types of A, A-1 and A-1-1; B's type lies outside A
            ' and is not counted.
            Assert.Equal(3, types.Rows.Count)
        End Sub

        ''' <summary>The document viewer lists an element's own documents, those of its sub-elements and those it inherits.</summary>
        <Fact>
        Public Sub DocumentViewerListsOwnSubAndInheritedDocuments()
            Dim ds = TestData.Open()
            ' Both the document root folder and the source file get unique names in the temp
            ' folder, so runs don't collide, and the finally block removes both.
            Dim root = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)
            Dim source = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".txt")
            IO.File.WriteAllText(source, "Plan")
            Try
                For Each key In {"A", "A-1", "A-1-1"}
                    ' Each call adds a document keyed by HID, copying the same source file under
                    ' the name Doc plus the key.
                    ISH.BLL.Documents.DocumentHelper.AddDocument(New ISH.BLL.Documents.Document With {.SourceFile = source, .RootFolder = root, .Name = "Doc" & key, .Key = key,
                        .KeyType = ISH.BLL.Documents.DocumentHelper.DocumentKeyType.HID}, ds, Nothing, 0)
                Next

                ' Asked for A-1, the list tags A-1's own document as Element, A-1-1's as
                ' Unterelement and A's as Vererbt.
                Dim docs = DataDocuments.SelectDocuments(ds, "A-1", -1, -1, root, Nothing, String.Empty, String.Empty, True)
                Dim kinds = docs.Rows.Cast(Of DataRow).ToDictionary(Function(r) r("Label").ToString, Function(r) r("Zuweisungsart").ToString)
                Assert.Equal("Element", kinds("DocA-1"))
                Assert.Equal("Unterelement", kinds("DocA-1-1"))
                Assert.Equal("Vererbt", kinds("DocA"))
                ' The stored path is the root folder, plus the document's name, plus the source's
                ' .txt extension.
                Assert.Equal(IO.Path.Combine(root, "DocA-1.txt"), docs.Rows.Cast(Of DataRow).First(Function(r) r("Label").ToString = "DocA-1")("Path"))
            Finally
                IO.File.Delete(source)
                If IO.Directory.Exists(root) Then IO.Directory.Delete(root, True)
            End Try
        End Sub

        ''' <summary>An element without inherited documents lists its own; deleting one leaves the list empty.</summary>
        <Fact>
        Public Sub DocumentsOfAnElementWithoutInheritedOnesAreListedAndDeleted()
            Dim ds = TestData.Open()
            Dim root = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString)
            Dim source = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".txt")
            IO.File.WriteAllText(source, "Plan")
            Try
                ISH.BLL.Documents.DocumentHelper.AddDocument(New ISH.BLL.Documents.Document With {.SourceFile = source, .RootFolder = root, .Name = "Plan", .Key = "A",
                    .KeyType = ISH.BLL.Documents.DocumentHelper.DocumentKeyType.HID}, ds, Nothing, 0)

                Dim docs = DataDocuments.SelectDocuments(ds, "A", -1, -1, root, Nothing, String.Empty, String.Empty, True)
                Dim row = Assert.Single(docs.Rows.Cast(Of DataRow))
                ' A document keyed directly by HID has IsAssign False.
                Assert.False(CBool(row("IsAssign")))
                ' RemoveDocument deletes the document by its ID.
                ISH.BLL.Documents.DocumentHelper.RemoveDocument(ds, CInt(row("ID")), Nothing)
                Assert.Equal(0, DataDocuments.SelectDocuments(ds, "A", -1, -1, root, Nothing, String.Empty, String.Empty, True).Rows.Count)
            Finally
                IO.File.Delete(source)
                If IO.Directory.Exists(root) Then IO.Directory.Delete(root, True)
            End Try
        End Sub

        ''' <summary>A position stands on its drawing, can be moved and removed.</summary>
        <Fact>
        Public Sub PositionIsStoredMovedAndRemoved()
            Dim ds = TestData.Open()
            Dim uid = New Guid(Insert(ds, "A", "Anlage"))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID, NAME) VALUES (@t, 'Typ')", ds.GetNewParameter("@t", TypeUid))
            ' The position is stored with a drawing path and a plan path, both under a plans
            ' folder, with X 1.5, Y 2.5 and a rotation of 0.3 in WCS for room R-1.
            DataElementPosition.InsertPosition(ds, uid, IO.Path.Combine("plans", "EG.dwg"), IO.Path.Combine("plans", "EG.dwg.dwf"), 1.5, 2.5, 0.3, "WCS", "R-1", Nothing)

            ' The lookup path other/EG.dwf differs in folder and name from the stored
            ' plans/EG.dwg.dwf, yet it finds the one position. DWG_NAME comes back without its
            ' folder.
            Dim position = DataElementPosition.SelectPosition(ds, IO.Path.Combine("other", "EG.dwf"), uid, Guid.Empty)
            Assert.Equal(1, position.Rows.Count)
            Assert.Equal("EG.dwg", position.Rows(0)("DWG_NAME"))
            ' POS_UID is read as text and parsed, so the update and delete below can target this
            ' one position.
            Dim posUid = New Guid(position.Rows(0)("POS_UID").ToString())

            DataElementPosition.UpdatePosition(ds, posUid, 4, 5, 0, "WCS")
            ' The move from 1.5 to 4 is read back through another plan path.
            Assert.Equal(4.0, CDbl(DataElementPosition.SelectPosition(ds, "EG.dwf", uid, Guid.Empty).Rows(0)("X")))
            DataElementPosition.DeletePosition(ds, posUid)
            Assert.Equal(0, DataElementPosition.SelectPosition(ds, "EG.dwf", uid, Guid.Empty).Rows.Count)
        End Sub

        ''' <summary>A new position takes its type's symbol and handler, else those of the parent representation, else the defaults.</summary>
        <Fact>
        Public Sub NewPositionTakesTheSymbolOfItsTypeOrTheDefault()
            Dim ds = TestData.Open()
            Dim parent = Guid.NewGuid, representation = Guid.NewGuid
            ' Detail is a child of Plan and leaves its own defaults NULL, while Plan's defaults
            ' are Kreis and Standard.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.MARKUP_SYMBOL_REPRESENTATION (UID, PARENT_UID, NAME, DEFAULT_SYMBOL_NAME, DEFAULT_SCRIPTICON_HANDLER_NAME) VALUES (@p, NULL, 'Plan', 'Kreis', 'Standard'), (@r, @p, 'Detail', NULL, NULL)",
                                ds.GetNewParameter("@p", parent), ds.GetNewParameter("@r", representation))
            ' With no symbol for the type, Detail falls back to its parent Plan's defaults.
            Assert.Equal({"Kreis", "Standard"}, {DataElementPosition.SelectAssignedMarkupSymbolName(ds, TypeUid, representation), DataElementPosition.SelectAssignedScriptHandler(ds, TypeUid, representation)})

            ' The type's symbol is set on the parent representation Plan, not on Detail.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPE_MARKUP_SYMBOLS (TYPE_UID, REPRESENTATION_UID, SYMBOL_NAME, SCRIPTICON_HANDLER_NAME) VALUES (@t, @p, 'Pumpe', 'Pumpen')",
                                ds.GetNewParameter("@t", TypeUid), ds.GetNewParameter("@p", parent))
            ' Asked for Detail, the type's symbol and handler set on Plan now win over Plan's
            ' defaults.
            Assert.Equal({"Pumpe", "Pumpen"}, {DataElementPosition.SelectAssignedMarkupSymbolName(ds, TypeUid, representation), DataElementPosition.SelectAssignedScriptHandler(ds, TypeUid, representation)})
        End Sub

        ''' <summary>The lookup selector offers the values of its list for the app space and the global ones.</summary>
        <Fact>
        Public Sub LookupOffersTheValuesOfTheAppSpaceAndTheGlobalOnes()
            Dim ds = TestData.Open()
            Dim appSpaceId = Guid.NewGuid()
            ' With no lookup values stored, the next id is 1.
            Assert.Equal(1, DataLookup.GetNextLookupId(ds, "", ""))
            ' List 7 has rot for this space, blau as a global value with a NULL space, and gelb
            ' for another space; list 8 holds one value.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.LOOKUP_VALUES VALUES (1, 7, @a, 'Farbe', 'rot'), (2, 7, NULL, 'Farbe', 'blau'), (3, 7, @b, 'Farbe', 'gelb'), (4, 8, NULL, 'Form', 'rund')",
                                ds.GetNewParameter("@a", appSpaceId), ds.GetNewParameter("@b", Guid.NewGuid()))

            Dim values = DataLookup.SelectLookupValues(ds, "7", appSpaceId)
            ' Gelb belongs to another space and rund to another list, which leaves blau and rot,
            ' listed alphabetically rather than in id order.
            Assert.Equal({"blau", "rot"}, values.Rows.Cast(Of DataRow).Select(Function(r) r("VALUE").ToString()).ToArray())
            ' The next id is one past the highest stored id, 4.
            Assert.Equal(5, DataLookup.GetNextLookupId(ds, "", ""))
        End Sub

    End Class

End Namespace

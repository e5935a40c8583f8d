Imports System.Windows.Forms
Imports ISH.BLL
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.Best
Imports TORRANOR.Module.Bestattung

Namespace Bestattung

    ''' <summary>
    ''' The cemetery's jobs through the module's data layer, view models, dialog and module code beneath
    ''' its WPF views, and the rules they rest on.
    ''' </summary>
    Public Class BestattungTests

        ''' <summary>
        ''' Two graves that share every ID part but the last; the publish test reads parts two, four
        ''' and five as area, column and row, so these lie in the same area and column, rows 3 and
        ''' 4.
        ''' </summary>
        Private Const Grave1 As String = "300001-001-001-012-003"
        Private Const Grave2 As String = "300001-001-001-012-004"

        ''' <summary>
        ''' The manager built for the core data's current user is not kept; the data source handed
        ''' back comes from TestData.Open.
        ''' </summary>
        Private Shared Function OpenWithUser() As ISHDataSource
            Dim unused As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Return TestData.Open()
        End Function

        ''' <summary>
        ''' The person list's rows, as DataElements.SelectAllFullElements reads them for the person type: PIDX beside
        ''' OT_BEST_PERSONS, whose UID and HID come second as UID1 and HID1. The list itself needs the space's object
        ''' types, whose field definitions hold WPF converters, which don't load under Mono.
        ''' </summary>
        Private Shared Function PersonList(ds As ISHDataSource) As DataTable
            ' The join is inner, so a person is listed only with both its PIDX row and its
            ' OT_BEST_PERSONS row; deleted persons stay listed, carrying their STATE.
            Return ds.RunQuery("SELECT PIDX.[UID],PIDX.[HID],PIDX.[HID_TYPEID],PIDX.[TYPE_UID],PIDX.[STATE],PIDX.[CHILDS],PIDX.[INTEND],[NAME],OT.* FROM ISH_TORRANOR.OT_BEST_PERSONS AS OT " &
                               "INNER JOIN ISH_TORRANOR.PIDX as PIDX ON PIDX.UID=OT.UID WHERE PIDX.TYPE_UID=@tid", ds.GetNewParameter("@tid", DBLayer.PersonTypeID))
        End Function

        ''' <summary>A row of the person list as its "new" command adds it, with the names entered, saved as its "save" command does.</summary>
        Private Shared Function SaveNewPerson(ds As ISHDataSource, fnam As String) As String
            ' The row is added to a freshly read list so it carries that list's columns, including
            ' OT_BEST_PERSONS fields such as PNR, FNAM and VNAM.
            Dim persons = PersonList(ds)
            ' The number is fetched before the save; on an empty person table it is b000001, since
            ' the first test finds b000002 next after one save.
            Dim pnr = FMPerson.GetBestattungNextPNR(ds, "b")
            Dim row = persons.Rows.Add()
            row("UID") = Guid.NewGuid
            ' HID is the person prefix followed by the number, and the same string is returned so
            ' callers can use it as an assignment's left ID.
            row("HID") = DBLayer.PersonPrefix & pnr
            row("PNR") = pnr
            row("HID_TYPEID") = 1
            row("TYPE_UID") = DBLayer.PersonTypeID
            ' NAME starts as a placeholder; the first test expects the saved name to read "Muster
            ' Max", built from FNAM then VNAM, so SavePerson sets it.
            row("NAME") = "Neue Person"
            row("FNAM") = fnam
            row("VNAM") = "Max"
            DBLayer.SavePerson(ds, row)
            Return DBLayer.PersonPrefix & pnr
        End Function

        <Fact>
        Public Sub SavedPersonIsListedWithItsNameAndIsDeleted()
            Dim ds = OpenWithUser()
            ' A TYPES row naming OT_BEST_PERSONS for the person type is inserted first; the
            ' publish test saves a person without it.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID,NAME,TABLENAME) VALUES (@t,'Person','OT_BEST_PERSONS')", ds.GetNewParameter("@t", DBLayer.PersonTypeID))
            Dim hid = SaveNewPerson(ds, "Muster")

            ' Single also checks that the save added exactly one listed person.
            Dim listed = PersonList(ds).Rows.Cast(Of DataRow).Single
            ' HID1 equal to HID shows that the OT_BEST_PERSONS row got the same HID as the PIDX
            ' row.
            Assert.Equal({hid, "Muster Max", "Muster", hid}, {listed("HID").ToString, listed("NAME").ToString, listed("FNAM").ToString, listed("HID1").ToString})
            ' While b000001 is in use, the next number offered is b000002.
            Assert.Equal("b000002", FMPerson.GetBestattungNextPNR(ds, "b"))

            ' The element is marked deleted (STATE 30), the person leaves the host's person tables.
            DBLayer.DeletePerson(ds, listed, Core.CoreData.UserId)
            ' The row stays in the list, so Rows(0) still finds it, now with the Deleted state.
            Assert.Equal(CInt(PIDXEntryState.Deleted), CInt(PersonList(ds).Rows(0)("STATE")))
            ' Once the person is deleted, b000001 is offered again; the count below shows it has
            ' also left T_FMS_PERSON.
            Assert.Equal("b000001", FMPerson.GetBestattungNextPNR(ds, "b"))
            Assert.Equal(0, CInt(ds.GetValue("SELECT COUNT(*) FROM T_FMS_PERSON WHERE PNR='b000001'")))
        End Sub

        ''' <summary>
        ''' The person list's filter beside a person with a remaining runtime. The view hands its bound columns with a header
        ''' to FilterColumns (BestMain_Loaded), and BestMainViewModel.Filter joins "column LIKE '*text*'" with OR over them, as
        ''' here over the columns that its QueryPersons adds (Restlaufzeit a TimeSpan); neither view nor view model (it holds
        ''' WPF fields) loads under Mono.
        ''' </summary>
        <Fact>
        Public Sub PersonFilterRunsBesideTheRemainingRuntimeColumn()
            Dim view As XDocument
            ' The view's XAML is read as an embedded resource named BestMain.xaml; without that
            ' resource the stream is Nothing and the load fails.
            Using stream = GetType(BestattungTests).Assembly.GetManifestResourceStream("BestMain.xaml")
                view = XDocument.Load(stream)
            End Using
            ' Only elements whose name ends in Column and that carry both Header and Binding
            ' count; "{Binding NAME}" reduces to NAME by cutting the markup off, so only a bare
            ' path yields a clean column name.
            Dim filterColumns = From col In view.Descendants Where col.Name.LocalName.EndsWith("Column") AndAlso col.Attribute("Header") IsNot Nothing AndAlso col.Attribute("Binding") IsNot Nothing
                                Select col.Attribute("Binding").Value.Replace("{Binding ", "").TrimEnd("}"c)
            ' Columns.Add with a name alone makes String columns, so every column here but
            ' Restlaufzeit holds strings.
            Dim persons As New DataTable
            For Each column In {"NAME", "ZUW", "Kunde", "Interessent", "Bestatteter", "Grabnummer"}
                persons.Columns.Add(column)
            Next
            persons.Columns.Add("Restlaufzeit", GetType(TimeSpan))
            ' The first person's runtime is a TimeSpan from now to a fixed future point, the
            ' second has DBNull, so the filter meets both a value and a null in that column.
            persons.Rows.Add("Muster Max", "Bestatteter", Nothing, Nothing, "Bereiche: 1; Grabnummern: 12", "12 (" & Grave1 & ")", #3/15/2035# - Now)
            persons.Rows.Add("Beispiel Anna", "Kunde", "Bereiche: 1; Grabnummern: 13", Nothing, Nothing, "13 (" & Grave2 & ")", DBNull.Value)

            ' Each filter column gives a term such as "NAME LIKE '*Anna*'", joined with OR; if the
            ' view binds Restlaufzeit, its term is evaluated against the TimeSpan and DBNull cells
            ' as well.
            persons.DefaultView.RowFilter = String.Join(" OR ", filterColumns.Select(Function(col) String.Format("{0} LIKE '*{1}*'", col, "Anna")))
            ' Only Beispiel Anna matches, since "Anna" appears in none of Muster Max's string
            ' cells.
            Assert.Equal({"Beispiel Anna"}, persons.DefaultView.Cast(Of DataRowView).Select(Function(person) person("NAME").ToString))
        End Sub

        <Fact>
        Public Sub GravesAreAssignedReleasedAndGetANewRuntime()
            Dim ds = OpenWithUser()
            ' One person with two assignments of different types on different graves, so
            ' HasZuweisungen counts 2.
            DBLayer.InsertZuweisung(ds, AssignTypes.Kunde, "BEST-b1", Grave1)
            DBLayer.InsertZuweisung(ds, AssignTypes.Bestatteter, "BEST-b1", Grave2)
            Assert.Equal(2, DBLayer.HasZuweisungen(ds, "BEST-b1"))

            ' Release is per type, person and grave: only the Kunde assignment on Grave1 ends, and
            ' Grave2 keeps its Bestatteter one.
            DataElements.SetAssignStateDeleted(ds, AssignTypes.Kunde, "BEST-b1", Grave1)
            Assert.False(DBLayer.HasGrabZuweisungen(ds, Grave1))
            Assert.True(DBLayer.HasGrabZuweisungen(ds, Grave2))

            ' A new runtime replaces the assignment, as the runtime dialog saves it.
            DataElements.SetAssignStateDeleted(ds, AssignTypes.Bestatteter, "BEST-b1", Grave2)
            ' DATE_TO comes back as a 14-digit string of year, month, day, hour, minute and
            ' second, as the assertion below expects.
            DBLayer.InsertZuweisung(ds, AssignTypes.Bestatteter, "BEST-b1", Grave2, #3/15/2010#, #3/15/2035#)
            ' Single proves that SelectZuweisungen leaves out both released rows, the Kunde one on
            ' Grave1 and the old Bestatteter one on Grave2.
            Dim assign = DBLayer.SelectZuweisungen(ds, "BEST-b1").Rows.Cast(Of DataRow).Single
            Assert.Equal({Grave2, "20350315000000"}, {assign("ID2").ToString, assign("DATE_TO").ToString})
        End Sub

        ''' <summary>
        ''' The person list's assign command asks DataElements.HasAssigns for each of its three types in the cemetery's space
        ''' of the start data, whose assign types are read here as its Initialize reads them (that needs the infrastructure
        ''' container, whose WPF fields don't load under Mono).
        ''' </summary>
        <Fact>
        Public Sub StartDataGivesTheCemeterySpaceItsThreeAssignTypes()
            ' SelectAssignTypes below is asked for this space Id only, so the Guid ties the test
            ' to the cemetery space that the start data holds.
            Dim ds = TestData.Open(withStartData:=True)
            Dim space As New ApplicationSpace(New Guid("5b0a3c2e-0004-4d6e-9a51-7c1f00000004"), "Friedhof", "Friedhof", "", "", "", Nothing, "", False, "")
            For Each row As DataRow In DataElements.SelectAssignTypes(ds, space.Id).Rows
                space.AssignTypes(CType(row("ID"), Guid)) = AssignType.FromRow(row)
            Next
            DBLayer.InsertZuweisung(ds, AssignTypes.Kunde, "BEST-b1", Grave1)
            DBLayer.InsertZuweisung(ds, AssignTypes.Bestatteter, "BEST-b1", Grave2)

            ' The expected counts follow the inserts: one Kunde, no Interessent and one
            ' Bestatteter assignment for BEST-b1.
            Assert.Equal({1, 0, 1}, {AssignTypes.Kunde, AssignTypes.Interessent, AssignTypes.Bestatteter}.Select(Function(xid) DataElements.HasAssigns(ds, xid, "BEST-b1", space)))
        End Sub

        <Fact>
        Public Sub AssignmentExistsOnlyForItsTypeWhileNotReleased()
            Dim ds = OpenWithUser()
            ' An Interessent assignment does not count as Kunde for the same person and grave, so
            ' ExistsZuweisung matches the type as well.
            DBLayer.InsertZuweisung(ds, AssignTypes.Interessent, "BEST-b1", Grave1)
            Assert.True(DBLayer.ExistsZuweisung(ds, "BEST-b1", Grave1, AssignTypes.Interessent))
            Assert.False(DBLayer.ExistsZuweisung(ds, "BEST-b1", Grave1, AssignTypes.Kunde))
            ' After release the assignment no longer exists, so ExistsZuweisung passes over
            ' released rows.
            DataElements.SetAssignStateDeleted(ds, AssignTypes.Interessent, "BEST-b1", Grave1)
            Assert.False(DBLayer.ExistsZuweisung(ds, "BEST-b1", Grave1, AssignTypes.Interessent))
        End Sub

        ''' <summary>
        ''' The dialog's save command stores the view's rows as below, then publishes through BestattungModule, whose
        ''' view field (BestMain) doesn't load under Mono.
        ''' </summary>
        <Fact>
        Public Sub TreeQualityChosenInTheDialogIsStoredForNewAndExistingTrees()
            Dim ds = OpenWithUser()
            ' Two trees keyed by ID with no stored quality yet, so both rows open as
            ' Gemeinschaftsbaum.
            Dim model As New BaumEditViewModel(ds, New Dictionary(Of String, String) From {{"300001-001-002-001", Nothing}, {"300001-001-002-002", Nothing}})
            Assert.Equal({"Gemeinschaftsbaum", "Gemeinschaftsbaum"}, model.BaumList.Cast(Of DataRowView).Select(Function(r) r("QUALITAET").ToString))
            ' The chosen quality reaches every row of BaumList: after this save, tree 001 reads
            ' back as A too.
            model.SelectedQualitaet = "Einzelbaum Kategorie A"
            ' ToTable copies the view's rows into a table for UpdateBaumQualitaeten; neither tree
            ' has a stored quality here, so this is the new-tree case.
            DBLayer.UpdateBaumQualitaeten(ds, model.BaumList.ToTable)

            ' A second dialog over tree 002 alone reads back A and changes it to B; tree 001,
            ' absent from this list, keeps A.
            model = New BaumEditViewModel(ds, New Dictionary(Of String, String) From {{"300001-001-002-002", Nothing}})
            Assert.Equal("Einzelbaum Kategorie A", model.BaumList(0)("QUALITAET"))
            model.SelectedQualitaet = "Einzelbaum Kategorie B"
            DBLayer.UpdateBaumQualitaeten(ds, model.BaumList.ToTable)
            Assert.Equal("Einzelbaum Kategorie A", DBlayerBest.SelectBaumQualitaet(ds, "300001-001-002-001"))
            Assert.Equal("Einzelbaum Kategorie B", DBlayerBest.SelectBaumQualitaet(ds, "300001-001-002-002"))
        End Sub

        <Fact>
        Public Sub NewUndertakersKeepTheirOwnPrices()
            Dim ds = OpenWithUser()
            ' With a single BEST_ART lookup value, AddPreise gives each undertaker one price,
            ' which Preise.Single relies on.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.LOOKUP_VALUES (LOOKUPID,NAME,VALUE) VALUES (7,'BEST_ART','Urnengrab')")
            Dim model As New EditBestatterViewModel With {.ds = ds}
            ' Each pass reloads the model with Init and then saves the whole list, so the second
            ' save also carries the first undertaker as read back from the data source.
            For Each company In {New With {.Name = "Pietät Ruh", .Preis = 450}, New With {.Name = "Abschied GmbH", .Preis = 300}}
                model.Init()
                Dim undertaker As New EditBestatterViewModel.Bestatter With {.Firmenname = company.Name}
                model.AddPreise(undertaker)
                undertaker.Preise.Single.Preis = company.Preis
                model.Bestatters.Add(undertaker)
                DBLayer.SaveBestatter(ds, model.Bestatters)
            Next

            model.Init()
            Assert.Equal({"Pietät Ruh", "Abschied GmbH"}, model.Bestatters.Select(Function(b) b.Firmenname))
            ' After a final reload, each firm still has its own price, 450 and 300, in the order
            ' saved.
            Assert.Equal({450.0, 300.0}, model.Bestatters.Select(Function(b) b.Preise.Single.Preis.Value))
        End Sub

        <Fact>
        Public Sub DeathsOfAYearAreAddedInTheDialogAndSaved()
            Dim ds = OpenWithUser()
            ' With no deaths stored, the dialog is expected to offer the current year, given as
            ' its first of January.
            Dim year = New Date(Date.Now.Year, 1, 1)
            Using dialog As New EditTodesfaelle(ds)
                ' PerformClick clicks only a visible, enabled button, which is why the dialog is
                ' shown before the clicks.
                dialog.Show()
                Assert.Equal(year, CType(dialog.Controls.Find("cmbJahr", True).Single, ComboBox).SelectedItem)
                dialog.Controls.Find("tbAnzahl", True).Single.Text = "12"
                CType(dialog.Controls.Find("btAddTodesfaelle", True).Single, Button).PerformClick()
                ' The year after the added one is offered next.
                Assert.Equal(year.AddYears(1), CType(dialog.Controls.Find("cmbJahr", True).Single, ComboBox).SelectedItem)
                ' Save is enabled once a row has been added and disabled again after the save
                ' succeeds.
                Dim save = CType(dialog.Controls.Find("cmdSave", True).Single, Button)
                Assert.True(save.Enabled)
                ' The timer is armed before the click because a modal window shown by the save
                ' would otherwise block PerformClick until closed.
                CloseMessageBoxesOf(dialog)
                save.PerformClick()
                Assert.False(save.Enabled)
            End Using

            ' Exactly one row was stored, holding the added year with Anzahl 12.
            Dim stored = DBLayer.GetTodesfaelle(ds).Rows.Cast(Of DataRow).Single
            Assert.Equal(12, CInt(stored("Anzahl")))
            Assert.Equal(year, CDate(stored("Jahr")))
            ' A fresh dialog over the saved data offers the year after the stored one, not the
            ' current year.
            Using dialog As New EditTodesfaelle(ds)
                Assert.Equal(year.AddYears(1), CType(dialog.Controls.Find("cmbJahr", True).Single, ComboBox).SelectedItem)
            End Using
        End Sub

        ''' <summary>Closes the next message box that a click of the dialog shows, as its user would.</summary>
        Private Shared Sub CloseMessageBoxesOf(dialog As Form)
            ' A WinForms timer ticks on the message loop that a modal window keeps pumping, so it
            ' fires while the click waits; a tick finding no other form leaves it running, and
            ' after it closes one, it is disposed.
            Dim timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot dialog).ToList
                                           box.Close()
                                           timer.Dispose()
                                       Next
                                   End Sub
            timer.Start()
        End Sub

        <Fact>
        Public Sub NextGraveIdFollowsTheHighestManualGraveOfTheSection()
            Dim ds = OpenWithUser()
            ' With no area items, numbering of the section starts at 1.
            Assert.Equal(1, DBLayer.SelectNextGraveID(ds, "300001", "001"))
            ' Area 300001, section 001 gets manual graves numbered 7 and 12 and a 30 whose handle
            ' lacks MAN_; section 002 gets a 20. The expected 13 is 12 plus one, so only MAN_
            ' handles of the asked section count.
            For Each item In {New With {.Id = "300001-001-003-007", .Handle = "MAN_1"}, New With {.Id = "300001-001-003-012", .Handle = "MAN_2"},
                              New With {.Id = "300001-002-003-020", .Handle = "MAN_3"}, New With {.Id = "300001-001-003-030", .Handle = "4F2"}}
                DBLayer.InsertIntoT_ITEMS_AREA(ds, New ISHGBase(Nothing, item.Handle) With {.RKVId = item.Id, .AcadHandle = item.Handle})
            Next
            Assert.Equal(13, DBLayer.SelectNextGraveID(ds, "300001", "001"))
        End Sub

        <Fact>
        Public Sub ShapeTurnedIntoAGraveTakesItsIdUntilDeleted()
            Dim ds = OpenWithUser()
            ' A location on the GRAB layer carrying Grave1 under a manual handle.
            Dim shape As New ISHGBase(Nothing, "1") With {.GewerkID = ISH.GewerkIDs.Gewerk_Location, .RKVId = Grave1, .AcadHandle = "MAN_1", .LayerName = "GRAB"}
            ' The ID is free before the area row exists, taken while it exists, and free again
            ' once it is deleted.
            Assert.True(DBLayer.IsGraveIDFree(ds, Grave1))

            DBLayer.InsertIntoT_ITEMS_AREA(ds, shape)
            Assert.False(DBLayer.IsGraveIDFree(ds, Grave1))

            DBLayer.DeleteFromT_ITEMS_AREA(ds, shape)
            Assert.True(DBLayer.IsGraveIDFree(ds, Grave1))
        End Sub

        <Fact>
        Public Sub ProviderPublishesTheGravesPersonsAndPlaceToTheHost()
            Dim ds = OpenWithUser()
            Dim hid = SaveNewPerson(ds, "Muster")
            ' The customer assignment uses the returned HID and a start and end, which the
            ' published Kunden text shows as year.month.day.
            DBLayer.InsertZuweisung(ds, AssignTypes.Kunde, hid, "300001-5-001-12-3", #1/1/2020#, #1/1/2045#)
            ' The provider publishes through this host, and the Collector added as a plug-in keeps
            ' what reaches the data collector.
            Dim host As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Dim collector As New Collector
            host.PlugIns.Add(collector)
            Dim doc As New XMLDocument.XMLDoc("plan.xml")
            ' The plan holds one location whose ID matches the assigned grave.
            doc.GraphDoc.AddGraphObject(New ISHGBase(doc.GraphDoc, "g") With {.RKVId = "300001-5-001-12-3", .GewerkID = ISH.GewerkIDs.Gewerk_Location})
            Call New BestDataProvider(host, ds).PublishAll(doc)

            Dim grave = collector.Published("300001-5-001-12-3")
            ' The customer appears as "FNAM VNAM, start - end; ", here one entry.
            Assert.Equal("Muster Max, 2020.01.01 - 2045.01.01; ", grave("BEST_Kunden").Value)
            ' The ID parts 5, 12 and 3 come back as area, column and row, compared as numbers.
            Assert.Equal({5, 12, 3}, {grave("BEST_Bereich").Value, grave("BEST_Spalte").Value, grave("BEST_Reihe").Value})
        End Sub

        ''' <summary>
        ''' A tree saved in its dialog between two full publishes: BaumEditViewModel's save hands its trees to PublishTrees
        ''' through BestattungModule, whose fields don't load under Mono, so it is called here directly.
        ''' </summary>
        <Fact>
        Public Sub FullPublishClearsAGraveGoneSinceTheLastOneAfterATreeWasSaved()
            Dim ds = OpenWithUser()
            Dim host As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Dim collector As New Collector
            host.PlugIns.Add(collector)
            ' Both publishes go through one provider, as between two full publishes in one
            ' session.
            Dim provider As New BestDataProvider(host, ds)
            ' The tree's ID has five parts; its first four, 300001-001-002-001, are the ID handed
            ' to PublishTrees below.
            Dim tree As New ISHGBase(Nothing, "t") With {.RKVId = "300001-001-002-001-001", .GewerkID = ISH.GewerkIDs.Gewerk_Location}
            Dim doc As New XMLDocument.XMLDoc("plan.xml")
            doc.GraphDoc.AddGraphObject(New ISHGBase(Nothing, "g") With {.RKVId = Grave1, .GewerkID = ISH.GewerkIDs.Gewerk_Location})
            doc.GraphDoc.AddGraphObject(tree)
            provider.PublishAll(doc)
            ' PublishTrees is not public, so it is found by reflection as a non-public instance
            ' method and called with the tree IDs and the plan; if it is renamed, GetMethod gives
            ' Nothing and Invoke throws.
            GetType(BestDataProvider).GetMethod("PublishTrees", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(provider, {New List(Of String) From {"300001-001-002-001"}, doc})

            ' The second plan keeps the tree but no longer holds Grave1.
            Dim withoutGrave As New XMLDocument.XMLDoc("plan.xml")
            withoutGrave.GraphDoc.AddGraphObject(tree)
            provider.PublishAll(withoutGrave)
            ' Indexing Published with a missing key would throw, so passing here means Grave1's
            ' key is present with Nothing as its data: the provider publishes Nothing for a grave
            ' gone from the plan.
            Assert.Null(collector.Published(Grave1))
            Assert.NotNull(collector.Published(tree.RKVId))
        End Sub



    End Class

    ''' <summary>A plug-in that keeps what is published to the host's data collector, by key, and the host's last selection.</summary>
    Public Class Collector
        Implements IPlugIn
        ''' <summary>
        ''' Keeps only the last data per key, so publishing Nothing later overwrites earlier data
        ''' instead of removing the key.
        ''' </summary>
        Public ReadOnly Published As New Dictionary(Of String, Dictionary(Of String, PropertyValue))
        Public Selected As ISH.ISHCollections.ISHHashArrayList
        Public Event PlugInClosed As PlugInClosedHandler Implements IPlugIn.PlugInClosed
        Public Event PlugInError As PlugInErrorHandler Implements IPlugIn.PlugInError
        Public Property PlugInManager As PlugInManager Implements IPlugIn.PlugInManager
        Public Property ContainerForm As System.Windows.Forms.Form Implements IPlugIn.ContainerForm
        Public Property ContainerFormMenu As System.Windows.Forms.MenuStrip Implements IPlugIn.ContainerFormMenu
        Public Property DockingForm As WeifenLuo.WinFormsUI.Docking.IDockContent Implements IPlugIn.DockingForm
        Public Sub PublishInformation(receiver As String, sender As String, key As String, data As Object) Implements IPlugIn.PublishInformation
            ' Only messages addressed to the data collector are kept; any other receiver is
            ' ignored.
            If receiver = "GarlaRen.DRARALIODataCollector" Then Published(key) = data
        End Sub
        ''' <summary>
        ''' The remaining members only answer the interface: initialize and shut down report
        ''' success, queries answer Nothing, and notices other than selection are ignored.
        ''' </summary>
        Public Function InitializePlugIn(graphDoc As ISH.ISH2DEngine.ISHDocuments.ISHGDocument, currXMLDoc As XMLDocument.XMLDoc) As Boolean Implements IPlugIn.InitializePlugIn
            Return True
        End Function
        Public Function ShutDownPlugIn() As Boolean Implements IPlugIn.ShutDownPlugIn
            Return True
        End Function
        Public Function QueryInformation(key As String, queried As String, sender As String) As Object Implements IPlugIn.QueryInformation
            Return Nothing
        End Function
        Public Sub InitializeContainerForm() Implements IPlugIn.InitializeContainerForm
        End Sub
        Public Sub SelectedGraphElementsChanged(elements As ISH.ISHCollections.ISHHashArrayList) Implements IPlugIn.SelectedGraphElementsChanged
            Selected = elements
        End Sub
        Public Sub IfcModelLoaded() Implements IPlugIn.IfcModelLoaded
        End Sub
        Public Sub XMLDocChanged(currXMLDoc As XMLDocument.XMLDoc) Implements IPlugIn.XMLDocChanged
        End Sub
        Public Sub GraphDocChanged(graphDoc As ISH.ISH2DEngine.ISHDocuments.ISHGDocument) Implements IPlugIn.GraphDocChanged
        End Sub
        Public Sub CollectedDataChanged(sender As Object) Implements IPlugIn.CollectedDataChanged
        End Sub
        Public Sub UpgradeElementProperties(baseElement As ISHGBase, values As ISHTypeDescriptor) Implements IPlugIn.UpgradeElementProperties
        End Sub
        Public Sub UpgradeTypeDescriptorBeforSelect(selectedObject As ISHTypeDescriptor) Implements IPlugIn.UpgradeTypeDescriptorBeforSelect
        End Sub
    End Class

End Namespace

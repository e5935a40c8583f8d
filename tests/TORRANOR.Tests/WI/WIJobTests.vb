Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Namespace WI

    ''' <summary>The maintenance jobs through the code beneath their views.</summary>
    Public Class WIJobTests

        ''' <summary>
        ''' Saves a device test for the element "L1-G1" with fixed check results and measured
        ''' values. With id Nothing it inserts and returns a new ID. With an existing ID it changes
        ''' that test, as the correction below shows.
        ''' </summary>
        Private Shared Function SaveDeviceTest(ds As ISH.XMLStructure.ISHDataSource, id As Guid?, pnr As String, day As Date, comment As String, reason As GePruefGrund) As Guid
            Return DBlayerGEPruef.InsertUpdateEPruef(ds, id, "L1-G1", pnr, "", day, comment, GePruefArt.Elektrisch, reason,
                                                     True, True, True, True, True, True, True, True, True, True, True, True, True,
                                                     False, "", "", "Sichtprüfung", True, True, False, False, "0,1", "2,0", "", "")
        End Function

        ''' <summary>Responsibles: one set on a plant, changed, reaches its children, and is deleted.</summary>
        <Fact>
        Public Sub ResponsibleOfAPlantIsSetChangedAndCoversItsChildren()
            Dim ds = TestData.Open()
            ' "ANL-001" is a child of "ANL" through its hierarchical key, so it inherits the
            ' plant's responsibles.
            Common.AddElement(ds, "ANL", "Anlage")
            Common.AddElement(ds, "ANL-001", "Pumpe")
            ' The responsibles row is created with no PNR yet. Its ElementName is taken from the
            ' element, "Anlage".
            DataResponsibles.InsertResponsibleElement(ds, "ANL")
            Dim row = Assert.Single(DataResponsibles.SelectResponsibles(ds).Rows.Cast(Of DataRow))
            Assert.Equal("Anlage", row("ElementName"))

            ' The PNR is stored as "4711;" with a separator. The child reads it back as "4711",
            ' taken from its parent.
            DataResponsibles.UpdateResponsibles(ds, CInt(row("ID")), "4711;", 20, 3)
            Assert.Equal("4711", DataResponsibles.SelectElementResponsibles(ds, "ANL-001"))
            Assert.Equal(1, DataResponsibles.SelectElementResponsiblesTable(ds, "ANL-001", 20).Rows.Count)
            Assert.Equal(0, DataResponsibles.SelectElementResponsiblesTable(ds, "ANL-001", 20, True).Rows.Count)

            ' Deleting by the row's ID removes the only responsibles row, so the list is empty
            ' again.
            DataResponsibles.DeleteResponsibles(ds, CInt(row("ID")))
            Assert.Equal(0, DataResponsibles.SelectResponsibles(ds).Rows.Count)
        End Sub

        ''' <summary>Own responsibilities: the list keeps the elements below a plant whose responsibles hold the PNR, a sole one too, and not those of another PNR.</summary>
        <Fact>
        Public Sub ResponsiblesFilterKeepsTheElementsOfThePnr()
            Dim ds = TestData.Open()
            Common.AddElement(ds, "ANL", "Anlage")
            Common.AddElement(ds, "BAU", "Bau")
            DataResponsibles.InsertResponsibleElement(ds, "ANL", "4711", 20)
            ' "14711" contains "4711" as part of its text. The filter still drops "BAU-001", so
            ' whole PNRs are compared.
            DataResponsibles.InsertResponsibleElement(ds, "BAU", "14711", 20)
            ' The list is a bare table with only the HID column. Its name is passed to the filter,
            ' which removes the rows it does not keep from the table.
            Dim list As New DataTable
            list.Columns.Add("PIDX_HID")
            list.Rows.Add("ANL-001")
            list.Rows.Add("BAU-001")

            DataResponsibles.ResponsiblesFilterList(ds, "PIDX_HID", "4711", list)
            Assert.Equal("ANL-001", Assert.Single(list.Rows.Cast(Of DataRow))("PIDX_HID"))
        End Sub

        ''' <summary>A device test is recorded with its examiner, repeated, corrected and deleted.</summary>
        <Fact>
        Public Sub DeviceTestIsRecordedRepeatedCorrectedAndDeleted()
            Dim ds = TestData.Open()
            ' The person row lets the examiner's IDENT be resolved from the PNR.
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_FMS_PERSON (PNR, DVERNR, IDENT) VALUES ('4711', 1, 'Muster Max')")

            Dim first = SaveDeviceTest(ds, Nothing, "4711;", New Date(2024, 3, 1), "Erstprüfung", GePruefGrund.Eingangspruefung)
            SaveDeviceTest(ds, Nothing, "4711", New Date(2025, 3, 1), "Wiederholung", GePruefGrund.Wiederkehrend)
            ' The tests come newest first, so Rows(0) is the repeat from 2025 and Rows(1) is the
            ' first test.
            Dim tests = DBlayerGEPruef.SelectEPruef(ds, "L1-G1")
            ' Newest first, the examiner named from the person list.
            Assert.Equal({"Wiederholung", "Erstprüfung"}, tests.Rows.Cast(Of DataRow).Select(Function(r) r("COMMENT").ToString))
            Assert.Equal("Muster Max", tests.Rows(1)("IDENT"))
            Assert.Equal(CInt(GePruefGrund.Wiederkehrend), CInt(tests.Rows(0)("PRUEF_GRUND")))

            ' Passing the first test's ID changes that test instead of adding a third one.
            SaveDeviceTest(ds, first, "4711", New Date(2024, 3, 2), "Erstprüfung korrigiert", GePruefGrund.Eingangspruefung)
            DBlayerGEPruef.DeleteEPruef(ds, tests.Rows(0)("ID"))
            tests = DBlayerGEPruef.SelectEPruef(ds, "L1-G1")
            Assert.Equal(first, tests.Rows.Cast(Of DataRow).Single()("ID"))
            Assert.Equal("Erstprüfung korrigiert", tests.Rows(0)("COMMENT"))
        End Sub

        ''' <summary>Device data: the view's new row for a device is stored with its fields and loaded again; a second save changes it.</summary>
        <Fact>
        Public Sub DeviceDataIsStoredAndChanged()
            Dim ds = TestData.Open()
            Dim device = Guid.NewGuid
            ' For a device with no data yet, the table comes back empty with its schema, ready for
            ' a new row.
            Dim data = DBlayerGEPruef.SelectGeElData(ds, device)
            Dim row = data.Rows.Add()
            row("PIDX_UID") = device
            row("EL_HERSTELLER") = "B. Braun"
            row("EMCID") = "EMC-17"
            DBlayerGEPruef.InsertUpdateGePruefElData(ds, row, device, True, True)
            row("Verantwortung") = "Station 3"
            DBlayerGEPruef.InsertUpdateGePruefElData(ds, row, device, True, True)

            Dim stored = DBlayerGEPruef.SelectGeElData(ds, device).Rows.Cast(Of DataRow).Single
            Assert.Equal({"B. Braun", "EMC-17", "Station 3"}, {stored("EL_HERSTELLER"), stored("EMCID"), stored("Verantwortung")})
        End Sub

        ''' <summary>
        ''' The device list holds the private and household devices below the HID, each with its kind, number and
        ''' status: a new private device waits for its check, an approved one whose test is due is pending.
        ''' </summary>
        <Fact>
        Public Sub DevicesToTestAreListedWithTheirStatus()
            Dim ds = TestData.Open()
            ' The root has a random type. The children's types decide Typ_Name:
            ' IGP_Internes_Geraet gives "Privatgerät" and IGP_Hausgeraet gives "Hausgerät".
            DataElements.InsertElement(ds, "IGP", Guid.NewGuid, "Geräte", String.Empty, 1)
            DataElements.InsertElement(ds, "IGP-1", FixedGUIDs.IGP_Internes_Geraet, "Kaffeemaschine", String.Empty, 1)
            DataElements.InsertElement(ds, "IGP-2", FixedGUIDs.IGP_Internes_Geraet, "Radio", String.Empty, 1)
            DataElements.InsertElement(ds, "IGP-3", FixedGUIDs.IGP_Hausgeraet, "Kühlschrank", String.Empty, 1)
            ' Writes the device row with a column list and literal values chosen by each call, and
            ' the UID of the element looked up by its HID.
            Dim insert = Sub(hid As String, columns As String, values As String)
                             ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_INTERNE_ELPRUEF (UID, HID, " & columns & ") VALUES (@uid, @hid, " & values & ")",
                                                 ds.GetNewParameter("@uid", New Guid(DataElements.SelectElement(ds, New HID(hid)).GUID)), ds.GetNewParameter("@hid", hid))
                         End Sub
            ' GE_STATE 120 with the coffee machine kind gives status 100, "Noch nicht überprüft",
            ' as the asserts show.
            insert("IGP-1", "GE_STATE, ELART_KAFFEE", "120, 1")
            ' GE_STATE 130 with operation approved, plus the open instance below, gives status
            ' 300, "Prüfung ausstehend".
            insert("IGP-2", "GE_STATE, GE_BETRIEB_JA, ELART_RADIO", "130, 1, 1")
            ' Without GE_STATE the household device gets status 300, "Aktiv". Its kind comes from
            ' the user's text.
            insert("IGP-3", "ELART_BENUTZER_TEXT", "'Kühlschrank'")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MT_TYPES (ID, TypeName) VALUES (1, 'Prüfung')")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MT_INTERVALLTYPES (ID, IntervallName) VALUES (6, 'jährlich')")
            Dim definition = DBLayerWI.InsertMaintainDefinition(ds, Nothing, False, True, "Geräteprüfung", "", "", "", 1, "1", 0, 5, MTIntervalTypes.Jaehrlich,
                                                                Nothing, Nothing, "", Nothing, "", Nothing, Nothing, 7)
            Dim assign = DBLayerWI.InsertAssign(ds, definition, FixedGUIDs.IGP_Internes_Geraet, Nothing, 7)
            ' The open instance for "IGP-2" provides the due date 2025-05-04 that the list shows
            ' as MT_DATEMT.
            DBLayerWI.InsertMaintainInstance(ds, assign, "IGP-2", New Date(2020, 5, 4), New Date(2025, 5, 4), New Date(2025, 4, 20), "", "", "", 0, "MAN", "0")

            ' Sorting by HID fixes the order that the positional asserts below rely on.
            Dim rows = DBLayerIGP.SelectGeraeteZumPruefen(ds, "IGP").Rows.Cast(Of DataRow).OrderBy(Function(r) r("HID").ToString).ToList
            ' In these rows Nummer matches the trailing part of each HID.
            Assert.Equal({"1", "2", "3"}, rows.Select(Function(r) r("Nummer").ToString))
            Assert.Equal({"Kaffeemaschine", "Radio", "Kühlschrank"}, rows.Select(Function(r) r("elart").ToString))
            Assert.Equal({"Privatgerät", "Privatgerät", "Hausgerät"}, rows.Select(Function(r) r("Typ_Name").ToString))
            Assert.Equal({100, 300, 300}, rows.Select(Function(r) CInt(r("GE_FAKE_STATUS"))))
            Assert.Equal({"Noch nicht überprüft", "Prüfung ausstehend", "Aktiv"}, rows.Select(Function(r) r("GE_FAKE_STATUS_TEXT").ToString))
            Assert.Equal(New Date(2025, 5, 4), CDate(rows(1)("MT_DATEMT")))
        End Sub

    End Class

End Namespace

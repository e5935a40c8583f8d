Imports ISH.PlugInLib
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Namespace WI

    ''' <summary>The TÜV number of a medical device, as its selection control and the device list store it.</summary>
    Public Class MedicalDeviceTests

        <Fact>
        Public Sub ReservedTuevNumberIsTakenByOneDeviceOnly()
            Dim ds = TestData.Open()
            Dim unused As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            ' The number T-100 is reserved for element "MGD-1", so it also covers the two devices
            ' inserted below it.
            DBLayerMGD.InsertReservedTuevNumber(ds, "T-100", "MGD-1")
            Dim deviceType = Guid.NewGuid
            DataElements.InsertElement(ds, "MGD-1-1", deviceType, "Infusionspumpe", String.Empty, 1)
            DataElements.InsertElement(ds, "MGD-1-2", deviceType, "Monitor", String.Empty, 1)
            ' SelectElement returns the GUID as text. It is converted because the DBLayerMGD calls
            ' below take a Guid.
            Dim pump = New Guid(DataElements.SelectElement(ds, New HID("MGD-1-1")).GUID)
            Dim monitor = New Guid(DataElements.SelectElement(ds, New HID("MGD-1-2")).GUID)

            ' A reservation holds for its element and those below it, not for a sibling whose key starts alike.
            Assert.Equal(1, DBLayerMGD.SelectReservedTuevNumberByHID(ds, "MGD-1-1").Rows.Count)
            Assert.Equal(0, DBLayerMGD.SelectReservedTuevNumberByHID(ds, "MGD-10").Rows.Count)
            ' The pump has no reservation of its own and gets the free number of its ancestor
            ' "MGD-1".
            Assert.Equal("T-100", DBLayerMGD.SelectNextFreeReservedTuevNumber(ds, "MGD-1-1"))

            ' The control marks the number used, then stores it on the device; a second call changes the same row.
            DBLayerMGD.UpdateReservedTuevNumberUsed(ds, "T-100", Core.CoreData.UserId)
            DBLayerMGD.InsertUpdateMgdElementTuevId(ds, pump, "MGD-1-1", "T-99")
            DBLayerMGD.InsertUpdateMgdElementTuevId(ds, pump, "MGD-1-1", "T-100")
            ' The user ID of the reservation is read straight from the table and compared as text,
            ' so the check does not depend on the numeric type the provider returns.
            Assert.Equal(Core.CoreData.UserId.ToString, ds.GetValue("SELECT USED_FROM FROM ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED WHERE TUV_ID='T-100'").ToString)
            Assert.Equal("Infusionspumpe", DBLayerMGD.SelectMGDItemByTuvId(ds, "T-100")("NAME"))
            Assert.Null(DBLayerMGD.SelectMGDItemByTuvId(ds, "T-99"))

            ' The device list refuses the number for another device, not for the pump itself.
            Assert.True(DBLayerMGD.ExistsMGDItem(ds, "T-100", monitor))
            ' The third argument is the device being edited. Its own number is not counted as a
            ' clash, but the same number for the monitor is.
            Assert.False(DBLayerMGD.ExistsMGDItem(ds, "T-100", pump))

            ' Passing Nothing writes DBNull into USED_FROM, which releases the reservation.
            DBLayerMGD.UpdateReservedTuevNumberUsed(ds, "T-100", Nothing)
            Assert.IsType(Of DBNull)(ds.GetValue("SELECT USED_FROM FROM ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED WHERE TUV_ID='T-100'"))
        End Sub

        ''' <summary>The device list holds the devices below the root with their type data and their last TÜV test, its defects on lines of their own.</summary>
        <Fact>
        Public Sub DeviceListShowsTheDevicesBelowTheRootWithTheirLastTest()
            Dim ds = TestData.Open()
            Dim deviceType = Guid.NewGuid
            DataElements.InsertElement(ds, "MGD", deviceType, "Medizingeräte", String.Empty, 1)
            DataElements.InsertElement(ds, "MGD-1", deviceType, "Infusionspumpe", String.Empty, 1)
            ' "X-1" lies outside the root "MGD". Its OT_MGD row must not reach the list, so the
            ' list below holds a single row.
            DataElements.InsertElement(ds, "X-1", deviceType, "Anderswo", String.Empty, 1)
            For Each device In {("MGD-1", "T-1"), ("X-1", "T-2")}
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MGD (UID, HID, tuv_id, abteilung) VALUES (@uid, @hid, @tuv, 'Station 3')",
                                    ds.GetNewParameter("@uid", New Guid(DataElements.SelectElement(ds, New HID(device.Item1)).GUID)),
                                    ds.GetNewParameter("@hid", device.Item1), ds.GetNewParameter("@tuv", device.Item2))
            Next
            ' The type data row for the pump supplies the manufacturer that the list shows as
            ' "hersteller".
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_WI_GEELDAT (PIDX_UID, EL_HERSTELLER, EL_TYPE) VALUES (@uid, 'B. Braun', 'Perfusor')",
                                ds.GetNewParameter("@uid", New Guid(DataElements.SelectElement(ds, New HID("MGD-1")).GUID)))
            ' The test head is matched to the device by FKENN_ID 'T-1'. The dates are stored as
            ' dd.MM.yyyy text, and the defects are joined by the char(23) separator in SQL.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MGD_PRUEFKOPF (GUID, FKENN_ID, FKENN_138, FKENN_139, FKENN_147, FKENN_209, FKENN_3021) " &
                                "VALUES (@guid, 'T-1', '01.03.2024', '05.03.2024', 'b', 'Gehäuse' || char(23) || 'Kabel', 'Prüfer P')", ds.GetNewParameter("@guid", Guid.NewGuid))

            ' The root "MGD" has no OT_MGD row and is not listed, so only "MGD-1" remains.
            Dim row = DBLayerMGD.SelectMGDList(ds, "MGD").Rows.Cast(Of DataRow).Single
            Assert.Equal("Infusionspumpe", row("NAME"))
            Assert.Equal("B. Braun", row("hersteller"))
            Assert.Equal("Prüfer P", row("fkenn_3021"))
            ' The list turns the separator between the defects into line feeds.
            Assert.Equal("Gehäuse" & vbLf & "Kabel", row("fkenn_209"))
            ' endeAm_Date is parsed from the FKENN_139 text '05.03.2024' into 5 March 2024.
            Assert.Equal(New Date(2024, 3, 5), CDate(row("endeAm_Date")))
        End Sub

        ''' <summary>The export lists a device that a template's matrix option references in the room of the root, its values in their own columns.</summary>
        <Fact>
        Public Sub ExportListsMatrixReferencedDevicesInTheirColumns()
            Dim ds = TestData.Open()
            Dim deviceType = Guid.NewGuid
            ' This TYPES row supplies the name that the export shows as MGD_TYPE.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID, NAME) VALUES (@uid, 'Medizingerät')", ds.GetNewParameter("@uid", deviceType))
            For Each element In {("MGD", "Medizingeräte"), ("R", "Raum 1"), ("V", "Vorlage"), ("R-1", "Deckenversorgung")}
                DataElements.InsertElement(ds, element.Item1, deviceType, element.Item2, String.Empty, 1)
            Next
            Dim template = New Guid(DataElements.SelectElement(ds, New HID("V")).GUID)
            ' The root and "R" get the same RKV_ID, which puts room "R" in the root's room. "R-1"
            ' lies below "R" and refers to template "V".
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.PIDX SET RKV_ID = 'R1' WHERE HID IN ('MGD', 'R')")
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.PIDX SET REF_TEMPLATE_UID = @tpl WHERE HID = 'R-1'", ds.GetNewParameter("@tpl", template))
            ' The matrix cell marks the template with the option ReferenceAsMGDElement, with its
            ' value 'True'. The left value is the template's GUID in lower case.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.MATRIX_DATA (ASSIGN_UID, ASSIGN_TYPE_UID, LEFT_VALUE, TOP_VALUE, VALUE) VALUES (@uid, @type, @left, @top, 'True')",
                                ds.GetNewParameter("@uid", Guid.NewGuid), ds.GetNewParameter("@type", New Guid(FixedGUIDs.MatrixTemplateElementOptions.AssignTypeUid)),
                                ds.GetNewParameter("@left", template.ToString.ToLower), ds.GetNewParameter("@top", FixedGUIDs.MatrixTemplateElementOptions.ReferenceAsMGDElement.ToString))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_WI_GEELDAT (PIDX_UID, MGD_OBERGRUPPE, EL_TYPE) VALUES (@uid, 'Versorgung', 'DV 2')",
                                ds.GetNewParameter("@uid", New Guid(DataElements.SelectElement(ds, New HID("R-1")).GUID)))

            ' Only "R-1" reaches the Stammdaten table. The template and the other elements carry
            ' no device reference of their own.
            Dim row = DBLayerMGD.SelectMGDExportTables(ds, "MGD").Tables("Stammdaten").Rows.Cast(Of DataRow).Single
            Assert.Equal("Deckenversorgung", row("NAME"))
            Assert.Equal("DV 2", row("EL_TYPE"))
            Assert.Equal("Medizingerät", row("MGD_TYPE"))
        End Sub

        ''' <summary>The reserved TÜV numbers are listed with their element's full name; used ones only when asked, with the user who took them.</summary>
        <Fact>
        Public Sub ReservedTuevNumbersListHidesUsedOnesUnlessAsked()
            Dim ds = TestData.Open()
            ' The user row lets USER_NAME be resolved for user 7, who takes T-100 below.
            ds.ExcecuteNonQuery("INSERT INTO dbo.ixuser (Id, Name) VALUES (7, 'Muster')")
            DataElements.InsertElement(ds, "MGD", Guid.NewGuid, "Medizingeräte", String.Empty, 1)
            DBLayerMGD.InsertReservedTuevNumber(ds, "T-100", "MGD")
            DBLayerMGD.InsertReservedTuevNumber(ds, "T-101", "MGD")
            DBLayerMGD.UpdateReservedTuevNumberUsed(ds, "T-100", 7)

            ' With False only unused numbers are listed, so T-100, which was just taken, is left
            ' out.
            Assert.Equal({"T-101"}, DBLayerMGD.SelectReservedTuevNumbers(ds, False).Rows.Cast(Of DataRow).Select(Function(r) r("TUV_ID").ToString))
            ' With True and the HID, the used numbers are listed as well. They come in the order
            ' T-100, T-101, and each row carries its user and the full name of its element.
            Dim all = DBLayerMGD.SelectReservedTuevNumbers(ds, True, "MGD").Rows.Cast(Of DataRow).ToList
            Assert.Equal({"T-100", "T-101"}, all.Select(Function(r) r("TUV_ID").ToString))
            Assert.Equal("Muster", all(0)("USER_NAME"))
            Assert.Equal("Medizingeräte", all(1)("FULL_NAME"))
        End Sub


        ''' <summary>The results of a device's test report are shown in the test positions of its last TÜV test.</summary>
        <Fact>
        Public Sub TestReportResultsAreShownInTheTestPositions()
            Dim ds = TestData.Open()
            DataElements.InsertElement(ds, "MGD", Guid.NewGuid, "Medizingeräte", String.Empty, 1)
            DataElements.InsertElement(ds, "MGD-1", Guid.NewGuid, "Infusionspumpe", String.Empty, 1)
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MGD (UID, HID, tuv_id) VALUES (@uid, 'MGD-1', 'T-1')",
                                ds.GetNewParameter("@uid", New Guid(DataElements.SelectElement(ds, New HID("MGD-1")).GUID)))
            ' The head GUID ties both the test positions and the report below to this one test.
            Dim head = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MGD_PRUEFKOPF (GUID, FKENN_ID, FKENN_138) VALUES (@guid, 'T-1', '01.03.2024')", ds.GetNewParameter("@guid", head))
            For Each position In {"Sichtprüfung", "Geräteableitstrom"}
                DBLayerMGD.InsertUpdatePruefPos(ds, head, Guid.Empty, "T-1", position, "", "", "", "", "", "", "", "", "")
            Next
            ' SelectPruefungTable supplies the table schema, and Rows.Add appends an empty row
            ' that is filled before it is inserted.
            Dim report = DBLayerMGD.SelectPruefungTable(ds).Rows.Add()
            report("GUID") = Guid.NewGuid
            report("PRUEFKOPF_GUID") = head
            report("SICHTPRUEFUNG") = True
            ' The measured value is stored as text with a decimal comma and comes back unchanged
            ' in FKENN_435.
            report("ABLEIT_GERAET") = "0,12"
            report("ABLEIT_GERAET_PRUEF") = False
            DBLayerMGD.InsertPruefung(ds, report)

            ' MGDElement takes the first row of the device list. PruefPos joins each position to
            ' the report. Sichtprüfung True gives "JA" with no value. Geräteableitstrom with
            ' ABLEIT_GERAET_PRUEF False gives "NEIN" and "0,12". The positions come sorted by
            ' name.
            Dim positions = New TORRANOR.Module.WI.MGDElement(ds, DBLayerMGD.SelectMGDList(ds, "MGD").DefaultView(0)).PruefPos
            Assert.Equal({"Geräteableitstrom NEIN 0,12", "Sichtprüfung JA "}, positions.Cast(Of DataRowView).Select(Function(p) p("FKENN_11").ToString & " " & p("FKENN_434").ToString & " " & p("FKENN_435").ToString))
        End Sub

        ''' <summary>An instruction deleted from a device's list is removed from the database when the list is saved, as MGDListViewModel deletes and saves it.</summary>
        <Fact>
        Public Sub DeletedInstructionIsRemovedWhenTheListIsSaved()
            Dim ds = TestData.Open()
            ' The device ID is kept as text because PIDX_UID is written as a string into the rows
            ' below.
            Dim device = Guid.NewGuid.ToString
            Dim list = DBLayerMGD.SelectEinweisungen(ds, device)
            For Each dauer In {"1 Stunde", "2 Stunden"}
                Dim row = list.Rows.Add()
                row("PIDX_UID") = device
                row("UNTERWEISUNG_DAUER") = dauer
                ' Each new row is saved on its own, so both instructions are in the database
                ' before the list is loaded again.
                DBLayerMGD.InsertUpdateEinweisung(ds, row)
            Next

            ' The list is loaded anew, one row view is deleted, and saving sends the deleted row.
            Dim view = DBLayerMGD.SelectEinweisungen(ds, device).DefaultView
            ' Sorting makes view(0) the "1 Stunde" row, so the deleted row is known.
            view.Sort = "UNTERWEISUNG_DAUER"
            ' Deleting through the row view marks the loaded row as Deleted. It stays in the
            ' table, which lets the loop below find it.
            view(0).Delete()
            For Each row As DataRow In view.Table.Rows
                ' A deleted row's current values cannot be read, so the ID is taken from the
                ' Original version. Reading it without that version throws.
                If row.RowState = DataRowState.Deleted Then DBLayerMGD.DeleteEinweisung(ds, row("ID", DataRowVersion.Original))
            Next

            ' Only the row still present after the delete remains in the database.
            Assert.Equal({"2 Stunden"}, DBLayerMGD.SelectEinweisungen(ds, device).Rows.Cast(Of DataRow).Select(Function(r) r("UNTERWEISUNG_DAUER").ToString))
        End Sub
    End Class

End Namespace

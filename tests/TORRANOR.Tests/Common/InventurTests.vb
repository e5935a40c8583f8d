Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Namespace Common

    ''' <summary>A stock-taking as the inventory list creates and closes it, with the scans read in between and an element's changes shown, and its Excel export.</summary>
    Public Class InventurTests

        ''' <summary>
        ''' Writes a PIDX element with STATE 10 and NAME equal to its HID, and its inventory row
        ''' with the given number, both under one UID, which is returned.
        ''' </summary>
        Private Shared Function AddItem(ds As ISH.XMLStructure.ISHDataSource, hid As String, inventarnummer As String) As Guid
            Dim uid = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID, HID, STATE, NAME) VALUES (@uid, @hid, 10, @hid)", ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_INVENTAR (UID, HID, Inventarnummer) VALUES (@uid, @hid, @nr)", ds.GetNewParameter("@uid", uid),
                                ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@nr", inventarnummer))
            Return uid
        End Function

        <Fact>
        Public Sub ClosingAStockTakingTakesTheScansSinceItsStartAndMovesItToTheClosedList()
            Dim ds = TestData.Open()
            ' INV-1 (4711) gets a scan after the start; INV-2 (4712) gets only one before it.
            Dim scanned = AddItem(ds, "INV-1", "4711"), missing = AddItem(ds, "INV-2", "4712")

            ' The creation dialog's row, as the list's "new" command fills it.
            Dim header = DBLayerInventar.LoadInventur(ds, True)
            Dim inventur = header.NewRow
            inventur("INVENTORY_UID") = Guid.NewGuid
            inventur("APPSPACE_UID") = Guid.NewGuid
            inventur("NAME") = "Inventur 1"
            ' The start lies one day back, so a scan three days back is before it and a scan at
            ' Now after it.
            inventur("DATE_BEGINN") = Now.AddDays(-1)
            inventur("ALLOW_NEW_ELEMENTS") = False
            DBLayerInventar.InsertInventur(ds, inventur, 7)

            Dim elements As New DataTable
            ' Columns added by name only are of type String.
            For Each column In {"INVENTORY_ELEMENT_UID", "UID", "IS_PLANNED", "CRUID", "CRDAT", "CHUID", "CHDAT"}
                elements.Columns.Add(column)
            Next
            For Each item In {scanned, missing}
                elements.Rows.Add(Guid.NewGuid, item, True, 7, Now, 7, Now)
            Next
            ' The elements are tied to the stock-taking through its INVENTORY_UID.
            DBLayerInventar.InsertInventurElements(ds, elements, inventur("INVENTORY_UID"))

            ' A scan before the start does not count; the later one does.
            DBLayerInventar.InsertScanRow(ds, "4711", "R 1", Now.AddDays(-3), "scan.txt", Guid.NewGuid)
            DBLayerInventar.InsertScanRow(ds, "4711", "R 1", Now, "scan.txt", Guid.NewGuid)
            ' INV-2's only scan is two days back, before the start, so it must stay unscanned.
            DBLayerInventar.InsertScanRow(ds, "4712", "R 2", Now.AddDays(-2), "scan.txt", Guid.NewGuid)
            ' While open, the new stock-taking is the single row of LoadInventur(ds, False).
            Assert.Single(DBLayerInventar.LoadInventur(ds, False).Rows.Cast(Of DataRow))

            ' The scans are applied before closing, and the call reports True.
            Assert.True(DBLayerInventar.ApplyInventoryScanDataChanges(ds, inventur("INVENTORY_UID"), Nothing))
            DBLayerInventar.CloseInventur(ds, inventur("INVENTORY_UID"), 7)

            Dim rows = DBLayerInventar.LoadInventurElements(ds, inventur("INVENTORY_UID")).Rows.Cast(Of DataRow).ToDictionary(Function(r) r("HID").ToString)
            ' INV-1 has a SCAN_DATE from its later scan; INV-2 has none.
            Assert.False(IsDBNull(rows("INV-1")("SCAN_DATE")))
            Assert.True(IsDBNull(rows("INV-2")("SCAN_DATE")))
            ' The list's "changes" button hands the selected element's PIDX_UID to the changes dialog: the scans of its inventory number, newest first.
            Dim changes = DBLayerInventar.LoadInventurElementChanges(ds, Assert.IsType(Of Guid)(rows("INV-1")("PIDX_UID"))).Rows
            ' Both scans of 4711 are listed, the one before the start included, with the newer
            ' first.
            Assert.Equal(2, changes.Count)
            Assert.True(CDate(changes(0)("SCAN_DATE")) > CDate(changes(1)("SCAN_DATE")))
            ' Once closed it leaves the False list and is the single row of the True list, with
            ' STATE equal to InventurClosed.
            Assert.Empty(DBLayerInventar.LoadInventur(ds, False).Rows)
            Dim closed = Assert.Single(DBLayerInventar.LoadInventur(ds, True).Rows.Cast(Of DataRow))
            Assert.Equal(DBLayerInventar.InventurClosed, CInt(closed("STATE")))
        End Sub

        ''' <summary>The Excel export of the selected stock-takings: an item's invoice data, and the room it is assigned to or the store it lies in.</summary>
        <Fact>
        Public Sub ExportListsTheItemsOfTheSelectedStockTakingsWithTheirPlace()
            Dim ds = TestData.Open()
            ' Three items: one assigned to a room, one with a LagerID, and one belonging to a
            ' stock-taking that is not selected.
            Dim inRoom = AddItem(ds, "INV-4711", "4711"), inStore = AddItem(ds, "INV-4712", "4712"), elsewhere = AddItem(ds, "INV-4713", "4713")
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.OT_INVENTAR SET Anforderungsnummer='RE-1', Kostenstelle='100' WHERE UID=@uid", ds.GetNewParameter("@uid", inRoom))
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.OT_INVENTAR SET LagerID=@lager WHERE UID=@uid", ds.GetNewParameter("@lager", Guid.NewGuid), ds.GetNewParameter("@uid", inStore))
            ' Ties INV-4711 to room ...-01, whose TUERSNR 1.01 becomes its Standort.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_ASSIGNS (XID,ID1,ID2) VALUES ('BA1843A6-66B5-42FA-B232-005B224181C7','INV-4711','100001-001-001-01')")
            ds.ExcecuteNonQuery("INSERT INTO rkv.QRR_RAUM (RKV_ID,TUERSNR) VALUES ('100001-001-001-01','1.01')")
            Dim first = Guid.NewGuid, second = Guid.NewGuid, other = Guid.NewGuid
            For Each entry In {New With {.Inventur = first, .Item = inRoom}, New With {.Inventur = second, .Item = inStore}, New With {.Inventur = other, .Item = elsewhere}}
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_INVENTORY_HEADER (INVENTORY_UID,NAME) VALUES (@inv,'Inventur')", ds.GetNewParameter("@inv", entry.Inventur))
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX_INVENTORY_ELEMENTS (INVENTORY_ELEMENT_UID,INVENTORY_UID,PIDX_UID) VALUES (@id,@inv,@item)",
                                    ds.GetNewParameter("@id", Guid.NewGuid), ds.GetNewParameter("@inv", entry.Inventur), ds.GetNewParameter("@item", entry.Item))
            Next

            ' The list's export joins the selected stock-takings' UIDs, each followed by a comma.
            Dim rows = Global.TORRANOR.[Module].Common.DBLayer.SelectInventurExport(ds, first.ToString & "," & second.ToString & ",").Rows.Cast(Of DataRow).OrderBy(Function(r) r("Inventarnummer").ToString).ToList
            ' The trailing comma must be accepted: two UIDs give two rows, and the third
            ' stock-taking's item is left out.
            Assert.Equal(2, rows.Count)
            ' Anforderungsnummer is exported as Rechnungsnummer and the room's TUERSNR as
            ' Standort.
            Assert.Equal({"4711", "INV-4711", "RE-1", "100", "1.01"}, {rows(0)("Inventarnummer"), rows(0)("Name"), rows(0)("Rechnungsnummer"), rows(0)("Kostenstelle"), rows(0)("Standort")})
            ' An item with a LagerID and no room assign shows "Lager" as Standort.
            Assert.Equal({"4712", "Lager"}, {rows(1)("Inventarnummer"), rows(1)("Standort")})
        End Sub

    End Class

End Namespace

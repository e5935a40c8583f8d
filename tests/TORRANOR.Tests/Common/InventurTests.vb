Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Namespace Common

    ''' <summary>M6: a stock-taking as the inventory list creates and closes it, with the scans read in between.</summary>
    Public Class InventurTests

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
            Dim scanned = AddItem(ds, "INV-1", "4711"), missing = AddItem(ds, "INV-2", "4712")

            ' The creation dialog's row, as the list's "new" command fills it.
            Dim header = DBLayerInventar.LoadInventur(ds, True)
            Dim inventur = header.NewRow
            inventur("INVENTORY_UID") = Guid.NewGuid
            inventur("APPSPACE_UID") = Guid.NewGuid
            inventur("NAME") = "Inventur 1"
            inventur("DATE_BEGINN") = Now.AddDays(-1)
            inventur("ALLOW_NEW_ELEMENTS") = False
            DBLayerInventar.InsertInventur(ds, inventur, 7)

            Dim elements As New DataTable
            For Each column In {"INVENTORY_ELEMENT_UID", "UID", "IS_PLANNED", "CRUID", "CRDAT", "CHUID", "CHDAT"}
                elements.Columns.Add(column)
            Next
            For Each item In {scanned, missing}
                elements.Rows.Add(Guid.NewGuid, item, True, 7, Now, 7, Now)
            Next
            DBLayerInventar.InsertInventurElements(ds, elements, inventur("INVENTORY_UID"))

            ' A scan before the start does not count; the later one does.
            DBLayerInventar.InsertScanRow(ds, "4711", "R 1", Now.AddDays(-3), "scan.txt", Guid.NewGuid)
            DBLayerInventar.InsertScanRow(ds, "4711", "R 1", Now, "scan.txt", Guid.NewGuid)
            DBLayerInventar.InsertScanRow(ds, "4712", "R 2", Now.AddDays(-2), "scan.txt", Guid.NewGuid)
            Assert.Single(DBLayerInventar.LoadInventur(ds, False).Rows.Cast(Of DataRow))

            Assert.True(DBLayerInventar.ApplyInventoryScanDataChanges(ds, inventur("INVENTORY_UID"), Nothing))
            DBLayerInventar.CloseInventur(ds, inventur("INVENTORY_UID"), 7)

            Dim rows = DBLayerInventar.LoadInventurElements(ds, inventur("INVENTORY_UID")).Rows.Cast(Of DataRow).ToDictionary(Function(r) r("HID").ToString)
            Assert.False(IsDBNull(rows("INV-1")("SCAN_DATE")))
            Assert.True(IsDBNull(rows("INV-2")("SCAN_DATE")))
            Assert.Empty(DBLayerInventar.LoadInventur(ds, False).Rows)
            Dim closed = Assert.Single(DBLayerInventar.LoadInventur(ds, True).Rows.Cast(Of DataRow))
            Assert.Equal(DBLayerInventar.InventurClosed, CInt(closed("STATE")))
        End Sub

    End Class

End Namespace

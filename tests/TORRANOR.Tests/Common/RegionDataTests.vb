Imports TORRANOR.Module.Common

Namespace Common

    ''' <summary>The region views' data: an element's data history, the environmental register's items and the water register's plants.</summary>
    Public Class RegionDataTests

        ''' <summary>
        ''' Writes one update row of change tracking for the element's UID; oldValue Nothing is
        ''' stored as DBNull.
        ''' </summary>
        Private Shared Sub AddChange(ds As ISH.XMLStructure.ISHDataSource, uid As Guid, table As String, field As String, oldValue As String, newValue As String, at As Date)
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_FM_CHANGETRACKING (TYPE,TABLENAME,PRIMARYKEYFIELD,PRIMARYKEYVALUE,FIELDNAME,OLDVALUE,NEWVALUE,UPDATEDATE,USERNAME) VALUES ('U',@table,'UID',@uid,@field,@old,@new,@at,'mueller')",
                                ds.GetNewParameter("@table", table), ds.GetNewParameter("@uid", uid.ToString), ds.GetNewParameter("@field", field),
                                ds.GetNewParameter("@old", If(oldValue, CObj(DBNull.Value))), ds.GetNewParameter("@new", newValue), ds.GetNewParameter("@at", at))
        End Sub

        ''' <summary>The history tab: the element's real changes in one table, newest first, under the field's display name.</summary>
        <Fact>
        Public Sub DataHistoryListsTheChangesOfTheElementNewestFirst()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid
            Dim uid = AddElement(ds, "ANL-001", "Pumpe", type)
            ' Only LEISTUNG gets a display name for the element's type; HERSTELLER has none and
            ' keeps its field name in the history.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPE_FIELDS (ID,TYPE_UID,NAME,DISPLAY_NAME) VALUES (@id,@type,'LEISTUNG','Leistung (kW)')",
                                ds.GetNewParameter("@id", Guid.NewGuid), ds.GetNewParameter("@type", type))
            AddChange(ds, uid, "OT_PUMPE", "LEISTUNG", "5", "7", New Date(2024, 3, 15, 10, 30, 0))
            ' A change from NULL to a value counts as a real change.
            AddChange(ds, uid, "OT_PUMPE", "HERSTELLER", Nothing, "KSB", New Date(2024, 4, 1, 8, 5, 9))
            ' Old and new value both empty: no real change, so it must not be listed.
            AddChange(ds, uid, "OT_PUMPE", "BAUJAHR", "", "", New Date(2024, 4, 2))
            ' This change is in table PIDX, not in OT_PUMPE, so it is not part of the queried
            ' history.
            AddChange(ds, uid, "PIDX", "[STATE]", "10", "20", New Date(2024, 5, 1))
            ' Same table and field but another UID, so it belongs to another element and is
            ' excluded.
            AddChange(ds, Guid.NewGuid, "OT_PUMPE", "LEISTUNG", "1", "2", New Date(2024, 5, 1))

            Dim history = DBLayer.QueryDataHistory(ds, uid.ToString, "OT_PUMPE").Rows.Cast(Of DataRow).ToList
            ' Two of the five changes remain, the newer first, LEISTUNG under its display name.
            Assert.Equal({"HERSTELLER", "Leistung (kW)"}, history.Select(Function(r) r("Feldname").ToString))
            ' Zeitpunkt reads as day.month.year hours:minutes:seconds.
            Assert.Equal({"01.04.2024 08:05:09", "15.03.2024 10:30:00"}, history.Select(Function(r) r("Zeitpunkt").ToString))
            ' The older row carries the old value, the new value and the user who made the change.
            Assert.Equal({"5", "7", "mueller"}, {history(1)("Alter Wert"), history(1)("Neuer Wert"), history(1)("Benutzer")})
        End Sub

        ''' <summary>The item selector's list: a catalogue's open items under their upper and lower groups, in their order, with how often each is assigned.</summary>
        <Fact>
        Public Sub RegisterItemsComeInTheirGroupsWithTheirAssignCount()
            Dim ds = TestData.Open()
            ' Groups 2 and 3 both belong to BERID 120, ordered by SORTIERUNG 1 and 2.
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_UMW_GRUPPEN (AUTOID,BERID,NAME,SORTIERUNG) VALUES (1,110,'Wasser',1),(2,120,'Abwasser',1),(3,120,'Grundwasser',2)")
            ' For catalogue 1, CATALOGOID points at group 1 and CATALOGUID at group 2 or 3; A1 has
            ' a STATUS and X belongs to catalogue 2, so neither is listed.
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_UMW_ITEMS (AUTOID,BERID,CATALOGID,CATALOGOID,CATALOGUID,NR,SORTIERUNG,STATUS) VALUES " &
                                "(10,130,1,1,3,'G1',1,NULL),(11,130,1,1,2,'A10',10,NULL),(12,130,1,1,2,'A9',9,NULL),(13,130,1,1,2,'A1',1,5),(14,130,2,1,2,'X',1,NULL)")
            ' Two assigns of item 11 (A10) give its AssignCount 2.
            DBLayerUwm.AddItemToTypeAssign(ds, 1, 11, Guid.NewGuid)
            DBLayerUwm.AddItemToTypeAssign(ds, 1, 11, Guid.NewGuid)

            Dim items = DBLayerUwm.SelectUwmRegCatalogItems(ds, 1).Rows.Cast(Of DataRow).ToList
            ' Items are ordered by their lower group's SORTIERUNG, then their own numerically: A9
            ' (9) before A10 (10), though "A10" sorts first as text; G1 follows because its group
            ' has SORTIERUNG 2.
            Assert.Equal({"A9", "A10", "G1"}, items.Select(Function(r) r("Nr").ToString))
            Assert.Equal({"Wasser", "Abwasser"}, {items(1)("OGroup"), items(1)("UGroup")})
            ' A10 has two assigns.
            Assert.Equal(2, CInt(items(1)("AssignCount")))
            ' An item without assigns gets DBNull, not 0.
            Assert.True(IsDBNull(items(0)("AssignCount")))
        End Sub

        ''' <summary>The water data dialog: the plants needing an update, and the new plants not yet taken over unless all are shown.</summary>
        <Fact>
        Public Sub WaterDataListsPlantsToUpdateAndNewPlantsNotYetTakenOver()
            Dim ds = TestData.Open()
            ds.ExcecuteNonQuery("INSERT INTO dbo.GBMAnlagenWIS_Bearbeitung (GANR,WANR,WATNR,Anlagetyp,liegid,notwendig) VALUES (1,23,4,'Brunnen','100001',2),(1,23,5,'Pumpe','100001',1)")
            ' Keys (1,23,4), (12,3,4) and (1,2,34) give the same digits when run together, so the
            ' split into GANR, WANR and WATNR must be compared column by column.
            ds.ExcecuteNonQuery("INSERT INTO dbo.GBMAnlagenWIS (GANR,WANR,WATNR,Anlagename) VALUES (1,23,4,'Brunnen 4'),(12,3,4,'Brunnen 12'),(1,2,34,'Quelle')")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_ANLAGEN_WASSERDATEN (GANR,WANR,WATNR) VALUES (1,23,4)")

            ' Of the two working rows only the Brunnen row, the one with notwendig 2, is listed
            ' for update.
            Dim update = Assert.Single(DBLayerWasserdaten.GetWasserdaten(ds).Rows.Cast(Of DataRow))
            Assert.Equal({"Brunnen", "100001", ""}, {update("Anlagetyp"), update("liegid"), update("Uebernahme")})
            ' With False, only (1,23,4), already in OT_ANLAGEN_WASSERDATEN, is left out; the rest
            ' come Quelle first.
            Assert.Equal({"Quelle", "Brunnen 12"}, DBLayerWasserdaten.GetWasserdatenNeueAnalgen(ds, False).Rows.Cast(Of DataRow).Select(Function(r) r("Anlagename").ToString))
            ' With True all three plants are listed, the one taken over included.
            Assert.Equal(3, DBLayerWasserdaten.GetWasserdatenNeueAnalgen(ds, True).Rows.Count)
        End Sub

        ''' <summary>The site synchronisation: the template site's site, object and device rows are copied to each site that lacks them, a second run copies nothing.</summary>
        <Fact>
        Public Sub SiteSynchronisationCopiesTheTemplateSiteOnceToEachSite()
            Dim ds = TestData.Open()
            ' The one site to fill: LIEGID 123456 with its WIRTSCHAFTSKOERPER as name.
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_LIEGENSCHAFT (LIEGID,WIRTSCHAFTSKOERPER) VALUES ('123456','Rathaus')")
            ' The template site 01-999999 with its object and heating device; the copies below
            ' replace 999999 with the LIEGID.
            Dim site = AddElement(ds, "01-999999", "Musterliegenschaft", New Guid("29B8B402-AC84-4369-B203-6BD46A06FB15"))
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_WI_COMMON (UID,HID,Barcode) VALUES (@uid,'01-999999','L-1')", ds.GetNewParameter("@uid", site))
            AddElement(ds, "01-999999-001", "Musterobjekt", New Guid("C833182E-6602-4318-BC18-71D2EBC9B141"))
            Dim heating = AddElement(ds, "01-999999-001-HZG", "Heizung")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_WI_COMMON (UID,HID,Heizungsart,Barcode) VALUES (@uid,'01-999999-001-HZG','Gas','B-1')", ds.GetNewParameter("@uid", heating))

            ' Two runs; the HID list below still has three rows, so the second run copies nothing.
            For run = 1 To 2
                ' SyncManager reports completion through the second delegate, from a background
                ' worker; the event lets the test wait up to 30 seconds for it.
                Dim completed As New Threading.ManualResetEventSlim
                Dim failure As Exception = Nothing
                Dim sync As New SyncManager(ds, Sub(s, e) Return, Sub(s, e)
                                                                      ' An exception in the worker arrives as Error of the
                                                                      ' completion args; it is kept here and must be Null
                                                                      ' after the wait.
                                                                      failure = DirectCast(e, System.ComponentModel.RunWorkerCompletedEventArgs).Error
                                                                      completed.Set()
                                                                  End Sub)
                sync.Start()
                Assert.True(completed.Wait(30000))
                Assert.Null(failure)
            Next

            Dim copies = ds.RunQuery("SELECT HID,RKV_ID,NAME,UID FROM ISH_TORRANOR.PIDX WHERE HID LIKE '01-123456%' ORDER BY HID").Rows.Cast(Of DataRow).ToList
            Assert.Equal({"01-123456", "01-123456-001", "01-123456-001-HZG"}, copies.Select(Function(r) r("HID").ToString))
            ' RKV_ID drops the leading "01-" for the site and the object and stays empty for the
            ' device.
            Assert.Equal({"123456", "123456-001", ""}, copies.Select(Function(r) r("RKV_ID").ToString))
            ' The site copy takes the WIRTSCHAFTSKOERPER as its name; object and device keep the
            ' template names.
            Assert.Equal({"Rathaus", "Musterobjekt", "Heizung"}, copies.Select(Function(r) r("NAME").ToString))
            ' The device's common data row is copied under the copy's UID, with its Barcode read
            ' back as Inventarnummer.
            Dim device = TORRANOR.Framework.Core.WICommonEntry.Load(ds, New TORRANOR.Framework.Core.HID("01-123456-001-HZG"))
            Assert.Equal(copies(2)("UID").ToString, device.UID.ToString)
            Assert.Equal("B-1", device.Inventarnummer)
            ' The site's own device data is copied to the site's copy.
            Assert.Equal(copies(0)("UID").ToString, TORRANOR.Framework.Core.WICommonEntry.Load(ds, New TORRANOR.Framework.Core.HID("01-123456")).UID.ToString)
        End Sub

    End Class

End Namespace

Imports ISH.BLL
Imports TORRANOR.Module.Fuhrpark

Namespace Fuhrpark

    ''' <summary>
    ''' The logbook (F1) and the booking calendar (F2) through the fleet module's data layer, which their
    ''' view models call; the views and view models themselves are WPF.
    ''' </summary>
    Public Class FuhrparkTests

        <Fact>
        Public Sub LogbookListsTheTripsOfTheVehicleInEntryOrder()
            Dim ds = TestData.Open()
            DBLayer.InsertFahrtenbuchEintrag(ds, "FZ-1", "Werkstatt", #1/5/2026 8:00:00 AM#, #1/5/2026 10:00:00 AM#, 1200)
            DBLayer.InsertFahrtenbuchEintrag(ds, "FZ-2", "Dienstfahrt", #1/5/2026 9:00:00 AM#, #1/5/2026 11:00:00 AM#, 500)
            DBLayer.InsertFahrtenbuchEintrag(ds, "FZ-1", "Dienstfahrt", #1/6/2026 8:00:00 AM#, #1/6/2026 9:30:00 AM#, 1350)

            Dim trips = DBLayer.SelectFahrtenbuch(ds, "FZ-1").Rows.Cast(Of DataRow)
            Assert.Equal({1200, 1350}, trips.Select(Function(r) CInt(r("KILOMETER"))))
            Assert.Equal(#1/6/2026 9:30:00 AM#, FMCommon.FromX14Date(trips.Last()("DATUM_BIS").ToString))
        End Sub

        <Fact>
        Public Sub EditingATripKeepsItsVehicle()
            Dim ds = TestData.Open()
            DBLayer.InsertFahrtenbuchEintrag(ds, "FZ-1", "Neuer Eintrag", #1/5/2026 8:00:00 AM#, #1/5/2026 10:00:00 AM#, 1200)
            Dim id = CInt(DBLayer.SelectFahrtenbuch(ds, "FZ-1").Rows(0)("ID"))

            DBLayer.UpdateFahrtenbuchEintrag(ds, id, "Werkstatt", #1/5/2026 8:00:00 AM#, #1/5/2026 12:00:00 PM#, 1250)

            Dim trip = DBLayer.SelectFahrtenbuchEintrag(ds, id).Rows(0)
            Assert.Equal({"FZ-1", "Werkstatt", "1250"}, {trip("HID").ToString, trip("ANLASS").ToString, trip("KILOMETER").ToString})
        End Sub

        <Fact>
        Public Sub BookingIsCreatedMovedToAnotherVehicleAndDeleted()
            Dim ds = TestData.Open()
            DBLayer.InsertTermin(ds, "FZ-1", "4711", #1/5/2026 8:00:00 AM#, #1/5/2026 10:00:00 AM#)
            Dim id = CInt(DBLayer.SelectTermine(ds, "FZ-1").Rows(0)("ID"))

            DBLayer.UpdateTermin(ds, id, "FZ-2", #1/6/2026 8:00:00 AM#, #1/6/2026 10:00:00 AM#)
            Assert.Empty(DBLayer.SelectTermine(ds, "FZ-1").Rows)
            Dim moved = DBLayer.SelectTermine(ds, "FZ-2").Rows(0)
            Assert.Equal("4711", moved("PNR").ToString)
            Assert.Equal(#1/6/2026 8:00:00 AM#, FMCommon.FromX14Date(moved("DATUM_VON").ToString))

            DBLayer.DeleteTermin(ds, id)
            Assert.Empty(DBLayer.SelectTermine(ds, "FZ-2").Rows)
        End Sub

        <Fact>
        Public Sub BookingsFromAStartTimeLeaveOutThoseStartingAtIt()
            Dim ds = TestData.Open()
            DBLayer.InsertTermin(ds, "FZ-1", "1", #1/5/2026 8:00:00 AM#, #1/5/2026 9:00:00 AM#)
            DBLayer.InsertTermin(ds, "FZ-1", "2", #1/5/2026 10:00:00 AM#, #1/5/2026 11:00:00 AM#)

            Dim later = DBLayer.SelectTermine(ds, "FZ-1", #1/5/2026 8:00:00 AM#)
            Assert.Equal({"2"}, later.Rows.Cast(Of DataRow).Select(Function(r) r("PNR").ToString))
        End Sub

    End Class

End Namespace

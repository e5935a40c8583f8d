Imports ISH.BLL
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports TORRANOR.Module.Fuhrpark

Namespace Fuhrpark

    ''' <summary>
    ''' The logbook, the booking calendar and the current mileage through the fleet module's data layer,
    ''' which its view models and module call beneath the WPF views.
    ''' </summary>
    Public Class FuhrparkTests

        Private Shared ReadOnly VehicleType As New Guid("6b1f0a52-3c55-4c1e-9d0e-5f3a1e7c2b10")

        ''' <summary>The user's space, seeing the fleet "FP-1" and the vehicle type, whose data stand in OT_FPM_Fahrzeuge.</summary>
        Private Shared Function FleetSpace(ds As ISHDataSource) As ApplicationSpace
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID,NAME,TABLENAME) VALUES (@t,'Fahrzeug','OT_FPM_Fahrzeuge')", ds.GetNewParameter("@t", VehicleType))
            Core.CoreData.AddSecAssign(ds, SecTreeAssignment.TreeScope.Subtree, Core.CoreData.GroupId.ToString, "FP-1")
            Return Core.CoreData.GrantedSpace(ds)
        End Function

        ''' <summary>An element of the fleet's tree; a vehicle gets the mileage of its next service test.</summary>
        Private Shared Function AddElement(ds As ISHDataSource, hid As String, name As String, Optional kmPruef As Integer? = Nothing) As PIDXEntry
            Dim uid = Guid.NewGuid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.PIDX (UID,HID,HID_TYPEID,TYPE_UID,STATE,CHILDS,INTEND,NAME) VALUES (@uid,@hid,1,@type,10,0,@intend,@name)",
                                ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@name", name),
                                ds.GetNewParameter("@type", If(kmPruef.HasValue, VehicleType, Guid.Empty)), ds.GetNewParameter("@intend", hid.Split("-"c).Length - 2))
            If kmPruef.HasValue Then
                ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_FPM_Fahrzeuge (UID,HID,KM_PRUEF) VALUES (@uid,@hid,@km)",
                                    ds.GetNewParameter("@uid", uid), ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@km", kmPruef.Value))
            End If
            Return DataElements.SelectElement(ds, uid.ToString)
        End Function

        ''' <summary>A logbook row entered at the given time.</summary>
        Private Shared Sub AddTrip(ds As ISHDataSource, hid As String, entered As Date, kilometer As Integer)
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_FPM_Fahrtenbuch (HID,DATUM_EINTRAG,ANLASS,DATUM_VON,DATUM_BIS,KILOMETER) VALUES (@hid,@entered,'Dienstfahrt',@entered,@entered,@km)",
                                ds.GetNewParameter("@hid", hid), ds.GetNewParameter("@entered", FMCommon.ToX14Date(entered)), ds.GetNewParameter("@km", kilometer))
        End Sub

        ''' <summary>
        ''' The logbook's rows as its view model queries them; the view models themselves derive from ViewModelBase, whose
        ''' WPF fields don't load under Mono.
        ''' </summary>
        <Fact>
        Public Sub LogbookListsTheTripsOfTheVehicleInEntryOrder()
            Dim ds = TestData.Open()
            AddTrip(ds, "FP-1-1", #1/6/2026#, 1350)
            AddTrip(ds, "FP-1-2", #1/6/2026#, 500)
            AddTrip(ds, "FP-1-1", #1/5/2026#, 1200)

            Dim trips = DBLayer.SelectFahrtenbuch(ds, "FP-1-1").Rows.Cast(Of DataRow)
            Assert.Equal({1200, 1350}, trips.Select(Function(r) CInt(r("KILOMETER"))))
        End Sub

        ''' <summary>What the new trip's OK reads and writes: the mileage before the trip, the trip, and the vehicle's service mileage.</summary>
        <Fact>
        Public Sub TripIsAddedAfterTheMileageAndTheServiceMileageIsRead()
            Dim ds = TestData.Open()
            Dim space = FleetSpace(ds)
            AddElement(ds, "FP-1-1", "Kombi", 15000)
            AddTrip(ds, "FP-1-1", #1/5/2026#, 14800)

            Assert.Equal(14800, DBLayer.SelectKMStand(ds, "FP-1-1"))
            DBLayer.InsertFahrtenbuchEintrag(ds, "FP-1-1", "Dienstfahrt", #1/6/2026 8:00:00 AM#, #1/6/2026 10:00:00 AM#, 15200)
            Dim vehicle = DataElements.SelectFullElement(ds, space, DataElements.SelectElement(ds, New HID("FP-1-1"), ""))
            Assert.Equal(15000, CInt(vehicle("KM_PRUEF")))
            Assert.Equal(15200, DBLayer.SelectKMStand(ds, "FP-1-1"))
        End Sub

        <Fact>
        Public Sub EditingATripKeepsItsVehicleAndEntryTime()
            Dim ds = TestData.Open()
            AddTrip(ds, "FP-1-1", #1/5/2026#, 1200)
            Dim id = CInt(DBLayer.SelectFahrtenbuch(ds, "FP-1-1").Rows(0)("ID"))

            DBLayer.UpdateFahrtenbuchEintrag(ds, id, "Werkstatt", #1/5/2026 8:00:00 AM#, #1/5/2026 12:00:00 PM#, 1250)

            Dim trip = DBLayer.SelectFahrtenbuchEintrag(ds, id).Rows(0)
            Assert.Equal({"FP-1-1", "Werkstatt", "1250", "20260105000000"}, {trip("HID").ToString, trip("ANLASS").ToString, trip("KILOMETER").ToString, trip("DATUM_EINTRAG").ToString})
        End Sub

        ''' <summary>
        ''' The calendar's view model reads its rows as below; it titles each booking through PNRNameConverter, a WPF
        ''' converter, which doesn't load under Mono. The children are read for the types the space knows, whose field
        ''' definitions don't load under Mono either, so these vehicles have no type.
        ''' </summary>
        <Fact>
        Public Sub CalendarRowsAreTheFleetsVehiclesWithTheirBookings()
            Dim ds = TestData.Open()
            Dim space = FleetSpace(ds)
            Dim fleet = AddElement(ds, "FP-1", "Fuhrpark")
            AddElement(ds, "FP-1-1", "Kombi")
            AddElement(ds, "FP-1-2", "Transporter")
            AddElement(ds, "FP-10-1", "Fremd")
            DBLayer.InsertTermin(ds, "FP-1-2", "4711", #1/5/2026 8:00:00 AM#, #1/5/2026 10:00:00 AM#)

            Dim vehicles = DataElements.SelectElements(ds, space, fleet)
            Assert.Equal({"Kombi", "Transporter"}, vehicles.Select(Function(v) v.Name))
            Assert.Equal({0, 1}, vehicles.Select(Function(v) DBLayer.SelectTermine(ds, v.HID.ToString).Rows.Count))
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
        Public Sub CurrentMileageIsTheLastEnteredReading()
            Dim ds = TestData.Open()
            Assert.Equal(0, DBLayer.SelectKMStand(ds, "FP-1-1"))
            AddTrip(ds, "FP-1-1", #1/6/2026#, 1350)
            AddTrip(ds, "FP-1-1", #1/7/2026#, 1300)
            AddTrip(ds, "FP-1-2", #1/8/2026#, 9000)
            Assert.Equal(1300, DBLayer.SelectKMStand(ds, "FP-1-1"))
        End Sub

    End Class

End Namespace

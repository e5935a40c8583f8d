Imports ISH.BLL
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.Best
Imports TORRANOR.Module.Bestattung

Namespace Bestattung

    ''' <summary>
    ''' The cemetery's jobs (B1-B4) through the module's data layer, view model and module code beneath
    ''' its WPF views, and the rules they rest on.
    ''' </summary>
    Public Class BestattungTests

        Private Const Grave1 As String = "300001-001-001-012-003"
        Private Const Grave2 As String = "300001-001-001-012-004"

        Private Shared Function OpenWithUser() As ISHDataSource
            Dim unused As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Return TestData.Open()
        End Function

        ''' <summary>A new person row as the person list's "new" command fills it, saved.</summary>
        Private Shared Function SaveNewPerson(ds As ISHDataSource, fnam As String) As String
            Dim persons = ds.RunQuery("SELECT * FROM ISH_TORRANOR.OT_BEST_PERSONS")
            persons.Columns.Add("NAME")
            Dim pnr = FMPerson.GetBestattungNextPNR(ds, "b")
            Dim row = persons.Rows.Add()
            row("UID") = Guid.NewGuid
            row("HID") = DBLayer.PersonPrefix & pnr
            row("PNR") = pnr
            row("FNAM") = fnam
            row("VNAM") = "Max"
            DBLayer.SavePerson(ds, row)
            Return DBLayer.PersonPrefix & pnr
        End Function

        <Fact>
        Public Sub SavedPersonIsListedWithItsNameAndTheNextNumberFollows()
            Dim ds = OpenWithUser()
            Dim hid = SaveNewPerson(ds, "Muster")

            Dim listed = DBLayer.SelectPersons(ds).Rows.Cast(Of DataRow).Single
            Assert.Equal({hid, "Muster Max"}, {listed("HID").ToString, listed("NAME").ToString})
            Dim published = DBlayerBest.SelectAllPersonsForPropertyPublish(ds).Rows.Cast(Of DataRow).Single
            Assert.Equal({"b1", "Muster"}, {published("PNR").ToString, published("FNAM").ToString})
            Assert.Equal("b2", FMPerson.GetBestattungNextPNR(ds, "b"))
        End Sub

        <Fact>
        Public Sub GravesAreAssignedReleasedAndGetANewRuntime()
            Dim ds = OpenWithUser()
            DBLayer.InsertZuweisung(ds, AssignTypes.Kunde, "BEST-b1", Grave1)
            DBLayer.InsertZuweisung(ds, AssignTypes.Bestatteter, "BEST-b1", Grave2)
            Assert.Equal(2, DBLayer.HasZuweisungen(ds, "BEST-b1"))

            DataElements.SetAssignStateDeleted(ds, AssignTypes.Kunde, "BEST-b1", Grave1)
            Assert.False(DBLayer.HasGrabZuweisungen(ds, Grave1))
            Assert.True(DBLayer.HasGrabZuweisungen(ds, Grave2))

            ' A new runtime replaces the assignment, as the runtime dialog saves it.
            DataElements.SetAssignStateDeleted(ds, AssignTypes.Bestatteter, "BEST-b1", Grave2)
            DBLayer.InsertZuweisung(ds, AssignTypes.Bestatteter, "BEST-b1", Grave2, #3/15/2010#, #3/15/2035#)
            Dim assign = DBLayer.SelectZuweisungen(ds, "BEST-b1").Rows.Cast(Of DataRow).Single
            Assert.Equal({Grave2, "20350315000000"}, {assign("ID2").ToString, assign("DATE_TO").ToString})
        End Sub

        <Fact>
        Public Sub AssignmentExistsOnlyForItsTypeWhileNotReleased()
            Dim ds = OpenWithUser()
            DBLayer.InsertZuweisung(ds, AssignTypes.Interessent, "BEST-b1", Grave1)
            Assert.True(DBLayer.ExistsZuweisung(ds, "BEST-b1", Grave1, AssignTypes.Interessent))
            Assert.False(DBLayer.ExistsZuweisung(ds, "BEST-b1", Grave1, AssignTypes.Kunde))
            DataElements.SetAssignStateDeleted(ds, AssignTypes.Interessent, "BEST-b1", Grave1)
            Assert.False(DBLayer.ExistsZuweisung(ds, "BEST-b1", Grave1, AssignTypes.Interessent))
        End Sub

        <Fact>
        Public Sub TreeQualityIsStoredForNewAndExistingTrees()
            Dim ds = OpenWithUser()
            DBLayer.UpdateBaumQualitaeten(ds, New Dictionary(Of String, String) From {{"300001-001-002-001", ""}, {"300001-001-002-002", ""}}, "gut")
            DBLayer.UpdateBaumQualitaeten(ds, New Dictionary(Of String, String) From {{"300001-001-002-001", ""}}, "schlecht")
            Assert.Equal("schlecht", DBlayerBest.SelectBaumQualitaet(ds, "300001-001-002-001"))
            Assert.Equal("gut", DBlayerBest.SelectBaumQualitaet(ds, "300001-001-002-002"))
        End Sub

        <Fact>
        Public Sub UndertakersPriceIsChangedPerGraveType()
            Dim ds = OpenWithUser()
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.LOOKUP_VALUES (LOOKUPID,NAME,VALUE) VALUES (7,'BEST_ART','Urnengrab')")
            Dim model As New EditBestatterViewModel With {.ds = ds}
            model.Init()
            Dim undertaker As New EditBestatterViewModel.Bestatter With {.Firmenname = "Pietät Ruh"}
            model.AddPreise(undertaker)
            Assert.Equal({"Urnengrab"}, undertaker.Preise.Select(Function(p) p.Name))
            DBLayer.SaveBestatter(ds, {undertaker}.ToList)

            model.Init()
            model.Bestatters.Single.Preise.Single.Preis = 450
            DBLayer.SaveBestatter(ds, model.Bestatters)

            model.Init()
            Assert.Equal({"Pietät Ruh"}, model.Bestatters.Select(Function(b) b.Firmenname))
            Assert.Equal(450, model.Bestatters.Single.Preise.Single.Preis)
        End Sub

        <Fact>
        Public Sub DeathsPerYearAreAddedAndChanged()
            Dim ds = OpenWithUser()
            Dim deaths = DBLayer.GetTodesfaelle(ds)
            deaths.Rows.Add(DBNull.Value, 12, #1/1/2025#)
            DBLayer.SaveTodesfaelle(ds, deaths)

            deaths = DBLayer.GetTodesfaelle(ds)
            deaths.Rows(0)("Anzahl") = 15
            DBLayer.SaveTodesfaelle(ds, deaths)

            Dim stored = DBLayer.GetTodesfaelle(ds).Rows.Cast(Of DataRow).Single
            Assert.Equal(15, CInt(stored("Anzahl")))
            Assert.Equal(#1/1/2025#, CDate(stored("Jahr")))
        End Sub

        <Fact>
        Public Sub ShapeTurnedIntoAGraveTakesItsIdUntilDeleted()
            Dim ds = OpenWithUser()
            Dim shape As New ISHGBase(Nothing, "1") With {.GewerkID = ISH.GewerkIDs.Gewerk_Location, .RKVId = Grave1, .AcadHandle = "MAN_1", .LayerName = "GRAB"}
            Assert.True(DBLayer.IsGraveIDFree(ds, Grave1))

            DBLayer.InsertIntoT_ITEMS_AREA(ds, shape)
            Assert.False(DBLayer.IsGraveIDFree(ds, Grave1))

            DBLayer.DeleteFromT_ITEMS_AREA(ds, shape)
            Assert.True(DBLayer.IsGraveIDFree(ds, Grave1))
        End Sub

        <Fact>
        Public Sub GraveIdTakenByAnotherHandleCountsAsFree()
            Dim ds = OpenWithUser()
            DBLayer.InsertIntoT_ITEMS_AREA(ds, New ISHGBase(Nothing, "1") With {.RKVId = Grave1, .AcadHandle = "4F2"})
            Assert.True(DBLayer.IsGraveIDFree(ds, Grave1))
        End Sub

    End Class

End Namespace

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
    ''' The cemetery's jobs (B1-B4, B6) through the module's data layer, view model and module code beneath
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
            Assert.Equal({"b000001", "Muster"}, {published("PNR").ToString, published("FNAM").ToString})
            Assert.Equal("Muster", DBLayer.SelectEditPerson(ds, "b000001")("FNAM"))
            Assert.Equal("b000002", FMPerson.GetBestattungNextPNR(ds, "b"))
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
        Public Sub ProviderPublishesTheGravesPersonsAndPlaceToTheHost()
            Dim ds = OpenWithUser()
            Dim hid = SaveNewPerson(ds, "Muster")
            DBLayer.InsertZuweisung(ds, AssignTypes.Kunde, hid, "300001-5-001-12-3", #1/1/2020#, #1/1/2045#)
            Dim host As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            Dim collector As New Collector
            host.PlugIns.Add(collector)
            Dim doc As New XMLDocument.XMLDoc("plan.xml")
            doc.GraphDoc.AddGraphObject(New ISHGBase(doc.GraphDoc, "g") With {.RKVId = "300001-5-001-12-3", .GewerkID = ISH.GewerkIDs.Gewerk_Location})
            Call New BestDataProvider(host, ds).PublishAll(doc)

            Dim grave = collector.Published("300001-5-001-12-3")
            Assert.Equal("Muster Max, 2020.01.01 - 2045.01.01; ", grave("BEST_Kunden").Value)
            Assert.Equal({5, 12, 3}, {grave("BEST_Bereich").Value, grave("BEST_Spalte").Value, grave("BEST_Reihe").Value})
        End Sub

        <Fact>
        Public Sub GraveIdTakenByAnotherHandleCountsAsFree()
            Dim ds = OpenWithUser()
            DBLayer.InsertIntoT_ITEMS_AREA(ds, New ISHGBase(Nothing, "1") With {.RKVId = Grave1, .AcadHandle = "4F2"})
            Assert.True(DBLayer.IsGraveIDFree(ds, Grave1))
        End Sub

    End Class

    ''' <summary>A plug-in that keeps what is published to the host's data collector, by key, and the host's last selection.</summary>
    Public Class Collector
        Implements IPlugIn
        Public ReadOnly Published As New Dictionary(Of String, Dictionary(Of String, PropertyValue))
        Public Selected As ISH.ISHCollections.ISHHashArrayList
        Public Event PlugInClosed As PlugInClosedHandler Implements IPlugIn.PlugInClosed
        Public Event PlugInError As PlugInErrorHandler Implements IPlugIn.PlugInError
        Public Property PlugInManager As PlugInManager Implements IPlugIn.PlugInManager
        Public Property ContainerForm As System.Windows.Forms.Form Implements IPlugIn.ContainerForm
        Public Property ContainerFormMenu As System.Windows.Forms.MenuStrip Implements IPlugIn.ContainerFormMenu
        Public Property DockingForm As WeifenLuo.WinFormsUI.Docking.IDockContent Implements IPlugIn.DockingForm
        Public Sub PublishInformation(receiver As String, sender As String, key As String, data As Object) Implements IPlugIn.PublishInformation
            If receiver = "GarlaRen.DRARALIODataCollector" Then Published(key) = data
        End Sub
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

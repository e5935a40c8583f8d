Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.RKVI

Namespace WI

    ''' <summary>The RKVI area versions through their data layer.</summary>
    Public Class AreaVersionTests

        ''' <summary>The live versions are listed by name, templates left out; a part area's assignments are stored, found and removed one by one.</summary>
        <Fact>
        Public Sub VersionsAreListedAndTheirAssignsStoredAndRemoved()
            Dim ds = TestData.Open()
            DataElements.InsertElement(ds, "V00002", FixedGUIDs.RKVI_TypeID_Version, "Version 2", String.Empty, 1)
            DataElements.InsertElement(ds, "V00001", FixedGUIDs.RKVI_TypeID_Version, "Version 1", String.Empty, 1)
            DataElements.InsertElement(ds, "@V00001", FixedGUIDs.RKVI_TypeID_Version, "Vorlage", String.Empty, 1)
            Assert.Equal({"Version 1", "Version 2"}, DBLayerRKVI.GetVersions(ds).Rows.Cast(Of DataRow).Select(Function(r) r("NAME").ToString))

            Dim version = DBLayerRKVI.GetUid(ds, "V00001")
            Dim area = Guid.NewGuid
            Dim key = FixedGUIDs.RKVI_Zuweisung_Mietareal
            Dim first = DBLayerRKVI.SetAssign(ds, version, area, key, "A1")
            DBLayerRKVI.SetAssign(ds, version, area, key, "A2")
            Assert.Equal(first, DBLayerRKVI.GetAssign(ds, version, area, key, "A1").Rows(0)("UID"))

            DBLayerRKVI.DeleteAssign(ds, first)
            Assert.Equal("A2", DBLayerRKVI.GetAssign(ds, version, area, key).Rows.Cast(Of DataRow).Single()("ID2"))
        End Sub

        ''' <summary>
        ''' A new version gets the HID after the highest; a part area's attributes are stored and read back;
        ''' the copy of a version takes its property assigns and its part areas' assigns to the new version.
        ''' </summary>
        <Fact>
        Public Sub NewVersionIsNumberedAndACopyTakesItsAssigns()
            Dim ds = TestData.Open()
            DataElements.InsertElement(ds, "RKVI", FixedGUIDs.RKVI_TypeID_Root, "Flächen", String.Empty, 1)
            For Each version In {"RKVI-V00001", "RKVI-V00007"}
                DataElements.InsertElement(ds, version, FixedGUIDs.RKVI_TypeID_Version, version, String.Empty, 1)
                DataElements.InsertElement(ds, version & "-TF", FixedGUIDs.RKVI_TypeID_Gruppe, "Teilflächen", String.Empty, 1)
                DataElements.InsertElement(ds, version & "-TF-R1", FixedGUIDs.RKVI_TypeID_Item, "Büro", String.Empty, 1)
            Next
            Assert.Equal("V00008", DBLayerRKVI.GetNewVersionHID(ds))

            Dim room = DBLayerRKVI.GetUid(ds, "RKVI-V00001-TF-R1")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_RKVI (UID, AREA) VALUES (@uid, 24.5)", ds.GetNewParameter("@uid", room))
            DBLayerRKVI.UpdateAttributes(ds, room.ToString, "\nNUMMER:1.07\nBODENBELAG:Parkett\n")
            Assert.Equal("\nNUMMER:1.07\nBODENBELAG:Parkett\n", DBLayerRKVI.GetAttributes(ds, room.ToString))

            DBLayerRKVI.SetLiegAssign(ds, "RKVI-V00001", "123456")
            DBLayerRKVI.SetAssign(ds, DBLayerRKVI.GetUid(ds, "RKVI-V00001"), room, FixedGUIDs.RKVI_Zuweisung_Mietareal, "A1")
            DBLayerRKVI.CopyVersion(ds, "RKVI-V00001", "RKVI-V00007")
            Assert.Equal({"123456"}, DBLayerRKVI.GetLiegAssigns(ds, "RKVI-V00007").Rows.Cast(Of DataRow).Select(Function(r) r("ID2").ToString))
            Assert.Equal("A1", DBLayerRKVI.GetAssign(ds, DBLayerRKVI.GetUid(ds, "RKVI-V00007"), DBLayerRKVI.GetUid(ds, "RKVI-V00007-TF-R1"),
                                                     FixedGUIDs.RKVI_Zuweisung_Mietareal).Rows.Cast(Of DataRow).Single()("ID2"))
        End Sub

        ''' <summary>The rooms of a version are its part areas with the values of their attributes.</summary>
        <Fact>
        Public Sub VersionRoomsShowTheirAttributes()
            Dim ds = TestData.Open()
            DataElements.InsertElement(ds, "RKVI-V00001", FixedGUIDs.RKVI_TypeID_Version, "Version 1", String.Empty, 1)
            DataElements.InsertElement(ds, "RKVI-V00001-TF-R1", FixedGUIDs.RKVI_TypeID_Item, "Büro", String.Empty, 1)
            DataElements.InsertElement(ds, "RKVI-V00002-TF-R1", FixedGUIDs.RKVI_TypeID_Item, "Anderswo", String.Empty, 1)
            Dim room = DBLayerRKVI.GetUid(ds, "RKVI-V00001-TF-R1")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_RKVI (UID, AREA, ATTRIBUTES) VALUES (@uid, 24.5, '\nNUMMER:1.07\nBODENBELAG:Parkett\n')", ds.GetNewParameter("@uid", room))

            Dim row = DBLayerRKVI.GetVersionRoomsHID(ds, "RKVI-V00001").Rows.Cast(Of DataRow).Single
            Assert.Equal("1.07", row("TUERSNR"))
            Assert.Equal("Parkett", row("BODENBELAG"))
            Assert.True(IsDBNull(row("NUTZUNG")))
            Assert.Equal(24.5, CDbl(row("FLAECHE")))
        End Sub

        ''' <summary>The group grid reads an attribute value holding a colon whole and saves it back as it was.</summary>
        <Fact>
        Public Sub AttributeValueWithAColonIsKeptByTheGroupGrid()
            Dim items As New DataTable
            items.Columns.Add("ATTRIBUTES", GetType(String))
            items.Rows.Add("\nOEFFNUNG:07:30\n")
            DBLayerRKVI.AttributesToTable(items, "ATTRIBUTES", "")
            Assert.Equal("07:30", items.Rows(0)("ATT_VALUE_OEFFNUNG"))
            DBLayerRKVI.AttributesFromTable(items)
            Assert.Equal("\nOEFFNUNG:07:30\n", items.Rows(0)("ATTRIBUTES"))
        End Sub

        ''' <summary>A feature's usages are those of its norm and category; norm and category -1 list every usage.</summary>
        <Fact>
        Public Sub UsagesAreThoseOfTheNormAndCategoryOrAll()
            Dim ds = TestData.Open()
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_FLNUTZ (FLNUTZ_ID, FLNORM_ID, FLNUTZ_KAT, FLNUTZ_TEXT) VALUES (1, 1, 2, 'Büro'), (2, 1, 3, 'Lager'), (3, 4, 2, 'Flur')")
            Assert.Equal({"Büro"}, DBLayerRKVI.Flaeche.GetNutzungen(ds, 1, "2").Rows.Cast(Of DataRow).Select(Function(r) r("FLNUTZ_TEXT").ToString))
            Assert.Equal({"Büro", "Flur", "Lager"}, DBLayerRKVI.Flaeche.GetNutzungen(ds, -1, "-1").Rows.Cast(Of DataRow).Select(Function(r) r("FLNUTZ_TEXT").ToString))
        End Sub

    End Class

End Namespace

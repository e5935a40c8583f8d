Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.RKVI

Namespace WI

    ''' <summary>The RKVI area versions (W7) through their data layer.</summary>
    Public Class AreaVersionTests

        ''' <summary>W7: the live versions are listed by name, templates left out; a part area's assignments are stored, found and removed one by one.</summary>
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

    End Class

End Namespace

Imports ISH.PlugInLib
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Namespace WI

    ''' <summary>W4: the TÜV number of a medical device, as its selection control and the device list store it.</summary>
    Public Class MedicalDeviceTests

        <Fact>
        Public Sub ReservedTuevNumberIsTakenByOneDeviceOnly()
            Dim ds = TestData.Open()
            Dim unused As New PlugInManager(Core.CoreData.User(Core.CoreData.UserId))
            DBLayerMGD.InsertReservedTuevNumber(ds, "T-100", "MGD-1")
            Dim deviceType = Guid.NewGuid
            DataElements.InsertElement(ds, "MGD-1-1", deviceType, "Infusionspumpe", String.Empty, 1)
            DataElements.InsertElement(ds, "MGD-1-2", deviceType, "Monitor", String.Empty, 1)
            Dim pump = New Guid(DataElements.SelectElement(ds, New HID("MGD-1-1")).GUID)
            Dim monitor = New Guid(DataElements.SelectElement(ds, New HID("MGD-1-2")).GUID)

            ' The control marks the number used, then stores it on the device; a second call changes the same row.
            DBLayerMGD.UpdateReservedTuevNumberUsed(ds, "T-100", Core.CoreData.UserId)
            DBLayerMGD.InsertUpdateMgdElementTuevId(ds, pump, "MGD-1-1", "T-99")
            DBLayerMGD.InsertUpdateMgdElementTuevId(ds, pump, "MGD-1-1", "T-100")
            Assert.Equal(Core.CoreData.UserId.ToString, ds.GetValue("SELECT USED_FROM FROM ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED WHERE TUV_ID='T-100'").ToString)
            Assert.Equal("Infusionspumpe", DBLayerMGD.SelectMGDItemByTuvId(ds, "T-100")("NAME"))
            Assert.Null(DBLayerMGD.SelectMGDItemByTuvId(ds, "T-99"))

            ' The device list refuses the number for another device, not for the pump itself.
            Assert.True(DBLayerMGD.ExistsMGDItem(ds, "T-100", monitor))
            Assert.False(DBLayerMGD.ExistsMGDItem(ds, "T-100", pump))

            DBLayerMGD.UpdateReservedTuevNumberUsed(ds, "T-100", Nothing)
            Assert.IsType(Of DBNull)(ds.GetValue("SELECT USED_FROM FROM ISH_TORRANOR.OT_MGD_TUEV_NR_PRESERVED WHERE TUV_ID='T-100'"))
        End Sub

    End Class

End Namespace

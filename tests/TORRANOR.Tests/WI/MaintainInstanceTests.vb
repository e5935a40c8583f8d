Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Namespace WI

    ''' <summary>The maintenance list and its instances and the commands WI offers to callers, through DBLayerWI.</summary>
    Public Class MaintainInstanceTests

        ''' <summary>A yearly maintenance assigned to a type, and two elements of it: A and A-1.</summary>
        Private Shared Function YearlyMaintenance(ds As ISH.XMLStructure.ISHDataSource, type As Guid, ByRef definition As Guid) As Guid
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MT_TYPES (ID, TypeName) VALUES (1, 'Wartung')")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MT_INTERVALLTYPES (ID, IntervallName) VALUES (6, 'jährlich')")
            DataElements.InsertElement(ds, "A", type, "Anlage", String.Empty, 1)
            DataElements.InsertElement(ds, "A-1", type, "Kessel", String.Empty, 1)
            definition = DBLayerWI.InsertMaintainDefinition(ds, Nothing, False, True, "Kesselprüfung", "", "", "", 1, "1", 0, 1, MTIntervalTypes.Jaehrlich,
                                                            Nothing, New Date(2031, 12, 31), "", Nothing, "", Nothing, Nothing, 7)
            Return DBLayerWI.InsertAssign(ds, definition, type, Nothing, 7)
        End Function

        Private Shared Function Row(ds As ISH.XMLStructure.ISHDataSource, type As Guid, hid As String, Optional includeClosed As Boolean = False) As DataRow()
            Return DBLayerWI.SelectMaintainList(ds, type, hid, False, False, True, True, includeClosed).Rows.Cast(Of DataRow).ToArray
        End Function

        ''' <summary>
        ''' The type's maintenance is listed for each element below the root; started, it is open with its due date;
        ''' closed, it goes on one interval later; aborted, it leaves nothing open and is not listed with the closed ones.
        ''' </summary>
        <Fact>
        Public Sub MaintenanceIsListedStartedClosedAndAborted()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid, definition As Guid
            Dim assign = YearlyMaintenance(ds, type, definition)

            Dim list = DBLayerWI.SelectMaintainList(ds, type, "A", False, True, True, True, False)
            Assert.Equal({"A", "A-1"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("PIDX_HID").ToString).OrderBy(Function(h) h))
            Assert.All(list.Rows.Cast(Of DataRow), Sub(r) Assert.True(IsDBNull(r("INS_ID"))))

            Dim due As New Date(2030, 3, 1)
            Dim started = DBLayerWI.InsertMaintainInstance(ds, assign, "A-1", New Date(2029, 3, 1), due, due.AddDays(-14), "", "", "", 0, "MAN", "")
            Dim open = Row(ds, type, "A-1").Single
            Assert.Equal(started, CInt(open("INS_ID")))
            Assert.Equal(CInt(MTStates.Opened), CInt(open("INS_STATE")))
            Assert.Equal("20300301000000", open("INS_DATEMT"))

            ' Closed on time it goes on a year later; past the definition's validity it would end.
            Assert.True(DBLayerWI.IsMaintainGueltig(ds, definition, due.AddYears(1)))
            Assert.False(DBLayerWI.IsMaintainGueltig(ds, definition, due.AddYears(2)))
            DBLayerWI.CloseMaintainInstance(ds, started, True, New Date(2030, 2, 20))
            Dim following = Row(ds, type, "A-1").Single
            Assert.NotEqual(started, CInt(following("INS_ID")))
            Assert.Equal("20310301000000", following("INS_DATEMT"))
            Assert.Equal("20300220000000", following("INS_DATEPLASTROCESSED"))

            DBLayerWI.AbortMaintainInstance(ds, CInt(following("INS_ID")))
            Assert.True(IsDBNull(Row(ds, type, "A-1").Single()("INS_ID")))
            ' With the closed ones, the list holds the closed instance, not the aborted one.
            Assert.Equal({CInt(MTStates.Closed)}, Row(ds, type, "A-1", True).Select(Function(r) CInt(r("INS_STATE"))))
        End Sub

        ''' <summary>A maintenance that has no next date (interval 0) is closed and not continued.</summary>
        <Fact>
        Public Sub MaintenanceWithoutANextDateIsClosedWithoutAFollowingOne()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid, definition As Guid
            Dim assign = YearlyMaintenance(ds, type, definition)
            ds.ExcecuteNonQuery("UPDATE ISH_TORRANOR.OT_MT_DEFINITIONS SET INTERVALL = 0")
            Dim due As New Date(2030, 3, 1)
            Dim started = DBLayerWI.InsertMaintainInstance(ds, assign, "A-1", Nothing, due, due.AddDays(-14), "", "", "", 0, "MAN", "")

            DBLayerWI.CloseMaintainInstance(ds, started, True, New Date(2030, 2, 20))
            Assert.True(IsDBNull(Row(ds, type, "A-1").Single()("INS_ID")))
            Assert.Equal({CInt(MTStates.Closed)}, Row(ds, type, "A-1", True).Select(Function(r) CInt(r("INS_STATE"))))
        End Sub

        ''' <summary>A maintenance deactivated for one element is marked on that element only.</summary>
        <Fact>
        Public Sub DeactivatedMaintenanceIsMarkedForItsElement()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid, definition As Guid
            Dim assign = YearlyMaintenance(ds, type, definition)
            DBLayerWI.DeactivateAssign(ds, assign, "A-1")

            Dim list = DBLayerWI.SelectMaintainList(ds, type, "A", True, True, True, True, False)
            Assert.Equal({0, 1}, list.Rows.Cast(Of DataRow).OrderBy(Function(r) r("PIDX_HID").ToString).Select(Function(r) CInt(r("DEF_INACTIVE"))))
            Assert.Equal({"A"}, DBLayerWI.SelectMaintainList(ds, type, "A", False, True, True, True, False).Rows.Cast(Of DataRow).Select(Function(r) r("PIDX_HID").ToString))
        End Sub

        ''' <summary>The maintenance list's Excel export: each row of the list carries its element's names by level, which the export splits into its level columns.</summary>
        <Fact>
        Public Sub ListRowsCarryTheElementsLevelNames()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid, definition As Guid
            YearlyMaintenance(ds, type, definition)
            Assert.Equal("Anlage||Kessel", Row(ds, type, "A-1").Single()("hidfullname2"))
        End Sub

        ''' <summary>A comment on a maintenance not yet started is kept on its assignment and listed as its comment; a started one shows its instance's.</summary>
        <Fact>
        Public Sub CommentIsListedBeforeAndAfterTheStart()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid, definition As Guid
            Dim assign = YearlyMaintenance(ds, type, definition)
            DBLayerWI.SetErweiterteZuweisung(ds, assign, "A-1", ExtendedAssignKeys.EXT_COMMENT, "Schlüssel beim Hauswart")
            Assert.Equal("Schlüssel beim Hauswart", Row(ds, type, "A-1").Single()("INS_COMMENT"))

            Dim started = DBLayerWI.InsertMaintainInstance(ds, assign, "A-1", Now, Now.AddYears(1), Now.AddYears(1).AddDays(-14), "", "", "", 0, "MAN", "0")
            DBLayerWI.UpdateMaintainInstanceComment(ds, started, "Kessel entleert")
            Assert.Equal("Kessel entleert", Row(ds, type, "A-1").Single()("INS_COMMENT"))
        End Sub

        ''' <summary>
        ''' WI_Request_Start_MT finds the definition's row in the element's list and is allowed while the assign has
        ''' no open instance, refused once one runs; then removing the element or its parent is vetoed.
        ''' </summary>
        <Fact>
        Public Sub StartRequestIsRefusedWhileOpenAndElementRemovalVetoed()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid, definition As Guid
            Dim assign = YearlyMaintenance(ds, type, definition)

            Dim requested = DBLayerWI.SelectMaintainList(ds, type, "A-1", False, False, True, True, False).Select("DEF_UID = '" & definition.ToString.ToLower & "'").Single
            Assert.Equal(assign, requested("ASSIGN_UID"))
            Assert.False(DBLayerWI.HasAssignInstances(ds, assign, CType(requested("PIDX_UID"), Guid)))
            Assert.False(DBLayerWI.HasElementMaintainInstances(ds, "A", True))

            DBLayerWI.InsertMaintainInstance(ds, assign, "A-1", Now, Now.AddYears(1), Now.AddYears(1).AddDays(-14), "", "", "", 0, "MAN", "0")
            Assert.True(DBLayerWI.HasAssignInstances(ds, assign, CType(requested("PIDX_UID"), Guid)))
            Assert.True(DBLayerWI.HasElementMaintainInstances(ds, "A-1", False))
            Assert.True(DBLayerWI.HasElementMaintainInstances(ds, "A", True))
            Assert.False(DBLayerWI.HasElementMaintainInstances(ds, "A", False))
        End Sub

    End Class

End Namespace

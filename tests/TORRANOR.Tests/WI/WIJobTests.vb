Imports TORRANOR.Framework.Core.ModuleLayers.WI

Namespace WI

    ''' <summary>The maintenance jobs (W1-W7) through the code beneath their views.</summary>
    Public Class WIJobTests

        Private Shared Function SaveDeviceTest(ds As ISH.XMLStructure.ISHDataSource, id As Guid?, pnr As String, day As Date, comment As String, reason As GePruefGrund) As Guid
            Return DBlayerGEPruef.InsertUpdateEPruef(ds, id, "L1-G1", pnr, "", day, comment, GePruefArt.Elektrisch, reason,
                                                     True, True, True, True, True, True, True, True, True, True, True, True, True,
                                                     False, "", "", "Sichtprüfung", True, True, False, False, "0,1", "2,0", "", "")
        End Function

        ''' <summary>W5: a device test is recorded with its examiner, repeated, corrected and deleted.</summary>
        <Fact>
        Public Sub DeviceTestIsRecordedRepeatedCorrectedAndDeleted()
            Dim ds = TestData.Open()
            ds.ExcecuteNonQuery("INSERT INTO dbo.T_FMS_PERSON (PNR, DVERNR, IDENT) VALUES ('4711', 1, 'Muster Max')")

            Dim first = SaveDeviceTest(ds, Nothing, "4711;", New Date(2024, 3, 1), "Erstprüfung", GePruefGrund.Eingangspruefung)
            SaveDeviceTest(ds, Nothing, "4711", New Date(2025, 3, 1), "Wiederholung", GePruefGrund.Wiederkehrend)
            Dim tests = DBlayerGEPruef.SelectEPruef(ds, "L1-G1")
            ' Newest first, the examiner named from the person list.
            Assert.Equal({"Wiederholung", "Erstprüfung"}, tests.Rows.Cast(Of DataRow).Select(Function(r) r("COMMENT").ToString))
            Assert.Equal("Muster Max", tests.Rows(1)("IDENT"))
            Assert.Equal(CInt(GePruefGrund.Wiederkehrend), CInt(tests.Rows(0)("PRUEF_GRUND")))

            SaveDeviceTest(ds, first, "4711", New Date(2024, 3, 2), "Erstprüfung korrigiert", GePruefGrund.Eingangspruefung)
            DBlayerGEPruef.DeleteEPruef(ds, tests.Rows(0)("ID"))
            tests = DBlayerGEPruef.SelectEPruef(ds, "L1-G1")
            Assert.Equal(first, tests.Rows.Cast(Of DataRow).Single()("ID"))
            Assert.Equal("Erstprüfung korrigiert", tests.Rows(0)("COMMENT"))
        End Sub

    End Class

End Namespace

Imports TORRANOR.Module.Common

Namespace Common

    ''' <summary>M5: the signs of a sign-post, as the sign list of the post loads and saves them.</summary>
    Public Class SchilderTests

        Private Shared Function AddSign(ds As ISH.XMLStructure.ISHDataSource, post As String, typ As Integer, von As Date, bis As Date?) As DataRow
            Dim row = DBLayerSchilder.SelectSchilderActive(ds, post, True, True).NewRow
            row("UID") = DBNull.Value
            row("PFEILER") = post
            row("TYP") = typ
            row("LZ_VON") = von
            row("LZ_BIS") = If(bis.HasValue, CObj(bis.Value), DBNull.Value)
            DBLayerSchilder.SaveSchild(ds, row)
            Return row
        End Function

        Private Shared Function AddType(ds As ISH.XMLStructure.ISHDataSource) As Integer
            DBLayerSchilder.InsertSchildType(ds, "Hinweis")
            Return CInt(DBLayerSchilder.SelectSchilderTypen(ds).Rows(0)("ID"))
        End Function

        <Fact>
        Public Sub SignListOfAPostSplitsCurrentAndExpiredSigns()
            Dim ds = TestData.Open()
            Dim typ = AddType(ds)
            Dim current = AddSign(ds, "HW-001", typ, Today.AddYears(-1), Nothing)
            AddSign(ds, "HW-001", typ, Today.AddYears(-3), Today.AddYears(-2))
            AddSign(ds, "HW-002", typ, Today.AddYears(-1), Nothing)

            ' A new sign gets its key and the active state written back.
            Assert.IsType(Of Guid)(current("UID"))
            Assert.Equal(10, CInt(current("STATE")))

            Dim active = DBLayerSchilder.SelectSchilderActive(ds, "HW-001", False, True)
            Assert.Equal(current("UID"), Assert.Single(active.Rows.Cast(Of DataRow)())("UID"))
            Assert.Equal("Hinweis", active.Rows(0)("ART"))
            Assert.Single(DBLayerSchilder.SelectSchilderActive(ds, "HW-001", True, False).Rows.Cast(Of DataRow)())
            Assert.Equal(2, DBLayerSchilder.SelectSchilderActive(ds, "HW-001", True, True).Rows.Count)
            Assert.Empty(DBLayerSchilder.SelectSchilderActive(ds, "HW-001", False, False).Rows)
        End Sub

        <Fact>
        Public Sub SavingASignAgainUpdatesItAndASoftDeletedSignLeavesTheList()
            Dim ds = TestData.Open()
            Dim typ = AddType(ds)
            Dim sign = AddSign(ds, "HW-001", typ, Today.AddYears(-1), Nothing)
            sign("COMMENT") = "neu"
            sign("Exclude") = True
            DBLayerSchilder.SaveSchild(ds, sign)
            Assert.Equal("neu", DBLayerSchilder.SelectSchilderActive(ds, "HW-001", False, True).Rows(0)("COMMENT"))

            sign("STATE") = 20
            DBLayerSchilder.SaveSchild(ds, sign)
            Assert.Empty(DBLayerSchilder.SelectSchilderActive(ds, "HW-001", True, True).Rows)
        End Sub

        <Fact>
        Public Sub SignTypeConfigurationIsSavedAndLocksOnceBilled()
            Dim ds = TestData.Open()
            Dim typ = AddType(ds)
            DBLayerSchilder.InsertSchildType(ds, "Werbung")

            ' The type configuration's grid writes each new row as the view model does.
            Dim row = DBLayerSchilder.SelectSchildTypKonfig(ds, typ).NewRow
            row("SchildTypID") = typ
            row("JAHR") = 2024
            row("KOSTEN") = 25
            DBLayerSchilder.SaveSchildConfig(ds, row)
            Assert.Equal(25.0, CDbl(DBLayerSchilder.SelectSchildTypKonfig(ds, typ, 2024).Rows(0)("KOSTEN")))
            Assert.True(DBLayerSchilder.IsSchildTypUsed(ds, typ))
            Assert.False(DBLayerSchilder.IsSchildTypUsed(ds, typ + 1))
            Assert.False(DBLayerSchilder.IsSchildTypConfigUsed(ds, typ, 2024))

            ' Once a sign of the type is billed for the year, its costs are fixed.
            Dim sign = AddSign(ds, "HW-001", typ, New Date(2024, 1, 1), Nothing)
            DBLayerSchilder.InsertRechnung(ds, "R1", 2024, "", 1, "1")
            DBLayerSchilder.InsertVerRechnung(ds, "1", CType(sign("UID"), Guid), False, 25, 2024)
            Assert.True(DBLayerSchilder.IsSchildTypConfigUsed(ds, typ, 2024))
            Assert.False(DBLayerSchilder.IsSchildTypConfigUsed(ds, typ, 2025))
        End Sub

    End Class

End Namespace

Imports TORRANOR.Module.Common

Namespace Common

    ''' <summary>The signs of a sign-post, as the sign list of the post loads and saves them, their tenants and their billing.</summary>
    Public Class SchilderTests

        ''' <summary>
        ''' Takes a row of the sign list's schema and saves it with UID DBNull as a new sign; the
        ''' same row is returned, so callers see what SaveSchild wrote back.
        ''' </summary>
        Private Shared Function AddSign(ds As ISH.XMLStructure.ISHDataSource, post As String, typ As Integer, von As Date, bis As Date?) As DataRow
            Dim row = DBLayerSchilder.SelectSchilderActive(ds, post, True, True).NewRow
            row("UID") = DBNull.Value
            row("PFEILER") = post
            row("TYP") = typ
            row("LZ_VON") = von
            ' A missing end date is stored as DBNull, a sign that never ends.
            row("LZ_BIS") = If(bis.HasValue, CObj(bis.Value), DBNull.Value)
            DBLayerSchilder.SaveSchild(ds, row)
            Return row
        End Function

        ''' <summary>
        ''' Reads the ID right after the insert, while Hinweis is the only type, so Rows(0) is that
        ''' type.
        ''' </summary>
        Private Shared Function AddType(ds As ISH.XMLStructure.ISHDataSource) As Integer
            DBLayerSchilder.InsertSchildType(ds, "Hinweis")
            Return CInt(DBLayerSchilder.SelectSchilderTypen(ds).Rows(0)("ID"))
        End Function

        <Fact>
        Public Sub SignListOfAPostSplitsCurrentAndExpiredSigns()
            Dim ds = TestData.Open()
            Dim typ = AddType(ds)
            ' One current sign without end, one that ended two years back, both on HW-001, and one
            ' on HW-002 that must never show up.
            Dim current = AddSign(ds, "HW-001", typ, Today.AddYears(-1), Nothing)
            AddSign(ds, "HW-001", typ, Today.AddYears(-3), Today.AddYears(-2))
            AddSign(ds, "HW-002", typ, Today.AddYears(-1), Nothing)

            ' A new sign gets its key and the active state written back.
            Assert.IsType(Of Guid)(current("UID"))
            Assert.Equal(10, CInt(current("STATE")))

            ' Flags (False, True) return the current sign only, (True, False) the expired one
            ' only, (True, True) both, (False, False) none.
            Dim active = DBLayerSchilder.SelectSchilderActive(ds, "HW-001", False, True)
            Assert.Equal(current("UID"), Assert.Single(active.Rows.Cast(Of DataRow)())("UID"))
            ' ART carries the type's name.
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
            ' The row now has a UID, so this save updates the sign and the new comment is read
            ' back.
            DBLayerSchilder.SaveSchild(ds, sign)
            Assert.Equal("neu", DBLayerSchilder.SelectSchilderActive(ds, "HW-001", False, True).Rows(0)("COMMENT"))

            sign("STATE") = 20
            ' STATE 20 removes the sign even from the list that includes expired signs.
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
            ' KOSTEN comes back as a number, read with the year filter.
            Assert.Equal(25.0, CDbl(DBLayerSchilder.SelectSchildTypKonfig(ds, typ, 2024).Rows(0)("KOSTEN")))
            ' A type with a configuration row counts as used even with no sign; typ + 1 has none.
            Assert.True(DBLayerSchilder.IsSchildTypUsed(ds, typ))
            Assert.False(DBLayerSchilder.IsSchildTypUsed(ds, typ + 1))
            ' Configured but not yet billed, so that year's costs may still change.
            Assert.False(DBLayerSchilder.IsSchildTypConfigUsed(ds, typ, 2024))

            ' Once a sign of the type is billed for the year, its costs are fixed.
            Dim sign = AddSign(ds, "HW-001", typ, New Date(2024, 1, 1), Nothing)
            ' An invoice and a billing line for the sign in that year make the configuration used;
            ' the following year stays free.
            DBLayerSchilder.InsertRechnung(ds, "R1", 2024, "", 1, "1")
            DBLayerSchilder.InsertVerRechnung(ds, "1", CType(sign("UID"), Guid), False, 25, 2024)
            Assert.True(DBLayerSchilder.IsSchildTypConfigUsed(ds, typ, 2024))
            Assert.False(DBLayerSchilder.IsSchildTypConfigUsed(ds, typ, 2025))
        End Sub

        <Fact>
        Public Sub TenantsAreListedByNameWithTheirNumber()
            Dim ds = TestData.Open()
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.LOOKUP_BESTANDNEHMER (LOOKUPID,VALUE) VALUES (12,'Müller'),(3,'Abel')")
            ' Name is the value followed by the number in brackets, and rows come sorted by name,
            ' although the higher number was inserted first.
            Dim tenants = DBLayerSchilder.SelectBestandnehmer(ds).Rows.Cast(Of DataRow).Select(Function(r) r("Nummer") & "=" & r("Name"))
            Assert.Equal({"3=Abel (3)", "12=Müller (12)"}, tenants)
        End Sub

        ''' <summary>A tenant of the tenant configuration, and a billable type with its price for 2024.</summary>
        Private Shared Function AddBillableType(ds As ISH.XMLStructure.ISHDataSource) As Integer
            Dim tenant = DBLayerSchilder.SelectBestandnehmerConfig(ds).NewRow
            ' Tenant number 4711 matches the BESTANDNEHMER each tenant sign gets.
            tenant("BNBNundOBNr") = 4711
            tenant("BNName") = "Stadtwerke"
            tenant("BNStraße") = "Hauptstr. 1"
            tenant("BNOrt") = "Ulm"
            DBLayerSchilder.InsertBestandnehmer(ds, tenant)
            Dim typ = AddType(ds)
            Dim price = DBLayerSchilder.SelectSchildTypKonfig(ds, typ).NewRow
            price("SchildTypID") = typ
            price("JAHR") = 2024
            price("KOSTEN") = 25
            ' The invoice number formula is stored with the year's price.
            price("RECHNUNGSNRFORMEL") = "R{NR}-{JAHR}"
            DBLayerSchilder.SaveSchildConfig(ds, price)
            Return typ
        End Function

        Private Shared Function AddTenantSign(ds As ISH.XMLStructure.ISHDataSource, typ As Integer, von As Date) As DataRow
            ' Saved once as new, then again with its tenant and Exclude False.
            Dim sign = AddSign(ds, "HW-001", typ, von, Nothing)
            sign("BESTANDNEHMER") = "4711"
            sign("Exclude") = False
            DBLayerSchilder.SaveSchild(ds, sign)
            Return sign
        End Function

        ''' <summary>Signs still to bill for a year, one row per tenant and type; a sign starting later or excluded is not due.</summary>
        <Fact>
        Public Sub UnbilledSignsOfAYearAreSummedPerTenantAndType()
            Dim ds = TestData.Open()
            Dim typ = AddBillableType(ds)
            AddTenantSign(ds, typ, New Date(2023, 5, 1))
            AddTenantSign(ds, typ, New Date(2024, 3, 1))
            AddTenantSign(ds, typ, New Date(2025, 1, 1))
            ' Signs starting the year before and during the year are due; the one starting the
            ' year after is not, nor the excluded one: 2 signs at 25 give Summe 50.
            Dim excluded = AddTenantSign(ds, typ, New Date(2024, 1, 1))
            excluded("Exclude") = True
            DBLayerSchilder.SaveSchild(ds, excluded)

            Dim row = Assert.Single(DBLayerSchilder.SelectNichtVerrechnet(ds, New List(Of Integer) From {2024}).Rows.Cast(Of DataRow))
            Assert.Equal(2024, CInt(row("Jahr")))
            ' Adresse joins street and place with a space.
            Assert.Equal({"Stadtwerke", "Hauptstr. 1 Ulm", "Hinweis", "4711"}, {row("Bestandnehmer"), row("Adresse"), row("Schildtyp"), row("BestandnehmerID")})
            Assert.Equal(2, CInt(row("AnzahlSchilder")))
            Assert.Equal(50.0, CDbl(row("Summe")))
            ' Erstellt is DBNull for a row not yet billed.
            Assert.True(IsDBNull(row("Erstellt")))
        End Sub

        ''' <summary>Billing a sign, as the billing command writes its line and invoice, moves it from the unbilled signs to the billing list.</summary>
        <Fact>
        Public Sub ABilledSignShowsInTheBillingList()
            Dim ds = TestData.Open()
            Dim typ = AddBillableType(ds)
            AddTenantSign(ds, typ, New Date(2024, 7, 1))
            ' The single due sign of the type for that year.
            Dim due = Assert.Single(DBLayerSchilder.SelectVerrechungsSchilder(ds, 2024, typ).Rows.Cast(Of DataRow))
            ' The billing line carries 12.5 while the price is 25; the list below shows both, as
            ' Summe and Tarif.
            DBLayerSchilder.InsertVerRechnung(ds, "1", CType(due("UID"), Guid), False, 12.5, 2024)
            ' SelectNewRechnungsNr supplies the invoice's running number for the year.
            DBLayerSchilder.InsertRechnung(ds, "R1-2024", 2024, "", DBLayerSchilder.SelectNewRechnungsNr(ds, 2024), "4711")

            ' Once billed, the sign leaves both the due list and the unbilled summary.
            Assert.Empty(DBLayerSchilder.SelectVerrechungsSchilder(ds, 2024, typ).Rows)
            Assert.Empty(DBLayerSchilder.SelectNichtVerrechnet(ds, New List(Of Integer) From {2024}).Rows)
            Dim billed = Assert.Single(DBLayerSchilder.SelectVerrechnungsliste(ds).Rows.Cast(Of DataRow))
            Assert.Equal({"Stadtwerke", "Hinweis", "R1-2024", "4711"}, {billed("Bestandnehmer"), billed("Schildtyp"), billed("Rechnungsnummer"), billed("BestandnehmerID")})
            Assert.Equal({2024, 1}, {CInt(billed("Jahr")), CInt(billed("AnzahlSchilder"))})
            Assert.Equal({25.0, 12.5}, {CDbl(billed("Tarif")), CDbl(billed("Summe"))})
            ' Erstellt is the billing day, compared with Today, so no time part is expected.
            Assert.Equal(Today, CDate(billed("Erstellt")))
            ' VERBUCHT is still DBNull right after billing.
            Assert.True(IsDBNull(billed("VERBUCHT")))

            ' The list merges the billed rows with the unbilled ones of the configured years; a cancelled invoice's sign is due again.
            DBLayerSchilder.DeleteVerrechung(ds, 2024, "R1-2024")
            ' After deleting the invoice, the billed list no longer holds it.
            Dim list = DBLayerSchilder.SelectVerrechnungsliste(ds)
            list.Merge(DBLayerSchilder.SelectNichtVerrechnet(ds, DBLayerSchilder.SelectYearConfigs(ds)))
            ' The merged list has one row for that year: the unbilled one, with no Rechnungsnummer
            ' and Summe back at the price of 25.
            Dim again = Assert.Single(list.Rows.Cast(Of DataRow).Where(Function(r) CInt(r("Jahr")) = 2024))
            Assert.True(IsDBNull(again("Rechnungsnummer")))
            Assert.Equal(25.0, CDbl(again("Summe")))
        End Sub

    End Class

End Namespace

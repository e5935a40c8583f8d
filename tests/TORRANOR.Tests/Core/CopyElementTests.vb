Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Namespace Core

    ''' <summary>Copying an element: the copy dialog's lookups and the number it writes.</summary>
    Public Class CopyElementTests

        ''' <summary>The number given to a copy is taken from then on, but not by the copy itself.</summary>
        <Fact>
        Public Sub CopyTakesItsNumber()
            Dim ds = TestData.Open()
            Dim copy = ITDoc.ITDocData.AddComponent(ds, "Kopie", "", "R-1")
            Assert.True(DBLayerITDoc.IsKomponentennummerUnique(ds, Nothing, "1006"))
            DBLayerITDoc.QuadrigaElementSetNummer(ds, copy, "1006")
            Assert.False(DBLayerITDoc.IsKomponentennummerUnique(ds, Nothing, "1006"))
            Assert.True(DBLayerITDoc.IsKomponentennummerUnique(ds, ITDoc.ITDocData.Component(ds, "1006"), "1006"))
        End Sub

        ''' <summary>The copy dialog names the source by its path and offers the number after the highest of the type.</summary>
        <Fact>
        Public Sub CopyDialogNamesTheSourceAndOffersTheNextNumber()
            Dim ds = TestData.Open()
            DataElements.InsertElement(ds, "A", Guid.NewGuid, "Anlage", String.Empty, 1)
            DataElements.InsertElement(ds, "A-1", Guid.NewGuid, "Pumpe", String.Empty, 1)
            Assert.Equal("Anlage - Pumpe", DataElements.SelectRecursiveNameFromElement(ds, New HID("A-1"), " - "))

            ITDoc.ITDocData.AddComponent(ds, "IT0041", "", "R-1")
            ITDoc.ITDocData.AddComponent(ds, "IT0107", "", "R-1")
            Dim type = CType(ds.GetValue("SELECT TYPE_UID FROM ISH_TORRANOR.PIDX WHERE HID='Komponenten-IT0107'"), Guid)
            Assert.Equal("IT0108", DBLayerITDoc.GetNextKomponentNumber(ds, type, "IT"))
        End Sub

    End Class

End Namespace

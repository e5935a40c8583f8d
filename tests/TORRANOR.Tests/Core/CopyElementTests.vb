Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.ITDoc

Namespace Core

    ''' <summary>The number and store parts of copying an element (C7), as FCopyElement writes them.</summary>
    Public Class CopyElementTests

        ''' <summary>C7: the number given to a copy is taken from then on, but not by the copy itself; a copy put into a store stands in it.</summary>
        <Fact>
        Public Sub CopyTakesItsNumberAndGoesIntoItsStore()
            Dim ds = TestData.Open()
            Dim space = ITDoc.ITDocData.ITSpace(ds)
            Dim copy = ITDoc.ITDocData.AddComponent(ds, "Kopie", "", "R-1")
            Assert.True(DBLayerITDoc.IsKomponentennummerUnique(ds, Nothing, "1006"))
            DBLayerITDoc.QuadrigaElementSetNummer(ds, copy, "1006")
            Assert.False(DBLayerITDoc.IsKomponentennummerUnique(ds, Nothing, "1006"))
            Assert.True(DBLayerITDoc.IsKomponentennummerUnique(ds, ITDoc.ITDocData.Component(ds, "1006"), "1006"))

            DBLayerITDoc.InsertLager(ds, "R-9", "Hauptlager")
            Dim store = DBLayerITDoc.SelectLagerByName(ds, "Hauptlager")
            DBLayerITDoc.StoreNewComponent(ds, copy, "Hauptlager", CType(store("ID"), Guid), CoreData.UserId, space)
            Assert.Equal(store("ID").ToString, DBLayerITDoc.IsComponentInLager(ds, "1006"))
        End Sub

    End Class

End Namespace

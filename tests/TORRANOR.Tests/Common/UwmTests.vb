Imports TORRANOR.Module.Common

Namespace Common

    ''' <summary>The environmental register's items assigned to element types, as the item selector ticks and unticks them.</summary>
    Public Class UwmTests

        ''' <summary>
        ''' Each assignment row is keyed by two numbers and an element type; Pumpe gets item 10
        ''' under first key 1 and under first key 2, and Ventil gets item 11 under key 1.
        ''' </summary>
        <Fact>
        Public Sub AnItemAssignedToATypeIsFoundForThatCatalogAndTypeUntilRemoved()
            Dim ds = TestData.Open()
            Dim pumpe = Guid.NewGuid, ventil = Guid.NewGuid
            DBLayerUwm.AddItemToTypeAssign(ds, 1, 10, pumpe)
            DBLayerUwm.AddItemToTypeAssign(ds, 1, 11, ventil)
            DBLayerUwm.AddItemToTypeAssign(ds, 2, 10, pumpe)

            Assert.True(DBLayerUwm.ExistsItemToTypeAssign(ds, 1, 10, pumpe))
            Assert.False(DBLayerUwm.ExistsItemToTypeAssign(ds, 1, 10, ventil))
            ' For key 1 and Pumpe, only the item-10 row comes back; the item-10 lookup spans both
            ' keys, so it finds two rows.
            Assert.Equal(10, CInt(Assert.Single(DBLayerUwm.SelectedAssignedItems(ds, 1, pumpe).Rows.Cast(Of DataRow))("ItemId")))
            Assert.Equal(2, DBLayerUwm.SelectedAssignedItemsByItemDef(ds, 10).Rows.Count)

            ' Removing the key-1 row leaves the key-2 row for the same item and type in place.
            DBLayerUwm.RemoveItemToTypeAssign(ds, 1, 10, pumpe)
            Assert.False(DBLayerUwm.ExistsItemToTypeAssign(ds, 1, 10, pumpe))
            Assert.True(DBLayerUwm.ExistsItemToTypeAssign(ds, 2, 10, pumpe))
        End Sub

    End Class

End Namespace

Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Namespace WI

    ''' <summary>Maintenance definitions assigned to types and elements (W1, W2) through DBLayerWI.</summary>
    Public Class MaintainAssignTests

        ''' <summary>W2: a definition assigned to a type is stored for the type, and counts as assigned unless that assign is left out.</summary>
        <Fact>
        Public Sub DefinitionAssignedToATypeCountsUnlessExcluded()
            Dim ds = TestData.Open()
            Dim definition = Guid.NewGuid, type = Guid.NewGuid
            Assert.False(DBLayerWI.HasDefinitionAssigns(ds, definition))

            Dim assign = DBLayerWI.InsertAssign(ds, definition, type, Nothing, 7)
            Dim row = DBLayerWI.SelectMaintainAssign(ds, assign)
            Assert.Equal(type, row("TYPE_UID"))
            Assert.True(IsDBNull(row("PIDX_UID")))
            Assert.True(DBLayerWI.HasDefinitionAssigns(ds, definition))
            Assert.False(DBLayerWI.HasDefinitionAssigns(ds, definition, assign))
        End Sub

        ''' <summary>W1: a maintenance is deactivated for one element only, and reactivated.</summary>
        <Fact>
        Public Sub MaintenanceIsDeactivatedForOneElementAndReactivated()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid
            DataElements.InsertElement(ds, "A", type, "Anlage", String.Empty, 1)
            DataElements.InsertElement(ds, "B", type, "Bau", String.Empty, 1)
            Dim assign = DBLayerWI.InsertAssign(ds, Guid.NewGuid, type, Nothing, 7)

            DBLayerWI.DeactivateAssign(ds, assign, "A")
            Assert.True(DBLayerWI.IsAssignDeactivated(ds, assign, "A"))
            Assert.False(DBLayerWI.IsAssignDeactivated(ds, assign, "B"))
            DBLayerWI.ReactivateAssign(ds, assign, "A")
            Assert.False(DBLayerWI.IsAssignDeactivated(ds, assign, "A"))
        End Sub

    End Class

End Namespace

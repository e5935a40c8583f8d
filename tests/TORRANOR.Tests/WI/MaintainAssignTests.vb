Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Namespace WI

    ''' <summary>Maintenance definitions assigned to types and elements through DBLayerWI.</summary>
    Public Class MaintainAssignTests

        ''' <summary>
        ''' A definition assigned to a type is stored for the type and listed among the type's definitions, and counts
        ''' as assigned unless that assign is left out.
        ''' </summary>
        <Fact>
        Public Sub DefinitionAssignedToATypeCountsUnlessExcluded()
            Dim ds = TestData.Open()
            Dim type = Guid.NewGuid
            Dim definition = DBLayerWI.InsertMaintainDefinition(ds, Nothing, False, True, "Sichtprüfung", "", "", "", 1, "1", 0, 1, MTIntervalTypes.Jaehrlich,
                                                                Nothing, Nothing, "", Nothing, "", Nothing, Nothing, 7)
            Assert.False(DBLayerWI.HasDefinitionAssigns(ds, definition))

            Dim assign = DBLayerWI.InsertAssign(ds, definition, type, Nothing, 7)
            Dim row = DBLayerWI.SelectMaintainAssign(ds, assign)
            Assert.Equal(type, row("TYPE_UID"))
            Assert.True(IsDBNull(row("PIDX_UID")))
            Assert.Equal(assign, DBLayerWI.SelectTypeAssignedDefinitions(ds, type).Rows.Cast(Of DataRow).Single()("ASSIGN_UID"))
            Assert.True(DBLayerWI.HasDefinitionAssigns(ds, definition))
            Assert.False(DBLayerWI.HasDefinitionAssigns(ds, definition, assign))
        End Sub

        ''' <summary>A maintenance is deactivated for one element only, and reactivated.</summary>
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

        ''' <summary>A qualification is stored under the ID it is given and changed by that ID.</summary>
        <Fact>
        Public Sub QualificationIsInsertedAndChangedByItsId()
            Dim ds = TestData.Open()
            Dim id = DBLayerWI.InsertMaintainDefinition(ds, "1", "a", "Elektrofachkraft", DBNull.Value, "", "", "", "", "", "01")
            Dim row = DBLayerWI.SelectAllQualifications(ds).Rows.Cast(Of DataRow).Single
            Assert.Equal(id, row("ID"))
            Assert.Equal("", row("DESCRIPTION"))

            row("NAME") = "Elektrofachkraft (EFK)"
            DBLayerWI.UpdateQualification(ds, row)
            Assert.Equal("Elektrofachkraft (EFK)", DBLayerWI.SelectAllQualifications(ds).Rows.Cast(Of DataRow).Single()("NAME"))
        End Sub

        ''' <summary>
        ''' A cell of the qualification matrix, saved as its adapter saves it (spInsertUpdateMatrixData), assigns the
        ''' qualification to the maintenance assign; saved again as False it is no longer assigned.
        ''' </summary>
        <Fact>
        Public Sub QualificationMatrixCellIsSavedThroughTheProcedure()
            Dim ds = TestData.Open()
            Dim qualification = DBLayerWI.InsertMaintainDefinition(ds, "1", "", "Elektrofachkraft", "", "", "", "", "", "", "01")
            Dim assign = DBLayerWI.InsertAssign(ds, Guid.NewGuid, Guid.NewGuid, Nothing, 7)
            Dim save = Sub(value As String)
                           Dim params = {ds.GetNewParameter("@assignuid", DBNull.Value), ds.GetNewParameter("@assigntypeuid", New Guid("1125E78E-051D-4884-879D-1EF3D05E470B")),
                                         ds.GetNewParameter("@leftvalue", assign.ToString), ds.GetNewParameter("@topvalue", qualification.ToString),
                                         ds.GetNewParameter("@value", value), ds.GetNewParameter("@userid", 7)}
                           params(0).Direction = ParameterDirection.InputOutput
                           params(0).DbType = DbType.Guid
                           ds.ExcecuteProcedure("ish_torranor.spInsertUpdateMatrixData", params)
                       End Sub

            save("True")
            Assert.Equal(qualification, DBLayerWI.SelectAssignedQualifications(ds, assign).Rows.Cast(Of DataRow).Single()("ID"))
            save("False")
            Assert.Equal(0, DBLayerWI.SelectAssignedQualifications(ds, assign).Rows.Count)
        End Sub

    End Class

End Namespace

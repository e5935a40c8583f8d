Imports TORRANOR.Framework.Core

Namespace Core

    ''' <summary>The edit masks of TYPE_EDITS, which the data sheet opens for a type.</summary>
    Public Class TypeEditTests

        ''' <summary>A deleted edit mask is gone, and the type that used it no longer points at it.</summary>
        <Fact>
        Public Sub DeletedEditMaskIsNoLongerTheTypesMask()
            Dim ds = TestData.Open()
            Dim mask = DataEdits.InsertTypeEdit(ds, "Maske", "<Grid />")
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.TYPES (TYPE_UID, NAME, EDIT_UID) VALUES (@type, 'Pumpe', @edit)",
                                ds.GetNewParameter("@type", Guid.NewGuid), ds.GetNewParameter("@edit", mask))

            DataEdits.DeleteTypeEdit(ds, mask)

            Assert.Empty(DataEdits.SelectTypeEdits(ds).Rows)
            Assert.IsType(Of DBNull)(ds.GetValue("SELECT EDIT_UID FROM ISH_TORRANOR.TYPES"))
        End Sub

    End Class

End Namespace

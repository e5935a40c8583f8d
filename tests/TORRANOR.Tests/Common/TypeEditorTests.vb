Imports TORRANOR.Framework.Core

Namespace Common

    ''' <summary>The type editor's groups through DataTypeGroups.</summary>
    Public Class TypeEditorTests

        ''' <summary>A group saved below another leaves the root groups; a group still holding one is not deleted.</summary>
        <Fact>
        Public Sub GroupsNestAndAUsedGroupIsNotDeleted()
            Dim ds = TestData.Open()
            Dim space = Core.CoreData.GrantedSpace(ds)
            Dim parent = DataTypeGroups.SaveGroup(ds, space, Nothing, "Technik", "", "", Nothing)
            Dim child = DataTypeGroups.SaveGroup(ds, space, Nothing, "Pumpen", "", "", Nothing)
            DataTypeGroups.SaveGroup(ds, space, child.Id, "Pumpen", "", "", parent.Id)
            Assert.Equal({parent.Id}, space.RootGroups.Keys)
            Assert.Same(child, parent.ChildGroups(child.Id))

            Assert.Throws(Of InvalidOperationException)(Sub() DataTypeGroups.DeleteGroup(ds, space, parent.Id))
            DataTypeGroups.DeleteGroup(ds, space, child.Id)
            Assert.Empty(parent.ChildGroups)
            DataTypeGroups.DeleteGroup(ds, space, parent.Id)
            Assert.Empty(DataTypeGroups.SelectObjectTypeGroups(ds, space.Id))
        End Sub

    End Class

End Namespace

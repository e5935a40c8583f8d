Imports ISH.PlugInLib
Imports TORRANOR.Framework.Core.DataHighlightInfo
Imports TORRANOR.Module.Common.DataHighlight

Namespace Common

    ''' <summary>M3: the managed list of data highlights, as its dialog saves and the module loads it.</summary>
    Public Class DataHighlightTests

        <Fact>
        Public Sub SavedHighlightKeepsItsCreatorAndIsDeletedByItsId()
            Dim ds = TestData.Open()
            Dim space = Core.CoreData.GrantedSpace(ds)
            Dim creator As New PlugInManager(Core.CoreData.User(3))
            Dim info As New DataHighlightInfo With {.Id = Guid.NewGuid, .Name = "Pumpen", .IsEnabled = True, .AssignType = Guid.NewGuid,
                .HighlightType = "ELEMENT", .TextDepth = 1, .AssignedGroups = "5;",
                .ElementHIDs = New List(Of String) From {"A-1", "A-2"}, .ElementTypes = New List(Of String)}
            DBLayerDataHighlight.InsertUpdateDataHighlightInfo(ds, info, space.Id)

            ' Another user renames it: the row is updated, its creator stays.
            Dim editor As New PlugInManager(Core.CoreData.User(4))
            info.Name = "Pumpen neu"
            DBLayerDataHighlight.InsertUpdateDataHighlightInfo(ds, info, space.Id)

            Dim loaded = Assert.Single(DBLayerDataHighlight.SelectDataHighlightInfos(ds, space))
            Assert.Equal(info.Id, loaded.Id)
            Assert.Equal("Pumpen neu", loaded.Name)
            Assert.Equal(3, loaded.CRUid)
            Assert.Equal(info.AssignType, loaded.AssignType)
            Assert.Equal({"A-1", "A-2"}, loaded.ElementHIDs)
            Assert.False(loaded.IsTemporary)

            DBLayerDataHighlight.DeteleDataHightlightInfo(ds, loaded)
            Assert.Empty(DBLayerDataHighlight.SelectDataHighlightInfos(ds, space))
        End Sub

    End Class

End Namespace

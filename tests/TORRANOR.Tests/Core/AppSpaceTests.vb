Imports TORRANOR.Framework.Core

Namespace Core

    ''' <summary>The app spaces a user gets from APPSPACES, SEC_ASSIGN and GROUPS.</summary>
    Public Class AppSpaceTests

        <Fact>
        Public Sub UserGetsTheGlobalAndTheGrantedSpacesOnly()
            Dim ds = TestData.Open()
            CoreData.AddAppSpace(ds, "Global", True)
            Dim granted = CoreData.AddAppSpace(ds, "Granted", False)
            Dim denied = CoreData.AddAppSpace(ds, "Denied", False)
            CoreData.GrantSpace(ds, CoreData.UserId, CoreData.GroupId, granted)
            ' Denied is granted to user 8 in group 6, so its rows exist in SEC_ASSIGN and GROUPS
            ' but never reach user 7.
            CoreData.GrantSpace(ds, 8, 6, denied)

            Dim names = DataAppSpaces.SelectAppSpaces(ds, CoreData.UserId).Rows.Cast(Of DataRow).Select(Function(r) r("NAME").ToString).OrderBy(Function(n) n)

            Assert.Equal({"Global", "Granted"}, names)
        End Sub

        <Fact>
        Public Sub SpaceKnowsTheGroupsAndCommandsOfItsUser()
            Dim ds = TestData.Open()
            Dim space = CoreData.GrantedSpace(ds)
            ' Other is a global space with no Appspace_Group link. The user sees it in the list,
            ' yet a provider built for it finds none of the user's groups.
            Dim other As New ApplicationSpace(CoreData.AddAppSpace(ds, "Other", True), "Other", "Other", "", "", "", Nothing, "", True, "")

            Assert.Equal({CoreData.GroupId}, space.SecurityProvider.Groups.Keys)
            ' In GrantedSpace, only EditId has a Command_Group link to group 5; DeleteId has a
            ' COMMAND row but is never granted.
            Assert.Equal({CoreData.EditId}, space.SecurityProvider.Commands.Keys)
            Assert.Empty(New SecurityProvider(ds, other, CoreData.User(CoreData.UserId)).Groups)
        End Sub

    End Class

End Namespace

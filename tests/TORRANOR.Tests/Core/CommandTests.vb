Imports Microsoft.Practices.Prism.Events
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Events

Namespace Core

    ''' <summary>A command's rights and vetoes, and the security scope of a HID.</summary>
    Public Class CommandTests

        <Fact>
        Public Sub CanExecuteNeedsTheRightAndShowsAVeto()
            Dim ds = TestData.Open()
            Dim space = CoreData.GrantedSpace(ds)
            Dim edit As New UICommand(CoreData.EditId, UICommand.Commands.EditCommand, "", "", space)
            Dim delete As New UICommand(CoreData.DeleteId, UICommand.Commands.DeleteCommand, "", "", space)
            ' Edit passes through its Command_Group link; Delete has no such link and fails on the
            ' right alone.
            Assert.True(edit.CanExecute(Nothing))
            Assert.False(delete.CanExecute(Nothing))

            ' The veto's subscriber is attached to an aggregator registered in the space's own
            ' Unity container, and the space is marked loaded, before CanExecute is asked again.
            Dim events As New EventAggregator
            space.UnityContainer = New UnityContainer
            space.UnityContainer.RegisterInstance(Of IEventAggregator)(events)
            space.IsLoaded = True
            ' The True argument is Prism's keepSubscriberReferenceAlive; without it the aggregator
            ' holds the lambda only weakly, and it could be collected before the asserts run.
            events.GetEvent(Of CanCommandExecuteEvent).Subscribe(Sub(e)
                                                                      e.CanExecute = False
                                                                      e.Reasons.Add("Element ist gesperrt")
                                                                  End Sub, True)

            ' A veto keeps an allowed command enabled and says why it won't run; a denied one stays denied.
            Assert.True(edit.CanExecute(Nothing))
            ' The reason added by the subscriber is collected into LastError.
            Assert.Contains("Element ist gesperrt", edit.LastError)
            Assert.False(delete.CanExecute(Nothing))
            ' The denied command carries no reason text from the veto.
            Assert.Equal(String.Empty, delete.LastError)
        End Sub

        <Fact>
        Public Sub HidScopeGrantsTheSubtreeButNotTheExcluded()
            Dim ds = TestData.Open()
            ' Subtree on A-1 grants A-1 and everything below it; Exclude on A-1-9 cuts that branch
            ' back out.
            CoreData.AddSecAssign(ds, SecTreeAssignment.TreeScope.Subtree, CoreData.GroupId.ToString, "A-1")
            CoreData.AddSecAssign(ds, SecTreeAssignment.TreeScope.Exclude, CoreData.GroupId.ToString, "A-1-9")
            Dim security = CoreData.GrantedSpace(ds).SecurityProvider

            ' With no HID given, only the command right is checked.
            Assert.True(security.IsCommandAviable(CoreData.EditId))
            Assert.True(security.IsCommandAviable(CoreData.EditId, "A-1-2"))
            Assert.False(security.IsCommandAviable(CoreData.EditId, "B-1"))
            ' A-1-9-1 lies below the excluded A-1-9, so the exclusion wins over the Subtree grant
            ' on A-1.
            Assert.False(security.IsCommandAviable(CoreData.EditId, "A-1-9-1"))
            ' A scope only narrows what the group already holds, so Delete stays denied even
            ' inside A-1.
            Assert.False(security.IsCommandAviable(CoreData.DeleteId, "A-1-2"))
            Assert.True(security.IsHidAssigned("A-1"))
            ' A-10 starts with the text A-1 but is no descendant of it, so matching has to stop at
            ' the delimiter.
            Assert.False(security.IsHidAssigned("A-10"))
        End Sub

        <Fact>
        Public Sub HidScopeKeepsNeighbourKeysApartAndGrantsTheParent()
            Dim ds = TestData.Open()
            For Each hid In {"A", "A-1", "A-1-2", "A-1-20", "A-10", "B", "B-1", "B-1-2"}
                DataElements.InsertElement(ds, hid, Guid.NewGuid, hid, String.Empty, 1)
            Next
            ' Of the eight elements, A and B stay out as mere ancestors of a grant, A-1-2 and
            ' A-1-20 are excluded, and Parent on B-1-2 yields B-1 but not B-1-2 itself.
            For Each scope In {New With {.Scope = SecTreeAssignment.TreeScope.Subtree, .Hid = "A-1"}, New With {.Scope = SecTreeAssignment.TreeScope.Subtree, .Hid = "A-10"},
                               New With {.Scope = SecTreeAssignment.TreeScope.Exclude, .Hid = "A-1-2"}, New With {.Scope = SecTreeAssignment.TreeScope.Exclude, .Hid = "A-1-20"},
                               New With {.Scope = SecTreeAssignment.TreeScope.Parent, .Hid = "B-1-2"}}
                CoreData.AddSecAssign(ds, scope.Scope, CoreData.GroupId.ToString, scope.Hid)
            Next
            Dim security = CoreData.GrantedSpace(ds).SecurityProvider

            ' "A-10" and "A-1-20" don't lie below "A-1" and "A-1-2": the trees' filter keeps the one and drops the other.
            Dim visible = ds.RunQuery("SELECT HID FROM ISH_TORRANOR.PIDX AS PIDX WHERE " & security.IsHidAssignedSQL("PIDX") & " ORDER BY HID")
            Assert.Equal({"A-1", "A-10", "B-1"}, visible.Rows.Cast(Of DataRow).Select(Function(r) r("HID").ToString))
            Assert.True(security.IsCommandAviable(CoreData.EditId, "B-1"))
            ' The Parent scope reaches only the parent, never the element it was set on.
            Assert.False(security.IsCommandAviable(CoreData.EditId, "B-1-2"))
        End Sub

        ''' <summary>A group linked to the space twice grants its commands as if linked once.</summary>
        <Fact>
        Public Sub GroupLinkedTwiceToTheSpaceStillGrants()
            Dim ds = TestData.Open()
            Dim space = CoreData.GrantedSpace(ds)
            ' GrantSpace has already linked this group to the space, so this inserts the identical
            ' Appspace_Group row a second time.
            CoreData.AddSecAssign(ds, SecAssignEnum.Appspace_Group, space.Id.ToString, CoreData.GroupId.ToString)

            Dim security As New SecurityProvider(ds, space, CoreData.User(CoreData.UserId))
            Assert.True(security.IsCommandAviable(CoreData.EditId))
            ' SelectSecGroups still returns the group only once despite the two rows.
            Assert.Single(DataSec.SelectSecGroups(ds, space.Id))
        End Sub

    End Class

End Namespace
